' These routines regroup the gdtHead rows of one report, selected by ReportId and ordered by
' ReportNo then LineNo. In each routine a row with LineNo 0 acts as the parent item, and the
' LineNo>0 rows after it are its detail lines. Condition text spread over detail rows is gathered
' into the parent's Temp2. The rows that supplied it are then deleted or have their fields
' blanked. Four routines run under On Error Resume Next, so a failing statement is skipped and the
' loop goes on. The last routine runs a second pass with a fresh Select after the first pass has
' changed the rows.
Option Strict Off
Option Explicit On

Imports System.Text.RegularExpressions
Imports C1.C1Zip


Partial Friend Class ClassPdfDef

    ''' <summary>
    ''' Package items. The first loop decides whether numbered condition entries are stored one per
    ''' row or run together in one cell. The second loop folds those entries into the parent's
    ''' Temp2, moves an "SP" prefix into Outline1, and can take the parent's quantity and unit from
    ''' a "合計" row.
    ''' </summary>
    Private Sub SetMdbStreamHeadSpecialPackageTotikairyo2022(ByVal eTargetReport As EnumReport)
        On Error Resume Next
        Dim i, lParent As Integer
        Dim sConditions, sLevel0 As String
        Dim drPdfs() As DataRow
        sConditions = ""
        sLevel0 = ""
        Dim bFlag As Boolean = True
        ' Ordering by ReportNo then LineNo puts each parent directly before its detail rows, which
        ' the second loop relies on when it remembers lParent.
        drPdfs = gdtHead.Select("ReportId=" & eTargetReport, "ReportNo,LineNo")
        If drPdfs Is Nothing = False AndAlso drPdfs.Length > 0 Then
            For j As Integer = 0 To drPdfs.Length - 1
                If ThatsNullInt(drPdfs(j).Item("ReportNo"), 0) > 0 Then
                    If ThatsNullInt(drPdfs(j).Item("LineNo"), 0) > 0 Then
                        ' Only detail rows whose hName begins with one or two digits followed by
                        ' ")" count as numbered condition entries.
                        If ThatsNull(drPdfs(j).Item("hName")) Like "#)*" OrElse ThatsNull(drPdfs(j).Item("hName")) Like "##)*" Then
                            Dim sTemp As String = ThatsNull(drPdfs(j).Item("hName")) & ThatsNull(drPdfs(j).Item("Temp1"))
                            Dim m0 As Match = Regex.Match(sTemp, "^\d+")
                            If m0.Success Then
                                ' With hName "1)" and Temp1 "A 2)B", sTemp is "1)A 2)B" and m0 is
                                ' "1". Finding " 2)" shows that the next entry shares the cell, so
                                ' bFlag becomes False and the second loop must split the text
                                ' itself.
                                If sTemp.IndexOf(" " & (ThatsNullInt(m0.Value, 0) + 1).ToString & ")") > -1 Then
                                    bFlag = False
                                    Exit For
                                End If
                            End If
                            ' The counter stops the sampling after eleven numbered rows. If none
                            ' of them holds its successor number, bFlag stays True.
                            i = i + 1
                            If i > 10 Then
                                Exit For
                            End If
                        End If
                    End If
                End If
            Next
            ' While lParent is -1, no parent has been seen, and the ElseIf below ignores detail
            ' rows.
            lParent = -1
            For j As Integer = 0 To drPdfs.Length - 1
                If ThatsNullInt(drPdfs(j).Item("ReportNo"), 0) > 0 Then
                    If ThatsNullInt(drPdfs(j).Item("LineNo"), 0) = 0 Then
                        If ThatsNull(drPdfs(j).Item("hName")).Trim.StartsWith("SP ") OrElse ThatsNull(drPdfs(j).Item("hName")).Trim.StartsWith("SP") Then
                            Dim SP As String = ""
                            ' "SP " is tested first so that the space is stripped with the prefix.
                            ' Otherwise only the two letters are cut, so "SP 舗装" and "SP舗装" both
                            ' become "舗装".
                            If ThatsNull(drPdfs(j).Item("hName")).Trim.StartsWith("SP ") Then
                                SP = "SP "
                            Else
                                SP = "SP"
                            End If
                            drPdfs(j).Item("hName") = ThatsNull(drPdfs(j).Item("hName")).Trim.Substring(SP.Length)
                            drPdfs(j).Item("IsPackage") = 1
                            ' This filter matches on UserCode and UserCodeType without ReportId,
                            ' so detail rows of other reports with the same codes are changed too.
                            Dim drs As DataRow() = gdtHead.Select("UserCode=" & ThatsNullInt(drPdfs(j).Item("UserCode"), 0).ToString & " AND UserCodeType=" & ThatsNullInt(drPdfs(j).Item("UserCodeType"), 0).ToString & " AND LineNo>0")
                            For k As Integer = 0 To drs.Length - 1
                                If ThatsNull(drs(k).Item("hName")).StartsWith(SP) Then
                                    ' The prefix leaves hName and " SP" is appended to Outline1,
                                    ' so an empty Outline1 becomes "SP".
                                    drs(k).Item("hName") = ThatsNull(drs(k).Item("hName")).Trim.Substring(SP.Length)
                                    drs(k).Item("Outline1") = (ThatsNull(drs(k).Item("Outline1")) & " SP").Trim
                                End If
                            Next
                        End If
                        ' The item's Level0 is kept in sLevel0 and cleared. The next "合計" row
                        ' compares its unit against it.
                        If ThatsNull(drPdfs(j).Item("Level0")) <> "" Then
                            sLevel0 = ThatsNull(drPdfs(j).Item("Level0"))
                            drPdfs(j).Item("Level0") = ""
                        Else
                            sLevel0 = ""
                        End If

                        ' The saved parent index and a cleared sConditions mean conditions never
                        ' carry from one item into the next.
                        lParent = j
                        sConditions = ""
                    ElseIf lParent > -1 Then
                        If ThatsNull(drPdfs(j).Item("hName")) Like "#)*" OrElse ThatsNull(drPdfs(j).Item("hName")) Like "##)*" Then
                            If bFlag Then
                                ' Per-row form: each entry becomes "hName = Temp1", plus "hStand =
                                ' Temp2" when hStand is present.
                                sConditions = sConditions & vbCrLf & ThatsNull(drPdfs(j).Item("hName")) & " = " & ThatsNull(drPdfs(j).Item("Temp1"))
                                If ThatsNull(drPdfs(j).Item("hStand")) <> "" Then
                                    sConditions = sConditions & vbCrLf & ThatsNull(drPdfs(j).Item("hStand")) & " = " & ThatsNull(drPdfs(j).Item("Temp2"))
                                End If
                            Else
                                ' Run-together form: for k from m0+4 down to m0+1, a line break is
                                ' inserted after the space before " k)". So "1)A 2)B 3)C" becomes
                                ' three lines, and at most four following entries are split off.
                                Dim sTemp As String = ThatsNull(drPdfs(j).Item("hName")) & ThatsNull(drPdfs(j).Item("Temp1"))
                                Dim m0 As Match = Regex.Match(sTemp, "^\d+")
                                If m0.Success Then
                                    Dim i0 As Integer = ThatsNullInt(m0.Value, 0)
                                    Dim i1 As Integer = i0 + 4
                                    For k As Integer = i1 To i0 + 1 Step -1
                                        Dim i2 As Integer = sTemp.IndexOf(" " & k.ToString & ")")
                                        If i2 > -1 Then
                                            sTemp = sTemp.Substring(0, i2 + 1) & vbCrLf & sTemp.Substring(i2 + 1)
                                        End If
                                    Next
                                End If
                                ' A full-width colon inside the entry text becomes " = ", matching
                                ' the separator used in the per-row form.
                                sConditions = sConditions & vbCrLf & sTemp.Replace("：", " = ")
                                If ThatsNull(drPdfs(j).Item("hStand")) <> "" Then
                                    sTemp = ThatsNull(drPdfs(j).Item("hStand")) & ThatsNull(drPdfs(j).Item("Temp2"))
                                    m0 = Regex.Match(sTemp, "^\d+")
                                    If m0.Success Then
                                        Dim i0 As Integer = ThatsNullInt(m0.Value, 0)
                                        Dim i1 As Integer = i0 + 4
                                        For k As Integer = i1 To i0 + 1 Step -1
                                            Dim i2 As Integer = sTemp.IndexOf(" " & k.ToString & ")")
                                            If i2 > -1 Then
                                                sTemp = sTemp.Substring(0, i2 + 1) & vbCrLf & sTemp.Substring(i2 + 1)
                                            End If
                                        Next
                                    End If
                                    sConditions = sConditions & vbCrLf & sTemp.Replace("：", " = ")
                                End If
                            End If
                            ' sConditions always starts with vbCrLf, so Substring(2) drops it. The
                            ' parent's Temp2 is rewritten from sConditions after each entry rather
                            ' than appended to.
                            If sConditions <> "" Then drPdfs(lParent).Item("Temp2") = sConditions.Substring(2)
                            ' The entry row is removed once its text lives in the parent.
                            drPdfs(j).Delete()
                        Else
                            If ThatsNull(drPdfs(j).Item("hName")).Trim = "" Then
                                ' Unnumbered rows with a blank hName are control rows, handled by
                                ' their trimmed hStand.
                                Select Case ATrim(ThatsNull(drPdfs(j).Item("hStand")))
                                    Case ""
                                        drPdfs(j).Delete()
                                    Case "合計"
                                        '前回分のうち、算出数量だけ、次のTotalへ足し込む。
                                        If sLevel0 <> "" Then
                                            ' Both full-width and half-width spaces are removed
                                            ' before the tab-separated "算出数量" pattern is tried.
                                            ' RegFind index 0 is compared with "TRUE", and indexes
                                            ' 2 and 3 supply the number and unit text.
                                            Dim sShosai As String = ThatsNull(drPdfs(j).Item("Outline1")).Replace("　", "").Replace(" ", "")
                                            If sShosai <> "" Then
                                                If RegFind(sShosai, "算出数量" & vbTab & "\d+" & vbTab & ".*", 0) = "TRUE" Then
                                                    Dim nNum As Decimal = ThatsNullNum(RegFind(sShosai, "算出数量" & vbTab & "\d+" & vbTab & ".*", 2), 0)
                                                    Dim sUnit As String = RegFind(sShosai, "算出数量" & vbTab & "\d+" & vbTab & ".*", 3)
                                                    ' The parent changes only when the number is
                                                    ' positive, a unit was found and it differs from the
                                                    ' parent's original Level0. With sLevel0 "式", sUnit
                                                    ' "m" and nNum 12, Quantity1 comes from 12 and hUnit
                                                    ' becomes "m"; if sUnit were "式", nothing changes.
                                                    If nNum > 0 AndAlso sUnit <> "" AndAlso sLevel0 <> sUnit Then
                                                        drPdfs(lParent).Item("Quantity1") = GetNumInText(ThatsNull(nNum))
                                                        drPdfs(lParent).Item("hUnit") = sUnit
                                                    End If
                                                End If
                                            End If
                                        End If
                                        drPdfs(j).Delete()
                                    ' Other hStand values leave the blank-named row as it is.
                                    Case Else
                                End Select
                            Else
                                ' Named non-condition rows stay as ordinary lines, but their Temp1
                                ' and Temp2 are emptied so no condition text prints on them.
                                drPdfs(j).Item("Temp1") = ""
                                drPdfs(j).Item("Temp2") = ""
                            End If
                        End If
                    End If
                End If
            Next

        End If

        '----------------------------------------------------------------------
        If Err.Number <> 0 Then
            Err.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Rows between a parent and its first total-type row stay as plain lines. Every row after that
    ''' total is a condition row whose Level0–Level3 text is appended to the parent's Temp2.
    ''' </summary>
    Private Sub SetMdbStreamHeadSpecialConditionKyoto2021(ByVal eTargetReport As EnumReport)
        On Error Resume Next
        Dim j, lProject As Integer
        Dim drPdfs() As DataRow
        drPdfs = gdtHead.Select("ReportId=" & eTargetReport, "ReportNo,LineNo")
        Dim bIns As Boolean
        If drPdfs Is Nothing = False AndAlso drPdfs.Length > 0 Then
            lProject = -1
            For k As Integer = 0 To drPdfs.Length - 1
                If ThatsNullInt(drPdfs(k).Item("ReportNo"), 0) > 0 Then
                    If ThatsNullInt(drPdfs(k).Item("LineNo"), 0) = 0 Then
                        lProject = k
                        ' bIns True marks the plain-line section that directly follows a parent.
                        bIns = True
                    Else
                        ' Rows named "計" or "諸雑費（丸め）", or containing "単位当たり", are deleted.
                        ' Clearing bIns sends every later row of this item into the condition
                        ' branch.
                        If ThatsNull(drPdfs(k).Item("hName")) = "計" OrElse ThatsNull(drPdfs(k).Item("hName")) = "諸雑費（丸め）" OrElse ThatsNull(drPdfs(k).Item("hName")).IndexOf("単位当たり") > -1 Then
                            drPdfs(k).Delete()
                            bIns = False
                        ElseIf bIns = True Then
                            ' Plain lines keep their name and numbers, but their hierarchy and
                            ' temp text are blanked.
                            drPdfs(k).Item("Level0") = ""
                            drPdfs(k).Item("Level1") = ""
                            drPdfs(k).Item("Level2") = ""
                            drPdfs(k).Item("Level3") = ""
                            drPdfs(k).Item("Temp1") = ""
                            drPdfs(k).Item("Temp2") = ""
                        Else
                            'br0は仕様条件だけ残したいので、エントリ
                            Dim br0() As String = ThatsNull(drPdfs(k).Item("Temp1")).Replace("[条件]", "").Replace(vbCrLf, vbLf).Split(vbLf)
                            Dim br1() As String = ThatsNull(drPdfs(k).Item("Temp2")).Replace("[条件]", "").Replace(vbCrLf, vbLf).Split(vbLf)
                            'エントリ上、番号がくっついている所を除く。
                            For i3 As Integer = 0 To br1.Length - 1
                                If br1(i3).Length > 0 Then
                                    ' If a Temp2 line's last non-blank character is neither a
                                    ' digit nor ".", one character is cut from its end. So "10m"
                                    ' becomes "10", while "2.5" stays as it is.
                                    Dim sEnd As String = br1(i3).Trim.Substring(br1(i3).Trim.Length - 1, 1)
                                    If Not IsNumeric(sEnd) AndAlso sEnd <> "." Then
                                        br1(i3) = br1(i3).TrimEnd.Substring(0, br1(i3).TrimEnd.Length - 1)
                                    End If
                                End If
                            Next
                            Dim sNames() As String = New String() {"Level0", "Level1", "Level2", "Level3"}
                            Dim sAddTemp2 As String = ""
                            For i2 As Integer = 0 To 3
                                Dim sHierarchy As String = ThatsNull(drPdfs(k).Item(sNames(i2)))
                                ' Empty level texts are skipped, as are those starting with "[条件]"
                                ' or ending in "号仕訳表".
                                If sHierarchy.Length > 0 AndAlso Not sHierarchy.StartsWith("[条件]") AndAlso Not sHierarchy.Trim.EndsWith("号仕訳表") Then
                                    sHierarchy = sHierarchy.Replace("[", vbCrLf & "[")
                                    For k2 As Integer = 0 To br0.Length - 1
                                        If br0(k2).Length > 0 Then
                                            ' A trailing space is added after every Temp1 label
                                            ' and Temp2 value found in the text. For example,
                                            ' "幅員3.0m" with label "幅員" reads "幅員 3.0m".
                                            sHierarchy = sHierarchy.Replace(br0(k2), br0(k2) & " ")
                                        End If
                                    Next
                                    For k2 As Integer = 0 To br1.Length - 1
                                        If br1(k2).Length > 0 Then
                                            sHierarchy = sHierarchy.Replace(br1(k2), br1(k2) & " ")
                                        End If
                                    Next
                                    If sHierarchy <> "" Then sAddTemp2 = sAddTemp2 & sHierarchy
                                End If
                            Next
                            ' Unlike the package routine, this appends to the parent's existing
                            ' Temp2, so several condition rows build up in order.
                            Dim sTemp2 As String = ThatsNull(drPdfs(lProject).Item("Temp2")) & sAddTemp2
                            If sTemp2.StartsWith(vbCrLf) Then sTemp2 = sTemp2.Substring(2)
                            drPdfs(lProject).Item("Temp2") = sTemp2
                            drPdfs(k).Delete()
                        End If
                    End If
                End If
            Next
        End If

        '----------------------------------------------------------------------
        If Err.Number <> 0 Then
            Err.Clear()
        End If
    End Sub

    Private Sub SetMdbStreamHeadSpecialConditionSaitama2022(ByVal eTargetReport As EnumReport)
        On Error Resume Next
        Dim j, lProject As Integer
        Dim drPdfs() As DataRow
        drPdfs = gdtHead.Select("ReportId=" & eTargetReport, "ReportNo,LineNo")
        Dim bIns As Boolean
        If drPdfs Is Nothing = False AndAlso drPdfs.Length > 0 Then
            lProject = -1
            For k As Integer = 0 To drPdfs.Length - 1
                If ThatsNullInt(drPdfs(k).Item("ReportNo"), 0) > 0 Then
                    If ThatsNullInt(drPdfs(k).Item("LineNo"), 0) = 0 Then
                        lProject = k
                        bIns = True
                    Else
                        If ThatsNull(drPdfs(k).Item("hName")) = "合　計" Then
                            drPdfs(k).Delete()
                            bIns = False
                        ElseIf bIns = True Then
                            drPdfs(k).Item("Level0") = ""
                            drPdfs(k).Item("Level1") = ""
                            drPdfs(k).Item("Level2") = ""
                            drPdfs(k).Item("Level3") = ""
                            drPdfs(k).Item("Temp1") = ""
                            drPdfs(k).Item("Temp2") = ""
                            ' Temp3 is blanked too, because this layout uses three text columns.
                            drPdfs(k).Item("Temp3") = ""
                        Else
                            'Temp4～Temp6に座標情報があるはず。
                            Dim br0() As String = (vbCrLf & ThatsNull(drPdfs(k).Item("Temp1"))).Replace(vbCrLf, vbLf).Split(vbLf)
                            Dim br1() As String = ThatsNull(drPdfs(k).Item("Temp2")).Replace(vbCrLf, vbLf).Split(vbLf)
                            Dim br2() As String = ThatsNull(drPdfs(k).Item("Temp3")).Replace(vbCrLf, vbLf).Split(vbLf)
                            Dim sResult As String = ""
                            If br0.Length > 1 Then
                                ' The lists from Temp4–Temp6 are compared by value index-for-index
                                ' with the text lines. A Temp2 or Temp3 line belongs to the last
                                ' Temp1 line whose value does not exceed its own.
                                Dim lns0 As List(Of Integer) = GetTextConLineYList("0,0" & vbCrLf & ThatsNull(drPdfs(k).Item("Temp4")))
                                Dim lns1 As List(Of Integer) = GetTextConLineYList(ThatsNull(drPdfs(k).Item("Temp5")))
                                Dim lns2 As List(Of Integer) = GetTextConLineYList(ThatsNull(drPdfs(k).Item("Temp6")))
                                Dim i1_ As Integer = lns1.Count - 1
                                Dim i2_ As Integer = lns2.Count - 1
                                ' Walking backward, lines are prepended so the output keeps
                                ' top-down order. With lns0 {0,100,200} and lns1 {50,120,210}, the
                                ' 210 line goes with label 200, the 120 line with label 100, and
                                ' index 0 is never read.
                                For i0 As Integer = lns0.Count - 1 To 1 Step -1
                                    Dim s0 As String = br0(i0)
                                    Dim s1 As String = ""
                                    Dim s2 As String = ""
                                    While i1_ >= 1 AndAlso lns0(i0) <= lns1(i1_)
                                        s1 = br1(i1_) & s1
                                        i1_ = i1_ - 1
                                    End While
                                    While i2_ >= 1 AndAlso lns0(i0) <= lns2(i2_)
                                        s2 = br2(i2_) & s2
                                        i2_ = i2_ - 1
                                    End While
                                    ' Each label yields "label:names = values", where names and
                                    ' values are the concatenated Temp2 and Temp3 lines assigned
                                    ' to it.
                                    sResult = s0 & ":" & s1 & " = " & s2 & vbCrLf & sResult
                                Next
                                ' The final vbCrLf left by the prepending is trimmed.
                                If sResult.Length > 0 Then sResult = sResult.Substring(0, sResult.Length - 2)
                            End If
                            ' The parent's Temp2 is replaced, not appended to, by each condition
                            ' row's result.
                            drPdfs(lProject).Item("Temp2") = sResult
                            drPdfs(k).Delete()
                        End If
                    End If
                End If
            Next
        End If

        '----------------------------------------------------------------------
        If Err.Number <> 0 Then
            Err.Clear()
        End If
    End Sub

    ''' <summary>
    ''' The condition section starts at the first detail row whose trimmed hName begins "条件名称" and
    ''' lasts until the next parent. Temp1 names and Temp3 values are paired line by line into the
    ''' parent's Temp2.
    ''' </summary>
    Private Sub SetMdbStreamHeadSpecialConditionTakayamasi2024(ByVal eTargetReport As EnumReport)
        On Error Resume Next
        Dim j, lProject As Integer
        Dim drPdfs() As DataRow
        drPdfs = gdtHead.Select("ReportId=" & eTargetReport, "ReportNo,LineNo")
        Dim bIns As Boolean
        If drPdfs Is Nothing = False AndAlso drPdfs.Length > 0 Then
            lProject = -1
            For k As Integer = 0 To drPdfs.Length - 1
                If ThatsNullInt(drPdfs(k).Item("ReportNo"), 0) > 0 Then
                    If ThatsNullInt(drPdfs(k).Item("LineNo"), 0) = 0 Then
                        lProject = k
                        ' At each parent the section flag resets. Any Temp2 text of the parent
                        ' moves onto the end of hStand, so Temp2 is free to collect conditions.
                        bIns = False
                        If ThatsNull(drPdfs(k).Item("Temp2")) <> "" Then
                            drPdfs(k).Item("hStand") = (ThatsNull(drPdfs(k).Item("hStand")) & " " & ThatsNull(drPdfs(k).Item("Temp2"))).Trim
                            drPdfs(k).Item("Temp2") = ""
                        End If
                    ElseIf bIns = True OrElse ATrim(ThatsNull(drPdfs(k).Item("hName"))).StartsWith("条件名称") Then
                        bIns = True
                        Dim br0() As String = ThatsNull(drPdfs(k).Item("Temp1")).Replace(vbCrLf, vbLf).Split(vbLf)
                        Dim br2() As String = ThatsNull(drPdfs(k).Item("Temp3")).Replace(vbCrLf, vbLf).Split(vbLf)
                        Dim sResult As String = ""
                        ' Pairing needs equal line counts in Temp1 and Temp3. Otherwise the row is
                        ' still deleted but adds nothing.
                        If br0.Length > 0 AndAlso br0.Length = br2.Length Then
                            Dim j0 As Integer = 0
                            ' A leading "条件名称" heading line is skipped together with its Temp3
                            ' counterpart.
                            If ATrim(br0(0)).StartsWith("条件名称") Then j0 = 1
                            For i2 As Integer = j0 To br0.Length - 1
                                ' Temp1 "条件名称/A/B" with Temp3 "x/1/2" appends "A=1" and "B=2" on
                                ' separate lines. Here "=" has no surrounding spaces.
                                sResult = sResult & vbCrLf & ThatsNull(br0(i2)) & "=" & ThatsNull(br2(i2))
                            Next
                            Dim sTemp2 As String = ThatsNull(drPdfs(lProject).Item("Temp2")) & sResult
                            If sTemp2.StartsWith(vbCrLf) Then sTemp2 = sTemp2.Substring(2)
                            drPdfs(lProject).Item("Temp2") = sTemp2
                        End If
                        drPdfs(k).Delete()
                    Else
                        Select Case ThatsNull(drPdfs(k).Item("hStand"))
                            ' Before the condition section, total and per-unit rows are dropped,
                            ' with "合計" accepted with or without a full-width space. Other rows
                            ' stay, with Temp1–Temp3 cleared.
                            Case "合　計", "単位当り", "合計"
                                drPdfs(k).Delete()
                            Case Else
                                drPdfs(k).Item("Temp1") = "" : drPdfs(k).Item("Temp2") = "" : drPdfs(k).Item("Temp3") = ""
                        End Select
                    End If
                End If
            Next
        End If

        '----------------------------------------------------------------------
        If Err.Number <> 0 Then
            Err.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Without On Error Resume Next, an exception here propagates to the caller.
    ''' </summary>
    Private Sub SetMdbStreamHeadSpecialConditionShiga2025(ByVal eTargetReport As EnumReport)
        Dim l As Integer
        ' The pattern is not anchored, so "J" plus two digits and a space anywhere in hName
        ' matches, and a lower-case "j" matches too.
        Dim rRegEx As New Regex("J\d\d .*", RegexOptions.IgnoreCase)
        Dim drPdfs() As DataRow
        drPdfs = gdtHead.Select("ReportId=" & eTargetReport, "ReportNo,LineNo")
        If drPdfs Is Nothing = False AndAlso drPdfs.Length > 0 Then
            l = -1
            For i As Integer = 0 To drPdfs.Length - 1
                If ThatsNullInt(drPdfs(i).Item("ReportNo"), 0) > 0 Then
                    If ThatsNullInt(drPdfs(i).Item("LineNo"), 0) = 0 Then
                        If l > -1 Then
                            '本来はいらないが、最後に全角が入るバグがあった。
                            If ThatsNull(drPdfs(l).Item("TEMP2")).StartsWith(vbCrLf) Then drPdfs(l).Item("TEMP2") = ThatsNull(drPdfs(l).Item("TEMP2")).Substring(2)
                        End If
                        ' l is the index of the current parent. Its leading vbCrLf is removed when
                        ' the next parent arrives, because every Jouken starts with vbCrLf.
                        l = i
                    Else
                        If l > -1 Then
                            If Not rRegEx.Match(ThatsNull(drPdfs(i).Item("hName"))).Success Then
                            Else
                                '注入等は何も入っていないので、[条件]用を条件にもコピーする。
                                'コピーできない場合もあり模様（ランプリヒ）
                                drPdfs(i).Item("Musi") = mlMUSI_ON_THIS
                                ' Temp1 lines serve as labels. A non-empty level text that starts
                                ' with a label is split into label and remainder, and the first
                                ' matching label wins. For example, Level1 "幅員 3.0m" with label
                                ' "幅員" gives "幅員 = 3.0m".
                                Dim sLabels As String() = Split(ThatsNull(drPdfs(i).Item("Temp1")), vbCrLf)
                                If sLabels.Length > 0 Then
                                    Dim sLevels As String() = {ThatsNull(drPdfs(i).Item("Level0")),
                                                               ThatsNull(drPdfs(i).Item("Level1")),
                                                               ThatsNull(drPdfs(i).Item("Level2")),
                                                               ThatsNull(drPdfs(i).Item("Level3"))
                                                              }
                                    Dim Jouken As String = ""
                                    For j0 As Integer = 0 To sLevels.Length - 1
                                        If sLevels(j0) <> "" Then
                                            For k As Integer = 0 To sLabels.Length - 1
                                                If sLabels(k) <> "" Then
                                                    If sLevels(j0).StartsWith(sLabels(k)) Then
                                                        Jouken = Jouken & vbCrLf & sLabels(k).Trim & " = " & sLevels(j0).Substring(sLabels(k).Length).Trim
                                                        Exit For
                                                    End If
                                                End If
                                            Next
                                        End If
                                    Next
                                    ' The built conditions are appended to whatever the parent's
                                    ' TEMP2 already holds.
                                    drPdfs(l).Item("TEMP2") = ThatsNull(drPdfs(l).Item("TEMP2")) & Jouken
                                End If
                            End If
                            ' Every detail row under a parent has its level and temp fields
                            ' blanked, whether or not its hName matched.
                            drPdfs(i).Item("Level0") = ""
                            drPdfs(i).Item("Level1") = ""
                            drPdfs(i).Item("Level2") = ""
                            drPdfs(i).Item("Level3") = ""
                            drPdfs(i).Item("Temp1") = ""
                            drPdfs(i).Item("Temp2") = ""
                            drPdfs(i).Item("Temp3") = ""
                        End If
                    End If
                End If
            Next
        End If
        ' The last parent never meets a following parent inside the loop, so its leading vbCrLf is
        ' handled here.
        If l > -1 Then
            '本来はいらないが、最後に全角が入るバグがあった。
            If ThatsNull(drPdfs(l).Item("TEMP2")).StartsWith(vbCrLf) Then drPdfs(l).Item("TEMP2") = ThatsNull(drPdfs(l).Item("TEMP2")).Substring(2)
        End If

        ' A fresh Select reads the rows again after the first pass.
        drPdfs = gdtHead.Select("ReportId=" & eTargetReport, "ReportNo,LineNo")
        If drPdfs Is Nothing = False AndAlso drPdfs.Length > 0 Then
            l = -1
            For i As Integer = 0 To drPdfs.Length - 1
                If ThatsNullInt(drPdfs(i).Item("ReportNo"), 0) > 0 Then
                    If ThatsNullInt(drPdfs(i).Item("LineNo"), 0) = 0 Then
                        Select Case ThatsNull(drPdfs(i).Item("hName"))
                            Case "交通誘導警備員Ａ"
                                ' For these parent names with unit "人日", Temp2 becomes "条件なし" and
                                ' replaces any conditions the first pass collected.
                                If ThatsNull(drPdfs(i).Item("hUnit")) = "人日" Then
                                    drPdfs(i).Item("Temp2") = "条件なし"
                                End If
                            Case "交通誘導警備員Ｂ"
                                If ThatsNull(drPdfs(i).Item("hUnit")) = "人日" Then
                                    drPdfs(i).Item("Temp2") = "条件なし"
                                End If
                            Case Else
                        End Select
                    End If
                End If
            Next
        End If

        If Err.Number <> 0 Then
            Err.Clear()
        End If
    End Sub

End Class
