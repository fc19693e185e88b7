' Post-processes the shared header table gdtHead before package output. GetDocumentName builds
' default and definition-overridden document names for the FormCheckMultipleBook dialog, and
' SetMdbStreamHeadCheckMultipleBook deletes the rows of the books the user excludes there. The two
' SetMdbStreamHeadSpecialPackageIbaraki routines fold a 施工P breakdown that is spread over a header
' row and its follow-on rows into that header row. They then give uncoded references to the target
' report new UserCodes above the highest 代価表A/B code. Every routine runs under On Error Resume
' Next, so a failing statement is skipped and Err is cleared at the end.
Option Strict Off
Option Explicit On

Imports C1.C1Zip
Imports C1.Win.C1FlexGrid
Imports System.Math
Imports Microsoft.Win32
Imports EldeBex.LpPdf2026.ModuleExcel
Imports EldeBex.LpPdf2026.ModuleFile
Imports EldeBex.LpPdf2026.ModuleProc
Imports EldeBex.LpPdf2026.ModuleRead
Imports EldeBex.LpPdf2026.ModulePrint
Imports EldeBex.LpPdf2026.ModuleDataBase
Imports EldeBex.LpPdf2026.ClassPdf
Imports EldeBex.LpPdf2026.ModuleCalc

Partial Friend Class ClassPdfDef

	Private Const mlMUSI_ON_THIS_FIRST As Integer = 16
	''' <summary>
	''' Fills sDocumentName with built-in names, then lets the condition definitions (mtJokenValue
	''' via CalcStack) override either entry per report when they return non-empty text.
	''' </summary>
	Private Sub GetDocumentName(ByRef sDocumentName(,) As String)

		On Error Resume Next

		Dim eRep As EnumReport
		Dim uCalc As Object
		Dim strDocName As String
		Dim strMeisyo As String

		strDocName = ""
		strMeisyo = ""

		' Row 0 holds the document name and row 1 a comma-separated pair of text, indexed by
		' EnumReport from erepInfo to erepOther.
		ReDim sDocumentName(1, EnumReport.erepOther)

		For eRep = EnumReport.erepInfo To EnumReport.erepOther
			Select Case eRep
				Case EnumReport.erepInfo
					strDocName = "情報"
					strMeisyo = ","
				Case EnumReport.erepCover
					strDocName = "表紙"
					strMeisyo = ","
				Case EnumReport.erepKutiwake
					strDocName = "工種内訳書"
					strMeisyo = ","
				Case EnumReport.erepUtiwake
					strDocName = "内訳書"
					strMeisyo = ","
				Case EnumReport.erepMeisai
					strDocName = "明細書"
					strMeisyo = "第,号明細書"
				Case EnumReport.erepDaika1
					strDocName = "代価表A"
					strMeisyo = "第,号代価表"
				Case EnumReport.erepDaika2
					strDocName = "代価表B"
					strMeisyo = "第,号代価表"
				Case EnumReport.erepDaika3
					strDocName = "代価表C"
					strMeisyo = "第,号代価表"
				Case EnumReport.erepDaika4
					strDocName = "代価表D"
					strMeisyo = "第,号代価表"
				Case EnumReport.erepDaika5
					strDocName = "代価表E"
					strMeisyo = "第,号代価表"
				Case EnumReport.erepDaika6
					strDocName = "代価表F"
					strMeisyo = "第,号代価表"
				Case EnumReport.erepDaika7
					strDocName = "代価表G"
					strMeisyo = "第,号代価表"
				Case EnumReport.erepDaika8
					strDocName = "代価表H"
					strMeisyo = "第,号代価表"
				Case EnumReport.erepDaika9
					strDocName = "代価表I"
					strMeisyo = "第,号代価表"
				Case EnumReport.erepOther
					strDocName = "他書類"
					strMeisyo = ","
			End Select

			sDocumentName(0, eRep) = strDocName
			sDocumentName(1, eRep) = strMeisyo
		Next

		' 書類名
		For eRep = EnumReport.erepInfo To EnumReport.erepOther

			' Each report is looked up twice, once for ecolDocumentName and once for
			' ecolUserCodeFormat; a Nothing or empty result keeps the built-in default.
			uCalc = CalcStack(mtJokenValue, eRep, EnumSection.esecReport, EnumCol.ecolDocumentName, "", Nothing, 0D, 0D, 0D, 0D, "", 0D, 0D, 0D, "", 0D, 0D, "", 0D, 0, Nothing, "")

			' 定義からの書類名の設定が有ればそれを採用
			If IsNothing(uCalc) = False Then
				If Len(ThatsNull(uCalc)) > 0 Then
					sDocumentName(0, eRep) = ThatsNull(uCalc)
				End If
			End If

			uCalc = CalcStack(mtJokenValue, eRep, EnumSection.esecReport, EnumCol.ecolUserCodeFormat, "", Nothing, 0D, 0D, 0D, 0D, "", 0D, 0D, 0D, "", 0D, 0D, "", 0D, 0, Nothing, "")

			' 定義からの明細書名の設定が有ればそれを採用
			If IsNothing(uCalc) = False Then
				If Len(ThatsNull(uCalc)) > 0 Then
					sDocumentName(1, eRep) = ThatsNull(uCalc)
				End If
			End If

		Next

		' Any statement that failed above was skipped, so its default entry simply stays in place.
		If Err.Number <> 0 Then
			Err.Clear()
		End If

	End Sub

	''' <summary>
	''' 複数冊のチェック: when gdtHead holds two or more 内訳書 books, lets the user choose in
	''' FormCheckMultipleBook which to import, and deletes the rows the returned keys exclude:
	''' "4;page.line;page.line" is the range of an unticked head book, and "reportId;userCode;page"
	''' the ReportNo block whose header row (LineNo 0) on that page carries that code.
	''' </summary>
	Private Sub SetMdbStreamHeadCheckMultipleBook()

		On Error Resume Next

		Dim sDocumentName(,) As String = Nothing
		Dim sKeys As String
		Dim sKey() As String
		Dim sFrom() As String
		Dim sTo() As String
		Dim sWhere As String

		' The dialog gets the names built above and returns the excluded books as a
		' comma-separated key list.
		Call GetDocumentName(sDocumentName)
		Using frm As New FormCheckMultipleBook
			sKeys = frm.CheckMultipleBook(sDocumentName)
		End Using

		For Each sExclude As String In Split(sKeys, ",")
			sKey = Split(sExclude, ";")
			' Only keys with exactly three ;-separated parts are acted on; any other key is
			' ignored.
			If UBound(sKey) = 2 Then
				If InStr(sKey(1), ".") > 0 Then
					sFrom = Split(sKey(1), ".")
					sTo = Split(sKey(2), ".")
					sWhere = "ReportId=" & CInt(sKey(0)) & " AND (PageNo>" & CInt(sFrom(0)) & " OR (PageNo=" & CInt(sFrom(0)) & " AND LineNo>=" & CInt(sFrom(1)) & "))" & _
						" AND (PageNo<" & CInt(sTo(0)) & " OR (PageNo=" & CInt(sTo(0)) & " AND LineNo<=" & CInt(sTo(1)) & "))"
					For Each dr As DataRow In gdtHead.Select(sWhere)
						dr.Delete()
					Next
				Else
					For Each drTop As DataRow In gdtHead.Select("ReportId=" & CInt(sKey(0)) & " AND UserCode=" & CInt(sKey(1)) & " AND PageNo=" & CInt(sKey(2)) & " AND LineNo=0")
						' The header rows were selected in advance, so an earlier pass of the
						' inner loop may already have deleted a later one; such rows are skipped.
						If (drTop.RowState And (DataRowState.Deleted Or DataRowState.Detached)) = 0 Then
							' Deletes the whole ReportNo block of the matched header, header row
							' included.
							For Each dr As DataRow In gdtHead.Select("ReportId=" & CInt(sKey(0)) & " AND ReportNo=" & ThatsNullInt(drTop("ReportNo")))
								dr.Delete()
							Next
						End If
					Next
				End If
			End If
		Next

		If Err.Number <> 0 Then
			Err.Clear()
		End If

	End Sub

	''' <summary>
	''' Parses "K:..,R:..,R1:.." from sOutline and, when K is 0, R is positive and R1 is 0, takes
	''' the next row's Quantity1 as R1. Example: "K:0,R:30," with a next Quantity1 of 15 returns
	''' "K:0,R:30,R1:15,". Otherwise sOutline comes back unchanged.
	''' </summary>
	Private Function GetPackageOutlineR1Per(ByVal sOutline As String, ByVal targetRow() As DataRow, ByVal nCurrentRow As Integer) As String

		On Error Resume Next

		Dim strReturnOutline As String

		Dim arrayOutline() As String
		Dim arrayTemp() As String
		Dim i As Integer
		Dim dOutlineK As Decimal
		Dim dOutlineR As Decimal
		Dim dOutlineR1 As Decimal
		Dim sNextQuantity As String

		strReturnOutline = ""

		arrayOutline = sOutline.Split(",")

		If arrayOutline.Length > 0 Then

			For i = 0 To arrayOutline.Length - 1
				' An entry without a colon fails on arrayTemp(1); the error is skipped and that
				' value keeps its previous content.
				arrayTemp = Split(arrayOutline(i), ":")
				' 内容を分けて取得
				Select Case arrayTemp(0)
					Case "K"
						dOutlineK = ThatsNullNum(arrayTemp(1), 0)
					Case "R"
						dOutlineR = ThatsNullNum(arrayTemp(1), 0)
					Case "R1"
						dOutlineR1 = ThatsNullNum(arrayTemp(1), 0)
				End Select
			Next

			' 労務費の内、構成を分けている
			' K=0 R>0 R1>0の場合がある
			' そのためK=0 R>0 R1=0の場合は、その次のO行がR1>0ならばR>0のあとにR1の出力を行う
			If dOutlineK = 0 AndAlso dOutlineR > 0 AndAlso dOutlineR1 = 0 Then

				' The next row is read when one follows nCurrentRow.
				If targetRow.Length - 1 >= nCurrentRow + 1 Then
					' The R1 value is only read when nCurrentRow is not the last row; a zero or
					' non-numeric quantity adds nothing.
					sNextQuantity = ThatsNull(targetRow(nCurrentRow + 1).Item("Quantity1"))
					If ThatsNullNum(sNextQuantity, 0) <> 0 Then
						' A comma is inserted first when sOutline does not already end with one.
						If sOutline.EndsWith(",") = False Then
							strReturnOutline = ","
						End If
						strReturnOutline = strReturnOutline & "R1:" & sNextQuantity & ","
					End If
				End If

			End If

		End If

		If Err.Number <> 0 Then
			Err.Clear()
		End If

		' 当初の構成と追記の構成を結合
		GetPackageOutlineR1Per = sOutline & strReturnOutline

	End Function

	' ストリームヘッダテーブルの行を一つにまとめて出力
	' 表記には１行の文字数制限あり
	' その為ある程度項目毎に改行されてしまう
	' 行をひとつにするため処理を行う
	Private Sub SetMdbStreamHeadSpecialPackageIbarakiH28(ByVal eTargetReport As EnumReport)

		On Error Resume Next

		Dim rows() As DataRow
		' Rows are sorted by ReportNo then LineNo, so each block's LineNo 0 header comes before
		' its follow-on rows, and nKaisiLineNo points at that header.
		rows = gdtHead.Select("ReportId=" & eTargetReport, "ReportNo,LineNo")

		If rows Is Nothing = False AndAlso rows.Length > 0 Then
			' 一つの項目中複数行に渡る内容のため
			' 開始位置を記録していく
			Dim nKaisiLineNo As Integer
			Dim strOutline As String

			nKaisiLineNo = -1
			strOutline = ""

			For i As Integer = 0 To rows.Length - 1

				' Rows with ReportNo 0 or below are left untouched and do not reset the current
				' header.
				If ThatsNullInt(rows(i).Item("ReportNo"), 0) > 0 Then

					If ThatsNullInt(rows(i).Item("LineNo"), 0) = 0 Then

						nKaisiLineNo = i

						strOutline = ThatsNull(rows(i).Item("Outline1"))

						If strOutline.StartsWith("施工P") Then
							' For example, "施工P(機10%,労20%,材30%,市40%)" becomes
							' "K:10,R:20,Z:30,S:40,".
							strOutline = strOutline.Replace("施工P(機", "K:").Replace("%,労", ",R:").Replace("%,材", ",Z:").Replace("%,市", ",S:").Replace("%)", ",")
						Else
							' A header that is not a 施工P breakdown has its Outline1 cleared, and
							' its follow-on rows are not folded.
							nKaisiLineNo = -1
							strOutline = ""
						End If

						rows(i).Item("Outline1") = strOutline

					ElseIf nKaisiLineNo >= 0 Then

						Select Case ThatsNull(rows(i).Item("Outline1"))

							' Each sub-item row adds "code:quantity," to the header; Outline1 "R1"
							' with Quantity1 15 appends "R1:15,".
							Case "K1", "K2", "K3", "K4", _
								"R1", "R2", "R3", "R4", _
								"Z1", "Z2", "Z3", "Z4", _
								"S1", "S2", "S3", "S4"

								' 行を１行にするために処理を実行
								rows(nKaisiLineNo).Item("Outline1") = ThatsNull(rows(nKaisiLineNo).Item("Outline1")) & ThatsNull(rows(i).Item("Outline1")) & ":" & ThatsNull(rows(i).Item("Quantity1")) & ","

						End Select

						' 数量は一つの項目毎に数量が立っている
						' これを先頭行に集約する
						If ThatsNullInt(rows(i).Item("Musi"), 0) = mlMUSI_ON_THIS_JYOKEN AndAlso _
							nKaisiLineNo >= 0 Then

							Dim strEdit As String

							' Only TEMP2 text starting with 入力名称 is used; when several rows
							' qualify, the last one overwrites the header's TEMP2.
							strEdit = ThatsNull(rows(i).Item("TEMP2"))

							If strEdit.Length > 0 AndAlso strEdit.StartsWith("入力名称") Then	' 明細書名称
								strEdit = strEdit.Replace(vbCrLf, ",")
								' Line breaks become commas and the first five characters are
								' dropped, so text of five characters or fewer is not copied.
								If strEdit.Length > 5 Then
									strEdit = strEdit.Substring(5)
									rows(nKaisiLineNo).Item("TEMP2") = strEdit
								End If
							End If

						End If

					End If

				End If

			Next

		End If

		' 対象が出力代価以外の場合
		' 単価リスト等が取得されている場合がある
		' これについてはヘッダ定義に登録されていないない可能性もある
		' その為加工後、代価ヘッダに存在しないコードの場合はヘッダを追加してやる必要がある

		rows = gdtHead.Select("ReportId<>" & eTargetReport & " AND UserCodeType=" & eTargetReport & " AND UserCode=0 AND LineNo>0", "ReportId,ReportNo,LineNo")

		' These are rows of other reports that point to the target report (UserCodeType) but carry
		' no code yet.
		If rows Is Nothing = False AndAlso rows.Length > 0 Then
			'　対象の行に代価用の頭が無い場合、あらたなる代価をつくる
			' 今は代価がどのくらいあるかを取得
			Dim rowsDaika() As DataRow
			Dim nDaikaMax As Integer
			' The highest UserCode among the 代価表A and 代価表B header rows is the base; with no such
			' rows it stays 0 and numbering starts at 1.
			rowsDaika = gdtHead.Select("(ReportId=" & EnumReport.erepDaika1 & " OR ReportId=" & EnumReport.erepDaika2 & ") AND LineNo=0", "ReportNo")

			If rowsDaika Is Nothing OrElse rowsDaika.Length = 0 Then

			Else
				For i As Integer = 0 To rowsDaika.Length - 1
					If nDaikaMax < ThatsNullInt(rowsDaika(i).Item("UserCode"), 0) Then
						nDaikaMax = ThatsNullInt(rowsDaika(i).Item("UserCode"), 0)
					End If
				Next
			End If

			' Codes are given in ReportId, ReportNo, LineNo order; with a base of 12 and three
			' rows they become 13, 14 and 15.
			For i As Integer = 0 To rows.Length - 1
				nDaikaMax += 1
				rows(i).Item("UserCode") = nDaikaMax
			Next

		End If

		If Err.Number <> 0 Then
			Err.Clear()
		End If

	End Sub

	' ストリームヘッダテーブルの行を一つにまとめて出力
	' 表記には１行の文字数制限あり
	' その為ある程度項目毎に改行されてしまう
	' 行をひとつにするため処理を行う
	Private Sub SetMdbStreamHeadSpecialPackageIbaraki2021(ByVal eTargetReport As EnumReport)

		On Error Resume Next

		Dim rows() As DataRow
		' Same flow as the H28 routine, except for how the header's TEMP2 is built and that folded
		' follow-on rows have their Level and Temp2 text cleared.
		rows = gdtHead.Select("ReportId=" & eTargetReport, "ReportNo,LineNo")

		If rows Is Nothing = False AndAlso rows.Length > 0 Then
			' 一つの項目中複数行に渡る内容のため
			' 開始位置を記録していく
			Dim nKaisiLineNo As Integer
			Dim strOutline As String

			nKaisiLineNo = -1
			strOutline = ""

			For i As Integer = 0 To rows.Length - 1

				If ThatsNullInt(rows(i).Item("ReportNo"), 0) > 0 Then

					If ThatsNullInt(rows(i).Item("LineNo"), 0) = 0 Then

						nKaisiLineNo = i

						strOutline = ThatsNull(rows(i).Item("Outline1"))

						If strOutline.StartsWith("施工P") Then
							strOutline = strOutline.Replace("施工P(機", "K:").Replace("%,労", ",R:").Replace("%,材", ",Z:").Replace("%,市", ",S:").Replace("%)", ",")
						Else
							nKaisiLineNo = -1
							strOutline = ""
						End If

						rows(i).Item("Outline1") = strOutline

					ElseIf nKaisiLineNo >= 0 Then

						Select Case ThatsNull(rows(i).Item("Outline1"))

							Case "K1", "K2", "K3", "K4", _
								"R1", "R2", "R3", "R4", _
								"Z1", "Z2", "Z3", "Z4", _
								"S1", "S2", "S3", "S4"

								' 行を１行にするために処理を実行
								rows(nKaisiLineNo).Item("Outline1") = ThatsNull(rows(nKaisiLineNo).Item("Outline1")) & ThatsNull(rows(i).Item("Outline1")) & ":" & ThatsNull(rows(i).Item("Quantity1")) & ","

						End Select

						If ThatsNullInt(rows(i).Item("Musi"), 0) = mlMUSI_ON_THIS_JYOKEN AndAlso _
							nKaisiLineNo >= 0 Then

							' Level 0~3の内容を結合、並列に比較して順番にTemp2の頭にもってくる
							Dim s0() As String
							Dim s1() As String
							Dim s2() As String
							Dim s3() As String
							Dim s4() As String

							' Each field is split into lines; vbLf is removed first, so both CRLF
							' and CR breaks split.
							s0 = ThatsNull(rows(i).Item("Level0")).Replace(vbLf, "").Split(vbCr)
							s1 = ThatsNull(rows(i).Item("Level1")).Replace(vbLf, "").Split(vbCr)
							s2 = ThatsNull(rows(i).Item("Level2")).Replace(vbLf, "").Split(vbCr)
							s3 = ThatsNull(rows(i).Item("Level3")).Replace(vbLf, "").Split(vbCr)
							s4 = ThatsNull(rows(i).Item("TEMP2")).Replace(vbLf, "").Split(vbCr)

							Dim strEdit As String

							strEdit = ""

							' 内容が存在するかどうか
							If s0.Length > 0 Then

								Dim nS0Cnt As Integer
								Dim nS1Cnt As Integer
								Dim nS3Cnt As Integer
								Dim bFlg As Boolean
								Dim j As Integer

								nS0Cnt = 0
								nS1Cnt = 0
								nS3Cnt = 0

								' Walks the TEMP2 lines in order and, for each line, takes the
								' next unused Level0, Level1 and Level3 line when that text occurs
								' in it. Example: Level0 "A/B", Level1 "x/y", Level3 "p/q" and
								' TEMP2 lines "A x p", "B y q" give "A:x p" and "B:y q".
								For j = 0 To s4.Length - 1

									bFlg = False

									' An empty Level field still yields one empty entry, and
									' IndexOf("") is 0, so that entry matches the first TEMP2
									' line.
									If nS0Cnt < s0.Length AndAlso s4(j).IndexOf(s0(nS0Cnt)) > -1 Then

										strEdit = strEdit & vbCrLf & s0(nS0Cnt)
										nS0Cnt = nS0Cnt + 1
										bFlg = True

									End If

									If nS1Cnt < s1.Length AndAlso s4(j).IndexOf(s1(nS1Cnt)) > -1 Then

										' ":" and " " separators are only added after a Level0
										' match on the same line; otherwise the text joins
										' directly onto the previous content.
										If bFlg = True Then
											strEdit &= ":"
										End If

										strEdit &= s1(nS1Cnt)
										nS1Cnt = nS1Cnt + 1

									End If

									If nS3Cnt < s3.Length AndAlso s4(j).IndexOf(s3(nS3Cnt)) > -1 Then

										If bFlg = True Then
											strEdit &= " "
										End If

										strEdit &= s3(nS3Cnt)
										nS3Cnt = nS3Cnt + 1

									End If

								Next

								' A text built only from Level1 or Level3 matches has no leading
								' line break to drop.
								If strEdit.Length > 0 Then
									' Each Level0 match is preceded by vbCrLf. Substring(2) drops
									' that prefix only where the text starts with one; a first
									' line matched by Level1 or Level3 alone starts without it.
									rows(nKaisiLineNo).Item("TEMP2") = If(strEdit.StartsWith(vbCrLf), strEdit.Substring(2), strEdit)
								Else
									rows(nKaisiLineNo).Item("TEMP2") = ""
								End If

							End If

						End If

						' Every folded follow-on row loses its Level and Temp2 text, whether or
						' not it is a Musi row, so that text remains only on the header.
						rows(i).Item("Level0") = ""
						rows(i).Item("Level1") = ""
						rows(i).Item("Level2") = ""
						rows(i).Item("Level3") = ""
						rows(i).Item("Temp2") = ""

					End If

				End If

			Next

		End If

		' 対象が出力代価以外の場合
		' 単価リスト等が取得されている場合がある
		' これについてはヘッダ定義に登録されていないない可能性もある
		' その為加工後、代価ヘッダに存在しないコードの場合はヘッダを追加してやる必要がある

		rows = gdtHead.Select("ReportId<>" & eTargetReport & " AND UserCodeType=" & eTargetReport & " AND UserCode=0 AND LineNo>0", "ReportId,ReportNo,LineNo")

		If rows Is Nothing = False AndAlso rows.Length > 0 Then
			'　対象の行に代価用の頭が無い場合、あらたなる代価をつくる
			' 今は代価がどのくらいあるかを取得
			Dim rowsDaika() As DataRow
			Dim nDaikaMax As Integer
			' Renumbering works exactly as in the H28 routine, starting above the highest 代価表A/B
			' header code.
			rowsDaika = gdtHead.Select("(ReportId=" & EnumReport.erepDaika1 & " OR ReportId=" & EnumReport.erepDaika2 & ") AND LineNo=0", "ReportNo")

			If rowsDaika Is Nothing OrElse rowsDaika.Length = 0 Then

			Else
				For i As Integer = 0 To rowsDaika.Length - 1
					If nDaikaMax < ThatsNullInt(rowsDaika(i).Item("UserCode"), 0) Then
						nDaikaMax = ThatsNullInt(rowsDaika(i).Item("UserCode"), 0)
					End If
				Next
			End If

			For i As Integer = 0 To rows.Length - 1
				nDaikaMax += 1
				rows(i).Item("UserCode") = nDaikaMax
			Next

		End If

		If Err.Number <> 0 Then
			Err.Clear()
		End If

	End Sub

End Class
