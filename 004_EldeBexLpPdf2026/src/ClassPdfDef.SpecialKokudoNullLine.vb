' Reshapes the head rows of one report in the shared gdtHead table. The main routine first folds
' each run of rows that have no level or name but do carry hStand or Temp text into the named row
' above it. It then turns each named row without levels into a group: a parent row numbered by a
' running user code, then rows for each line of its Temp1 text, with Temp2 and Temp3 lines giving
' units and quantities. The two delete routines drop rows above ReportNo 0 that have no level,
' name or stand and no Musi or BodyDelimiter flag; one counts white space as content and the other
' does not. The remaining routine shows the report's lines in FormSpecial and then empties Temp1
' on all rows; all four work under On Error Resume Next.
Imports EldeBex.LpPdf2026.ModuleProc
Imports EldeBex.LpPdf2026.ModuleFileIO
Imports EldeBex.LpPdf2026.ModulePrint
Imports EldeBex.LpPdf2026.ModuleDataBase
Imports EldeBex.LpPdf2026.ModulePdfProc
Imports EldeBex.LpPdf2026.ClassPdfCommon

Partial Friend Class ClassPdfDef

    ''' <summary>
    ''' Makes two passes over the report's rows. The first pass folds blank rows into the named rows
    ''' above them. The second pass builds the groups. nUserCode starts at 0 and is shared by
    ''' parents and children, so codes run in order. For example, a group whose Temp1 holds lines A
    ''' and B gets 1, A gets 2, B gets 3, and the next group gets 4. bConvertVal only decides
    ''' whether package text is moved into Temp2.
    ''' </summary>
    Private Sub SetMdbStreamHeadSpecialKokudokoutuusyou(ByVal eTargetReport As EnumReport, ByVal bConvertVal As Boolean)

        ' Under On Error Resume Next, a failing statement is skipped and work carries on. The
        ' last error is shown by ShowError at the end, as the caller would, and then cleared.
        On Error Resume Next

        Dim nUserCode As Integer
        Dim nCode As Integer
        Dim n As Integer
        Dim nLine As Integer
        Dim dQuantity As Decimal
        ' In the first pass vRep holds what has been gathered from blank rows: index 0 the hStand,
        ' 1 to 3 the Temp1 to Temp3 text, 4 the unit and 5 the quantity. The second pass reassigns
        ' it to the lines of Temp1.
        Dim vRep(5) As String
        Dim vUnit() As String
        Dim vQuantity() As String
        Dim vPrice() As String

        Dim vTemp() As String
        Dim vTemp2() As String
        Dim drNewFoot As DataRow
        Dim strDelimiter As String
        Dim nCount As Integer
        Dim strTemp As String
        Dim strTemp2 As String
        Dim strTemp3 As String

        ' The separator splits a Temp field into its plain line text and a tagged part, whose
        ' lines the second pass reads as two comma-separated numbers.
        strDelimiter = ";sep;"
        ' nCount is written after each comma of a blank row's tagged part and drops by one for
        ' each blank row folded. The farthest blank row below a named row gets 9, and the row
        ' directly under it gets the lowest digit.
        nCount = 9
        ' Select with no row state returns only current rows, ordered by ReportNo then LineNo.
        ' This order makes a row's blank followers come after it.
        Dim drParentHead() As DataRow = gdtHead.Select("ReportId=" & CInt(eTargetReport), "ReportNo,LineNo")
        If drParentHead Is Nothing = False AndAlso drParentHead.Length > 0 Then
            ' Walking from the end gathers every blank row before the named row above it is
            ' reached, and deleting rows inside the loop does not disturb the array.
            For n = drParentHead.Length - 1 To 0 Step -1
                If ThatsNull(drParentHead(n)("Temp1")).Length > 0 Then
                    ' The four-character ";st;" marker is removed before Temp1 is tested or
                    ' gathered.
                    If ThatsNull(drParentHead(n)("Temp1")).StartsWith(";st;") Then
                        drParentHead(n)("Temp1") = ThatsNull(drParentHead(n)("Temp1")).Substring(4)
                    End If
                End If
                If ThatsNull(drParentHead(n)("Level0")).Length + _
                    ThatsNull(drParentHead(n)("Level1")).Length + _
                    ThatsNull(drParentHead(n)("Level2")).Length + _
                    ThatsNull(drParentHead(n)("Level3")).Length + _
                    ThatsNull(drParentHead(n)("hName")).Length = 0 Then
                    ' A row with no level, no name and nothing in hStand or Temp1 to Temp3 is
                    ' neither gathered nor deleted here.
                    If ThatsNull(drParentHead(n)("hStand")).Length > 0 OrElse ThatsNull(drParentHead(n)("Temp1")).Length > 0 OrElse _
                        ThatsNull(drParentHead(n)("Temp2")).Length > 0 OrElse _
                        ThatsNull(drParentHead(n)("Temp3")).Length > 0 Then
                        ' Each blank row replaces vRep(0), so after a run of blank rows it holds
                        ' the hStand of the one nearest the named row.
                        vRep(0) = ThatsNull(drParentHead(n)("hStand"))
                        If ThatsNull(drParentHead(n)("hUnit")) <> "" Then
                            vRep(4) = ThatsNull(drParentHead(n)("hUnit"))
                        End If

                        ' Quantity is taken only when non-zero, kept as text and turned back into
                        ' a number when merged.
                        If ThatsNullNum(drParentHead(n)("Quantity1"), 0) <> 0 Then
                            vRep(5) = ThatsNull(drParentHead(n)("Quantity1"))
                        End If

                        For nCode = 1 To 3
                            If ThatsNull(vRep(nCode)) = "" Then
                                vTemp = Split(ThatsNull(drParentHead(n)("Temp" & nCode.ToString)), strDelimiter)
                                ' Padding to two elements gives index 1 even when the field has no
                                ' separator; anything after a second separator is dropped.
                                ReDim Preserve vTemp(1)
                                vRep(nCode) = vTemp(0)
                                If vTemp(1) <> "" Then
                                    ' Cuts the tagged part at its last carriage return. For
                                    ' example, "3,12" plus a trailing line break becomes "3,12",
                                    ' and the comma step with nCount 9 then gives "3,912".
                                    vTemp(1) = vTemp(1).Substring(0, vTemp(1).LastIndexOf(vbCr))
                                    vRep(nCode) &= strDelimiter & vTemp(1).Replace(",", "," & nCount.ToString)
                                End If
                            Else
                                vTemp = Split(ThatsNull(drParentHead(n)("Temp" & nCode.ToString)), strDelimiter)
                                vTemp2 = Split(ThatsNull(vRep(nCode)), strDelimiter)
                                ReDim Preserve vTemp(1)
                                ReDim Preserve vTemp2(1)
                                ' This row's line text goes before what was gathered from rows
                                ' below it, so the lines keep table order.
                                vRep(nCode) = vTemp(0) & vbCrLf & vTemp2(0)
                                ' The tagged parts of this row and of the rows gathered so far are
                                ' joined in the same order, whichever of them has one.
                                If vTemp(1) <> "" Then
                                    vTemp(1) = vTemp(1).Substring(0, vTemp(1).LastIndexOf(vbCr))
                                    vRep(nCode) &= strDelimiter & vTemp(1).Replace(",", "," & nCount.ToString) & IIf(vTemp2(1) <> "", vbCrLf & vTemp2(1), "")
                                ElseIf vTemp2(1) <> "" Then
                                    vRep(nCode) &= strDelimiter & vTemp2(1)
                                End If
                            End If
                        Next
                        ' The folded row is marked deleted, which keeps it out of the second
                        ' Select.
                        drParentHead(n).Delete()
                        nCount -= 1
                    End If
                Else
                    ' A named row takes in the gathered data only when some stand or Temp text was
                    ' collected.
                    If ThatsNull(vRep(0)) <> "" OrElse ThatsNull(vRep(1)) <> "" OrElse ThatsNull(vRep(2)) <> "" OrElse ThatsNull(vRep(3)) <> "" Then
                        ' hStand is appended to, while hUnit and Quantity1 are replaced only when
                        ' a value was gathered.
                        drParentHead(n)("hStand") = ThatsNull(drParentHead(n)("hStand")) & vRep(0)
                        If vRep(4) <> "" Then
                            drParentHead(n)("hUnit") = vRep(4)
                        End If
                        If vRep(5) <> "" Then
                            drParentHead(n)("Quantity1") = ThatsNullNum(vRep(5), 0)
                        End If
                        ' Clearing the slots makes the next run of blank rows start empty for the
                        ' next named row.
                        vRep(0) = ""
                        vRep(4) = ""
                        vRep(5) = ""
                        For nCode = 1 To 3
                            With drParentHead(n)
                                ' An empty Temp field takes the gathered text as it is, tagged
                                ' part included.
                                If ThatsNull(.Item("Temp" & nCode.ToString)) = "" Then
                                    .Item("Temp" & nCode.ToString) = vRep(nCode)
                                Else
                                    vQuantity = Split(ThatsNull(vRep(nCode)), strDelimiter)
                                    vPrice = Split(ThatsNull(.Item("Temp" & nCode.ToString)), strDelimiter)
                                    ReDim Preserve vQuantity(1)
                                    ReDim Preserve vPrice(1)
                                    ' The named row's own lines come first, followed by the
                                    ' gathered lines.
                                    .Item("Temp" & nCode.ToString) = vPrice(0) & vbCrLf & vQuantity(0)
                                    If vPrice(1) <> "" Then
                                        vPrice(1) = vPrice(1).Substring(0, vPrice(1).LastIndexOf(vbCr))
                                        ' The gathered tagged lines are added after the row's own
                                        ' tagged part, and only when the row has one.
                                        .Item("Temp" & nCode.ToString) = ThatsNull(.Item("Temp" & nCode.ToString)) & strDelimiter & vPrice(1) & vbCrLf & vQuantity(1)
                                    End If
                                End If
                                vRep(nCode) = ""
                            End With
                        Next
                        ' Resetting nCount lets the next run again number its rows from 9 down.
                        nCount = 9
                    End If
                End If
            Next
        End If

        ' Selecting again leaves out the rows deleted by the first pass.
        drParentHead = gdtHead.Select("ReportId=" & CInt(eTargetReport), "ReportNo,LineNo")
        If drParentHead Is Nothing = False AndAlso drParentHead.Length > 0 Then
            For n = 0 To drParentHead.Length - 1
                If ThatsNull(drParentHead(n)("Outline1")).Length > 0 Then
                    ' Outline1 is appended to hName with a space and then cleared, so its text
                    ' becomes part of the group name.
                    drParentHead(n)("hName") = Trim(ThatsNull(drParentHead(n)("hName")) & " " & ThatsNull(drParentHead(n)("Outline1")))
                    drParentHead(n)("Outline1") = ""
                End If
            Next

            For n = 0 To drParentHead.Length - 1
                ' Only rows with no level text and a name become groups; rows with levels are left
                ' as they are.
                If ThatsNull(drParentHead(n)("Level0")).Length + _
                    ThatsNull(drParentHead(n)("Level1")).Length + _
                    ThatsNull(drParentHead(n)("Level2")).Length + _
                    ThatsNull(drParentHead(n)("Level3")).Length = 0 Then
                    If ThatsNull(drParentHead(n)("hName")).Length > 0 Then
                        nUserCode += 1
                        ' The group takes the next code, and its child lines take the codes after
                        ' it.
                        nCode = nUserCode
                        strTemp2 = ""
                        strTemp3 = ""
                        Dim nLineNo As Integer
                        Dim nRepNo As Integer
                        Dim nQuantityNo As Integer
                        With drParentHead(n)
                            ' Temp1 lines become the group's child lines, and its tagged part goes
                            ' to strTemp2 for the reconciliation below.
                            strTemp = ThatsNull(.Item("Temp1"))
                            If strTemp.Length > 0 Then
                                If strTemp.IndexOf(strDelimiter) > -1 Then
                                    vTemp = Split(strTemp, strDelimiter)
                                    vRep = Split(vTemp(0), vbCrLf)
                                    strTemp2 = vTemp(1)
                                Else
                                    vRep = Split(strTemp, vbCrLf)
                                End If
                            Else
                                ReDim vRep(0)
                            End If
                            ' Temp2 lines give the unit for each child line, by position.
                            strTemp = ThatsNull(.Item("Temp2"))
                            If strTemp.Length > 0 Then
                                If strTemp.IndexOf(strDelimiter) > -1 Then
                                    vTemp = Split(strTemp, strDelimiter)
                                    vUnit = Split(vTemp(0), vbCrLf)
                                    strTemp = vTemp(1)
                                Else
                                    vUnit = Split(strTemp, vbCrLf)
                                End If
                            Else
                                ReDim vUnit(0)
                            End If

                            ' Temp3 lines give the quantity for each child line, and its tagged
                            ' part goes to strTemp3.
                            strTemp = ThatsNull(.Item("Temp3"))
                            If strTemp.Length > 0 Then
                                If strTemp.IndexOf(strDelimiter) > -1 Then
                                    vTemp = Split(strTemp, strDelimiter)
                                    vQuantity = Split(vTemp(0), vbCrLf)
                                    strTemp3 = vTemp(1)
                                Else
                                    vQuantity = Split(strTemp, vbCrLf)
                                End If
                            Else
                                ReDim vQuantity(0)
                            End If

                            ' nLineNo indexes lines, nRepNo units and nQuantityNo quantities. They
                            ' advance together, offset only by the ＜ header.
                            nLineNo = 0
                            nRepNo = 0
                            nQuantityNo = 0
                            ' vPrice holds one text per line and becomes the hStand of the child
                            ' rows. Lines folded into a neighbour below are added to the front of
                            ' that neighbour's entry.
                            ReDim vPrice(vRep.Length - 1)
                            For i = 0 To vPrice.Length - 1
                                vPrice(i) = ""
                            Next

                            ' A first line starting with the full-width ＜ carries the group
                            ' quantity in its text and is skipped as a child. Otherwise the group
                            ' uses Quantity1 when the first Temp3 value is non-zero, and 1 when it
                            ' is not.
                            If Left(vRep(0), 1) = "＜" Then
                                dQuantity = GetNumInText(vRep(0))
                                nLineNo += 1
                            ElseIf ThatsNullNum(vQuantity(0), 0) <> 0 Then
                                dQuantity = ThatsNullNum(.Item("Quantity1"), 0)
                            Else
                                dQuantity = 1
                            End If
                            ' Reconciling runs only when the lines after the header outnumber or
                            ' undercount the quantities. Each change below removes or adds one
                            ' line or slot.
                            If vRep.Length - nLineNo <> vQuantity.Length Then
                                '各行でつじつまがあわない場合の処理を実行
                                '行の先頭に＜と数字のある行の頭で＜の行が有る場合はここからつじつま会わせる
                                If strTemp2.Length > 0 Then
                                    '2行目データがある
                                    vTemp2 = Split(strTemp2, vbCrLf)
                                    Dim nRep2() As Integer
                                    ReDim nRep2(vTemp2.Length - 1)
                                    Dim vQuantity2 As String() = Split(strTemp3, vbCrLf)
                                    ' nMin ends as the smallest leading number among the tagged
                                    ' Temp1 lines. The branch below treats lines whose number
                                    ' differs from it as continuation lines.
                                    Dim nMin As Integer = 99999
                                    For i = 0 To vTemp2.Length - 1
                                        ' Each tagged line is split at its comma. For example,
                                        ' "2,915" gives nRep2 2 and leaves "915" in vTemp2.
                                        nRep2(i) = ThatsNullInt(vTemp2(i).Split(",")(0), 0)
                                        If nMin > nRep2(i) Then
                                            nMin = nRep2(i)
                                        End If
                                        vTemp2(i) = vTemp2(i).Split(",")(1)
                                    Next
                                    ' A quantity tag without a comma counts as position 0.
                                    For i = 0 To vQuantity2.Length - 1
                                        If vQuantity2(i).IndexOf(",") > -1 Then
                                            vQuantity2(i) = vQuantity2(i).Split(",")(1)
                                        Else
                                            vQuantity2(i) = "0"
                                        End If
                                    Next
                                    ' Works from the last line back to the first child line. Line
                                    ' i is paired with tagged entry i, so the two lists are
                                    ' expected to line up.
                                    For i = vRep.Length - 1 To nLineNo Step -1
                                        Dim scmp As Integer = CInt(vTemp2(i))
                                        Dim n2 As Integer = 0
                                        Dim r2 As Integer
                                        ' Finds the first quantity at or past the line's tag. If
                                        ' none is found, n2 ends at vQuantity2.Length and r2 holds
                                        ' the last value.
                                        For n2 = 0 To vQuantity2.Length - 1
                                            r2 = CInt(vQuantity2(n2))
                                            If CInt(vQuantity2(n2)) >= scmp Then
                                                Exit For
                                            End If
                                        Next
                                        ' Only a gap of more than 2 acts. For example, a tag of
                                        ' 915 against 912 gives 3 and changes the line, while 913
                                        ' gives 2 and leaves it.
                                        If Math.Abs(scmp - r2) > 2 Then
                                            '2行以上ずれている場合はずれを無き物にする
                                            If vRep(i).Trim.StartsWith("【") Then
                                                '枠内数量の場合は補正する
                                                ReDim Preserve vUnit(vUnit.Length)
                                                ' A line starting with 【 keeps its place, and a
                                                ' blank full-width unit, a quantity of 0 and its own
                                                ' tag are put in at n2. This gives the line a slot
                                                ' without moving any other line's values.
                                                ReDim Preserve vQuantity(vQuantity.Length)
                                                ReDim Preserve vQuantity2(vQuantity2.Length)
                                                For i2 = vUnit.Length - 1 To n2 + 1 Step -1
                                                    vUnit(i2) = vUnit(i2 - 1)
                                                Next
                                                vUnit(n2) = "　"
                                                For i2 = vQuantity.Length - 1 To n2 + 1 Step -1
                                                    vQuantity(i2) = vQuantity(i2 - 1)
                                                Next
                                                vQuantity(n2) = "0"
                                                For i2 = vQuantity2.Length - 1 To n2 + 1 Step -1
                                                    vQuantity2(i2) = vQuantity2(i2 - 1)
                                                Next
                                                vQuantity2(n2) = ThatsNull(scmp)
                                            ElseIf vRep(i).StartsWith("　") OrElse nRep2(i) <> nMin Then
                                                '行をインクリメント
                                                vPrice(i - 1) = vRep(i).TrimStart() & vPrice(i)
                                                ' The line is trimmed and put in front of the
                                                ' previous line's vPrice. The later lines and their
                                                ' texts shift up one, and both arrays shrink by one.
                                                For n2 = i + 1 To vRep.Length - 1
                                                    vRep(n2 - 1) = vRep(n2)
                                                    vPrice(n2 - 1) = vPrice(n2)
                                                Next
                                                ReDim Preserve vRep(vRep.Length - 2)
                                                ReDim Preserve vPrice(vPrice.Length - 2)
                                            ElseIf i < vRep.Length - 1 Then
                                                '一段くっつける
                                                vRep(i + 1) = vRep(i) & vRep(i + 1)
                                                ' The line is joined to the front of the next line.
                                                ' The shift that follows leaves the joined text at
                                                ' index i.
                                                For n2 = i + 1 To vRep.Length - 1
                                                    vRep(n2 - 1) = vRep(n2)
                                                    vPrice(n2 - 1) = vPrice(n2)
                                                Next
                                                ReDim Preserve vRep(vRep.Length - 2)
                                                ReDim Preserve vPrice(vPrice.Length - 2)
                                            End If
                                        End If
                                    Next
                                Else
                                    'なし
                                    If vRep.Length - nLineNo <> vQuantity.Length Then
                                        ' Without tagged data, every line after the first child
                                        ' line that contains a semicolon is folded into the line
                                        ' before it. The count is not checked again inside the
                                        ' loop.
                                        For i = vRep.Length - 1 To nLineNo + 1 Step -1
                                            If vRep(i).IndexOf(";"c) > -1 Then
                                                vPrice(i - 1) = vRep(i) & vPrice(i)
                                                For n2 = i + 1 To vRep.Length - 1
                                                    vRep(n2 - 1) = vRep(n2)
                                                    vPrice(n2 - 1) = vPrice(n2)
                                                Next
                                                ReDim Preserve vRep(vRep.Length - 2)
                                                ReDim Preserve vPrice(vPrice.Length - 2)
                                            End If
                                        Next
                                    End If
                                    ' If the counts still differ, lines containing an ASCII space
                                    ' are folded the same way.
                                    If vRep.Length - nLineNo <> vQuantity.Length Then
                                        For i = vRep.Length - 1 To nLineNo + 1 Step -1
                                            If vRep(i).IndexOf(" "c) > -1 Then
                                                vPrice(i - 1) = vRep(i) & vPrice(i)
                                                For n2 = i + 1 To vRep.Length - 1
                                                    vRep(n2 - 1) = vRep(n2)
                                                    vPrice(n2 - 1) = vPrice(n2)
                                                Next
                                                ReDim Preserve vRep(vRep.Length - 2)
                                                ReDim Preserve vPrice(vPrice.Length - 2)
                                            End If
                                        Next
                                    End If
                                End If
                            End If
                            '補正終わり
                            .Item("UserCode") = nCode
                            ' The source row is tagged with its group code, and its Temp fields
                            ' are emptied once they have been split into lines.
                            .Item("UserCodeType") = EnumUserCodeType.Head
                            .Item("Temp1") = ""
                            .Item("Temp2") = ""
                            .Item("Temp3") = ""
                        End With

                        ' The parent row is keyed by ReportNo equal to the group code and LineNo
                        ' 0, and copies the source row's name, stand and unit.
                        drNewFoot = gdtHead.NewRow
                        drNewFoot("ReportId") = EnumReport.Head
                        drNewFoot("ReportNo") = nCode
                        drNewFoot("PageNo") = 0
                        drNewFoot("LineNo") = 0
                        drNewFoot("Musi") = 0
                        drNewFoot("hName") = ThatsNull((drParentHead(n)("hName")))
                        drNewFoot("hStand") = (drParentHead(n)("hStand"))
                        drNewFoot("hUnit") = (drParentHead(n)("hUnit"))
                        ' The quantity is the one chosen from the ＜ header, Quantity1 or the
                        ' default of 1.
                        drNewFoot("Quantity1") = dQuantity
                        drNewFoot("Quantity2") = 0
                        drNewFoot("Price1") = 0
                        drNewFoot("Price2") = 0
                        drNewFoot("Total1") = 0
                        drNewFoot("Total2") = 0
                        drNewFoot("UserCode") = nCode
                        drNewFoot("UserCodeType") = EnumUserCodeType.Head
                        gdtHead.Rows.Add(drNewFoot)

                        ' If the first child line is empty, no child rows are made, even when
                        ' later lines have text.
                        If Len(vRep(nLineNo)) > 0 Then
                            nLine = 1
                            Do While nLineNo <= UBound(vRep)
                                ' An empty line makes no rows but still advances nRepNo and
                                ' nQuantityNo, so it uses up a unit slot and a quantity slot.
                                If Len(vRep(nLineNo)) > 0 Then
                                    ' Each non-empty line takes the next code, so groups and
                                    ' children share one increasing sequence.
                                    nUserCode += 1
                                    '主行。枠内はない形で作成。
                                    '枠内に対しては小行を作成し、数量を1にする
                                    drNewFoot = gdtHead.NewRow
                                    drNewFoot("ReportId") = EnumReport.Head
                                    drNewFoot("ReportNo") = nCode
                                    drNewFoot("LineNo") = nLine
                                    drNewFoot("PageNo") = 0
                                    drNewFoot("Musi") = 0
                                    drNewFoot("hName") = vRep(nLineNo)
                                    drNewFoot("hStand") = ThatsNull(vPrice(nLineNo))
                                    ' When units run out before lines, the child gets ・ as its
                                    ' unit.
                                    If nRepNo <= UBound(vUnit) Then
                                        drNewFoot("hUnit") = vUnit(nRepNo)
                                    Else
                                        drNewFoot("hUnit") = "・"
                                    End If

                                    ' When quantities run out, the child's quantity is 0.
                                    If nQuantityNo <= UBound(vQuantity) Then
                                        drNewFoot("Quantity1") = ThatsNullNum(vQuantity(nQuantityNo), 0)
                                    Else
                                        drNewFoot("Quantity1") = 0
                                    End If

                                    drNewFoot("Quantity2") = 0
                                    drNewFoot("Price1") = 0
                                    drNewFoot("Price2") = 0
                                    drNewFoot("Total1") = 0
                                    drNewFoot("Total2") = 0
                                    drNewFoot("UserCode") = nUserCode
                                    drNewFoot("UserCodeType") = EnumUserCodeType.Head
                                    gdtHead.Rows.Add(drNewFoot)
                                    nLine += 1

                                    '追加。数量変更のときは主行のみ変更して連携データを削除するためここで代わりのものを作成
                                    drNewFoot = gdtHead.NewRow
                                    drNewFoot("ReportId") = EnumReport.Head
                                    drNewFoot("ReportNo") = nUserCode
                                    drNewFoot("LineNo") = 0
                                    drNewFoot("PageNo") = 0
                                    drNewFoot("Musi") = 0
                                    drNewFoot("hName") = vRep(nLineNo)
                                    drNewFoot("hStand") = ThatsNull(vPrice(nLineNo))
                                    If nRepNo <= UBound(vUnit) Then
                                        drNewFoot("hUnit") = vUnit(nRepNo)
                                    Else
                                        drNewFoot("hUnit") = "・"
                                    End If
                                    drNewFoot("Quantity1") = 1
                                    drNewFoot("Quantity2") = 0
                                    drNewFoot("Price1") = 0
                                    drNewFoot("Price2") = 0
                                    drNewFoot("Total1") = 0
                                    drNewFoot("Total2") = 0
                                    drNewFoot("UserCode") = nUserCode
                                    drNewFoot("UserCodeType") = EnumUserCodeType.Head
                                    ' With bConvertVal set, a stand text holding both ; and = is
                                    ' moved to Temp2 with each ; turned into a line break. For
                                    ' example, "a=1;b=2" becomes two lines, and the row is flagged
                                    ' IsPackage.
                                    If bConvertVal AndAlso ThatsNull(vPrice(nLineNo)).IndexOf(";") > -1 AndAlso ThatsNull(vPrice(nLineNo)).IndexOf("=") > -1 Then
                                        drNewFoot("Temp2") = ThatsNull(vPrice(nLineNo)).Replace(";", vbCrLf)
                                        drNewFoot("IsPackage") = True
                                    End If
                                    gdtHead.Rows.Add(drNewFoot)
                                End If
                                ' All three indexes move on even for an empty line, so an empty
                                ' line still uses up its unit and quantity slots.
                                nLineNo += 1
                                nRepNo += 1
                                nQuantityNo += 1
                            Loop
                        End If
                    End If
                End If
            Next
        End If

        If Err.Number <> 0 Then Call ShowError()
        If Err.Number <> 0 Then Err.Clear()
    End Sub
    ''' <summary>
    ''' Opens FormSpecial for the report's lines and disposes of it when ShowReportLines returns.
    ''' After that, Temp1 is emptied.
    ''' </summary>
    Private Sub SetMdbStreamHeadSpecialKokudokoutuusyouT(ByVal eTargetReport As EnumReport)

        On Error Resume Next
        Using sForm As New FormSpecial
            sForm.ShowReportLines(CInt(eTargetReport))
        End Using

        ' The loop covers every row in gdtHead, not just the target report.
        For n As Integer = 0 To gdtHead.Rows.Count - 1
            gdtHead.Rows(n)("Temp1") = ""
        Next

        ' Errors are cleared without being shown.
        If Err.Number <> 0 Then Err.Clear()
    End Sub
    ''' <summary>
    ''' Deletes the target report's rows that hold no level, name or stand text and have Musi and
    ''' BodyDelimiter both 0. A value made only of spaces counts as content here.
    ''' </summary>
    Private Sub SetMdbStreamHeadSpecialDeleteNullLine(ByVal eTargetReport As EnumReport)
        On Error Resume Next
        Dim drDel() As DataRow = gdtHead.Select("ReportId=" & CInt(eTargetReport) & " AND ReportNo>-1", "ReportNo,LineNo")
        If drDel Is Nothing = False AndAlso drDel.Length > 0 Then
            For n As Integer = 0 To drDel.Length - 1
                ' The filter admits ReportNo 0, but this check skips it, so only rows with a
                ' positive ReportNo are deleted.
                If ThatsNullInt(drDel(n)("ReportNo"), 0) > 0 Then
                    If ThatsNull(drDel(n)("Level0")).Length + _
                       ThatsNull(drDel(n)("Level1")).Length + _
                       ThatsNull(drDel(n)("Level2")).Length + _
                       ThatsNull(drDel(n)("Level3")).Length + _
                       ThatsNull(drDel(n)("hName")).Length + _
                       ThatsNull(drDel(n)("hStand")).Length = 0 AndAlso _
                          drDel(n)("Musi") = 0 AndAlso drDel(n)("BodyDelimiter") = 0 Then
                        ' Deleting an item of the selected array leaves the loop indexes
                        ' unchanged.
                        drDel(n).Delete()
                    End If
                End If
            Next
        End If
        If Err.Number <> 0 Then Err.Clear()
    End Sub
    ''' <summary>
    ''' Works like the routine above, except that each field is trimmed first. A field made only of
    ''' white space then counts as empty and does not save the row.
    ''' </summary>
    Private Sub SetMdbStreamHeadSpecialDeleteNullLineTrim(ByVal eTargetReport As EnumReport)
        On Error Resume Next
        Dim drDel() As DataRow = gdtHead.Select("ReportId=" & CInt(eTargetReport) & " AND ReportNo>-1", "ReportNo,LineNo")
        If drDel Is Nothing = False AndAlso drDel.Length > 0 Then
            For n As Integer = 0 To drDel.Length - 1
                ' As above, rows with ReportNo 0 are selected but never deleted.
                If ThatsNullInt(drDel(n)("ReportNo"), 0) > 0 Then
                    If ThatsNull(drDel(n)("Level0")).Trim.Length + _
                       ThatsNull(drDel(n)("Level1")).Trim.Length + _
                       ThatsNull(drDel(n)("Level2")).Trim.Length + _
                       ThatsNull(drDel(n)("Level3")).Trim.Length + _
                       ThatsNull(drDel(n)("hName")).Trim.Length + _
                       ThatsNull(drDel(n)("hStand")).Trim.Length = 0 AndAlso _
                          drDel(n)("Musi") = 0 AndAlso drDel(n)("BodyDelimiter") = 0 Then
                        drDel(n).Delete()
                    End If
                End If
            Next
        End If
        ' As in the untrimmed routine, errors are cleared without being shown.
        If Err.Number <> 0 Then Err.Clear()
    End Sub

End Class
