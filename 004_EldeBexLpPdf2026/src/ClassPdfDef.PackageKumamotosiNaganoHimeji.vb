' Reshapes the rows of one report in the shared gdtHead table into package form, with one rule set
' per method. Each method selects the report's rows sorted by ReportNo and LineNo, treats a row
' with LineNo 0 as a package header, and treats the rows after it as that header's lines. Line
' data is folded into the header's Outline1 (K/R/Z/S codes with quantities) or Temp2 (condition
' text), and the line rows are then blanked or deleted. Every method runs under On Error Resume
' Next and clears any error at the end, so a failing statement is skipped and the loop goes on.
Option Strict Off
Option Explicit On

Partial Friend Class ClassPdfDef

    ''' <summary>
    ''' The header index, the section flag and the current code and sequence carry over from row to
    ''' row, so the result depends on the ReportNo,LineNo sort order. sUnitCode and lUnitSeq are
    ''' reset only by a category marker, not by a new header.
    ''' </summary>
    Private Sub SetMdbStreamHeadSpecialPackageKumamotosi2025(eTargetReport As EnumReport)

        On Error Resume Next

        'データベースにおける標準単価データ型を取得する
        Dim drsHead As DataRow() = gdtHead.Select("ReportId=" & eTargetReport, "ReportNo,LineNo")
        If Not drsHead Is Nothing AndAlso drsHead.Length > 0 Then
            Dim lPackageRow As Integer = -1
            Dim bPackageSection As Boolean
            Dim sUnitCode As String = ""
            Dim lUnitSeq As Integer
            For i As Integer = 0 To drsHead.Length - 1
                ' Rows whose ReportNo is blank or not positive are left untouched; ThatsNullInt
                ' falls back to 0 for them.
                If ThatsNullInt(drsHead(i)("ReportNo"), 0) > 0 Then
                    ' A LineNo of 0 opens a new package, and every later line row is attributed to
                    ' it until the next header.
                    If ThatsNullInt(drsHead(i)("LineNo"), 0) = 0 Then
                        lPackageRow = i
                        bPackageSection = True
                        Dim iMul As Decimal = 1
                        Dim sQUnit As String = ""
                        ' The header quantity and a 千 or 百 prefix on hUnit are folded into the
                        ' line quantities. For example, Quantity1 10 with hUnit "百m" gives iMul
                        ' 1000 and unit "m", so a line quantity of 0.5 becomes 500. A blank or 0
                        ' quantity scales nothing.
                        If ThatsNullNum(drsHead(i)("Quantity1"), 0) <> 1 AndAlso ThatsNullNum(drsHead(i)("Quantity1"), 0) <> 0 Then
                            iMul *= ThatsNullNum(drsHead(i)("Quantity1"), 0)
                            sQUnit = ThatsNull(drsHead(i)("hUnit"))
                        End If
                        ' Only one prefix is handled, and hUnit loses only its first character.
                        ' With Quantity1 3 and hUnit "m", iMul is 3 and the unit stays "m".
                        If ThatsNull(drsHead(i)("hUnit")).StartsWith("千") Then
                            iMul *= 1000
                            sQUnit = ThatsNull(drsHead(i)("hUnit")).Substring(1)
                        ElseIf ThatsNull(drsHead(i)("hUnit")).StartsWith("百") Then
                            iMul *= 100
                            sQUnit = ThatsNull(drsHead(i)("hUnit")).Substring(1)
                        End If
                        ' The header's own Quantity1 is not changed here; only the unit prefix is
                        ' removed from it.
                        If iMul <> 1 Then
                            drsHead(i)("hUnit") = sQUnit
                            ' Lines are found across all of gdtHead by the header's UserCode and
                            ' UserCodeType, not within drsHead. These are the same DataRow objects
                            ' the loop reads later, so the Outline1 entries built below already
                            ' use the scaled quantities.
                            Dim drsHead2 As DataRow() = gdtHead.Select("UserCode=" & ThatsNull(drsHead(i)("UserCode")) & " AND UserCodeType=" & ThatsNull(drsHead(i)("UserCodeType")) & " AND LineNo>0", "")
                            For j As Integer = 0 To drsHead2.Length - 1
                                drsHead2(j)("Quantity1") = ThatsNullNum(drsHead2(j)("Quantity1"), 0) * iMul
                                drsHead2(j)("hUnit") = sQUnit
                            Next
                        End If
                    ElseIf ThatsNull(drsHead(i)("hName")) = "【端数調整】" Then
                        ' The 【端数調整】 row is removed and closes the section, so the remaining rows
                        ' of this package go to the condition-merging branch below.
                        drsHead(i).Delete()
                        bPackageSection = False
                    ElseIf bPackageSection Then
                        If lPackageRow > -1 Then
                            ' Category markers start a code and reset the sequence, and plain
                            ' items then get numbered codes. With 【機械】 1, item 2, item 3, 【労務】 1,
                            ' item 4, the header's Outline1 gains "K:1,K1:2,K2:3,R:1,R1:4,".
                            Select Case ThatsNull(drsHead(i)("hName"))
                                Case "【機械】"
                                    sUnitCode = "K"
                                    lUnitSeq = 1
                                    drsHead(lPackageRow)("Outline1") = ThatsNull(drsHead(lPackageRow)("Outline1")) & sUnitCode & ":" & ThatsNull(drsHead(i)("Quantity1")) & ","
                                Case "【労務】"
                                    sUnitCode = "R"
                                    lUnitSeq = 1
                                    drsHead(lPackageRow)("Outline1") = ThatsNull(drsHead(lPackageRow)("Outline1")) & sUnitCode & ":" & ThatsNull(drsHead(i)("Quantity1")) & ","
                                Case "【材料】"
                                    sUnitCode = "Z"
                                    lUnitSeq = 1
                                    drsHead(lPackageRow)("Outline1") = ThatsNull(drsHead(lPackageRow)("Outline1")) & sUnitCode & ":" & ThatsNull(drsHead(i)("Quantity1")) & ","
                                Case "【市場単価】"
                                    sUnitCode = "S"
                                    lUnitSeq = 1
                                    drsHead(lPackageRow)("Outline1") = ThatsNull(drsHead(lPackageRow)("Outline1")) & sUnitCode & ":" & ThatsNull(drsHead(i)("Quantity1")) & ","
                                ' その他 rows add no entry and do not advance lUnitSeq.
                                Case "その他(機械)", "その他(労務)", "その他(材料)", "その他(市場単価)"
                                    '何もしない
                                Case Else
                                    ' An item seen before any marker in the run uses an empty
                                    ' code, giving for example "1:5,".
                                    drsHead(lPackageRow)("Outline1") = ThatsNull(drsHead(lPackageRow)("Outline1")) &
                                    sUnitCode & lUnitSeq.ToString & ":" & ThatsNull(drsHead(i)("Quantity1")) & ","
                                    lUnitSeq += 1
                            End Select
                        End If
                        'Level0,Level1,Level2は積算技術課手入力なのでデータを削除する
                        drsHead(i)("Level0") = ""
                        drsHead(i)("Level1") = ""
                        drsHead(i)("Level2") = ""
                        drsHead(i)("Temp1") = ""
                        drsHead(i)("Temp2") = ""
                    Else
                        ' Rows after 【端数調整】 carry condition text. The [条件] tag is stripped, line
                        ' endings are normalised to LF, and the text is split into one condition
                        ' per line.
                        Dim sCond1() As String = ThatsNull(drsHead(i)("Temp1")).Replace("[条件]", "").Replace(vbCrLf, vbLf).Split(New Char() {ControlChars.Lf})
                        Dim sCond2() As String = ThatsNull(drsHead(i)("Temp2")).Replace("[条件]", "").Replace(vbCrLf, vbLf).Split(New Char() {ControlChars.Lf})
                        ' A trailing character that is neither a digit nor "." is dropped from
                        ' each Temp2 condition, so "W3.5m" becomes "W3.5" and "W3.5" stays as is.
                        ' This lets the value be matched inside the level text.
                        For j As Integer = 0 To sCond2.Length - 1
                            If sCond2(j).Length > 0 Then
                                Dim sLast As String = sCond2(j).Trim.Substring(sCond2(j).Trim.Length - 1, 1)
                                If Not IsNumeric(sLast) AndAlso sLast <> "." Then
                                    sCond2(j) = sCond2(j).TrimEnd.Substring(0, sCond2(j).TrimEnd.Length - 1)
                                End If
                            End If
                        Next
                        Dim sLevelNames() As String = {"Level0", "Level1", "Level2"}
                        Dim sAddText As String = ""
                        For j As Integer = 0 To 2
                            Dim sLevel As String = ThatsNull(drsHead(i)(sLevelNames(j)))
                            ' Level text is skipped when it is blank, already starts with [条件], or
                            ' ends with 号仕訳表.
                            If sLevel.Length > 0 AndAlso Not sLevel.StartsWith("[条件]") AndAlso Not sLevel.Trim.EndsWith("号仕訳表") Then
                                ' Each "[" starts a new line, so a level that begins with "["
                                ' yields a leading CRLF.
                                sLevel = sLevel.Replace("[", vbCrLf & "[")
                                For k As Integer = 0 To sCond1.Length - 1
                                    If sCond1(k).Length > 0 Then
                                        ' A space is inserted after each condition value found in
                                        ' the level text. For example, "[幅]W3.5以下" with the
                                        ' condition "W3.5" becomes "[幅]W3.5 以下".
                                        sLevel = sLevel.Replace(sCond1(k), sCond1(k) & " ")
                                    End If
                                Next
                                For k As Integer = 0 To sCond2.Length - 1
                                    If sCond2(k).Length > 0 Then
                                        sLevel = sLevel.Replace(sCond2(k), sCond2(k) & " ")
                                    End If
                                Next
                                If sLevel <> "" Then
                                    sAddText &= sLevel
                                End If
                            End If
                        Next
                        ' The collected text is appended to the header's Temp2. A leading CRLF is
                        ' dropped only when the combined text starts with it, which means only
                        ' when Temp2 was empty before.
                        Dim sTemp2 As String = ThatsNull(drsHead(lPackageRow)("Temp2")) & sAddText
                        If sTemp2.StartsWith(vbCrLf) Then
                            sTemp2 = sTemp2.Substring(2)
                        End If
                        drsHead(lPackageRow)("Temp2") = sTemp2
                        drsHead(i).Delete()
                    End If
                End If
            Next
        End If

        If Err.Number <> 0 Then Err.Clear()  'エラーがあってもスキップ
    End Sub

    ''' <summary>
    ''' Removes the thousands commas in the number after "PRICE:" and stops at the first comma
    ''' followed by K, R, Z or S. For example, "PRICE:1,200,K:50," becomes "PRICE:1200,K:50,". Text
    ''' before "PRICE:" is never changed, and input without "PRICE:" is returned as is.
    ''' </summary>
    Private Function DeletePackageStandardPriceComma(sOutline As String) As String

        On Error Resume Next
        Dim sResult As String = sOutline

        Dim iPos As Integer = sResult.IndexOf("PRICE:")
        If iPos > -1 Then
            Dim i As Integer = iPos + "PRICE:".Length
            Do While i <= sResult.Length - 1
                ' A comma in the last position has no following character to test, so it is kept.
                If sResult.Substring(i, 1) = "," AndAlso i + 1 <= sResult.Length - 1 Then
                    Select Case sResult.Substring(i + 1, 1)
                        Case "K", "R", "Z", "S"
                            Exit Do
                        Case Else
                            sResult = sResult.Substring(0, i) & sResult.Substring(i + 1)
                    End Select
                End If
                ' After a removal, the character that moved into position i is passed over without
                ' being tested.
                i += 1
            Loop
        End If

        If Err.Number <> 0 Then Err.Clear()  'エラーがあってもスキップ
        Return sResult
    End Function

    '長野市標準のデータ入力ルールをHeadの値に反映させる

    Private Sub SetMdbStreamHeadSpecialPackageNaganoH28(eTargetReport As EnumReport)

        ' Applies the Nagano H28 rule: rows after a 単位当り marker supply the header's condition
        ' text. 積算単価 rows and the marker row itself are deleted.
        On Error Resume Next

        'データベースにおける標準単価データ型を取得する
        Dim drsHead As DataRow() = gdtHead.Select("ReportId=" & eTargetReport, "ReportNo,LineNo")
        If Not drsHead Is Nothing AndAlso drsHead.Length > 0 Then
            Dim nPackageRow As Integer = -1
            Dim sCondText As String = ""
            Dim bTanni As Boolean
            For i As Integer = 0 To drsHead.Length - 1
                If ThatsNullInt(drsHead(i)("ReportNo"), 0) > 0 Then
                    If ThatsNullInt(drsHead(i)("LineNo"), 0) = 0 Then
                        ' A new header turns off bTanni but keeps sCondText. The text is cleared
                        ' only at the next 単位当り row.
                        nPackageRow = i
                        bTanni = False
                    Else
                        If nPackageRow > -1 Then
                            If ThatsNull(drsHead(i)("hName")).IndexOf("積算単価") > -1 Then
                                drsHead(i).Delete()
                            ElseIf ThatsNull(drsHead(i)("hStand")).IndexOf("単位当り") > -1 Then
                                bTanni = True
                                sCondText = ""
                                drsHead(i).Delete()
                            ElseIf bTanni Then
                                ' TEMP1 and TEMP2 are split on CRLF and interleaved line by line.
                                ' TEMP1 "A\r\nB" with TEMP2 "a" adds "A\r\na\r\nB\r\n".
                                Dim sHinban() As String = Split(ThatsNull(drsHead(i)("TEMP1")), vbCrLf)
                                Dim sHinmei() As String = Split(ThatsNull(drsHead(i)("TEMP2")), vbCrLf)
                                For j As Integer = 0 To sHinban.Length - 1
                                    sCondText &= sHinban(j) & vbCrLf
                                    If j <= sHinmei.Length - 1 Then
                                        sCondText &= sHinmei(j) & vbCrLf
                                    End If
                                Next
                                ' The header's TEMP2 is overwritten with the whole accumulated
                                ' text each time, so it ends up holding every pair collected so
                                ' far.
                                drsHead(nPackageRow)("TEMP2") = sCondText
                                drsHead(i).Delete()
                            End If
                        End If
                        ' TEMP1 and TEMP2 are blanked for each line row, including rows seen
                        ' before any header.
                        drsHead(i)("TEMP1") = ""
                        drsHead(i)("TEMP2") = ""
                    End If
                End If
            Next
        End If

        If Err.Number <> 0 Then Err.Clear()  'エラーがあってもスキップ
    End Sub


    ''' <summary>
    ''' For each header, this method rebuilds Temp2 as hName followed by the Temp1 items, one per
    ''' line. It also appends K/R/Z/S quantity entries from the line rows to the header's Outline1,
    ''' in the same code and sequence form as the Kumamoto rule.
    ''' </summary>
    Private Sub SetMdbStreamHeadSpecialPackageUshikusiH30(eTargetReport As EnumReport)

        On Error Resume Next

        'データベースにおける標準単価データ型を取得する
        Dim drsHead As DataRow() = gdtHead.Select("ReportId=" & eTargetReport, "ReportNo,LineNo")
        If Not drsHead Is Nothing AndAlso drsHead.Length > 0 Then
            Dim nPackageRow As Integer = -1
            Dim sCode As String = ""
            Dim nUnitSeq As Integer
            For i As Integer = 0 To drsHead.Length - 1
                If ThatsNullInt(drsHead(i)("ReportNo"), 0) > 0 Then
                    If ThatsNullInt(drsHead(i)("LineNo"), 0) = 0 Then
                        nPackageRow = i
                        Dim sTemp1 As String = ThatsNull(drsHead(i)("Temp1"))
                        ' One full-width bracket pair and one trailing comma are removed. For
                        ' hName "X" and Temp1 "（a b,）", the result is "X\r\na\r\nb".
                        If sTemp1.StartsWith("（") Then sTemp1 = sTemp1.Substring(1).Trim
                        If sTemp1.EndsWith("）") Then sTemp1 = sTemp1.Substring(0, sTemp1.Length - 1).Trim
                        If sTemp1.EndsWith(",") Then sTemp1 = sTemp1.Substring(0, sTemp1.Length - 1).Trim
                        sTemp1 = ThatsNull(drsHead(i)("hName")) & vbCrLf & sTemp1
                        sTemp1 = sTemp1.Replace(" ", vbCrLf)
                        ' Replace works on non-overlapping matches, so three line breaks in a row
                        ' collapse to two, not to one.
                        sTemp1 = Replace(sTemp1, vbCrLf & vbCrLf, vbCrLf)
                        drsHead(i)("Temp2") = sTemp1
                        drsHead(i)("Temp1") = ""
                    ElseIf nPackageRow > -1 Then
                        ' hName is converted to narrow width before it is compared.
                        Select Case StrConv(ThatsNull(drsHead(i)("hName")), VbStrConv.Narrow)
                            Case "【機械】"
                                drsHead(nPackageRow)("Outline1") = ThatsNull(drsHead(nPackageRow)("Outline1")) & "K:" & ThatsNull(drsHead(i)("Quantity1")) & ","
                                sCode = "K"
                                nUnitSeq = 1
                            Case "【労務】"
                                drsHead(nPackageRow)("Outline1") = ThatsNull(drsHead(nPackageRow)("Outline1")) & "R:" & ThatsNull(drsHead(i)("Quantity1")) & ","
                                sCode = "R"
                                nUnitSeq = 1
                            Case "【材料】"
                                drsHead(nPackageRow)("Outline1") = ThatsNull(drsHead(nPackageRow)("Outline1")) & "Z:" & ThatsNull(drsHead(i)("Quantity1")) & ","
                                sCode = "Z"
                                nUnitSeq = 1
                            Case "【市場単価】"
                                drsHead(nPackageRow)("Outline1") = ThatsNull(drsHead(nPackageRow)("Outline1")) & "S:" & ThatsNull(drsHead(i)("Quantity1")) & ","
                                sCode = "S"
                                nUnitSeq = 1
                            Case Else
                                ' The その他 skip tests the line's own Outline1, not its hName.
                                If Not ThatsNull(drsHead(i)("Outline1")).StartsWith("その他") Then
                                    drsHead(nPackageRow)("Outline1") = ThatsNull(drsHead(nPackageRow)("Outline1")) & sCode & nUnitSeq.ToString & ":" & ThatsNull(drsHead(i)("Quantity1")) & ","
                                    nUnitSeq += 1
                                End If
                        End Select
                    End If
                End If
            Next
        End If

        If Err.Number <> 0 Then Err.Clear()  'エラーがあってもスキップ
    End Sub


    '福井（Ｒ3.4以降）はOutline1の機械構成比等のデータをPackageUnitの"K,Z,S,R"だけにしてcmdMere,cmdParallelでは数値（%）を直接設定する
    Private Sub SetMdbStreamHeadSpecialPackageFukui2021(eTargetReport As EnumReport)
        ' Replaces the labelled percentage text in the header's Outline1 with short codes. Text
        ' from a ［積算条件］ line becomes the header's Temp2, and every line from a 積算単価 row to the
        ' next header is deleted.
        On Error Resume Next

        'データベースにおける標準単価データ型を取得する
        Dim drsHead As DataRow() = gdtHead.Select("ReportId=" & eTargetReport, "ReportNo,LineNo")
        If Not drsHead Is Nothing AndAlso drsHead.Length > 0 Then
            Dim nPackageRow As Integer = -1
            Dim bTanni As Boolean
            For i As Integer = 0 To drsHead.Length - 1
                If ThatsNullInt(drsHead(i)("ReportNo"), 0) > 0 Then
                    If ThatsNullInt(drsHead(i)("LineNo"), 0) = 0 Then
                        Dim strtmp As String = ThatsNull(drsHead(i)("Outline1"))
                        strtmp = strtmp.Replace("機械構成比", "K")
                        strtmp = strtmp.Replace("%　労務構成比", ",R")
                        strtmp = strtmp.Replace("%　材料構成比", ",Z")
                        strtmp = strtmp.Replace("%　市場単価構成比", ",S")
                        strtmp = strtmp.Replace("%", ",")
                        strtmp = GetPackageOutlineR1Per(strtmp, drsHead, i)
                        drsHead(i)("Outline1") = strtmp
                        nPackageRow = i
                        bTanni = False
                    Else
                        If nPackageRow > -1 Then
                            ' The 積算単価 row sets bTanni, so the row itself and every later line up
                            ' to the next header are deleted below.
                            If ThatsNull(drsHead(i)("hName")) = "積算単価" Then
                                bTanni = True
                            ElseIf ThatsNull(drsHead(i)("Temp1")).StartsWith("［積算条件］") Then
                                drsHead(nPackageRow)("Temp2") = ThatsNull(drsHead(i)("Temp1")).Substring(6).Trim.Replace("　", vbCrLf)
                            End If
                            drsHead(i)("Temp1") = ""
                        End If
                        If bTanni Then
                            drsHead(i).Delete()
                        End If
                    End If

                End If
            Next
        End If


        If Err.Number <> 0 Then Err.Clear()  'エラーがあってもスキップ
    End Sub

    '姫路標準のデータ入力ルールをHeadの値に反映させる「積算の要領を作り直しました」を参照
    Private Sub SetMdbStreamHeadSpecialPackageHimeji2021(eTargetReport As EnumReport)
        ' Applies the Himeji 2021 rule. Rows after a 積算単価 marker supply the header's TEMP2 and are
        ' deleted, and the remaining lines keep only their non-empty, non-計 rows, with TEMP1 to
        ' TEMP3 cleared. A header left without condition text gets 条件なし.
        On Error Resume Next

        'データベースにおける標準単価データ型を取得する
        Dim drsHead As DataRow() = gdtHead.Select("ReportId=" & eTargetReport, "ReportNo,LineNo")
        If Not drsHead Is Nothing AndAlso drsHead.Length > 0 Then
            Dim nPackageRow As Integer = -1
            Dim sCondText As String = ""
            Dim bTanni As Boolean
            For i As Integer = 0 To drsHead.Length - 1
                If ThatsNullInt(drsHead(i)("ReportNo"), 0) > 0 Then
                    If ThatsNullInt(drsHead(i)("LineNo"), 0) = 0 Then
                        '新たにパッケージタイトルにヂータをセットする
                        If nPackageRow > -1 Then
                            ' パッケージ中の条件が「条件なし」にセット
                            If ThatsNull(drsHead(nPackageRow)("TEMP2")) = "" Then
                                ' The previous package is finished here, when the next header
                                ' appears. The last package is handled after the loop.
                                drsHead(nPackageRow)("TEMP2") = "条件なし"
                            End If
                        End If
                        ' sCondText is not reset by a new header, only by the next 積算単価 marker.
                        nPackageRow = i
                        bTanni = False
                    Else
                        '機械〜その他まで
                        If nPackageRow > -1 Then
                            ' The marker is looked for in TEMP2 here, unlike the other rules,
                            ' which use hName or hStand.
                            If ThatsNull(drsHead(i)("TEMP2")).IndexOf("積算単価") > -1 Then
                                '積算単価対象
                                bTanni = True
                                sCondText = ""
                                drsHead(i).Delete()
                            ElseIf bTanni Then
                                '積算単価対象
                                Dim sHinban As String = ThatsNull(drsHead(i)("TEMP1")).Trim
                                Dim sHinmei As String = ThatsNull(drsHead(i)("TEMP2")).Trim
                                Dim sUnit As String = ThatsNull(drsHead(i)("TEMP3")).Trim
                                ' A row without a part number adds nothing, even when it has a
                                ' name or unit, but it is still deleted.
                                If sHinban.Length > 0 Then
                                    sCondText &= sHinban & vbCrLf
                                    If sHinmei.Length > 0 Then sCondText &= sHinmei & vbCrLf
                                    If sUnit.Length > 0 Then sCondText &= sUnit & vbCrLf
                                    ' For example, TEMP1 "A1", TEMP2 "Pipe" and a blank TEMP3 add
                                    ' "A1\r\nPipe\r\n". The header then holds the whole
                                    ' accumulated text.
                                    drsHead(nPackageRow)("TEMP2") = sCondText
                                End If
                                drsHead(i).Delete()
                            Else
                                '機械〜その他までの対象
                                Select Case ThatsNull(drsHead(i)("hName")).Trim
                                    Case "", "計"
                                        '該当する場合モード削除
                                        drsHead(i).Delete()
                                    ' Rows that remain keep their hName and quantities, and only
                                    ' their TEMP fields are cleared.
                                    Case Else
                                        '品番、品名、単位を削除
                                        drsHead(i)("TEMP1") = ""
                                        drsHead(i)("TEMP2") = ""
                                        drsHead(i)("TEMP3") = ""
                                End Select
                            End If
                        End If
                    End If
                End If
            Next
            ' パッケージ中の条件が「条件なし」にセット
            If nPackageRow > -1 Then
                ' The final package gets 条件なし here, because no further header triggers the check
                ' inside the loop.
                If ThatsNull(drsHead(nPackageRow)("TEMP2")) = "" Then
                    drsHead(nPackageRow)("TEMP2") = "条件なし"
                End If
            End If
        End If


        If Err.Number <> 0 Then Err.Clear()  'エラーがあってもスキップ
    End Sub

End Class
