' Rewrites, in place, the rows of one report held in the shared gdtHead table before they are
' printed. Each routine selects the report's rows ordered by ReportNo then LineNo, treats a row
' with LineNo 0 as the head of a section and remembers its index, and then walks the detail rows
' under that head. Detail rows are hidden by setting Musi to mlMUSI_ON_THIS, condition or level
' text from hidden rows is gathered onto the head row's TEMP2 or Temp2, and the head's Outline1
' ratio text is shortened into coded pairs. Because the head index is carried forward through the
' loop, the sort order is what ties each detail row to its head. The last routine instead scales
' the quantities of rows that follow a level-3 row, and every routine runs under On Error Resume
' Next and clears Err, so a failure is not passed to the caller.
Imports System.Text.RegularExpressions

Partial Friend Class ClassPdfDef

    ''' <summary>
    ''' For the selected report, this shortens each head row's composition-ratio text and adds the
    ''' first R quantity to it once. After a price or total marker row, it hides every later detail
    ''' row and gathers its lettered Level lines onto the head's TEMP2.
    ''' </summary>
    Private Sub SetMdbStreamHeadSpecialPackageToyama2021(ByVal eTargetReport As EnumReport)
        ' With Resume Next, a statement that fails is skipped and the loop goes on, so one bad row
        ' does not stop the rows after it.
        On Error Resume Next

        Dim i As Integer
        Dim j As Integer
        Dim lngTokki As Integer
        Dim strOutline1 As String = ""
        Dim blnKouji As Boolean
        Dim blnKoujiRepo As Boolean
        Dim oDr() As DataRow

        ' Sorting by ReportNo then LineNo puts each LineNo 0 head row before its own detail rows,
        ' and the single pass below depends on that.
        oDr = gdtHead.Select("ReportId=" & CInt(eTargetReport), "ReportNo,LineNo")

        If oDr IsNot Nothing AndAlso oDr.Length > 0 Then
            ' lngTokki holds the index of the current head row; -1 means no head has been seen
            ' yet, so detail rows before the first head are left untouched.
            lngTokki = -1
            For i = 0 To oDr.Length - 1
                ' Rows whose ReportNo is 0 or null are skipped entirely.
                If ThatsNullInt(oDr(i)("ReportNo"), 0) > 0 Then
                    If ThatsNullInt(oDr(i)("LineNo"), 0) = 0 Then
                        ' This runs on leaving the previous section. Its TEMP2 was built by
                        ' prefixing each line with vbNewLine, so the first two characters are
                        ' dropped to remove the leading break.
                        If lngTokki > -1 Then
                            If ThatsNull(oDr(lngTokki)("TEMP2")).StartsWith(vbNewLine) Then
                                oDr(lngTokki)("TEMP2") = ThatsNull(oDr(lngTokki)("TEMP2")).Substring(2)
                            End If
                        End If
                        lngTokki = i
                        strOutline1 = ThatsNull(oDr(i)("Outline1"))
                        ' Example: "機械構成比：10%労務構成比：20%材料構成比：30%市場単価構成比：40%標準単価：1000" becomes
                        ' "K:10,R:20,Z:30,S:40,PRICE:1000". The last Replace turns any remaining
                        ' percent sign into a comma, and text that does not start with this label
                        ' is blanked.
                        If strOutline1.StartsWith("機械構成比") Then
                            strOutline1 = _
                                strOutline1.Replace("機械構成比：", "K:").Replace("%労務構成比：", ",R:").Replace("%材料構成比：", ",Z:").Replace("%市場単価構成比：", ",S:").Replace("%標準単価：", ",PRICE:").Replace("%", ",")
                        Else
                            strOutline1 = ""
                        End If

                        oDr(i)("Outline1") = strOutline1
                        ' blnKouji is reset for each section. blnKoujiRepo allows the R1 addition
                        ' only when the head kept its ratio text.
                        blnKouji = False
                        blnKoujiRepo = (strOutline1 <> "")
                    Else
                        If lngTokki > -1 Then
                            ' The R1 check runs before the marker checks, so only rows before the
                            ' section's first marker row can supply it. Example: head "K:10,R:90"
                            ' and a detail row with Outline1 starting "R" and Quantity1 5 give
                            ' "K:10,R:90,R1:5".
                            If blnKoujiRepo AndAlso (Not blnKouji) Then
                                If ThatsNull(oDr(i)("Outline1")).StartsWith("R") Then
                                    oDr(lngTokki)("Outline1") = ThatsNull(oDr(lngTokki)("Outline1")) & ",R1:" & ThatsNull(oDr(i)("Quantity1"))
                                    blnKoujiRepo = False    '工事数量レポートには初回のみ出力
                                End If
                            End If

                            ' A row named 積算単価, or a total marker row, is hidden and switches the
                            ' section into gathering mode, so every later detail row of the
                            ' section is hidden too.
                            If ThatsNull(oDr(i)("hName")) = "積算単価" Then
                                oDr(i)("Musi") = mlMUSI_ON_THIS
                                blnKouji = True
                            ElseIf ThatsNull(oDr(i)("Level0")).IndexOf("＊合計＊") > -1 OrElse ThatsNull(oDr(i)("Level0")).IndexOf("＊単位当り＊") > -1 Then
                                'Level0に＊合計＊＊単位当り＊があれば無視。
                                oDr(i)("Musi") = mlMUSI_ON_THIS
                                blnKouji = True
                            ElseIf blnKouji Then
                                oDr(i)("Musi") = mlMUSI_ON_THIS
                                ' Level0 to Level3 are multi-line, and line k of each column
                                ' belongs to the same entry.
                                Dim s As String() = Split(ThatsNull(oDr(i)("Level0")), vbNewLine)
                                Dim s1 As String() = Split(ThatsNull(oDr(i)("Level1")), vbNewLine)
                                Dim s2 As String() = Split(ThatsNull(oDr(i)("Level2")), vbNewLine)
                                Dim s3 As String() = Split(ThatsNull(oDr(i)("Level3")), vbNewLine)
                                If s.Length > 0 Then
                                    Dim bFlg As Boolean = False
                                    ' Gathering happens only when the first Level0 line begins
                                    ' with an uppercase letter A to Z followed by "=", such as
                                    ' "A=".
                                    For j = 0 To 25
                                        If s(0).StartsWith(Chr(65 + j) & "=") Then
                                            bFlg = True
                                            Exit For
                                        End If
                                    Next j
                                    If bFlg Then
                                        ' Level1 and Level3 are padded to Level0's line count, so a
                                        ' line without its pair is still gathered.
                                        ReDim Preserve s1(s.Length - 1)
                                        ReDim Preserve s3(s.Length - 1)
                                        Dim strWork As String = ""
                                        For k As Integer = 0 To s.Length - 1
                                            ' Each Level0 line is paired with the same line of
                                            ' Level1. A Level2 line, when present and non-empty,
                                            ' adds a second entry with its Level3 line. Example:
                                            ' Level0 "A=2", Level1 "m", Level2 "B=3" and Level3
                                            ' "t" give the lines "A=2 m" and "B=3 t".
                                            strWork &= vbNewLine & s(k) & " " & s1(k)
                                            If s2.Length > k AndAlso s2(k).Length > 0 Then
                                                strWork &= vbNewLine & s2(k) & " " & s3(k)
                                            End If
                                        Next
                                        oDr(lngTokki)("TEMP2") = ThatsNull(oDr(lngTokki)("TEMP2")) & strWork
                                    End If
                                End If
                            End If
                            ' The Level columns of every detail row under a head are cleared,
                            ' whether or not the row was hidden or gathered, so their text appears
                            ' only through the head's TEMP2.
                            oDr(i)("Level0") = ""
                            oDr(i)("Level1") = ""
                            oDr(i)("Level2") = ""
                            oDr(i)("Level3") = ""
                        End If
                    End If
                End If
            Next i
        End If

        ' The last section never meets a following head, so its TEMP2 gets the same leading-break
        ' trim here.
        If lngTokki > -1 Then
            If ThatsNull(oDr(lngTokki)("TEMP2")).StartsWith(vbNewLine) Then
                oDr(lngTokki)("TEMP2") = ThatsNull(oDr(lngTokki)("TEMP2")).Substring(2)
            End If
        End If

        If Err.Number <> 0 Then
            Err.Clear()
        End If
    End Sub

    ''' <summary>
    ''' This follows the same pass as the routine above, with these differences: the gathering
    ''' switch is a detail row named 単位当り or 合計, and labels come from Temp1 lines paired in order
    ''' with Level0 to Level3. Rows before the switch get Temp3 appended to Outline1 and an empty
    ''' unit filled.
    ''' </summary>
    Private Sub SetMdbStreamHeadSpecialPackageShiga2021(ByVal eTargetReport As EnumReport)
        On Error Resume Next

        Dim i As Integer
        Dim j As Integer
        Dim lngTokki As Integer
        Dim blnKouji As Boolean
        Dim oDr() As DataRow

        oDr = gdtHead.Select("ReportId=" & CInt(eTargetReport), "ReportNo,LineNo")

        If oDr IsNot Nothing AndAlso oDr.Length > 0 Then
            lngTokki = -1
            For i = 0 To oDr.Length - 1
                If ThatsNullInt(oDr(i)("ReportNo"), 0) > 0 Then
                    If ThatsNullInt(oDr(i)("LineNo"), 0) = 0 Then
                        If lngTokki > -1 Then
                            If ThatsNull(oDr(lngTokki)("TEMP2")).StartsWith(vbNewLine) Then
                                oDr(lngTokki)("TEMP2") = ThatsNull(oDr(lngTokki)("TEMP2")).Substring(2)
                            End If
                        End If
                        lngTokki = i
                        blnKouji = False
                    Else
                        If lngTokki > -1 Then
                            ' Marker rows are hidden and turn on gathering for the rest of the
                            ' section; the flag is reset at each head.
                            If ThatsNull(oDr(i)("hName")) = "単位当り" OrElse ThatsNull(oDr(i)("hName")) = "合計" Then
                                oDr(i)("Musi") = mlMUSI_ON_THIS
                                blnKouji = True
                            Else
                                If (Not blnKouji) Then
                                    ' Example: Outline1 "X" and Temp3 "Y" become "X Y". When
                                    ' Outline1 is empty, Trim leaves just "Y".
                                    If ThatsNull(oDr(i)("Temp3")) <> "" Then
                                        oDr(i)("Outline1") = (ThatsNull(oDr(i)("Outline1")) & " " & ThatsNull(oDr(i)("Temp3"))).Trim
                                    End If
                                    ' An empty unit is replaced by a full-width space, so the cell
                                    ' is no longer an empty string.
                                    If ThatsNull(oDr(i)("hUnit")) = "" Then
                                        oDr(i)("hUnit") = "　"
                                    End If
                                Else
                                    oDr(i)("Musi") = mlMUSI_ON_THIS
                                    ' Temp1 holds one label per line, and the four Level columns
                                    ' hold the values, matched by position.
                                    Dim s As String() = Split(ThatsNull(oDr(i)("Temp1")), vbNewLine)
                                    Dim s1(3) As String
                                    s1(0) = ThatsNull(oDr(i)("Level0"))
                                    s1(1) = ThatsNull(oDr(i)("Level1"))
                                    s1(2) = ThatsNull(oDr(i)("Level2"))
                                    s1(3) = ThatsNull(oDr(i)("Level3"))
                                    If s.Length > 0 Then
                                        ' The value array is resized to the label count. Extra
                                        ' labels get Nothing, which concatenates as empty, and
                                        ' Level values beyond the label count are dropped.
                                        ' Example: labels "A" and "B" with Level0 "10" and Level1
                                        ' "20" give the lines "A 10" and "B 20".
                                        ReDim Preserve s1(s.Length - 1)
                                        Dim bFlg As Boolean = False
                                        For j = 0 To 25
                                            ' Unlike the first routine, only an uppercase first
                                            ' letter is required here, with no "=" after it.
                                            If s(0).StartsWith(Chr(65 + j)) Then
                                                bFlg = True
                                                Exit For
                                            End If
                                        Next j
                                        If bFlg Then
                                            Dim strWork As String = ""
                                            For k As Integer = 0 To s.Length - 1
                                                strWork &= vbNewLine & s(k) & " " & s1(k)
                                            Next
                                            oDr(lngTokki)("TEMP2") = ThatsNull(oDr(lngTokki)("TEMP2")) & strWork
                                        End If
                                    End If
                                End If
                            End If
                            ' The Level and Temp columns of every detail row are cleared, so the
                            ' gathered text survives only on the head row.
                            oDr(i)("Level0") = ""
                            oDr(i)("Level1") = ""
                            oDr(i)("Level2") = ""
                            oDr(i)("Level3") = ""
                            oDr(i)("Temp1") = ""
                            oDr(i)("Temp2") = ""
                            oDr(i)("Temp3") = ""
                        End If
                    End If
                End If
            Next i
        End If

        If lngTokki > -1 Then
            If ThatsNull(oDr(lngTokki)("TEMP2")).StartsWith(vbNewLine) Then
                oDr(lngTokki)("TEMP2") = ThatsNull(oDr(lngTokki)("TEMP2")).Substring(2)
            End If
        End If

        If Err.Number <> 0 Then
            Err.Clear()
        End If
    End Sub

    ''' <summary>
    ''' For every detail row whose hName matches the pattern, this collects label-and-value pairs
    ''' onto the head's Temp2. It writes 条件なし to a head whose Temp2 is still empty when its section
    ''' ends.
    ''' </summary>
    Private Sub SetMdbStreamHeadSpecialPackageShiga2025(ByVal eTargetReport As EnumReport)
        On Error Resume Next

        Dim i As Integer
        Dim lngTokki As Integer
        Dim oDr() As DataRow

        ' The match is not anchored, so a J or j followed by two digits and a space anywhere in
        ' hName is enough, as in "J01 X".
        Dim Reg As New System.Text.RegularExpressions.Regex("J\d\d .*", System.Text.RegularExpressions.RegexOptions.IgnoreCase)

        oDr = gdtHead.Select("ReportId=" & CInt(eTargetReport), "ReportNo,LineNo")

        If oDr IsNot Nothing AndAlso oDr.Length > 0 Then
            lngTokki = -1
            For i = 0 To oDr.Length - 1
                If ThatsNullInt(oDr(i)("ReportNo"), 0) > 0 Then
                    If ThatsNullInt(oDr(i)("LineNo"), 0) = 0 Then
                        If lngTokki > -1 Then
                            ' An empty Temp2 here means no matching row added text, so the head
                            ' gets 条件なし instead; otherwise the leading break is trimmed.
                            Dim s As String = ThatsNull(oDr(lngTokki)("Temp2"))
                            If s.StartsWith(vbNewLine) Then
                                oDr(lngTokki)("Temp2") = s.Substring(2)
                            ElseIf s = "" Then
                                oDr(lngTokki)("Temp2") = "条件なし"
                            End If
                        End If
                        lngTokki = i
                    Else
                        If lngTokki > -1 Then

                            ' There is no section flag here, so each matching row is hidden and
                            ' gathered regardless of the rows around it.
                            Dim ma As Match = Reg.Match(ThatsNull(oDr(i)("hName")))
                            If ma.Success Then
                                oDr(i)("Musi") = mlMUSI_ON_THIS
                                Dim s1() As String = Split(ThatsNull(oDr(i)("Temp1")), vbNewLine)
                                If s1.Length > 0 Then
                                    Dim s(3) As String
                                    s(0) = ThatsNull(oDr(i)("Level0"))
                                    s(1) = ThatsNull(oDr(i)("Level1"))
                                    s(2) = ThatsNull(oDr(i)("Level2"))
                                    s(3) = ThatsNull(oDr(i)("Level3"))

                                    Dim strWork As String = ""
                                    ' For each non-empty Level value, the first non-empty Temp1
                                    ' label that the value starts with is used, and the rest of
                                    ' the value becomes the right side. Example: labels "A" and
                                    ' "B" with Level0 "B 12" give "B = 12". Values matching no
                                    ' label are dropped, and the output follows Level order rather
                                    ' than label order.
                                    For ix As Integer = 0 To s.Length - 1
                                        If s(ix) <> "" Then
                                            For jx As Integer = 0 To s1.Length - 1
                                                If s1(jx) <> "" Then
                                                    If s(ix).StartsWith(s1(jx)) Then
                                                        strWork &= vbNewLine & s1(jx).Trim & " = " & s(ix).Substring(s1(jx).Length).Trim
                                                        Exit For
                                                    End If
                                                End If
                                            Next
                                        End If
                                    Next
                                    oDr(lngTokki)("Temp2") = ThatsNull(oDr(lngTokki)("Temp2")) & strWork
                                End If
                            End If
                            ' Every detail row under a head has its Level and Temp columns
                            ' cleared, whether it matched or not.
                            oDr(i)("Level0") = ""
                            oDr(i)("Level1") = ""
                            oDr(i)("Level2") = ""
                            oDr(i)("Level3") = ""
                            oDr(i)("Temp1") = ""
                            oDr(i)("Temp2") = ""
                            oDr(i)("Temp3") = ""
                        End If
                    End If
                End If
            Next i
        End If

        ' The last head gets the same trim or the 条件なし default.
        If lngTokki > -1 Then
            Dim s As String = ThatsNull(oDr(lngTokki)("Temp2"))
            If s.StartsWith(vbNewLine) Then
                oDr(lngTokki)("Temp2") = s.Substring(2)
            ElseIf s = "" Then
                oDr(lngTokki)("Temp2") = "条件なし"
            End If
        End If

        If Err.Number <> 0 Then
            Err.Clear()
        End If
    End Sub

    'package
    Private Sub SetMdbStreamHeadSpecialPackageHiroshima2021(ByVal eTargetReport As EnumReport)
        ' This follows the first routine's pass, with these differences: the head's TEMP3 is
        ' folded into hStand, and ratio labels use a half-width colon and get a trailing comma
        ' before two more helpers reshape them. Total markers are read from hStand and hName, and
        ' every gathered pair line is trimmed.
        On Error Resume Next

        Dim i As Integer
        Dim j As Integer
        Dim lngTokki As Integer
        Dim strOutline1 As String = ""
        Dim blnKouji As Boolean
        Dim oDr() As DataRow

        oDr = gdtHead.Select("ReportId=" & CInt(eTargetReport), "ReportNo,LineNo")

        If oDr IsNot Nothing AndAlso oDr.Length > 0 Then
            lngTokki = -1
            For i = 0 To oDr.Length - 1
                If ThatsNullInt(oDr(i)("ReportNo"), 0) > 0 Then
                    If ThatsNullInt(oDr(i)("LineNo"), 0) = 0 Then
                        If lngTokki > -1 Then
                            If ThatsNull(oDr(lngTokki)("TEMP2")).StartsWith(vbNewLine) Then
                                oDr(lngTokki)("TEMP2") = ThatsNull(oDr(lngTokki)("TEMP2")).Substring(2)
                            End If
                        End If
                        lngTokki = i

                        ' Example: hStand "X" and TEMP3 "Y" become "X Y". TEMP3 is then emptied so
                        ' the text is not shown twice.
                        If ThatsNull(oDr(i)("TEMP3")) <> "" Then
                            oDr(i)("hStand") = (ThatsNull(oDr(i)("hStand")) & " " & ThatsNull(oDr(i)("TEMP3"))).Trim()
                            oDr(i)("TEMP3") = ""
                        End If

                        strOutline1 = ThatsNull(oDr(i)("Outline1"))
                        ' Example: "機械構成比:10%労務構成比:90" becomes "K:10,R:90" and then "K:10,R:90,"
                        ' with the appended comma. GetPackageOutlineR1Per then receives it along
                        ' with the rows and the head index.
                        If strOutline1.StartsWith("機械構成比") Then
                            strOutline1 =
                                strOutline1.Replace("機械構成比:", "K:").Replace("%労務構成比:", ",R:").Replace("%材料構成比:", ",Z:").Replace("%市場単価構成比:", ",S:").Replace("%標準単価：", ",PRICE:").Replace("%", ",") & ","
                            'mod R:5 -> R1:5
                            strOutline1 = GetPackageOutlineR1Per(strOutline1, oDr, i)

                            ' DeletePackageStandardPriceComma gets the result of the R1 step. A
                            ' head whose Outline1 does not start with 機械構成比 is blanked without
                            ' either call.
                            strOutline1 = DeletePackageStandardPriceComma(strOutline1)
                        Else
                            strOutline1 = ""
                        End If

                        oDr(i)("Outline1") = strOutline1
                        blnKouji = False
                    Else
                        If lngTokki > -1 Then

                            ' Markers are looked for in the ATrim'd hStand (＊合計＊, ＊単位当たり＊) or in
                            ' an hName ending in 当り, not in Level0. Each marker hides its row and
                            ' starts gathering for the rest of the section, and this routine has
                            ' no R1 step.
                            If ThatsNull(oDr(i)("hName")) = "積算単価" Then
                                oDr(i)("Musi") = mlMUSI_ON_THIS
                                blnKouji = True
                            ElseIf ATrim(ThatsNull(oDr(i)("hStand"))).IndexOf("＊合計＊") > -1 OrElse
                            ATrim(ThatsNull(oDr(i)("hStand"))).IndexOf("＊単位当たり＊") > -1 OrElse
                            ATrim(ThatsNull(oDr(i)("hName"))).EndsWith("当り") Then
                                oDr(i)("Musi") = mlMUSI_ON_THIS
                                blnKouji = True
                            ElseIf blnKouji Then
                                oDr(i)("Musi") = mlMUSI_ON_THIS
                                Dim s As String() = Split(ThatsNull(oDr(i)("Level0")), vbNewLine)
                                Dim s1 As String() = Split(ThatsNull(oDr(i)("Level1")), vbNewLine)
                                Dim s2 As String() = Split(ThatsNull(oDr(i)("Level2")), vbNewLine)
                                Dim s3 As String() = Split(ThatsNull(oDr(i)("Level3")), vbNewLine)
                                If s.Length > 0 Then
                                    Dim bFlg As Boolean = False
                                    For j = 0 To 25
                                        If s(0).StartsWith(Chr(65 + j) & "=") Then
                                            bFlg = True
                                            Exit For
                                        End If
                                    Next j
                                    If bFlg Then
                                        ' All three paired columns are padded to Level0's line
                                        ' count, and ThatsNull covers the padded Nothing entries.
                                        ' Trim drops the trailing space when the paired line is
                                        ' missing. Example: Level0 "A=2" with Level1 empty gives
                                        ' just "A=2".
                                        ReDim Preserve s1(s.Length - 1)
                                        ReDim Preserve s2(s.Length - 1)
                                        ReDim Preserve s3(s.Length - 1)

                                        Dim strWork As String = ""
                                        For k As Integer = 0 To s.Length - 1
                                            strWork &= vbNewLine & (ThatsNull(s(k)) & " " & ThatsNull(s1(k))).Trim
                                            If s2.Length > k AndAlso ThatsNull(s2(k)).Length > 0 Then
                                                strWork &= vbNewLine & (ThatsNull(s2(k)) & " " & ThatsNull(s3(k))).Trim
                                            End If
                                        Next
                                        oDr(lngTokki)("TEMP2") = ThatsNull(oDr(lngTokki)("TEMP2")) & strWork
                                    End If
                                End If
                            End If
                            ' As above, every detail row's Level columns are cleared once a head
                            ' has been seen.
                            oDr(i)("Level0") = ""
                            oDr(i)("Level1") = ""
                            oDr(i)("Level2") = ""
                            oDr(i)("Level3") = ""
                        End If
                    End If
                End If
            Next i
        End If

        ' The final section's TEMP2 also loses its leading break here.
        If lngTokki > -1 Then
            If ThatsNull(oDr(lngTokki)("TEMP2")).StartsWith(vbNewLine) Then
                oDr(lngTokki)("TEMP2") = ThatsNull(oDr(lngTokki)("TEMP2")).Substring(2)
            End If
        End If

        If Err.Number <> 0 Then
            Err.Clear()
        End If

    End Sub

    '広島県工種別徳島工種（工事数量総括表）
    Private Sub SetMdbStreamHeadSpecialHiroshimaKousyuQuant(ByVal eTargetReport As EnumReport)

        ' For each row of a quantity report, this carries a multiplier from a qualifying level-3
        ' row down to the rows with no level text that follow it.
        On Error Resume Next

        Dim oDr() As DataRow
        Dim lngLvl As Integer
        Dim bumouFlg As Boolean
        Dim bumou As Decimal
        ' The filter keeps only rows with ReportNo above 0 and LineNo 0 or more, already in print
        ' order.
        oDr = gdtHead.Select("ReportId=" & CInt(eTargetReport) & " AND ReportNo > 0 AND LineNo >= 0", "ReportNo,LineNo")
        If oDr IsNot Nothing AndAlso oDr.Length > 0 Then
            For ix As Integer = 0 To oDr.Length - 1
                ' lngLvl ends at the first Level column with text, or at 4 when all four are
                ' empty, because the For loop runs past its last value.
                For lngLvl = 0 To 3
                    If ThatsNull(oDr(ix)("Level" & CStr(lngLvl))) <> "" Then Exit For
                Next
                Select Case lngLvl
                    ' Case 3 means Level0 to Level2 are empty and Level3 has text. Such a row
                    ' becomes the multiplier source unless Outline1 mentions 単価割戻し or its
                    ' Quantity1 is 0 or 1. In those cases the flag is reset, the row is left as it
                    ' is, and Continue For moves on to the next row.
                    Case 3
                        If ThatsNull(oDr(ix)("Outline1")).IndexOf("単価割戻し") > -1 Then
                            bumouFlg = False
                            Continue For
                        End If
                        Select Case ThatsNullNum(oDr(ix)("Quantity1"), 0)
                            Case 0, 1
                                bumouFlg = False
                                Continue For
                        End Select
                        bumouFlg = True
                        bumou = ThatsNullNum(oDr(ix)("Quantity1"), 0)
                    ' A row with no level text is multiplied while the flag is on, and the flag
                    ' stays on, so each such row in an unbroken run gets the same factor. Example:
                    ' a level-3 row with Quantity1 3, followed by two blank-level rows of 2 and 4,
                    ' gives 6 and 12.
                    Case 4
                        If bumouFlg Then
                            oDr(ix)("Quantity1") = CDbl(bumou) * ThatsNullNum(oDr(ix)("Quantity1"), 0)
                        End If
                    ' A row whose first text is in Level0 to Level2 ends the run.
                    Case Else
                        bumouFlg = False
                End Select
            Next
        End If

        If Err.Number <> 0 Then
            Err.Clear()
        End If

    End Sub

End Class
