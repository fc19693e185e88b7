' Sets up the code ranges that classify standard codes, normalizes unit spellings, fills the
' display for a previously selected val code, reads a source date and looks up city prices. It
' also declares the structures and enums the rest of the module works with. InitCriCodeRange fills
' the global gtCriCodeRange, and it must run before any code compares codes against it;
' ShowBeforeVal uses its 空白行 value. ShowBeforeVal takes its rows from gdtValCode, gdtValSave and
' gdtUsedCri and hands a 39 by 4 grid to gclsInfoBeforeVal. GetCriCityLite pairs a code with its
' counterpart through GetCriKijyunOtherCode and queries two city price tables.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports EldeBex.LpSpeInfo2026
Partial Module ModuleSpe
	
	
	
	'=======================================================================================
	'GLOBAL VARIABLES FOR THE WHOLE PROGRAM, DO NOT CHANGE 数値 OR NAME FOR THESE CONSTANTS!!!
	
	Friend Sub InitCriCodeRange()
		'===================================================================================================
		'機能：現行、旧規格の標準コードを判断するための数値の設定
		'===================================================================================================
		On Error Resume Next


		' Every range is a pair of digit strings. Adjacent ranges share their boundary value, for
		' example 計算式.Max and 費用項目.Min are both "0000002000", so a boundary code sits at the edge
		' of both ranges.
		With gtCriCodeRange
			.計算式.Min = "0000000000"


			.計算式.Max = "0000002000"
			.費用項目.Min = "0000002000"
			.費用項目.Max = "0000009000"
			.新体系目次.Min = "0000009000"
			.新体系目次.Max = "0000010000"
			.労務.Min = "8100000000"
			.労務.Max = "8200000000"
			.機械1.Min = "8200000000"
			.機械1.Max = "8300000000"
			.機械2.Min = "8300000000"
			.機械2.Max = "8400000000"
			.機械3.Min = "8400000000"
			.機械3.Max = "8500000000"
			' 機械4 starts at 8600000000, not at 機械3.Max. That leaves 8500000000 to 8600000000
			' outside every machinery range, and likewise 8700000000 to 8800000000 between 機械4 and
			' 機械5.
			.機械4.Min = "8600000000"
			.機械4.Max = "8700000000"
			.機械5.Min = "8800000000"
			.機械5.Max = "8900000000"
			.機械賃料1.Min = "8021000000"
			.機械賃料1.Max = "8022000000"
			.機械賃料2.Min = "8023000000"
			.機械賃料2.Max = "8024000000" ' 98.12.20
			.機械賃料3.Min = "8099000000"
			.機械賃料3.Max = "8100000000"
			.市場単価1.Min = "9600000000"
			.市場単価1.Max = "9700000000"
			' 市場単価2 and 市場単価3 both lie inside 市場単価1 (9600000000 to 9700000000), as do 標準単価3 and
			' 標準単価4, so one code can fall in several of these ranges at once.
			.市場単価2.Min = "9660000000"
			.市場単価2.Max = "9680000000"
			.市場単価3.Min = "9682000000"
			'2000.10.17
			.市場単価3.Max = "9700000000"

			.標準単価1.Min = "9217000000"
			.標準単価1.Max = "9218000000"
			.標準単価2.Min = "9299500000"
			.標準単価2.Max = "9300000000"
			.標準単価3.Min = "9650000000"
			.標準単価3.Max = "9660000000"
			.標準単価4.Min = "9680000000"
			.標準単価4.Max = "9682000000"

			.樹木1.Min = "1405000000"
			.樹木1.Max = "1425000000"
			.樹木2.Min = "1400000000"
			.樹木2.Max = "1401000000"
			.樹木3.Min = "1425010000"
			.樹木3.Max = "1425030000"
			.樹木4.Min = "1425040000"
			.樹木4.Max = "1425050000"
			.改良材1.Min = "1427000000"
			.改良材1.Max = "1427070000"
			.改良材2.Min = "1427090000"
			.改良材2.Max = "1427100000"
			'2000.9.29
			.資材.Min = "0000010000"
			.資材.Max = ""

			'2000.11.16
			.エクステリア.Min = "9950000000"
			.エクステリア.Max = "9952000000"
			'2000.9.8
			.Maker.Min = "9952000000"
			.Maker.Max = "9953000000"
			'2000.7.27
			.ユーザ設定.Min = "9850000000"
			.ユーザ設定.Max = "9900000000"
			.その他1.Min = "9700000000"
			.その他1.Max = "9850000000"
			.その他2.Min = "9900000000"
			.その他2.Max = "9950000000"
			.その他3.Min = "9990000000"
			.その他3.Max = "9999999999"
			'Reversed for General Use for the Other Stand Codes Except for 旧規格
			.その他4.Min = "0000100000"
			.その他4.Max = "0000200000"
			'Reversed for Code RE1 to RE30
			.雑費.Min = ""
			.雑費.Max = "0000000100"
			.諸雑費Stand.Min = "0000000003"
			.諸雑費Stand.Max = "0000000012"
			'2000.8.21 START
			.諸雑費User.Min = "00000000401"
			.諸雑費User.Max = "00000000450"
			'2000.8.21 END
			.諸雑費 = "0000000003"
			.植栽割増費 = "0000000009"
			.空白行 = "0000000100"

			'Package用
			.PackageK = "0000000101"
			.PackageR = "0000000102"
			.PackageZ = "0000000103"
			.PackageS = "0000000104"
			.PackageFuyou = "0000000105"
			'概略見積りの見出し用 98.4.22
			.HeadHosei = "0000000106"
			.MarketAdjustment = "0000000099"

			.ZappiKenchikuOther = "0000000063"
			.ZappiKenchikuJyumoku = "0000000064"
			.ZappiKenchikuRoumu = "0000000065"
			.ZappiKenchikuNotRoumu = "0000000066"

			.小計1 = "0000000002"
			.小計2 = "10000004"
			.計1 = "0000000001"
			.計2 = "10000003"
			.合計 = "10000002"
			.総計 = "10000001"

			'2000.4.15
			.基準単価1.Min = "0001"
			.基準単価1.Max = "8100"
			.基準単価2.Min = "8500"
			.基準単価2.Max = "8600"
			.基準単価3.Min = "8700"
			.基準単価3.Max = "8800"
			.基準単価4.Min = "8900"
			.基準単価4.Max = "9700"
		End With


		' Because of On Error Resume Next, a failing assignment is skipped and the rest still run.
		' The error is cleared so the caller never sees it.
		If Err.Number <> 0 Then
			Err.Clear()
		End If
	End Sub
	''' <summary>
	''' The input is first folded to lowercase, half-width and katakana, and each known synonym then
	''' maps to one canonical spelling. For example, full-width "ＫＧ" folds to "kg" and returns "㎏".
	''' An unmatched unit comes back in its folded form, not as it was passed in.
	''' </summary>
	Friend Function ConvertStandardUnit(sUnit As String) As String
		On Error Resume Next


		sUnit = StrConv(sUnit, VB.VbStrConv.Lowercase + VB.VbStrConv.Narrow + VB.VbStrConv.Katakana) '98.06.16

		' The canonical outputs mix styles: area stays as the ASCII "m2", while length and mass
		' use single-character symbols such as "㎞" and "㎏".
		Select Case sUnit
			Case "m2", "㎡"
				ConvertStandardUnit = "m2"
			Case "km", "㎞"
				ConvertStandardUnit = "㎞"
			Case "mm", "㎜"
				ConvertStandardUnit = "㎜"
			Case "a", "ｱｰﾙ"
				ConvertStandardUnit = "a"
			Case "ha", "ﾍｸﾄｱｰﾙ", "ﾍｸﾀｰﾙ"
				ConvertStandardUnit = "ha"
			Case "km2", "k㎡"
				ConvertStandardUnit = "k㎡"
			Case "mm2", "m㎡"
				ConvertStandardUnit = "m㎡"
			Case "㍑", "l", "ﾘｯﾄﾙ"
				ConvertStandardUnit = "ﾘｯﾄﾙ"
			Case "k㍑", "kl", "ｷﾛﾘｯﾄﾙ"
				ConvertStandardUnit = "ｷﾛﾘｯﾄﾙ"
			Case "cc", "㏄", "ｼｰｼｰ"
				ConvertStandardUnit = "㏄"
			Case "g", "ｸﾞﾗﾑ"
				ConvertStandardUnit = "g"
			Case "kg", "㎏", "ｷﾛｸﾞﾗﾑ"
				ConvertStandardUnit = "㎏"
			Case "mg", "㎎", "ﾐﾘｸﾞﾗﾑ"
				ConvertStandardUnit = "㎎"
			Case "t", "ﾄﾝ", "ton"
				ConvertStandardUnit = "t"
			Case "秒", "sec"
				ConvertStandardUnit = "秒"
			Case "分", "min"
				ConvertStandardUnit = "分"
			Case "時間", "hr", "h"
				ConvertStandardUnit = "時間"
			' Trees counted with 株 are treated as the same unit as 本.
			Case "本", "株"
				ConvertStandardUnit = "本"
			Case Else
				ConvertStandardUnit = sUnit
		End Select

		If Err.Number <> 0 Then
			Err.Clear()
		End If
	End Function
	''' <summary>
	''' Builds the header text from the gdtValCode row for gsBeforeValCode. It then places each
	''' saved child row of gdtValSave into grid row ID-1 as name, standard, unit and quantity, and
	''' shows the result through gclsInfoBeforeVal.
	''' </summary>
	Friend Sub ShowBeforeVal()
		On Error Resume Next
		Dim sName As String = ""
		Dim sStand As String = ""
		Dim sUnit As String = ""
		' Rows 0 to 38 and columns 0 to 3, so saved IDs 1 to 39 fit. A failing store is skipped
		' under Resume Next.
		Dim sData(38, 3) As String
		Dim valRows() As DataRow = gdtValCode.Select("Code='" & gsBeforeValCode & "'")
		If valRows.Length > 0 Then
			sName = ModuleProc.ThatsNull(valRows(0)("vName"))
			sStand = ModuleProc.ThatsNull(valRows(0)("vStand")) & vbCrLf & ModuleProc.ThatsNull(valRows(0)("vStand2"))
			' For example, vQuite "10" and vUnit "m2" give "10 m2 当り".
			sUnit = ModuleProc.ThatsNull(valRows(0)("vQuite")) & " " & ModuleProc.ThatsNull(valRows(0)("vUnit")) & " 当り"
		End If
		Dim saveRows() As DataRow = gdtValSave.Select("ValCode='" & gsBeforeValCode & "'")
		Dim n As Integer
		For n = 0 To saveRows.Length - 1
			Dim sCode As String = ModuleProc.ThatsNull(saveRows(n)("Code"))
			' IDs are 1-based, so ID 1 fills grid row 0.
			Dim nRow As Integer = ModuleProc.ThatsNullInt(saveRows(n)("ID"), 0) - 1
			' Codes shorter than 8 characters show nothing. Codes shorter than gnCodeKeta代価表Min
			' are looked up as unit-price codes in gdtUsedCri. Longer codes are nested val codes
			' looked up in gdtValCode.
			Select Case sCode.Length
				Case Is < 8
				Case Is < gnCodeKeta代価表Min
					Dim criRows() As DataRow = gdtUsedCri.Select("[Code]='" & sCode & "'")
					If criRows.Length > 0 Then
						If Not IsDBNull(criRows(0)("Code")) Then
							sData(nRow, 0) = ModuleProc.ThatsNull(criRows(0)("cName"))
							sData(nRow, 1) = ModuleProc.ThatsNull(criRows(0)("cStand"))
							sData(nRow, 2) = ModuleProc.ThatsNull(criRows(0)("cUnit"))
						End If
					End If
					' This is a string comparison. A code such as 諸雑費 "0000000003" sorts below
					' "0000000100", so its quantity column stays blank while its name is still
					' shown.
					If sCode > gtCriCodeRange.空白行 Then
						sData(nRow, 3) = ModuleProc.ThatsNull(saveRows(n)("Quantity1"))
					End If
				Case Else
					valRows = gdtValCode.Select("Code='" & sCode & "'")
					If valRows.Length > 0 Then
						sData(nRow, 0) = ModuleProc.ThatsNull(valRows(0)("vName"))
						sData(nRow, 1) = ModuleProc.ThatsNull(valRows(0)("vStand")) & vbCrLf & ModuleProc.ThatsNull(valRows(0)("vStand2"))
						sData(nRow, 2) = ModuleProc.ThatsNull(valRows(0)("vUnit"))
					End If
					sData(nRow, 3) = ModuleProc.ThatsNull(saveRows(n)("Quantity1"))
			End Select
		Next n
		' The info object is created on first use and reused on later calls.
		If gclsInfoBeforeVal Is Nothing Then
			gclsInfoBeforeVal = New ClassInfo()
		End If
		gclsInfoBeforeVal.ShowFormBeforeVal(sName, sStand, sUnit, sData, gfrmParent)
		If Err.Number <> 0 Then
			Err.Clear()
		End If
	End Sub
	''' <summary>
	''' Returns the first six characters of Version.Comment only when the comment is longer than six
	''' characters and those six are numeric. "123456abc" gives "123456", while exactly "123456" or
	''' an empty table gives "".
	''' </summary>
	Friend Function GetSourceDate() As String
		Dim sDate As String = ""
		Using dt As DataTable = gclsDbVal.DataTable("SELECT Comment FROM Version;")
			If dt.Rows.Count > 0 Then
				sDate = ModuleProc.ThatsNull(dt.Rows(0)(0))
				If sDate.Length > 6 Then
					If IsNumeric(sDate.Substring(0, 6)) Then
						sDate = sDate.Substring(0, 6)
					Else
						sDate = ""
					End If
				Else
					sDate = ""
				End If
			End If
		End Using
		Return sDate
	End Function
	''' <summary>
	''' Returns "criPrice;kbPrice" from Cri_City and Cri_KB_City, or "" when both are empty, when
	''' the table is absent or when the code's kind is eEnd. The price column comes from CriNumber,
	''' so CriNumber 2 reads Price2. For example, a Cri price of "1200" with no KB price gives
	''' "1200;".
	''' </summary>
	Friend Function GetCriCityLite(sCode As String) As String
		Dim sResult As String
		If Not CriDatabase.IsExistTable("Cri_City") Then
			sResult = ""
		Else
			Dim eKind As genumUseCriKindIndex = GetUseCriKindIndex(sCode)
			If eKind = genumUseCriKindIndex.eEnd Then
				sResult = ""
			Else
				Dim sCriCode As String = ""
				Dim sKbCode As String = ""
				Dim sOtherCode As String = GetCriKijyunOtherCode(sCode)
				' A code whose length equals gnCodeKeta建設物価 is used as the KB code and its
				' counterpart as the Cri code. Any other code is used the other way round.
				If sCode.Length <> gnCodeKeta建設物価 Then
					sCriCode = sCode
					sKbCode = sOtherCode
				Else
					sCriCode = sOtherCode
					sKbCode = sCode
				End If
				Dim sCriPrice As String = ""
				If sCriCode <> "" Then
					' Single quotes are doubled so the code stays inside the SQL string literal.
					sCriPrice = CriDatabase.ExecuteScalarString("SELECT Price" & gUseCriNo(eKind, 0).CriNumber & " FROM Cri_City WHERE Code='" & Replace(sCriCode, "'", "''") & "';")
				End If
				Dim sKbPrice As String = ""
				If sKbCode <> "" Then
					sKbPrice = CriDatabase.ExecuteScalarString("SELECT Price" & gUseCriNo(eKind, 0).CriNumber & " FROM Cri_KB_City WHERE Code='" & Replace(sKbCode, "'", "''") & "';")
				End If
				If sCriPrice <> "" OrElse sKbPrice <> "" Then
					sResult = sCriPrice & ";" & sKbPrice
				Else
					sResult = ""
				End If
			End If
		End If
		Return sResult
	End Function
	''' <summary>
	''' Passes the lookup to GetCriOtherCodeCache. Any error there is suppressed here.
	''' </summary>
	Friend Function GetCriKijyunOtherCode(sCode As String) As String
		On Error Resume Next
		GetCriKijyunOtherCode = GetCriOtherCodeCache(sCode)
	End Function
	''' <summary>
	''' Holds one val code record. The fields vName, vStand, vStand2, vQuite and vUnit match the
	''' gdtValCode columns that ShowBeforeVal reads.
	''' </summary>
	Friend Structure ValType
		Dim Code As String
		Dim vName As String
		Dim vStand As String
		Dim vStand2 As String
		Dim vQuite As String  ' 単位数量
		Dim vUnit As String
		Dim Zappi As String
		Dim OutLine As String
		Dim ReCode As String '置換コード
		Dim UserCode As String 'ユーザー共有コード
		Dim Reference As String
		Dim MakeDay As String
		Dim Search1 As String
		Dim Search2 As String
		Dim Search3 As String
		Dim Message1 As String
		Dim Message2 As String
		Dim ProcessRate As Single
		'********************************************************************
		' 機能：ValType構造体のメンバ変数を初期化する
		'
		' 返値：なし
		'
		' 備考：なし
		'
		'********************************************************************
		Friend Sub Initialize()
			' Every string is reset to "" so that no field is left as Nothing after reuse.
			Code = ""
			vName = ""
			vStand = ""
			vStand2 = ""
			vQuite = ""
			vUnit = ""
			Zappi = ""
			OutLine = ""
			ReCode = ""
			UserCode = ""
			Reference = ""
			MakeDay = ""
			Search1 = ""
			Search2 = ""
			Search3 = ""
			Message1 = ""
			Message2 = ""
			ProcessRate = 0
		End Sub
	End Structure
	Public Structure TempCriType
		Public gCode As String
		Public gName As String
		Public gStand As String
		Public gUnit As String
		Public gPrice As Decimal

		Public gQuant As Decimal


	End Structure
	''' <summary>
	''' Parallel arrays, where index n in each array describes the same row.
	''' </summary>
	Friend Structure ValWorkType
		Dim Code() As String
		Dim Zappi() As String
		Dim ID() As Integer
		Dim Quantity() As Decimal
		Dim Quantity2() As Decimal
		Dim OutLine() As String
		'********************************************************************
		' 機能：ValWorkType構造体のメンバ変数を初期化する
		'
		' 返値：なし
		'
		' 備考：なし
		'
		'********************************************************************
		Friend Sub Initialize()
			Dim n As Integer
			' ReDim with 40 gives 41 slots, 0 to 40. Initialize must run before any array is
			' indexed.
			ReDim Code(40)
			ReDim Zappi(40)
			ReDim ID(40)
			ReDim Quantity(40)
			ReDim Quantity2(40)
			ReDim OutLine(40)

			For n = 0 To 40
				Code(n) = ""
				Zappi(n) = ""
				ID(n) = 0
				Quantity(n) = 0
				Quantity2(n) = 0
				OutLine(n) = ""
			Next n
		End Sub
	End Structure
	Friend Enum ParentAppKind
		eOyaZouen
		eOyaDoboku
		エクセル見積
	End Enum
	Friend Enum genmControl
		eForm = 1
		eFrame
		eCboList
		eCboText
		eOptionBox
		eTextBox
		eLabel
		eCheckBox
		eListBox
		eGrid
		eCommandButton
		eValInfo
		eValContent
		eControlEnd
	End Enum
	''' <summary>
	''' Values are distinct bits, so kinds can be combined with Or.
	''' </summary>
	Friend Enum genmCriKind
		Standard = 1
		Labor = 2
		eExterior = 4
		eUser = 8
	End Enum
	'定数・変数用構造体変数
	Friend Enum genmProperty
		ePropertyStart
		eType
		eItem
		eGridItem
		No
		eListIndex
		eCaption
		eRound
		eNumOnly
		eText
		eValue
		eVisible
		eHeadBold
		eHead
		eTitleBold
		eTitle
		HipDisplay
		eInfo1
		eInfo2
		eEnabled
		eLimit
		eMaxBytes
		eLocked
		eLines
		eEditable
		ecCode
		eCName
		ecStand
		eCUnit
		eCPrice
		ePosition
		Argument
		Answer1
		Answer2
		Answer3
		Answer4
		Answer5
		Answer6
		Answer7
		Answer8
		Answer9
		Answer10
		eOther
		eOther2
		eWidth
		eHistory
		ePropertyEnd
	End Enum
	Friend Structure gtypVariable
		Dim Key As String
		' Control Name
		Dim Item As String
		' Property of That Control
	End Structure
	'処理状況によって行の色を変えるため
	Friend Enum genumGridCriEdited
		eFalse = 0 '単価・コードとも非変更
		ePriceOnly = 1 '単価のみ変更
		eTrue = 2 'コードを変更
	End Enum
	''' <summary>
	''' From ePriceOnly on, each value is a separate bit, so flags such as eTrue and eDontUnit can
	''' be combined.
	''' </summary>
	Friend Enum genumGridCriEditable
		eFalse = 0
		ePriceOnly = 1
		eTrue = 2
		'+++ ADD START 2001/07/23
		eNewCode = 4
		eDontUnit = 8          '単位の変更は出来ない
		'+++ ADD END
		eIsUserInput = 16 'ユーザー単価入力の列か 2001/07/30 ただし96コードの立上げは除く +++

	End Enum
	''' <summary>
	''' Values are not in declaration order. eEnd, at 12, is the highest and marks the end of the
	''' array.
	''' </summary>
	Friend Enum genumTabCriKindIndex
		eRoumu = 1
		eSizaiSekisan = 2
		'積算資材
		eSizaiKensetu = 5
		'建設物価資材
		Machinery = 6
		eOther = 7
		eExterior = 3
		eUserMade = 4
		eMaker = 8
		eRefresh = 9 '更新
		eWoodSekisan = 10
		eWoodKensetu = 11
		eEnd = 12 '配列終了
	End Enum
	Friend Structure gtypeUseCriNo

		Public CompareKind As genumCriUseHikaku
		Public CriNumber As Integer
		Public nCriRound() As gtypeCriUseCriRound
		Public bExpandDigit As Boolean

		Friend Structure gtypeCriUseCriRound

			Public nPos As Integer
			Public nMethod As genumCriRoundMethod


		End Structure
		''' <summary>
		''' Defaults to average comparison and CriNumber 1, which makes GetCriCityLite read Price1.
		''' It also sets six rounding slots, 0 to 5, each rounding down at position 0.
		''' </summary>
		Friend Sub Init()
			CompareKind = genumCriUseHikaku.eAverage
			CriNumber = 1
			bExpandDigit = False
			ReDim nCriRound(5)
			Dim n As Integer
			For n = 0 To 5
				nCriRound(n).nPos = 0
				nCriRound(n).nMethod = genumCriRoundMethod.eRoundDown
			Next n
		End Sub
	End Structure
	Friend Enum genumSettingType
		eSave = 1
		eTemp
	End Enum
	''' <summary>
	''' Used as the first index into gUseCriNo. eEnd, which is 5, also serves as the "no kind"
	''' result that GetCriCityLite checks for.
	''' </summary>
	Friend Enum genumUseCriKindIndex
		eRoumu = 0
		eSizai = 1
		eWood = 2
		Machinery = 3
		StandardPrice = 4
		eEnd
	End Enum
	Friend Enum genumCriUseHikaku
		eAverage = 0

		eLower = 1
		eHigher = 2
		eSekisan = 3
		eKensetu = 4
		eNotCompare = 5
	End Enum
	Friend Enum genumCriRoundMethod
		eRound = 0
		'切り捨て
		eRoundDown = 1
		'切り上げ
		eRoundUp = 2
	End Enum
	''' <summary>
	''' The Min/Max pair used for every range in gtCriCodeRange.
	''' </summary>
	Friend Structure gtypeCodeRangeDetail
		Dim Min As String
		Dim Max As String
	End Structure
	'--------------------------------------------------------------------
End Module
