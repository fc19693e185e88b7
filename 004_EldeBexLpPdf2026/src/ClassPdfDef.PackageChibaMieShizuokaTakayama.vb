' Reshapes the rows of one report in the shared table gdtHead, each routine merging grouped rows
' in its own way. Each routine selects the rows whose ReportId matches the given enum, usually
' sorted by ReportNo then LineNo. It folds detail text into a group's head row, mostly into its
' Temp2 column, and then clears, splits or deletes the detail rows. Rows removed with Delete no
' longer match a later Select, which is why some routines select again before a second pass. Every
' routine runs under On Error Resume Next, so a failing statement is skipped and the error is
' cleared on exit.
Option Strict Off
Option Explicit On

Partial Class ClassPdfDef
    ''' <summary>
    ''' Folds condition lines into each group's head row. A row with LineNo 0 opens a group and
    ''' nFirst keeps its index. bJoken turns on once a detail row's hName holds one of the three
    ''' marker strings. From then on each detail row is flagged with mlMUSI_ON_THIS. When its Level0
    ''' starts with a capital letter and "=", its non-empty texts are appended to the head's TEMP2,
    ''' one per line.
    ''' </summary>
    Private Sub SetMdbStreamHeadSpecialPackageChiba2021(eTargetReport As ClassPdfDef.EnumReport)
        On Error Resume Next

        Dim aHDRs() As DataRow
        Dim i As Integer
        Dim nFirst As Integer
        Dim bJoken As Boolean

        ' The enum is concatenated as its number, giving a filter such as ReportId=3. Sorting by
        ' ReportNo then LineNo puts each head row (LineNo 0) before its details.
        aHDRs = gdtHead.Select("ReportId=" & eTargetReport, "ReportNo,LineNo")
        If aHDRs Is Nothing = False AndAlso aHDRs.Length > 0 Then
            nFirst = -1
            For i = 0 To aHDRs.Length - 1
                With aHDRs(i)
                    If ThatsNullInt(.Item("ReportNo"), 0) > 0 Then
                        If ThatsNullInt(.Item("LineNo"), 0) = 0 Then
                            ' Before switching to a new head, the previous head's TEMP2 loses the
                            ' CRLF that each appended block begins with. Only the first such CRLF
                            ' sits at the front; the others remain as line breaks.
                            If nFirst > -1 Then
                                If ThatsNull(aHDRs(nFirst).Item("TEMP2")).StartsWith(vbCrLf) Then aHDRs(nFirst).Item("TEMP2") = ThatsNull(aHDRs(nFirst).Item("TEMP2")).Substring(2)
                            End If
                            nFirst = i
                            ' A head's TEMP3 is moved onto the end of hStand after a space, then
                            ' emptied so the text is not kept twice. If hStand is empty, Trim
                            ' removes the space and only the TEMP3 text is left.
                            If ThatsNull(.Item("TEMP3")) <> "" Then
                                .Item("hStand") = (ThatsNull(.Item("hStand")) & " " & ThatsNull(.Item("TEMP3"))).Trim
                                .Item("TEMP3") = ""
                            End If
                            bJoken = False
                        Else
                            If nFirst > -1 Then
                                ' A marker row is flagged but contributes none of its own texts;
                                ' only the rows after it are appended.
                                If ATrim(ThatsNull(.Item("hName"))).IndexOf("＊合計＊") > -1 OrElse ATrim(ThatsNull(.Item("hName"))).IndexOf("＊単位当たり＊") > -1 OrElse ATrim(ThatsNull(.Item("hName"))).IndexOf("＊単位当り＊") > -1 Then
                                    .Item("Musi") = mlMUSI_ON_THIS
                                    bJoken = True
                                ElseIf bJoken = True Then
                                    .Item("Musi") = mlMUSI_ON_THIS
                                    If ThatsNull(.Item("Level0")) <> "" Then
                                        Dim bHitLevel0 As Boolean = False
                                        Dim sWork As String = ThatsNull(.Item("Level0")).Trim
                                        For j = 0 To 25
                                            ' Chr(Asc("A") + j) runs from A to Z, so a trimmed
                                            ' Level0 such as "B=10" qualifies while "b=10" or
                                            ' "=10" does not.
                                            If sWork.StartsWith(Chr(Asc("A") + j) & "=") Then
                                                bHitLevel0 = True
                                                Exit For
                                            End If
                                        Next
                                        If bHitLevel0 = True Then
                                            ' The block starts with CRLF so it becomes a new line
                                            ' in TEMP2. For Level0 "A=1" and Level2 "x", the head
                                            ' gains CRLF "A=1" CRLF "x"; empty fields are skipped.
                                            Dim sTmp As String = vbCrLf & sWork
                                            If ThatsNull(.Item("Level1")).Trim <> "" Then
                                                sTmp = sTmp & vbCrLf & ThatsNull(.Item("Level1")).Trim
                                            End If
                                            If ThatsNull(.Item("Level2")).Trim <> "" Then
                                                sTmp = sTmp & vbCrLf & ThatsNull(.Item("Level2")).Trim
                                            End If
                                            If ThatsNull(.Item("Level3")).Trim <> "" Then
                                                sTmp = sTmp & vbCrLf & ThatsNull(.Item("Level3")).Trim
                                            End If
                                            If ThatsNull(.Item("Temp1")).Trim <> "" Then
                                                sTmp = sTmp & vbCrLf & ThatsNull(.Item("Temp1")).Trim
                                            End If
                                            If ThatsNull(.Item("Temp2")).Trim <> "" Then
                                                sTmp = sTmp & vbCrLf & ThatsNull(.Item("Temp2")).Trim
                                            End If
                                            If sTmp.Length > 0 Then
                                                aHDRs(nFirst).Item("TEMP2") = ThatsNull(aHDRs(nFirst).Item("TEMP2")) & DeleteDoubleSpace(sTmp)
                                            End If
                                        End If
                                    End If
                                End If
                                ' Every detail row after a head is cleared here, flagged or not,
                                ' so its text survives only where it was copied into the head's
                                ' TEMP2.
                                .Item("Level0") = ""
                                .Item("Level1") = ""
                                .Item("Level2") = ""
                                .Item("Level3") = ""
                                .Item("Temp1") = ""
                                .Item("Temp2") = ""
                            End If
                        End If
                    End If
                End With
            Next
        End If
        ' The last group has no following head to trigger the leading-CRLF trim, so the trim is
        ' done once after the loop.
        If nFirst > -1 Then
            If ThatsNull(aHDRs(nFirst).Item("TEMP2")).StartsWith(vbCrLf) Then aHDRs(nFirst).Item("TEMP2") = ThatsNull(aHDRs(nFirst).Item("TEMP2")).Substring(2)
        End If
        If Err.Number <> 0 Then Err.Clear()
    End Sub
    ''' <summary>
    ''' Collapses each run of rows into the row with a positive UserCode that precedes them, then
    ''' renumbers. Walking backward gathers the following detail rows first. When the loop reaches
    ''' the UserCode row, that row receives the gathered text.
    ''' </summary>
    Private Sub SetMdbStreamHeadSpecialPackageMie2021(eTargetReport As ClassPdfDef.EnumReport)
        On Error Resume Next

        Dim aHDRs() As DataRow
        Dim i As Integer
        Dim nLineNo As Integer
        Dim sItem As String = ""
        Dim sMainItem As String = ""

        aHDRs = gdtHead.Select("ReportId=" & eTargetReport, "ReportNo,LineNo")
        If aHDRs Is Nothing = False AndAlso aHDRs.Length > 0 Then
            For i = aHDRs.Length - 1 To 0 Step -1
                With aHDRs(i)
                    If ThatsNullInt(.Item("ReportNo"), 0) > 0 Then
                        If ThatsNull(.Item("hName")) <> "" Then
                            ' Prepending keeps forward order although the loop runs backward.
                            ' Example: forward rows R1 (UserCode 5, hStand "S", hName "A", Temp2
                            ' "1") and R2 (UserCode 0, hName "B", Temp2 "2"). R2 yields CRLF "B=2"
                            ' and is deleted. R1 then ends with Temp2 "A=1" CRLF "B=2" and hName
                            ' "S" CRLF "A=1" CRLF "B=2".
                            sItem = vbCrLf & ThatsNull(.Item("hName")) & "=" & ThatsNull(.Item("Temp2")) & sItem
                        End If
                        If ThatsNull(.Item("hStand")) <> "" Then
                            ' Within an item, a row with a non-empty hStand replaces sMainItem,
                            ' and it takes the lines gathered so far.
                            sMainItem = ThatsNull(.Item("hStand")) & sItem
                        End If
                        ' Only the leading CRLF of sItem is cut; sMainItem keeps the line break
                        ' between hStand and the first gathered line. Both accumulators are reset
                        ' so the next group, which lies earlier in the table, starts empty.
                        If ThatsNullInt(.Item("UserCode"), 0) > 0 Then
                            If sItem <> "" Then sItem = sItem.Substring(2)
                            .Item("hName") = sMainItem
                            .Item("hStand") = ""
                            .Item("Temp2") = sItem
                            .Item("Level3") = ""
                            sItem = ""
                            sMainItem = ""
                        Else
                            ' Every row without a positive UserCode is deleted, whether or not a
                            ' UserCode row before it takes its text.
                            .Delete()
                        End If
                    End If
                End With
            Next
        End If
        ' Deleted rows no longer match Select, so this pass sees only the collapsed rows. It gives
        ' them ReportNo 1, 2, 3 and so on in their old order, each as a head with LineNo 0 and
        ' IsPackage 1.
        aHDRs = gdtHead.Select("ReportId=" & eTargetReport, "ReportNo,LineNo")
        If aHDRs Is Nothing = False AndAlso aHDRs.Length > 0 Then
            nLineNo = 1
            For i = 0 To aHDRs.Length - 1
                With aHDRs(i)
                    If ThatsNullInt(.Item("ReportNo"), 0) > 0 Then
                        .Item("ReportNo") = nLineNo
                        .Item("LineNo") = 0
                        .Item("IsPackage") = 1
                        nLineNo = nLineNo + 1
                    End If
                End With
            Next
        End If
        If Err.Number <> 0 Then Err.Clear()
    End Sub
    ''' <summary>
    ''' Merges rows into heads by hName and UserCode, then reformats each Temp2 as lines of
    ''' name=value pairs. A row with a non-empty hName becomes a head and takes the next ReportNo. A
    ''' later row with an empty hName, or with the head's UserCode, has its hStand and Temp2
    ''' appended to that head and is deleted.
    ''' </summary>
    Private Sub SetMdbStreamHeadSpecialPackageShizuoka2021(eTargetReport As ClassPdfDef.EnumReport)
        On Error Resume Next

        Dim aHDRs() As DataRow
        Dim i As Integer
        Dim nLineNo As Integer
        Dim nFirstLine As Integer
        Dim nHeadUserCode As Integer

        ' Only rows with ReportNo above 0 are taken, ordered by LineNo alone, so the new ReportNo
        ' numbers follow LineNo order rather than the old ReportNo order.
        aHDRs = gdtHead.Select("ReportId=" & eTargetReport & " AND ReportNo>0", "LineNo")
        If aHDRs Is Nothing = False AndAlso aHDRs.Length > 0 Then
            nFirstLine = -1
            nLineNo = 1
            nHeadUserCode = -1
            For i = 0 To aHDRs.Length - 1
                With aHDRs(i)
                    ' Blanking hName sends a row that shares the head's UserCode into the merge
                    ' branch, even when it had its own name. nHeadUserCode starts at -1, so the
                    ' first row cannot match.
                    If nHeadUserCode = ThatsNullInt(.Item("UserCode"), 0) Then
                        .Item("hName") = ""
                    End If
                    ' Rows whose hName begins with the dashed rule are dropped; they neither
                    ' become heads nor are merged.
                    If ThatsNull(.Item("hName")).StartsWith("--------") Then
                        .Delete()
                    ElseIf ThatsNull(.Item("hName")) <> "" Then
                        .Item("ReportNo") = nLineNo
                        .Item("LineNo") = 0
                        .Item("IsPackage") = 1
                        nLineNo = nLineNo + 1
                        nFirstLine = i
                        nHeadUserCode = ThatsNullInt(.Item("UserCode"), 0)
                    Else
                        ' Pieces are appended with no separator. A row with an empty name that
                        ' comes before any head is left as it is.
                        If nFirstLine > -1 Then
                            aHDRs(nFirstLine).Item("hStand") = ThatsNull(aHDRs(nFirstLine).Item("hStand")) & ThatsNull(.Item("hStand"))
                            aHDRs(nFirstLine).Item("TEMP2") = ThatsNull(aHDRs(nFirstLine).Item("TEMP2")) & ThatsNull(.Item("Temp2"))
                            .Delete()
                        End If
                    End If
                End With
            Next
        End If
        aHDRs = gdtHead.Select("ReportId=" & eTargetReport, "ReportNo,LineNo")
        If aHDRs Is Nothing = False AndAlso aHDRs.Length > 0 Then
            Dim nLastUserCode As Integer
            For i = 0 To aHDRs.Length - 1
                With aHDRs(i)
                    If ThatsNullInt(.Item("ReportNo"), 0) > 0 Then
                        Dim sTemp As String = ""
                        Dim sREP1 As String = ""
                        Dim sREP2 As String = ""
                        Dim sTarget As String
                        sTarget = ThatsNull(.Item("Temp2"))
                        Dim nREPLACE As Integer
                        ' Temp2 may end with "&old=new". The text after the first "&" is split at
                        ' its first "=" into sREP1 and sREP2, and only the part before "&" is
                        ' reformatted. With no "=" after "&", the tail is still dropped but
                        ' nothing is replaced.
                        nREPLACE = sTarget.IndexOf("&")
                        If nREPLACE > -1 Then
                            Dim sWORK As String
                            sWORK = sTarget.Substring(nREPLACE + 1)
                            If sWORK.IndexOf("=") > -1 Then
                                sREP1 = sWORK.Substring(0, sWORK.IndexOf("="))
                                sREP2 = sWORK.Substring(sWORK.IndexOf("=") + 1)
                            End If
                            sTarget = sTarget.Substring(0, nREPLACE)
                        End If
                        Dim aWorkItem() As String
                        ' Both "*" and "," separate pieces here. Example: "A=X*B=1,2,C&X=Y" gives
                        ' the pieces A=X, B=1, 2 and C. A=X becomes A=Y, and the joins below yield
                        ' "A=Y" CRLF "B=1,2,C".
                        aWorkItem = sTarget.Replace("*", ",").Split(CChar(","))
                        For j = 0 To aWorkItem.Length - 1
                            If aWorkItem(j) <> "" Then
                                If sREP1 <> "" Then
                                    ' A piece is rewritten when "=" plus sREP1 occurs in it, or in
                                    ' the variant with the listed suffix swapped. Everything after
                                    ' its first "=" is then replaced by sREP2.
                                    If aWorkItem(j).IndexOf("=" & sREP1) > -1 Then
                                        aWorkItem(j) = aWorkItem(j).Substring(0, aWorkItem(j).IndexOf("=") + 1) & sREP2
                                    ElseIf aWorkItem(j).IndexOf("の種類") > -1 AndAlso aWorkItem(j).Replace("の種類", "規格").IndexOf("=" & sREP1) > -1 Then
                                        aWorkItem(j) = aWorkItem(j).Substring(0, aWorkItem(j).IndexOf("=") + 1) & sREP2
                                    ElseIf aWorkItem(j).IndexOf(" 選択") > -1 AndAlso aWorkItem(j).Replace(" 選択", "規格").IndexOf("=" & sREP1) > -1 Then
                                        aWorkItem(j) = aWorkItem(j).Substring(0, aWorkItem(j).IndexOf("=") + 1) & sREP2
                                    End If
                                End If
                                ' A piece starting with a digit joins the previous piece with a
                                ' comma when that piece ends in a digit; otherwise it starts a new
                                ' line. A non-digit piece without "=" joins with a comma, and one
                                ' with "=" starts a new line.
                                If IsNumeric(aWorkItem(j).Substring(0, 1)) = True Then
                                    If j > 0 AndAlso aWorkItem(j - 1) <> "" AndAlso IsNumeric(aWorkItem(j - 1).Substring(aWorkItem(j - 1).Length - 1, 1)) = True Then
                                        sTemp = sTemp & "," & aWorkItem(j)
                                    Else
                                        sTemp = sTemp & vbCrLf & aWorkItem(j)
                                    End If
                                Else
                                    If aWorkItem(j).IndexOf("=") = -1 Then
                                        sTemp = sTemp & "," & aWorkItem(j)
                                    Else
                                        sTemp = sTemp & vbCrLf & aWorkItem(j)
                                    End If
                                End If
                            End If
                        Next
                        If sTemp.StartsWith(vbCrLf) Then sTemp = sTemp.Substring(2)
                        .Item("Temp2") = sTemp
                        ' When the previous array row has the same UserCode, this row's formatted
                        ' text is also appended to it with no separator. nLastUserCode starts at
                        ' 0, and the i > 0 test keeps index -1 out.
                        If i > 0 AndAlso nLastUserCode = ThatsNullInt(.Item("UserCode"), 0) Then
                            aHDRs(i - 1).Item("Temp2") = ThatsNull(aHDRs(i - 1).Item("Temp2")) & sTemp
                        End If
                        nLastUserCode = ThatsNullInt(.Item("UserCode"), 0)
                    End If
                End With
            Next
        End If
        If Err.Number <> 0 Then Err.Clear()
    End Sub
    ''' <summary>
    ''' Applies the same Temp2 reformatting and same-UserCode appending as the second pass of
    ''' SetMdbStreamHeadSpecialPackageShizuoka2021, without the merging pass. Pieces are split on
    ''' "," only, and a replacement needs "=" plus sREP1 in the piece itself.
    ''' </summary>
    Private Sub SetMdbStreamHeadSpecialPackageShizuoka2021B(eTargetReport As ClassPdfDef.EnumReport)
        On Error Resume Next

        Dim aHDRs() As DataRow
        Dim i As Integer
        Dim nLastUserCode As Integer

        aHDRs = gdtHead.Select("ReportId=" & eTargetReport, "ReportNo,LineNo")
        If aHDRs Is Nothing = False AndAlso aHDRs.Length > 0 Then
            For i = 0 To aHDRs.Length - 1
                With aHDRs(i)
                    If ThatsNullInt(.Item("ReportNo"), 0) > 0 Then
                        Dim sTemp As String = ""
                        Dim sREP1 As String = ""
                        Dim sREP2 As String = ""
                        Dim sTarget As String
                        sTarget = ThatsNull(.Item("Temp2"))
                        Dim nREPLACE As Integer
                        nREPLACE = sTarget.IndexOf("&")
                        If nREPLACE > -1 Then
                            Dim sWORK As String
                            sWORK = sTarget.Substring(nREPLACE + 1)
                            If sWORK.IndexOf("=") > -1 Then
                                sREP1 = sWORK.Substring(0, sWORK.IndexOf("="))
                                sREP2 = sWORK.Substring(sWORK.IndexOf("=") + 1)
                            End If
                            sTarget = sTarget.Substring(0, nREPLACE)
                        End If
                        Dim aWorkItem() As String
                        ' A "*" stays inside its piece, so "A=1*B=2" remains a single piece.
                        aWorkItem = sTarget.Split(CChar(","))
                        For j = 0 To aWorkItem.Length - 1
                            If aWorkItem(j) <> "" Then
                                If sREP1 <> "" AndAlso aWorkItem(j).IndexOf("=" & sREP1) > -1 Then
                                    aWorkItem(j) = aWorkItem(j).Substring(0, aWorkItem(j).IndexOf("=") + 1) & sREP2
                                End If
                                ' Example: pieces "W=3" and "4" give "W=3,4" because 3 is a digit,
                                ' while "W=a" followed by "4" puts 4 on a new line.
                                If IsNumeric(aWorkItem(j).Substring(0, 1)) = True Then
                                    If j > 0 AndAlso aWorkItem(j - 1) <> "" AndAlso IsNumeric(aWorkItem(j - 1).Substring(aWorkItem(j - 1).Length - 1, 1)) = True Then
                                        sTemp = sTemp & "," & aWorkItem(j)
                                    Else
                                        sTemp = sTemp & vbCrLf & aWorkItem(j)
                                    End If
                                Else
                                    If aWorkItem(j).IndexOf("=") = -1 Then
                                        sTemp = sTemp & "," & aWorkItem(j)
                                    Else
                                        sTemp = sTemp & vbCrLf & aWorkItem(j)
                                    End If
                                End If
                            End If
                        Next
                        If sTemp.StartsWith(vbCrLf) Then sTemp = sTemp.Substring(2)
                        .Item("Temp2") = sTemp
                        If i > 0 AndAlso nLastUserCode = ThatsNullInt(.Item("UserCode"), 0) Then
                            aHDRs(i - 1).Item("Temp2") = ThatsNull(aHDRs(i - 1).Item("Temp2")) & sTemp
                        End If
                        nLastUserCode = ThatsNullInt(.Item("UserCode"), 0)
                    End If
                End With
            Next
        End If
        If Err.Number <> 0 Then Err.Clear()
    End Sub
    ''' <summary>
    ''' First marks matching rows of other reports, then folds condition rows into their head's
    ''' Temp2. For each row of this report with LineNo 0, every gdtHead row of another ReportId with
    ''' LineNo above 0 and the same UserCode gets UserCodeType erepDaika2.
    ''' </summary>
    Private Sub SetMdbStreamHeadSpecialPackageShizuokasi2023(eTargetReport As ClassPdfDef.EnumReport)
        On Error Resume Next

        Dim aHDRs() As DataRow
        Dim i As Integer
        Dim j As Integer
        Dim nFirst As Integer
        Dim bJoken As Boolean

        aHDRs = gdtHead.Select("ReportId=" & eTargetReport, "ReportNo,LineNo")
        If aHDRs Is Nothing = False AndAlso aHDRs.Length > 0 Then
            For i = 0 To aHDRs.Length - 1
                With aHDRs(i)
                    If ThatsNullInt(.Item("LineNo"), 0) = 0 Then
                        For j = 0 To gdtHead.Rows.Count - 1
                            ' Inside this With block a bare .Item refers to the gdtHead row, so
                            ' the head's UserCode is read through aHDRs(i) explicitly.
                            With gdtHead.Rows(j)
                                If ThatsNullInt(.Item("ReportId"), 0) <> eTargetReport Then
                                    If ThatsNullInt(.Item("LineNo"), 0) > 0 AndAlso ThatsNullInt(.Item("UserCode"), 0) = ThatsNullInt(aHDRs(i).Item("UserCode"), 0) Then
                                        .Item("UserCodeType") = EnumReport.erepDaika2
                                    End If
                                End If
                            End With
                        Next
                    End If
                End With
            Next
            ' A detail row enters the condition block when its Level1 starts with the "[条件]" tag.
            ' Every later detail row of the group is then treated the same way until the next
            ' LineNo 0 row resets bJoken.
            nFirst = -1
            For i = 0 To aHDRs.Length - 1
                With aHDRs(i)
                    If ThatsNullInt(.Item("ReportNo"), 0) > 0 Then
                        If ThatsNullInt(.Item("LineNo"), 0) = 0 Then
                            nFirst = i
                            bJoken = False
                        ElseIf bJoken = True OrElse ThatsNull(.Item("Level1")).StartsWith("[条件]") Then
                            bJoken = True
                            Dim aTemp1() As String = ThatsNull(.Item("Temp1")).Replace(vbCrLf, vbLf).Split(CChar(vbLf))
                            Dim aTemp2() As String = ThatsNull(.Item("Temp2")).Replace(vbCrLf, vbLf).Split(CChar(vbLf))
                            Dim aLevel() As String = {"Level0", "Level1", "Level2"}
                            Dim sBuff As String = ""
                            Dim sTemp As String
                            For j = 0 To 2
                                sTemp = ThatsNull(.Item(aLevel(j)))
                                ' Level fields that are empty or begin with the tag are skipped.
                                ' Otherwise each "[" is put on a new line, and every non-empty
                                ' Temp1 or Temp2 line found in the text gets a space after it. For
                                ' Level0 "[A]x[B]y" and Temp1 "x", this gives CRLF "[A]x " CRLF
                                ' "[B]y".
                                If sTemp.StartsWith("[条件]") = False AndAlso sTemp.Length > 0 Then
                                    sTemp = sTemp.Replace("[", vbCrLf & "[")
                                    For k = 0 To aTemp1.Length - 1
                                        If aTemp1(k).Length > 0 Then sTemp = sTemp.Replace(aTemp1(k), aTemp1(k) & " ")
                                    Next
                                    For k = 0 To aTemp2.Length - 1
                                        If aTemp2(k).Length > 0 Then sTemp = sTemp.Replace(aTemp2(k), aTemp2(k) & " ")
                                    Next
                                    If sTemp <> "" Then sBuff = sBuff & sTemp
                                End If
                            Next
                            ' The head's Temp2 gathers the blocks, and a leading CRLF is cut each
                            ' time, which only matters while it is at the front. The condition row
                            ' is then deleted.
                            Dim sTarget = ThatsNull(aHDRs(nFirst).Item("Temp2")) & sBuff
                            If sTarget.StartsWith(vbCrLf) Then sTarget = sTarget.Substring(2)
                            aHDRs(nFirst).Item("Temp2") = sTarget
                            .Delete()
                        Else
                            ' Detail rows outside the condition block stay, with their level and
                            ' temp texts cleared.
                            .Item("Level0") = ""
                            .Item("Level1") = ""
                            .Item("Level2") = ""
                            .Item("Level3") = ""
                            .Item("Temp1") = ""
                            .Item("Temp2") = ""
                        End If
                    End If
                End With
            Next
        End If
        If Err.Number <> 0 Then Err.Clear()
    End Sub
    ''' <summary>
    ''' Splits ordinary detail rows in two and folds condition rows into the head. The first pass
    ''' numbers each group's detail rows from LineNo 101 and replaces every ordinary detail row with
    ''' two copies. The second pass selects again, so it visits the copies and not the deleted
    ''' originals.
    ''' </summary>
    Private Sub SetMdbStreamHeadSpecialPackageTakayamasi2024(eTargetReport As ClassPdfDef.EnumReport)
        On Error Resume Next

        Dim aHDRs() As DataRow

        Dim i As Integer
        Dim nFirst As Integer
        Dim bJoken As Boolean
        aHDRs = gdtHead.Select("ReportId=" & eTargetReport, "ReportNo,LineNo")
        If aHDRs Is Nothing = False AndAlso aHDRs.Length > 0 Then
            ' aHDRs is a snapshot, so rows added inside this loop are not visited until the select
            ' below.
            For i = 0 To aHDRs.Length - 1
                If ThatsNullInt(aHDRs(i).Item("ReportNo"), 0) > 0 Then
                    If ThatsNullInt(aHDRs(i).Item("LineNo"), 0) = 0 Then
                        nFirst = 101
                        bJoken = False
                    ElseIf bJoken = True OrElse ATrim(ThatsNull(aHDRs(i).Item("hName"))).StartsWith("条件名称") OrElse ThatsNull(aHDRs(i).Item("hName")).StartsWith("J0") Then
                        bJoken = True
                        aHDRs(i).Item("LineNo") = nFirst
                        nFirst = nFirst + 1
                    Else
                        ' An ordinary row becomes two rows with consecutive LineNo values. The
                        ' first keeps hName and Quantity1, with hStand emptied and Quantity2
                        ' zeroed. The second shows the old hStand as hName and the old Quantity2
                        ' as Quantity1. Example: hName "P", hStand "Q", Quantity1 3, Quantity2 5
                        ' gives 101 (P, 3, 0) and 102 (Q, 5, 0).
                        Dim nRow As DataRow
                        Dim nDRow As DataRow
                        nRow = gdtHead.NewRow
                        nDRow = gdtHead.NewRow
                        With aHDRs(i)
                            For j = 0 To gdtHead.Columns.Count - 1
                                nRow.Item(j) = .Item(j)
                                nDRow.Item(j) = .Item(j)
                            Next
                        End With
                        nRow.Item("LineNo") = nFirst
                        nRow.Item("hStand") = ""
                        nRow.Item("Quantity2") = 0
                        nFirst = nFirst + 1
                        nDRow.Item("LineNo") = nFirst
                        nDRow.Item("hName") = ThatsNull(nDRow.Item("hStand"))
                        nDRow.Item("hStand") = ""
                        nDRow.Item("Quantity1") = nDRow.Item("Quantity2")
                        nDRow.Item("Quantity2") = 0
                        nFirst = nFirst + 1
                        ' The copies carry every column of the original, including ReportId, so
                        ' the select below finds them. The original is deleted.
                        gdtHead.Rows.Add(nRow)
                        gdtHead.Rows.Add(nDRow)
                        aHDRs(i).Delete()
                    End If
                End If
            Next
        End If
        aHDRs = gdtHead.Select("ReportId=" & eTargetReport, "ReportNo,LineNo")
        If aHDRs Is Nothing = False AndAlso aHDRs.Length > 0 Then
            Dim iLine As Integer
            nFirst = -1
            For i = 0 To aHDRs.Length - 1
                If ThatsNullInt(aHDRs(i).Item("ReportNo"), 0) > 0 Then
                    If ThatsNullInt(aHDRs(i).Item("LineNo"), 0) = 0 Then
                        nFirst = i
                        bJoken = False
                    ElseIf bJoken = True OrElse ATrim(ThatsNull(aHDRs(i).Item("hName"))).StartsWith("条件名称") OrElse ThatsNull(aHDRs(i).Item("hName")).StartsWith("J0") Then
                        bJoken = True
                        Dim aTemp1() As String = ThatsNull(aHDRs(i).Item("Temp1")).Replace(vbCrLf, vbLf).Split(CChar(vbLf))
                        Dim aTemp3() As String = ThatsNull(aHDRs(i).Item("Temp3")).Replace(vbCrLf, vbLf).Split(CChar(vbLf))
                        Dim sAdd As String = ""
                        ' Temp1 and Temp3 are paired line by line only when their line counts
                        ' match, and a first Temp1 line starting with the 条件名称 label is skipped.
                        ' Example: Temp1 "k1" CRLF "k2" and Temp3 "v1" CRLF "v2" append CRLF
                        ' "k1=v1" CRLF "k2=v2" to the head's Temp2.
                        If aTemp1.Length > 0 AndAlso aTemp1.Length = aTemp3.Length Then
                            Dim iSt As Integer = 0
                            If ATrim(aTemp1(0)).StartsWith("条件名称") Then iSt = 1
                            For iLine = iSt To aTemp1.Length - 1
                                sAdd = sAdd & vbCrLf & ThatsNull(aTemp1(iLine)) & "=" & ThatsNull(aTemp3(iLine))
                            Next
                            Dim sTarget As String
                            sTarget = ThatsNull(aHDRs(nFirst).Item("Temp2")) & sAdd
                            If sTarget.StartsWith(vbCrLf) Then sTarget = sTarget.Substring(2)
                            aHDRs(nFirst).Item("Temp2") = sTarget
                        End If
                        ' The condition row is deleted even when the line counts differ and
                        ' nothing was copied.
                        aHDRs(i).Delete()
                    Else
                        ' If RegFind returns true for the pattern (optional digits, a tab, any
                        ' text, a tab, then the literal suffix) on hName, the row is deleted. A
                        ' match on hStand instead keeps the row but clears hStand and the temp
                        ' columns.
                        If RegFind(ThatsNull(aHDRs(i).Item("hName")), "\d*" & vbTab & ".*" & vbTab & "当り", 0) Then
                            aHDRs(i).Delete()
                        ElseIf RegFind(ThatsNull(aHDRs(i).Item("hStand")), "\d*" & vbTab & ".*" & vbTab & "当り", 0) Then
                            aHDRs(i).Item("hStand") = ""
                            aHDRs(i).Item("Temp1") = ""
                            aHDRs(i).Item("Temp2") = ""
                            aHDRs(i).Item("Temp3") = ""
                        ElseIf ATrim(ThatsNull(aHDRs(i).Item("hStand"))).StartsWith("条件名称") Then
                            aHDRs(i).Delete()
                        Else
                            aHDRs(i).Item("Temp1") = ""
                            aHDRs(i).Item("Temp2") = ""
                            aHDRs(i).Item("Temp3") = ""
                        End If
                    End If
                End If
            Next
        End If
        If Err.Number <> 0 Then Err.Clear()
    End Sub
End Class
