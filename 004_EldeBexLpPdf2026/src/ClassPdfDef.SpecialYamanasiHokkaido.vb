' Reworks the rows of the shared gdtHead table for particular reports, changing them in place
' through DataTable.Select. One routine moves a per-unit or total quantity into each report's
' LineNo 0 head row, divides detail quantities by a "割戻" divisor and then drops the trailing unit
' and total lines. A second routine builds a heading hierarchy from "・" prefixes and breaks every
' 算出数量 row into new erepDaika1/erepDaika2 breakdown reports; MakeVal calls itself for nested
' blocks and shares report, package and page counters ByRef, and the Musi flag marks rows already
' used. Identical erepDaika2 packages are then merged by renumbering UserCode. A third routine
' copies a number found in a "当り計" line into the head row.
Partial Friend Class ClassPdfDef

	''' <summary>
	''' 単位当りの数量を見出し行に反映し、割戻数で数量を調整して単位当り・合計行以降を削除する
	''' </summary>
	Private Sub SetMdbStreamHeadSpecialYamanasiSinrin2(eTargetReport As ClassPdfDef.EnumReport)

		' On Error Resume Next skips any failing statement and keeps going, and the error is
		' cleared at the end, so the caller never sees a failure.
		On Error Resume Next

		Dim i As Integer 'Loop用
		Dim lTargetReportNo As Integer 'Loop用
		Dim dKakeSu As Decimal
		Dim dNum As Decimal
		Dim sOldUnit As String
		Dim lDelFlag As Boolean

		sOldUnit = ""

		' Rows sort by ReportNo ascending and LineNo descending, so each report's highest line
		' comes first and its LineNo 0 head row comes last. The unit, divisor and total are
		' therefore known before the detail and head rows above them are changed.
		Dim rows() As DataRow = ModuleDataBase.gdtHead.Select("ReportId=" & eTargetReport & " AND ReportNo>-1", "ReportNo,LineNo DESC")
		If rows IsNot Nothing AndAlso rows.Length > 0 Then
			lTargetReportNo = -1
			For i = 0 To rows.Length - 1
				' Divisor, quantity and unit reset for each report, so nothing carries over from
				' one report to the next.
				If lTargetReportNo <> ModuleProc.ThatsNullInt(rows(i)("ReportNo"), 0) Then
					dKakeSu = 1
					dNum = 1
					sOldUnit = ""
					lTargetReportNo = ModuleProc.ThatsNullInt(rows(i)("ReportNo"), 0)
				End If

				Select Case ModuleProc.ThatsNull(rows(i)("hName"))
					Case "単位当り"
						dNum = 1
						sOldUnit = ModuleProc.ThatsNull(rows(i)("hUnit"))
						' An Outline1 text starting "割戻: ÷" sets the divisor from GetNumInText. A
						' result of 0 falls back to 1, so the later division never divides by
						' zero.
						If (ModuleProc.ThatsNull(rows(i)("Outline1"))) Like "割戻: ÷*" Then
							dKakeSu = ModuleProc.GetNumInText(ModuleProc.ThatsNull(rows(i)("Outline1")))
							If dKakeSu = 0 Then
								dKakeSu = 1
							End If
						End If
					Case "合 計", "合計"
						' A total sets the quantity when no unit is known yet, or when its unit
						' matches the recorded one. Example: a total of 10 m on LineNo 4 and a
						' 単位当り in m on LineNo 5. The 単位当り is read first (quantity 1, unit m), then
						' the total gives 10, so the head gets 10 m. With the lines swapped, the
						' 単位当り resets the quantity and the head gets 1 m.
						If sOldUnit.Length = 0 Then
							dNum = ModuleProc.ThatsNullNum(rows(i)("Quantity1"), 0)
							sOldUnit = ModuleProc.ThatsNull(rows(i)("hUnit"))
						Else
							If sOldUnit = ModuleProc.ThatsNull(rows(i)("hUnit")) Then
								dNum = ModuleProc.ThatsNullNum(rows(i)("Quantity1"), 0)
							End If
						End If
					Case Else
						' The head row takes the collected unit and quantity only if a 単位当り or
						' total row supplied a unit.
						If ModuleProc.ThatsNullNum(rows(i)("LineNo"), 0) = 0 Then
							If sOldUnit.Length > 0 Then
								rows(i)("hUnit") = sOldUnit
								rows(i)("Quantity1") = dNum
							End If
						Else
							' Detail lines are divided by the divisor and rounded to 4 places; for
							' example, 5 with ÷2 becomes 2.5.
							If dKakeSu <> 1 Then
								rows(i)("Quantity1") = Math.Round(ModuleProc.ThatsNullNum(rows(i)("Quantity1"), 0) / CDbl(dKakeSu), 4)
							End If
						End If
				End Select
			Next

			'単位当り・合計行以降を削除
			For i = rows.Length - 1 To 0 Step -1
				' The reverse walk reads each report in ascending LineNo order. The first report
				' met here is the one the first loop ended on, and lDelFlag starts False. From the
				' first 単位当り or total row on, that row and every later line of the same report is
				' deleted.
				If lTargetReportNo <> ModuleProc.ThatsNullInt(rows(i)("ReportNo"), 0) Then
					lDelFlag = False
					lTargetReportNo = ModuleProc.ThatsNullInt(rows(i)("ReportNo"), 0)
				End If
				Select Case ModuleProc.ThatsNull(rows(i)("hName"))
					Case "単位当り", "合 計", "合計"
						lDelFlag = True
				End Select
				If lDelFlag = True Then
					rows(i).Delete()
				End If
			Next
		End If

		If Err.Number <> 0 Then
			Err.Clear()
		End If
	End Sub

	''' <summary>
	''' 階層を設定し、算出数量の行から内訳を作成する
	''' </summary>
	Private Sub SetMdbStreamHeadSpecialYamanasiNoumu(eTargetReport As ClassPdfDef.EnumReport)
		On Error Resume Next

		Dim i As Integer
		Dim lMaxLevel As Integer
		Dim lCheckLevel As Integer
		Dim lLevel As Integer
		Dim lPackageNo As Integer
		Dim lReportNo As Integer
		Dim lPageNo As Integer

		' Ascending order puts each heading before the rows it covers.
		Dim rows() As DataRow = ModuleDataBase.gdtHead.Select("ReportId=" & eTargetReport & " AND ReportNo>-1", "ReportNo,LineNo")
		If rows IsNot Nothing AndAlso rows.Length > 0 Then
			lMaxLevel = 0
			For i = 0 To rows.Length - 1
				' The first pass finds the deepest "・" heading level among rows not marked 算出数量,
				' and the highest page number.
				If Left(ModuleProc.ThatsNull(rows(i)("Outline1")), 4) <> "算出数量" Then
					lCheckLevel = SetMdbStreamHeadSpecialYamanasiNoumuCheckHeadLevel(ModuleProc.ThatsNull(rows(i)("hName")))
					If lMaxLevel < lCheckLevel Then
						lMaxLevel = lCheckLevel
					End If
				End If
				If lPageNo < ModuleProc.ThatsNullInt(rows(i)("PageNo"), 0) Then
					lPageNo = ModuleProc.ThatsNullInt(rows(i)("PageNo"), 0)
				End If
			Next

			lReportNo = 0
			' New breakdown rows go on a page one past every existing page.
			lPageNo += 1
			i = 0
			While i <= rows.Length - 1
				If Left(ModuleProc.ThatsNull(rows(i)("Outline1")), 4) <> "算出数量" Then
					lCheckLevel = SetMdbStreamHeadSpecialYamanasiNoumuCheckHeadLevel(ModuleProc.ThatsNull(rows(i)("hName")))
					If lCheckLevel > 0 Then
						' Levels are aligned so the deepest maps to Level3. Example: if the
						' maximum is 4 dots, a "・・" heading gives 3-(4-2)=1 and fills Level1. If
						' the maximum is 5, a "・" heading gives -1 and is flagged instead.
						lLevel = 3 - (lMaxLevel - lCheckLevel)
						If lLevel >= 0 AndAlso lLevel <= 3 Then
							rows(i)("Level" & lLevel) = Trim(SetMdbStreamHeadSpecialYamanasiNoumuDeleteLevelWord(ModuleProc.ThatsNull(rows(i)("hName"))) & " " & ModuleProc.ThatsNull(rows(i)("hStand")))
							rows(i)("hName") = ""
						Else
							rows(i)("Musi") = mlMUSI_ON_THIS
						End If
					End If
					i += 1
				Else
					' MakeVal takes i ByRef and moves it past the 算出数量 row and every row it
					' absorbs, so the loop never stalls on that row.
					lReportNo += 1
					SetMdbStreamHeadSpecialYamanasiNoumuMakeVal(rows, i, lReportNo, lPageNo, lPackageNo, ClassPdfDef.EnumReport.erepDaika1)
				End If
			End While
		End If

		' Runs after all breakdowns exist, so every erepDaika2 package can be compared.
		SetMdbStreamHeadSpecialYamanasiNoumuCheckSameVal(ClassPdfDef.EnumReport.erepDaika2)

		If Err.Number <> 0 Then
			Err.Clear()
		End If
	End Sub

	''' <summary>
	''' 数量調整を行い、新しくDBに値を作る
	''' </summary>
	Private Sub SetMdbStreamHeadSpecialYamanasiNoumuMakeVal(ByRef targetRow() As DataRow, ByRef lDbRow As Integer, ByRef lReportNo As Integer, ByRef lPageNo As Integer, ByRef lPackageNo As Integer, eReport As ClassPdfDef.EnumReport)
		On Error Resume Next

		Dim lLevelMax As Integer
		Dim lCheckHeadLevel As Integer
		Dim newRow As DataRow
        Dim eNewEnumReport As ClassPdfDef.EnumReport
        Dim lWorkReportNo As Integer

        ' The head's level sets where its block of children ends.
        lCheckHeadLevel = SetMdbStreamHeadSpecialYamanasiNoumuCheckValLevel(ModuleProc.ThatsNull(targetRow(lDbRow)("hName")), ModuleProc.ThatsNull(targetRow(lDbRow)("hUnit")))

		' erepDaika1 reports are numbered from lReportNo and erepDaika2 packages from lPackageNo.
		' Both counters are ByRef, so numbers stay unique across recursion and the caller.
		If eReport = ClassPdfDef.EnumReport.erepDaika1 Then
			lWorkReportNo = lReportNo
		Else
			lWorkReportNo = lPackageNo
        End If

        newRow = ModuleDataBase.gdtHead.NewRow()
		newRow("ReportId") = eReport
		newRow("ReportNo") = lWorkReportNo
		newRow("LineNo") = 0
		newRow("PageNo") = lPageNo
		newRow("Musi") = 0
		newRow("hName") = SetMdbStreamHeadSpecialYamanasiNoumuDeleteLevelWord(ModuleProc.ThatsNull(targetRow(lDbRow)("hName")))
		newRow("hStand") = ModuleProc.ThatsNull(targetRow(lDbRow)("hStand"))
		newRow("hUnit") = ModuleProc.ThatsNull(targetRow(lDbRow)("hUnit"))
		If eReport = ClassPdfDef.EnumReport.erepDaika1 Then
			If ModuleProc.ThatsNull(targetRow(lDbRow)("Outline1")) <> "" Then
				' The head quantity is the number in Outline1, or 1 if Outline1 is empty.
				newRow("Quantity1") = ModuleProc.GetNumInText(ModuleProc.ThatsNull(targetRow(lDbRow)("Outline1")))
			Else
				newRow("Quantity1") = 1
			End If
		Else
            newRow("Quantity1") = 1
            newRow("IsPackage") = 1 'パッケージ行として追加
            ' Example: an hStand of "1,000,2" becomes "1000,2" after ",0" is replaced, and the
            ' remaining comma becomes a line break, giving "1000" and "2".
            newRow("Temp2") = ModuleProc.ThatsNull(targetRow(lDbRow)("hStand")).Replace(vbCrLf, "").Replace(",0", "0").Replace(",", vbCrLf)
        End If
		newRow("Quantity2") = 0
		newRow("Price1") = 0
		newRow("Price2") = 0
		newRow("Total1") = 0
		newRow("Total2") = 0
		newRow("UserCode") = lWorkReportNo
		newRow("UserCodeType") = eReport
		ModuleDataBase.gdtHead.Rows.Add(newRow)

		' The source row is linked to the new report through UserCode and UserCodeType.
		targetRow(lDbRow)("hName") = SetMdbStreamHeadSpecialYamanasiNoumuDeleteLevelWord(ModuleProc.ThatsNull(targetRow(lDbRow)("hName")))
		targetRow(lDbRow)("UserCode") = lWorkReportNo
		targetRow(lDbRow)("UserCodeType") = eReport
		targetRow(lDbRow)("Outline1") = ""

		lDbRow += 1

		' lLevelMax numbers the copied children 1, 2, 3 and so on as their LineNo, and nested
		' reports count as one child each.
		lLevelMax = 1
		While lDbRow <= targetRow.Length - 1
			' The block ends at a row that is already flagged or that carries any Level column.
			If ModuleProc.ThatsNullInt(targetRow(lDbRow)("Musi"), 0) > 0 Then
				Exit While
			End If
			If ModuleProc.ThatsNull(targetRow(lDbRow)("Level0")) <> "" OrElse ModuleProc.ThatsNull(targetRow(lDbRow)("Level1")) <> "" _
			OrElse ModuleProc.ThatsNull(targetRow(lDbRow)("Level2")) <> "" OrElse ModuleProc.ThatsNull(targetRow(lDbRow)("Level3")) <> "" Then
				Exit While
			End If

			' An empty unit becomes "？", so CheckValLevel rates the row 10 rather than -1.
			If ModuleProc.ThatsNull(targetRow(lDbRow)("hUnit")) = "" Then
				targetRow(lDbRow)("hUnit") = "？"
			End If

			' Example: under a "・・" head (level 2), unit lines (10) and "＊" lines (21 and up) are
			' taken in, while a "・" or "・・" row ends the block. Under a unit-line head (10), only
			' "＊" lines continue it.
			If lCheckHeadLevel >= SetMdbStreamHeadSpecialYamanasiNoumuCheckValLevel(ModuleProc.ThatsNull(targetRow(lDbRow)("hName")), ModuleProc.ThatsNull(targetRow(lDbRow)("hUnit"))) Then
				Exit While
			End If

			eNewEnumReport = ClassPdfDef.EnumReport.erepEnd

			newRow = ModuleDataBase.gdtHead.NewRow()
			newRow("ReportId") = eReport
			newRow("ReportNo") = lWorkReportNo
			newRow("LineNo") = lLevelMax
			newRow("PageNo") = lPageNo
			newRow("Musi") = 0
            newRow("hName") = SetMdbStreamHeadSpecialYamanasiNoumuDeleteLevelWord(ModuleProc.ThatsNull(targetRow(lDbRow)("hName")))
            newRow("hStand") = ModuleProc.ThatsNull(targetRow(lDbRow)("hStand"))
            newRow("hUnit") = ModuleProc.ThatsNull(targetRow(lDbRow)("hUnit"))
            newRow("Quantity1") = ModuleProc.ThatsNullNum(targetRow(lDbRow)("Quantity1"), 0)
            newRow("Quantity2") = 0
			newRow("Price1") = 0
			newRow("Price2") = 0
			newRow("Total1") = 0
			newRow("Total2") = 0
			newRow("UserCode") = 0
			newRow("UserCodeType") = 0
            ' A child becomes a nested report if it carries 算出数量 (erepDaika1), starts with "SP"
            ' (an erepDaika2 package), or is a non-"＊" line directly followed by a "＊" line
            ' (erepDaika1). Its UserCode links the copied line to that report.
            If ModuleProc.ThatsNull(targetRow(lDbRow)("Outline1")).StartsWith("算出数量") Then
                lReportNo += 1
				newRow("UserCode") = lReportNo
				newRow("UserCodeType") = ClassPdfDef.EnumReport.erepDaika1
				eNewEnumReport = ClassPdfDef.EnumReport.erepDaika1
			ElseIf ModuleProc.ThatsNull(targetRow(lDbRow)("hName")).StartsWith("SP") Then
                lPackageNo += 1
                newRow("UserCode") = lPackageNo
                newRow("UserCodeType") = ClassPdfDef.EnumReport.erepDaika2
                eNewEnumReport = ClassPdfDef.EnumReport.erepDaika2
            ElseIf lDbRow + 1 <= targetRow.Length - 1 AndAlso Not ModuleProc.ThatsNull(targetRow(lDbRow)("hName")).StartsWith("＊") AndAlso ModuleProc.ThatsNull(targetRow(lDbRow + 1)("hName")).StartsWith("＊") Then
				lReportNo += 1
				newRow("UserCode") = lReportNo
				newRow("UserCodeType") = ClassPdfDef.EnumReport.erepDaika1
				eNewEnumReport = ClassPdfDef.EnumReport.erepDaika1
			End If
			gdtHead.Rows.Add(newRow)
			' The flag makes any later block stop at this row.
			targetRow(lDbRow)("Musi") = mlMUSI_ON_THIS

			If eNewEnumReport <> ClassPdfDef.EnumReport.erepEnd Then
				' The recursive call builds the nested report from this row and moves lDbRow past
				' all it consumed; a plain child advances only one row.
				SetMdbStreamHeadSpecialYamanasiNoumuMakeVal(targetRow, lDbRow, lReportNo, lPageNo, lPackageNo, eNewEnumReport)
			Else
				lDbRow += 1
			End If
			lLevelMax += 1
		End While

		If Err.Number <> 0 Then
			Err.Clear()
		End If
	End Sub

	''' <summary>
	''' 文字列に含まれる階層を除去する
	''' </summary>
	Private Function SetMdbStreamHeadSpecialYamanasiNoumuDeleteLevelWord(sName As String) As String
		On Error Resume Next

		Dim k As Integer

		' Runs are tested from 9 characters down, so the leading "・" or "＊" run is removed up to 9
		' characters; for example, "・・name" becomes "name". A leading "SP " loses its three
		' characters.
		If sName.StartsWith("・") Then
			k = 9
			Do Until k < 1
				If Left(sName, k) = New String("・"c, k) Then
					sName = Mid(sName, k + 1)
					Exit Do
				End If
				k -= 1
			Loop
		ElseIf sName.StartsWith("＊") Then
			k = 9
			Do Until k < 1
				If Left(sName, k) = New String("＊"c, k) Then
					sName = Mid(sName, k + 1)
					Exit Do
				End If
				k -= 1
			Loop
		ElseIf sName.StartsWith("SP ") Then
			sName = sName.Substring(3)
		End If

		SetMdbStreamHeadSpecialYamanasiNoumuDeleteLevelWord = sName
		If Err.Number <> 0 Then
			Err.Clear()
		End If
	End Function

	''' <summary>
	''' 文字列をチェックし、階層の深さを返す
	''' </summary>
	Private Function SetMdbStreamHeadSpecialYamanasiNoumuCheckHeadLevel(sName As String) As Integer
		On Error Resume Next

		Dim lReturnLevel As Integer
		Dim j As Integer

		' Returns the count of leading "・", capped at 9, and 0 for any other name.
		If Left(sName, 1) = "・" Then
			j = 9
			Do Until j < 1
				If Left(sName, j) = New String("・"c, j) Then
					lReturnLevel = j
					Exit Do
				End If
				j -= 1
			Loop
		End If
		SetMdbStreamHeadSpecialYamanasiNoumuCheckHeadLevel = lReturnLevel
		If Err.Number <> 0 Then
			Err.Clear()
		End If
	End Function

	''' <summary>
	''' 文字列をチェックし、階層の深さを返す
	''' </summary>
	Private Function SetMdbStreamHeadSpecialYamanasiNoumuCheckValLevel(sName As String, sUnit As String) As Integer
		On Error Resume Next

		Dim lReturnLevel As Integer
		Dim j As Integer

		' Rankings are 1–9 for a "・" run, 21–29 for a "＊" run, 10 for a plain name with a unit and
		' -1 without one. MakeVal compares these numbers to decide nesting.
		If Left(sName, 1) = "・" Then
			j = 9
			Do Until j < 1
				If Left(sName, j) = New String("・"c, j) Then
					lReturnLevel = j
					Exit Do
				End If
				j -= 1
			Loop
		ElseIf Left(sName, 1) = "＊" Then
			j = 9
			Do Until j < 1
				If Left(sName, j) = New String("＊"c, j) Then
					lReturnLevel = j + 20
					Exit Do
				End If
				j -= 1
			Loop
		ElseIf Len(sUnit) > 0 Then
			lReturnLevel = 10
		Else
			lReturnLevel = -1
		End If

		SetMdbStreamHeadSpecialYamanasiNoumuCheckValLevel = lReturnLevel
		If Err.Number <> 0 Then
			Err.Clear()
		End If
	End Function

	''' <summary>
	''' 同じ内容の行には同じ番号を振る
	''' </summary>
	Private Sub SetMdbStreamHeadSpecialYamanasiNoumuCheckSameVal(eTargetReport As ClassPdfDef.EnumReport)

		'同一内容の番号を同じにする
		Dim i As Integer 'Loop用
		' Unlike the other routines there is no On Error Resume Next here, so an exception ends
		' the merge at once.
		Dim sWorkName As String
		Dim sWorkStand As String
		Dim SWorkUnit As String
		Dim lNowUsercode As Integer
		Dim lNowUserCodeType As Integer
		Dim j As Integer
		Dim k As Integer
		Dim lAllEquals As Boolean
		Dim lOldUsercode As Integer
		Dim z As Integer

		' Head rows of the report, in ReportNo order; with one head or none, nothing can merge.
		Dim rows() As DataRow = ModuleDataBase.gdtHead.Select("ReportId=" & eTargetReport & " AND LineNo=0", "ReportNo")
		If rows IsNot Nothing AndAlso rows.Length > 1 Then
			For i = 0 To rows.Length - 1
				If ModuleProc.ThatsNullInt(rows(i)("Musi"), 0) = mlMUSI_ON_THIS Then
					Continue For
				End If

				sWorkName = ModuleProc.ThatsNull(rows(i)("hName"))
				sWorkStand = ModuleProc.ThatsNull(rows(i)("hStand"))
				SWorkUnit = ModuleProc.ThatsNull(rows(i)("hUnit"))
				lNowUsercode = ModuleProc.ThatsNullInt(rows(i)("UserCode"), 0)
				lNowUserCodeType = ModuleProc.ThatsNullInt(rows(i)("UserCodeType"), 0)

				' The detail lines of report i are fetched once and reused for every candidate.
				Dim rowsWorkSt() As DataRow = ModuleDataBase.gdtHead.Select("ReportId=" & eTargetReport & " AND ReportNo=" & ModuleProc.ThatsNull(rows(i)("ReportNo")) & " AND LineNo>0", "LineNo")
				For j = i + 1 To rows.Length - 1
					If sWorkName <> ModuleProc.ThatsNull(rows(j)("hName")) Then
						Continue For
					End If
					If sWorkStand <> ModuleProc.ThatsNull(rows(j)("hStand")) Then
						Continue For
					End If
					If SWorkUnit <> ModuleProc.ThatsNull(rows(j)("hUnit")) Then
						Continue For
					End If

					' A match needs equal name, stand and unit on the heads, and the same count of
					' detail lines. Those lines must also be equal as text in every column from
					' index 2 on, in LineNo order.
					lAllEquals = True
					Dim rowsWorkEd() As DataRow = ModuleDataBase.gdtHead.Select("ReportId=" & eTargetReport & " AND ReportNo=" & ModuleProc.ThatsNull(rows(j)("ReportNo")) & " AND LineNo>0", "LineNo")
					If rowsWorkSt.Length - 1 = rowsWorkEd.Length - 1 Then
						For k = 0 To rowsWorkSt.Length - 1
							For z = 2 To rowsWorkSt(0).ItemArray.Length - 1
								If ModuleProc.ThatsNull(rowsWorkSt(k)(z)) <> ModuleProc.ThatsNull(rowsWorkEd(k)(z)) Then
									lAllEquals = False
									Exit For
								End If
							Next
							If lAllEquals = False Then
								Exit For
							End If
						Next
					Else
						lAllEquals = False
					End If

					' Example: i has UserCode 2 and the matching j has 4. Every gdtHead row of the
					' same UserCodeType with code 4 becomes 2, and codes 5 and 6 become 4 and 5,
					' so the codes stay consecutive.
					If lAllEquals = True Then
						lOldUsercode = ModuleProc.ThatsNullInt(rows(j)("UserCode"), 0)
						For k = 0 To ModuleDataBase.gdtHead.Rows.Count - 1
							If ModuleProc.ThatsNullInt(ModuleDataBase.gdtHead.Rows(k)("UserCodeType"), 0) = lNowUserCodeType Then
								If ModuleProc.ThatsNullInt(ModuleDataBase.gdtHead.Rows(k)("UserCode"), 0) = lOldUsercode Then
									gdtHead.Rows(k)("UserCode") = lNowUsercode
								ElseIf ModuleProc.ThatsNullInt(ModuleDataBase.gdtHead.Rows(k)("UserCode"), 0) > lOldUsercode Then
									gdtHead.Rows(k)("UserCode") = ModuleProc.ThatsNullInt(ModuleDataBase.gdtHead.Rows(k)("UserCode"), 0) - 1
								End If
							End If
						Next
						' The duplicate head and its detail lines are flagged, so they are skipped
						' as later i.
						rows(j)("Musi") = mlMUSI_ON_THIS
						For k = 0 To rowsWorkEd.Length - 1
							rowsWorkEd(k)("Musi") = mlMUSI_ON_THIS
						Next
					End If
				Next
			Next
		End If

    End Sub

	''' <summary>
	''' 単位当り計を拡張する(北海道対応)
	''' </summary>
	Private Sub SetMdbStreamHeadSpecialHokkaido(eTargetReport As ClassPdfDef.EnumReport)
		On Error Resume Next

		Dim i As Integer 'Loop用
		Dim lTargetReportNo As Integer
		Dim lMousi As Boolean
		Dim sTargetUnit As String
		Dim sTargetName As String
		Dim dWorkNum As Decimal
		Dim lStP As Integer
		Dim k As Integer

		sTargetUnit = ""
		sTargetName = ""

		' SetMdbStreamHeadMusiDel runs before the rows are selected.
		SetMdbStreamHeadMusiDel()

		'すべての単位当り計に数量を拡張する
		Dim rows() As DataRow = ModuleDataBase.gdtHead.Select("ReportId=" & eTargetReport & " AND ReportNo>-1", "ReportNo,LineNo DESC")
		' Each report's highest line comes first and its head row last; i starts at its default 0.
		If rows IsNot Nothing AndAlso rows.Length > 0 Then
			lTargetReportNo = -1
			lMousi = False
			Dim lNewReportNo As Boolean = False
			While i <= rows.Length - 1
				If lTargetReportNo <> ModuleProc.ThatsNullInt(rows(i)("ReportNo"), 0) Then
					lNewReportNo = True
					lMousi = False
					lTargetReportNo = ModuleProc.ThatsNullInt(rows(i)("ReportNo"), 0)
				End If
				If ModuleProc.ThatsNullInt(rows(i)("LineNo"), 0) = 0 Then
					If lMousi = True Then
						sTargetUnit = ModuleProc.ThatsNull(rows(i)("hUnit"))
						sTargetName = ReplaceText(sTargetName, "当り計", "")
						' Example: if ReplaceText leaves "100m" from "100m当り計" and the head unit
						' is "m", the head gets 100 and the 当り計 row at lStP is deleted. An empty
						' head unit also passes, because Right with length 0 returns "".
						If Right(sTargetName, Len(sTargetUnit)) = sTargetUnit Then
							dWorkNum = ModuleProc.GetNumInText(sTargetName)
							If dWorkNum > 0 Then
								rows(i)("Quantity1") = dWorkNum
								k = i
								i = lStP
								rows(i).Delete()
								i = k
								lMousi = False
							End If
						End If
						' With no positive number, the detail rows between the 当り計 line and the
						' head get Quantity1 0. The inner loop stops on the head row, and the
						' outer step then moves past it.
						If lMousi = True Then
							i = lStP
							i += 1
							While i <= rows.Length - 1
								If ModuleProc.ThatsNullInt(rows(i)("LineNo"), 0) = 0 Then
									Exit While
								End If
								rows(i)("Quantity1") = 0
								i += 1
							End While
						End If
					End If
					lMousi = False
				End If

				If lNewReportNo Then
					' Only the first row read for each report is tested: it must contain 当り計 and
					' have no unit and zero quantity. Its index is kept in lStP.
					lMousi = (InStr(ModuleProc.ThatsNull(rows(i)("hName")), "当り計") > 0 And Len(ModuleProc.ThatsNull(rows(i)("hUnit"))) = 0 And ModuleProc.ThatsNullNum(rows(i)("Quantity1"), 0) = 0)
					If lMousi Then
						sTargetName = ModuleProc.ThatsNull(rows(i)("hName"))
						lStP = i
					End If
					lNewReportNo = False
				End If
				i += 1
			End While
		End If

		If Err.Number <> 0 Then
			Err.Clear()
		End If
	End Sub

End Class
