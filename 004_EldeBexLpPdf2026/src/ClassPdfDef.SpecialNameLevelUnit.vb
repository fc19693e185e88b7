' Reshapes the rows of the shared table gdtHead for one report kind (eTargetReport) before they
' are laid out on the PDF. Each Private Sub selects rows by ReportId, ReportNo and LineNo, then
' moves text between the Level0–Level3, hName, hStand, hUnit, Outline1 and Temp2 columns, rewrites
' Quantity1 or UserCode, or deletes rows. Rows returned by Select are the table's own rows, so
' every change lands directly in gdtHead and is seen by whichever routine runs next. LineNo 0 rows
' act as the head row of a report, and rows with LineNo above 0 are its lines. Each routine runs
' under On Error Resume Next and clears Err at the end, so a failing statement is skipped and no
' error reaches the caller.
Partial Friend Class ClassPdfDef

#Region "内訳書/明細書(PDFに載せる書式に変える)関連プロシージャ"
    '=============================================================================
    ' 機能         : Lv3を名称に転送
    '=============================================================================
    Private Sub SetMdbStreamHeadSpecialLevel3ToName(eTargetReport As EnumReport)
        ' With On Error Resume Next, a statement that fails, for example on a bad column value, is
        ' skipped and the loop goes on with the next statement.
        On Error Resume Next

        ' Start holds the ReportNo being checked. All stays True until a line of that report is
        ' found without Level3 text.
        Dim Start As Integer = 1
        Dim All As Boolean = True

        ' Level3 moves into hName only when every line with LineNo above 0 in the report has
        ' Level3 text; one empty Level3 leaves the whole report unchanged. LineNo 0 rows are
        ' neither tested nor moved, nor are the rows of ReportNo 0.
        Dim gyo() As DataRow = gdtHead.Select("ReportId=" & eTargetReport & " AND ReportNo>-1", "ReportNo,LineNo")
        If gyo IsNot Nothing Then
            If gyo.Length > 0 Then
                ' Start is seeded from the first row, which may be a ReportNo 0 row. Such rows are
                ' skipped below, and the Start > 0 guards keep ReportNo 0 from ever being moved.
                Start = ThatsNullInt(gyo(0)("ReportNo"), 0)
                For I = 0 To gyo.Length - 1
                    If ThatsNullInt(gyo(I)("ReportNo"), 0) > 0 Then
                        ' A new ReportNo means the previous report has been fully scanned, so its
                        ' verdict is applied before Start and All are reset. Example: every line
                        ' of report 1 has Level3 but one line of report 2 does not; at report 2's
                        ' first row, report 1's Level3 text moves into hName.
                        If Start <> ThatsNullInt(gyo(I)("ReportNo"), 0) Then
                            If All AndAlso Start > 0 Then
                                ' A separate Select picks only the finished report's lines,
                                ' because gyo holds every report of this kind.
                                Dim myGyo() As DataRow = gdtHead.Select("ReportId=" & eTargetReport & " AND ReportNo=" & Start & " AND LineNo>0")
                                If myGyo IsNot Nothing Then
                                    If myGyo.Length > 0 Then
                                        For I2 As Integer = 0 To myGyo.Length - 1
                                            ' hName is overwritten rather than appended, so any
                                            ' earlier name on these lines is replaced by the
                                            ' Level3 text.
                                            myGyo(I2)("hName") = myGyo(I2)("Level3")
                                            myGyo(I2)("Level3") = ""
                                        Next
                                    End If
                                End If
                            End If
                            Start = ThatsNullInt(gyo(I)("ReportNo"), 0)
                            All = True
                        End If

                        ' Only lines count toward the verdict; a head row without Level3 text does
                        ' not block the move.
                        If ThatsNullInt(gyo(I)("LineNo"), 0) > 0 Then
                            If Len(ThatsNull(gyo(I)("Level3"))) = 0 Then
                                All = False
                            End If
                        End If
                    End If
                Next
            End If
        End If

        ' The loop applies a report only when the next report begins, so the last report is
        ' checked here, after the loop ends.
        If All AndAlso Start > 0 Then
            Dim myGyo() As DataRow = gdtHead.Select("ReportId=" & eTargetReport & " AND ReportNo=" & Start & " AND LineNo>0")
            If myGyo IsNot Nothing Then
                If myGyo.Length > 0 Then
                    For I2 As Integer = 0 To myGyo.Length - 1
                        myGyo(I2)("hName") = myGyo(I2)("Level3")
                        myGyo(I2)("Level3") = ""
                    Next
                End If
            End If
        End If

        ' Clearing Err keeps an error skipped inside this routine from being seen by later code
        ' that tests Err.
        If Err.Number <> 0 Then Err.Clear()

    End Sub
    '=============================================================================
    ' 機能         : Lv0を名称に転送
    ' 機能説明     : Lv0は他Lvと連結する
    '=============================================================================
    Private Sub SetMdbStreamHeadSpecialLevel0ToName(eTargetReport As EnumReport)
        On Error Resume Next

        Dim gyo() As DataRow = gdtHead.Select("ReportId=" & eTargetReport & " AND ReportNo>-1", "ReportNo,LineNo")
        If gyo IsNot Nothing Then
            If gyo.Length > 0 Then
                For I = 0 To gyo.Length - 1
                    ' Only lines of positive reports are changed; head rows and ReportNo 0 rows
                    ' keep their Level0.
                    If ThatsNullInt(gyo(I)("ReportNo"), 0) > 0 AndAlso ThatsNullInt(gyo(I)("LineNo"), 0) > 0 Then
                        ' Level0 is trimmed before the length test, so Level0 made only of spaces
                        ' counts as empty and is left in place.
                        Dim s As String = ThatsNull(gyo(I)("Level0")).Trim
                        If s.Length > 0 Then
                            gyo(I)("Level0") = ""
                            ' Level0 is appended as a suffix to each of Level1, Level2, Level3 and
                            ' hName that has text, and each target is trimmed first. Example:
                            ' Level0 "A", Level1 " X", hName "N" give Level1 "XA" and hName "NA".
                            ' A target holding only spaces passes the length test and becomes just
                            ' the Level0 text. If no target has text, Level0 is cleared and its
                            ' text is dropped.
                            If Len(ThatsNull(gyo(I)("Level1"))) > 0 Then
                                gyo(I)("Level1") = ThatsNull(gyo(I)("Level1")).Trim & s
                            End If
                            If Len(ThatsNull(gyo(I)("Level2"))) > 0 Then
                                gyo(I)("Level2") = ThatsNull(gyo(I)("Level2")).Trim & s

                            End If
                            If Len(ThatsNull(gyo(I)("Level3"))) > 0 Then
                                gyo(I)("Level3") = ThatsNull(gyo(I)("Level3")).Trim & s

                            End If
                            If Len(ThatsNull(gyo(I)("hName"))) > 0 Then
                                gyo(I)("hName") = ThatsNull(gyo(I)("hName")).Trim & s

                            End If
                        End If
                    End If
                Next
            End If
        End If

        If Err.Number <> 0 Then Err.Clear()

    End Sub
    '=============================================================================
    ' 機能         : 規格□表示を空白にする
    ' 機能説明     : 	内訳書欄は規格マークは自動追加
    '=============================================================================
    Private Sub SetMdbStreamHeadSpecialStandToNoName(eTargetReport As EnumReport)
        On Error Resume Next

        ' All rows of the report kind are visited, including head rows and ReportNo 0 rows.
        Dim gyo() As DataRow = gdtHead.Select("ReportId=" & eTargetReport & " AND ReportNo>-1", "ReportNo,LineNo")
        If gyo IsNot Nothing Then
            If gyo.Length > 0 Then
                For I = 0 To gyo.Length - 1
                    ' A zero total length means the row has no name at any level and no hName.
                    If Len(ThatsNull(gyo(I)("Level0"))) + Len(ThatsNull(gyo(I)("Level1"))) + Len(ThatsNull(gyo(I)("Level2"))) + Len(ThatsNull(gyo(I)("Level3"))) + Len(ThatsNull(gyo(I)("hName"))) = 0 Then
                        If Len(ThatsNull(gyo(I)("hStand"))) > 0 Then
                            ' The spec text moves into the name column. Example: a row whose only
                            ' text is hStand "S" ends with hName "S" and an empty hStand. A row
                            ' with neither name nor spec is left as it is.
                            gyo(I)("hName") = gyo(I)("hStand")
                            gyo(I)("hStand") = ""
                        End If
                    End If
                Next
            End If
        End If

        If Err.Number <> 0 Then Err.Clear()

    End Sub
    '=============================================================================
    ' 機能         : 名称を規格□表示へ変換する
    ' 機能説明     : 他サブシステムでは明細に対して行う必要あり
    '=============================================================================
    Private Sub SetMdbStreamHeadSpecialNameToStandNoUnit(eTargetReport As EnumReport)
        On Error Resume Next

        ' Stand holds the name and spec of a pending continuation row, and StandRow holds its
        ' index in gyo.
        Dim Stand As String = "", StandRow As Integer
        Dim gyo() As DataRow = gdtHead.Select("ReportId=" & eTargetReport & " AND ReportNo>-1", "ReportNo,LineNo")
        If gyo IsNot Nothing Then
            If gyo.Length > 0 Then
                ' The walk runs from the bottom up, so a continuation row is met before the row
                ' above it that receives its text.
                For I = gyo.Length - 1 To 0 Step -1
                    ' Going upward, a report's head row comes after that report's lines, so
                    ' clearing Stand here stops pending text from passing into the previous
                    ' report.
                    If ThatsNullInt(gyo(I)("LineNo"), 0) < 1 Then
                        ' 項目計なら何もしない
                        Stand = ""
                    ElseIf Len(ThatsNull(gyo(I)("Level0"))) + Len(ThatsNull(gyo(I)("Level1"))) + Len(ThatsNull(gyo(I)("Level2"))) + Len(ThatsNull(gyo(I)("Level3"))) + Len(ThatsNull(gyo(I)("hUnit"))) = 0 Then
                        ' A row with no level text and no unit, but with a name and zero quantity,
                        ' is held as a continuation row. If several such rows follow one another,
                        ' each one overwrites Stand and StandRow, so only the uppermost is folded
                        ' and the lower ones stay as they are.
                        If Len(ThatsNull(gyo(I)("hName"))) > 0 AndAlso ThatsNullNum(gyo(I)("Quantity1"), 0) = 0 Then
                            Stand = ThatsNull(gyo(I)("hName")) & ThatsNull(gyo(I)("hStand"))
                            StandRow = I
                        End If
                    Else
                        ' This branch is reached by a row that has level text or a unit. Example:
                        ' a row with hUnit "m" above a row with hName "100", hStand "mm" and
                        ' quantity 0 gets "100mm" appended to its hStand, and the lower row's name
                        ' and spec are emptied. Rows that fit neither branch leave a pending Stand
                        ' untouched.
                        If Stand.Length > 0 Then
                            gyo(I)("hStand") = ThatsNull(gyo(I)("hStand")) & Stand
                            Stand = ""
                            ' The row the text came from loses its name and spec so the folded
                            ' text does not print twice; the row itself stays in the table.
                            gyo(StandRow)("hName") = ""
                            gyo(StandRow)("hStand") = ""
                        End If
                    End If
                Next
            End If
        End If

        If Err.Number <> 0 Then Err.Clear()

    End Sub
    '=============================================================================
    '=============================================================================
    Private Sub SetMdbStreamHeadSpecialConvertSameNumberBefore(eTargetReport As EnumReport)
        On Error Resume Next

        ' Only head rows (LineNo 0) are compared, ordered by ReportNo and then PageNo.
        Dim myGyo() As DataRow = gdtHead.Select("ReportId=" & eTargetReport & " AND ReportNo>-1 AND LineNo=0", "ReportNo,PageNo")
        If myGyo IsNot Nothing Then
            If myGyo.Length > 0 Then
                ' lstPrev collects "UserCode;hName" pairs whose head-row name differs from
                ' TargetName. Each pair later gets a new code.
                Dim lstPrev As New List(Of String)
                Dim PrevUserCode As Integer
                Dim UserCode As Integer
                Dim MaxUserCode As Integer
                ' UserCodeType and TargetName come from the first head row only. Every recorded
                ' name is compared against that one name for the whole first loop.
                Dim UserCodeType As Integer = ThatsNullInt(myGyo(0)("UserCodeType"), 0)
                Dim TargetName As String = ThatsNull(myGyo(0)("hName"))
                ' The walk runs backward. PrevUserCode starts at 0, so the first row visited only
                ' primes PrevUserCode and MaxUserCode.
                For I = myGyo.Length - 1 To 0 Step -1
                    UserCode = ThatsNullInt(myGyo(I)("UserCode"), 0)
                    If PrevUserCode = UserCode Then
                        ' 同じつながる番号ならば何もしない。
                    Else
                        ' The earlier rows are scanned only when the code changes and the code
                        ' left behind was not 0.
                        If PrevUserCode <> 0 Then
                            ' つながる番号が変わった。
                            For J = I - 1 To 0 Step -1
                                If ThatsNullInt(myGyo(J)("UserCode"), 0) = UserCode Then
                                    If ThatsNull(myGyo(J)("hName")) <> TargetName Then
                                        Dim s As String = ThatsNull(myGyo(J)("UserCode")) & ";" & ThatsNull(myGyo(J)("hName"))
                                        ' Each code and name pair is recorded once.
                                        If lstPrev.Contains(s) = False Then
                                            lstPrev.Add(s)
                                        End If
                                        ' 同じつながる番号で名称違い。名称一緒になったら同じ数値に更新する
                                    End If
                                End If
                            Next
                        End If
                        PrevUserCode = UserCode
                        ' MaxUserCode ends as the largest code seen at a change of code, and new
                        ' codes are numbered above it. Example: head rows with codes 5 "A", 5 "B",
                        ' 5 "C", 7 give TargetName "A". At the third row, rows 1 and 0 are scanned
                        ' and "5;B" is recorded; MaxUserCode is 7.
                        If MaxUserCode < UserCode Then
                            MaxUserCode = UserCode
                        End If
                    End If
                Next

                ' Pairs are handled from the last recorded to the first, and each gets the next
                ' code: MaxUserCode+1, then +2, and so on. In the example, rows with code 5 named
                ' "B" become code 8.
                For J = lstPrev.Count - 1 To 0 Step -1

                    MaxUserCode = MaxUserCode + 1
                    UserCode = ThatsNullInt(lstPrev(J).Split(";"c)(0), 0)
                    TargetName = ThatsNull(lstPrev(J).Split(";"c)(1))

                    ' This Select filters only on UserCode and UserCodeType, not on ReportId or
                    ' LineNo. Rows of any report, head or line, that share the code and match the
                    ' name are all renumbered.
                    Dim gyo() As DataRow = gdtHead.Select("UserCode=" & UserCode & " AND UserCodeType=" & UserCodeType)
                    For J2 As Integer = 0 To gyo.Length - 1
                        ' A row matches when its name starts the recorded text and its spec ends
                        ' it, so name "A" with spec "B" matches a recorded "AB". A row with no
                        ' name (Null) does not match.
                        If Not IsDBNull(gyo(J2)("hName")) AndAlso TargetName.StartsWith(CStr(gyo(J2)("hName"))) Then
                            ' ThatsNull on hStand is used in the test, so a row with no spec
                            ' passes this step, and its name alone must begin the recorded text.
                            If TargetName.EndsWith(ThatsNull(gyo(J2)("hStand"))) Then
                                gyo(J2)("UserCode") = MaxUserCode
                            End If
                        End If
                    Next
                Next
            End If
        End If

        If Err.Number <> 0 Then Err.Clear()

    End Sub
    '=============================================================================
    ' 機能         : 本体と控除のすべて単価がないものの数量を削除
    ' 機能説明     : 直前の本体まで遡って
    '=============================================================================
    Private Sub SetMdbStreamHeadSpecialKoutikenVal(eTargetReport As EnumReport)
        On Error Resume Next

        ' Within each report, lines come from the highest LineNo down, and the head row (LineNo 0)
        ' comes last.
        Dim gyo() As DataRow = gdtHead.Select("ReportId=" & eTargetReport & " AND ReportNo>-1", "ReportNo,LineNo DESC")
        If gyo IsNot Nothing Then
            If gyo.Length > 0 Then
                ' PrevNo starts at -1, so the first row always counts as the start of a report.
                Dim PrevNo As Integer = -1
                ' PrevNull, once set, blanks the quantity of each following line until the
                ' report's head row clears it.
                Dim PrevNull As Boolean = False
                ' NullHead marks that the next row visited is the one whose contents decide
                ' PrevNull.
                Dim NullHead As Boolean = False
                For I = 0 To gyo.Length - 1
                    ' Reaching the head row ends the blanking for this report. Head quantities are
                    ' never changed here.
                    If ThatsNullInt(gyo(I)("LineNo"), 0) = 0 Then
                        PrevNull = False
                    Else
                        If PrevNull Then
                            gyo(I)("Quantity1") = 0
                        End If
                    End If
                    If NullHead Then
                        PrevNull = Len(ThatsNull(gyo(I)("hName"))) + Len(ThatsNull(gyo(I)("hStand"))) + Len(ThatsNull(gyo(I)("hUnit"))) = 0
                        PrevNull = PrevNull And ThatsNullNum(gyo(I)("Quantity1"), 0) = 0
                        NullHead = False
                    End If
                    ' NullHead is raised after the checks above, so the report's first row is
                    ' never the one tested.
                    If PrevNo <> ThatsNullInt(gyo(I)("ReportNo"), 0) Then
                        NullHead = True
                        PrevNo = ThatsNullInt(gyo(I)("ReportNo"), 0)
                    End If
                Next
            End If
        End If

        If Err.Number <> 0 Then Err.Clear()

    End Sub
    '=============================================================================
    ' 機能         : 単位を「一式」から「式」に
    '=============================================================================
    Private Sub SetMdbStreamHeadSpecialSplitUnitIssiki(eTargetReport As EnumReport)
        On Error Resume Next

        ' Rows are visited one by one with no dependence between them, so the sort order does not
        ' affect the result.
        Dim gyo() As DataRow = gdtHead.Select("ReportId=" & eTargetReport & " AND ReportNo>-1", "ReportNo,LineNo DESC")
        If gyo IsNot Nothing Then
            If gyo.Length > 0 Then
                For I = 0 To gyo.Length - 1
                    ' The unit must match exactly; text with spaces around it does not match.
                    If ThatsNull(gyo(I)("hUnit")) = "一式" Then
                        gyo(I)("hUnit") = "式"
                        ' Example: unit "一式" with quantity 0 becomes "式" with quantity 1. With
                        ' quantity 3 the quantity stays 3.
                        If ThatsNullNum(gyo(I)("Quantity1"), 0) = 0 Then
                            gyo(I)("Quantity1") = 1
                        End If
                    End If
                Next
            End If
        End If

        If Err.Number <> 0 Then Err.Clear()

    End Sub
    '=============================================================================
    ' 機能         : 工種をつながる名称に転送
    ' 備考         : 
    '            1:名称をつながる導入順位
    '            2:名称をつながる名称順位
    '=============================================================================
    Private Sub SetMdbStreamHeadSpecialKousyuToName(eTargetReport As EnumReport, ByVal nMethod As Integer)
        On Error Resume Next

        ' SetMdbStreamHeadSpecialDeleteNullLine runs on the same report before the rows are
        ' selected, so the selection sees its result.
        SetMdbStreamHeadSpecialDeleteNullLine(eTargetReport)
        Dim Levelx As Integer
        Dim PrevLvx As Integer
        Dim PrevLvxNo As Integer
        Dim MayuBelow1 As Boolean
        Dim L1 As Integer
        ' Head rows, ReportNo 0 and rows with a nonzero MUSI are excluded. The walk runs over all
        ' remaining reports as one sequence, so a report's first line is compared with the
        ' previous report's last line.
        Dim gyo() As DataRow = gdtHead.Select("ReportId=" & eTargetReport & " AND ReportNo > 0 AND LineNo > 0 AND MUSI=0", "ReportNo,LineNo")
        If gyo IsNot Nothing Then
            If gyo.Length > 0 Then
                ' PrevLvx is seeded with the first level that has text in the first row, or 4 if
                ' none has text. Row 0 is only used as this seed.
                For PrevLvx = 0 To 3
                    If Len(ThatsNull(gyo(0)("Level" & PrevLvx))) > 0 Then
                        Exit For
                    End If
                Next
                ' 最大名称レベル
                L1 = 0
                ' L1 is advanced at the top of the loop, so each pass compares row L1 with the row
                ' before it.
                Do While L1 <= gyo.Length - 1
                    L1 = L1 + 1
                    If L1 <= gyo.Length - 1 Then
                        ' Levelx becomes the index of the first level with text, or 4 if all four
                        ' are empty.
                        For Levelx = 0 To 3
                            If Len(ThatsNull(gyo(L1)("Level" & Levelx))) > 0 Then
                                Exit For
                            End If
                        Next
                        'マユ１の場合 -1 とする
                        If Levelx = 4 Then
                            If Len(ThatsNull(gyo(L1)("hName"))) = 0 Then
                                Levelx = -1
                            End If
                        End If

                        ' Under method 1, a row at the same or a shallower level ends the previous
                        ' heading. Under any method other than 1 or 2, MayuBelow1 keeps its last
                        ' value, and its first value is False.
                        If nMethod = 1 Then
                            MayuBelow1 = Levelx <= PrevLvx
                        ElseIf nMethod = 2 Then
                            '' 20030820 ｶｽﾀﾑｺｰﾄﾞ=0のとき厳密に頭がレベル0
                            If ThatsNullNum(gyo(L1)("Usercode"), 0) > 0 Then
                                MayuBelow1 = Levelx <= PrevLvx
                            Else
                                ' With UserCode 0, only a strictly shallower row ends the previous
                                ' heading, so two headings at the same level both stay headings.
                                MayuBelow1 = Levelx < PrevLvx
                            End If
                        End If
                        ' When the previous row's heading has no deeper row under it, its heading
                        ' text moves to hName and all four levels are cleared. A following row
                        ' with only hName (Levelx 4) never triggers this.
                        If MayuBelow1 Then
                            If Levelx <= 3 Then
                                If PrevLvx >= 0 AndAlso PrevLvx <= 3 Then
                                    ' L1 is stepped back to edit the previous row, then restored
                                    ' on the next lines so the walk continues where it was.
                                    L1 = L1 - 1
                                    gyo(L1)("hName") = gyo(L1)("Level" & PrevLvx)
                                    gyo(L1)("Level0") = ""
                                    gyo(L1)("Level1") = ""
                                    gyo(L1)("Level2") = ""
                                    gyo(L1)("Level3") = ""
                                    L1 = L1 + 1
                                End If
                            End If
                        End If
                        ' After the step, PrevLvxNo holds the level of the row before the previous
                        ' one, and PrevLvx holds the level of the current row.
                        PrevLvxNo = PrevLvx
                        PrevLvx = Levelx

                    Else
                        ' Past the last row, the last row is turned into a named row only when its
                        ' level equals the level of the row before it. Example: Level1 "A", Level1
                        ' "B", hName-only "n" under method 1 converts "A" at the second row; at
                        ' the end the levels 1 and 4 differ, so "B" stays a heading.
                        If PrevLvxNo = PrevLvx Then
                            If PrevLvx >= 0 AndAlso PrevLvx <= 3 Then
                                L1 = gyo.Length - 1
                                gyo(L1)("hName") = gyo(L1)("Level" & PrevLvx)
                                gyo(L1)("Level0") = ""
                                gyo(L1)("Level1") = ""
                                gyo(L1)("Level2") = ""
                                gyo(L1)("Level3") = ""
                                ' L1 ends at gyo.Length, which fails the loop test and ends the
                                ' walk.
                                L1 = L1 + 1
                            End If
                        End If
                        '' 1つの場合があるため
                    End If
                Loop
            End If
        End If

        If Err.Number <> 0 Then Err.Clear()

    End Sub
    '=============================================================================
    ' 機能         : 工種を規格を表す文字を追加
    '=============================================================================
    Private Sub SetMdbStreamHeadSpecialMergeKousyuStand(eTargetReport As EnumReport)
        On Error Resume Next

        Dim Levelx As Integer
        ' An empty selection leaves the loop without a pass.
        Dim gyo() As DataRow = gdtHead.Select("ReportId=" & eTargetReport & " AND ReportNo > 0 AND LineNo > 0 AND MUSI=0", "ReportNo,LineNo")
        For L1 = 0 To gyo.Length - 1
            ' Levelx ends as the first level with text, or 4 if all four are empty.
            For Levelx = 0 To 3
                If Len(ThatsNull(gyo(L1)("Level" & Levelx))) > 0 Then
                    Exit For
                End If
            Next
            If Levelx < 4 Then
                If ThatsNullInt(gyo(L1)("UserCode"), 0) = 0 AndAlso ThatsNull(gyo(L1)("hStand")) <> "" Then
                    ' The spec is appended after a space to the heading's first level with text.
                    ' Example: Level1 "A", hStand "S" give Level1 "A S" with an empty hStand. Rows
                    ' with UserCode above 0 keep their spec.
                    gyo(L1)("Level" & Levelx) = ThatsNull(gyo(L1)("Level" & Levelx)) & " " & ThatsNull(gyo(L1)("hStand"))
                    gyo(L1)("hStand") = ""
                End If
            End If
        Next

        If Err.Number <> 0 Then Err.Clear()

    End Sub
    '=============================================================================
    ' 機能         : 工種の下位レベルを最上位レベルに連結
    '=============================================================================
    Private Sub SetMdbStreamHeadSpecialMergeKousyuTopLevel(eTargetReport As EnumReport)
        On Error Resume Next

        Dim Levelx As Integer
        Dim gyo() As DataRow = gdtHead.Select("ReportId=" & eTargetReport & " AND ReportNo > 0 AND LineNo > 0 AND MUSI=0", "ReportNo,LineNo")
        For L1 = 0 To gyo.Length - 1
            ' Levelx becomes the first level with text. Level 3 has no deeper level to join, and 4
            ' means no heading, so both are skipped below.
            For Levelx = 0 To 3
                If Len(ThatsNull(gyo(L1)("Level" & Levelx))) > 0 Then
                    Exit For
                End If
            Next
            ' As in MergeKousyuStand, only headings with UserCode 0. The deeper levels are joined
            ' after a space to the first level with text, e.g. Level1 "X" and Level3 "Y" give
            ' Level1 "X Y".
            If Levelx < 3 AndAlso ThatsNullInt(gyo(L1)("UserCode"), 0) = 0 Then
                For L2 = Levelx + 1 To 3
                    If Len(ThatsNull(gyo(L1)("Level" & L2))) > 0 Then
                        ' Deeper levels are joined in order 1 to 3 below Levelx, each after a
                        ' space, and each joined level is cleared.
                        gyo(L1)("Level" & Levelx) = ThatsNull(gyo(L1)("Level" & Levelx)) & " " & ThatsNull(gyo(L1)("Level" & L2))
                        gyo(L1)("Level" & L2) = ""
                    End If
                Next
            End If
        Next

        If Err.Number <> 0 Then Err.Clear()

    End Sub
    '=============================================================================
    ' 機能         : 備考(Temp2)を摘要に連結
    '=============================================================================
    Private Sub SetMdbStreamHeadSpecialMergeTemp2Outline(eTargetReport As EnumReport)
        On Error Resume Next

        ' There is no LineNo filter, so head rows are joined as well.
        Dim gyo() As DataRow = gdtHead.Select("ReportId=" & eTargetReport & " AND ReportNo > 0", "ReportNo,LineNo")
        For I = 0 To gyo.Length - 1
            If ThatsNull(gyo(I)("Temp2")) <> "" Then
                ' The trim removes the joining space when Outline1 is empty. Example: Outline1
                ' empty and Temp2 "R" give Outline1 "R".
                gyo(I)("Outline1") = (ThatsNull(gyo(I)("Outline1")) & " " & ThatsNull(gyo(I)("Temp2"))).Trim
                gyo(I)("Temp2") = ""
            End If
        Next

        If Err.Number <> 0 Then Err.Clear()

    End Sub
    '=============================================================================
    ' 機能         : 単位だけの行を上の行に移す
    ' 機能説明     : 名称が2行になり単位・数量が下の行に出た場合
    '=============================================================================
    Private Sub SetMdbStreamHeadSpecialUpperOnlyUnit(eTargetReport As EnumReport)
        On Error Resume Next

        Dim gyo() As DataRow = gdtHead.Select("ReportId=" & eTargetReport & " AND ReportNo > 0 AND LineNo > 0", "ReportNo,LineNo")
        ' The walk runs backward and stops at index 1, so row 0 is never a source. A deleted row
        ' is not read again, because later passes look only at lower indexes.
        For I = gyo.Length - 1 To 1 Step -1
            ' A row with a unit and nothing else takes the unit and quantity to the row above in
            ' the same report, when that row has no unit yet, and is deleted.
            If Len(ThatsNull(gyo(I)("Level0")) & ThatsNull(gyo(I)("Level1")) & ThatsNull(gyo(I)("Level2")) & ThatsNull(gyo(I)("Level3")) & ThatsNull(gyo(I)("hName")) & ThatsNull(gyo(I)("hStand"))) = 0 _
                AndAlso Len(ThatsNull(gyo(I)("hUnit"))) > 0 AndAlso Len(ThatsNull(gyo(I - 1)("hUnit"))) = 0 _
                AndAlso ThatsNullInt(gyo(I)("ReportNo"), 0) = ThatsNullInt(gyo(I - 1)("ReportNo"), 0) Then
                ' The upper row takes both the unit and the quantity, and its own quantity is
                ' overwritten.
                gyo(I - 1)("hUnit") = gyo(I)("hUnit")
                gyo(I - 1)("Quantity1") = gyo(I)("Quantity1")
                gyo(I).Delete()
            End If
        Next

        If Err.Number <> 0 Then Err.Clear()

    End Sub
    '=============================================================================
    ' 機能         : 宮崎明細書のコピー
    '=============================================================================
    Private Sub SetMdbStreamHeadSpecialMiyazakiMeisai(eTargetReport As EnumReport)
        On Error Resume Next

        Dim Levelx As Integer
        Dim MinHead As Integer
        Dim MaxHead As Integer
        Dim L2 As Integer
        Dim L1 As Integer
        Dim Cap As Boolean
        Dim PrevNo As Integer

        ' Only lines are considered; head rows are neither measured nor deleted.
        Dim gyo() As DataRow = gdtHead.Select("ReportId=" & eTargetReport & " AND ReportNo > 0 AND LineNo > 0", "ReportNo,LineNo")
        If gyo IsNot Nothing Then
            If gyo.Length > 0 Then
                MaxHead = 0
                MinHead = 4
                ' PrevNo holds the ReportNo of the report being measured.
                PrevNo = ThatsNullInt(gyo(0)("ReportNo"), 0)
                L1 = 0
                Do While L1 <= gyo.Length - 1
                    ' Only rows with a name count toward MaxHead, which is the deepest
                    ' first-level-with-text among them; 4 means a named row has no level text.
                    If Len(ThatsNull(gyo(L1)("hName"))) > 0 Then
                        For Levelx = 0 To 3
                            If Len(ThatsNull(gyo(L1)("Level" & Levelx))) > 0 Then
                                Exit For
                            End If
                        Next
                        If MaxHead < Levelx Then
                            MaxHead = Levelx
                        End If
                        If MinHead > Levelx Then
                            MinHead = Levelx
                        End If
                    End If

                    L1 = L1 + 1
                    ' Cap marks that the row just measured was the last of its report, either at
                    ' the end of gyo or when the next row's ReportNo differs.
                    If L1 > gyo.Length - 1 Then
                        Cap = True
                    ElseIf PrevNo <> ThatsNullInt(gyo(L1)("ReportNo"), 0) Then
                        Cap = True
                    Else
                        Cap = False
                    End If

                    If Cap Then
                        ' The report's lines are selected again, so the rewrite below covers every
                        ' line of the finished report.
                        Dim myGyo() As DataRow = gdtHead.Select("ReportId=" & eTargetReport & " AND ReportNo = " & PrevNo & " AND LineNo > 0", "ReportNo,LineNo")
                        If myGyo IsNot Nothing Then
                            If myGyo.Length > 0 Then
                                For L2 = 0 To myGyo.Length - 1
                                    For Levelx = 0 To 3
                                        If Len(ThatsNull(myGyo(L2)("Level" & Levelx))) > 0 Then
                                            Exit For
                                        End If
                                    Next
                                    ' Each line is compared with MaxHead using the index of its
                                    ' first level with text.
                                    If Levelx = MaxHead Then
                                        If MaxHead < 4 Then
                                            If MaxHead = Levelx Then
                                                MaxHead = Levelx
                                                ' Lines at the MaxHead level lose their heading,
                                                ' which replaces hName, and all four levels are
                                                ' cleared. When MaxHead is 4, no line is rewritten.
                                                myGyo(L2)("hName") = myGyo(L2)("Level" & Levelx)
                                                For Levelx = 0 To 3
                                                    myGyo(L2)("Level" & Levelx) = ""
                                                Next
                                            End If
                                        End If
                                    ElseIf MaxHead > Levelx Then
                                        ' Lines whose first level with text is shallower than
                                        ' MaxHead are deleted; deeper lines are kept. Example:
                                        ' Level0 "H" above a line with Level1 "S" and hName "n"
                                        ' gives MaxHead 1; "H" is deleted and the second line ends
                                        ' with hName "S".
                                        myGyo(L2).Delete()
                                    End If
                                Next
                            End If
                        End If
                        ' The maximum is reset so each report is measured on its own.
                        MaxHead = 0
                        MinHead = 4
                    End If

                    If L1 <= gyo.Length - 1 Then
                        PrevNo = ThatsNullInt(gyo(L1)("ReportNo"), 0)
                    End If

                Loop
            End If
        End If

        If Err.Number <> 0 Then Err.Clear()

    End Sub
    '=============================================================================
    '=============================================================================
    Private Sub SetMdbStreamHeadSpecialZeroUnit(eTargetReport As EnumReport)
        On Error Resume Next

        Dim HeadQuantity As Decimal
        ' Unlike the other routines, this selection includes head rows (LineNo 0), because they
        ' set the quantity rule for their lines.
        Dim gyo() As DataRow = gdtHead.Select("ReportId=" & eTargetReport & " AND ReportNo > 0 AND LineNo >= 0", "ReportNo,LineNo")
        If gyo IsNot Nothing Then
            If gyo.Length > 0 Then
                For I = 0 To gyo.Length - 1
                    ' Rows are in ReportNo, LineNo order, so each report's LineNo 0 row comes
                    ' before its lines and sets HeadQuantity for them. Example: header quantity 0
                    ' becomes 1 and every line below gets quantity 0; header quantity 5 changes
                    ' nothing.
                    Select Case ThatsNullNum(gyo(I)("LineNo"), 0)
                        Case Is < 0

                        Case 0
                            HeadQuantity = ThatsNullNum(gyo(I)("Quantity1"), 0)
                            If HeadQuantity = 0 Then
                                ' A head with no quantity is shown with quantity 1.
                                gyo(I)("Quantity1") = 1
                            End If
                        Case Is > 0
                            ' HeadQuantity keeps the value read before the header was set to 1. A
                            ' report without a LineNo 0 row uses the previous report's value, or 0
                            ' for the first report.
                            If HeadQuantity = 0 Then
                                gyo(I)("Quantity1") = 0
                            End If
                    End Select
                Next
            End If
        End If

        If Err.Number <> 0 Then Err.Clear()

    End Sub
#End Region

End Class
