' Rewrites rows of the shared gdtHead table in place to fit several regional report layouts. Each
' procedure selects rows of one ReportId with DataTable.Select and walks the returned array, which
' is a snapshot: rows added during the walk are not visited, and deleted rows stay in the array.
' Most walks sort by ReportNo with LineNo descending, so that within each report the total or
' per-unit rows near the bottom are read before the LineNo 0 header row they feed. Values found on
' those rows are held in locals until the header arrives, and the locals are reset whenever
' ReportNo changes.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Partial Friend Class ClassPdfDef

    ''' <summary>
    ''' [ＭＤＢ構造変換]大阪用の処理
    ''' </summary>
    ''' <param name="eTargetReport"></param>
    ''' <remarks></remarks>
    Private Sub SetMdbStreamHeadSpecialOsakafu(ByVal eTargetReport As EnumReport)

        ' With Resume Next, a step that fails is skipped and the loop goes on; the Err check at
        ' the end clears any error so it never reaches the caller.
        On Error Resume Next

        ''[内訳書]行末の合計行のみ対応(数量が空なので手入力扱い（無限ループ）)

        Dim mlPreReportNo As Integer = -1
        ' mdQuantity and msUnit carry the quantity and unit read from a marker row down to the
        ' LineNo 0 header of the same report, which is visited after it.
        Dim mdQuantity As Decimal
        Dim msUnit As String
        Dim dr2() As DataRow

        mdQuantity = 0
        msUnit = ""

        ' ReportNo ascending with LineNo descending makes each report's header the last row
        ' visited within that report; reports with negative ReportNo are left untouched.
        dr2 = gdtHead.Select("ReportId=" & eTargetReport & " AND ReportNo>-1", "ReportNo,LineNo DESC")
        If Not dr2 Is Nothing AndAlso dr2.Length > 0 Then
            For ix As Integer = 0 To dr2.Length - 1
                ' A new ReportNo resets the defaults to 1 and "式", so a report without a marker
                ' row gets quantity 1 in unit 式 on its header.
                If mlPreReportNo <> ThatsNullInt(dr2(ix).Item("ReportNo"), 0) Then
                    mlPreReportNo = ThatsNullInt(dr2(ix).Item("ReportNo"), 0)
                    mdQuantity = 1
                    msUnit = "式"
                End If
                ' A header with an empty Outline1 is removed; otherwise it takes the carried
                ' quantity and unit, and Outline1 read as a number becomes its UserCode.
                If ThatsNullNum(dr2(ix).Item("LineNo"), 0) = 0 Then
                    If ThatsNull(dr2(ix).Item("Outline1")) = "" Then
                        dr2(ix).Delete()
                    Else
                        dr2(ix).Item("Quantity1") = mdQuantity
                        dr2(ix).Item("hUnit") = msUnit
                        dr2(ix).Item("UserCode") = ThatsNullNum(dr2(ix).Item("Outline1"), 0)
                    End If
                Else
                    ' Marker rows hand over their Quantity1 and hUnit and are then deleted. If a
                    ' report has several, the one with the lowest LineNo is read last and wins.
                    ' For example, a "＊＊＊合計＊＊＊" row with Quantity1 12 and hUnit "m" gives the
                    ' header Quantity1 12 and hUnit "m".
                    Select Case ThatsNull(dr2(ix).Item("hStand"))
                        Case "＊＊単位当り＊＊", "＊＊＊合計＊＊＊"
                            mdQuantity = ThatsNullNum(dr2(ix).Item("Quantity1"), 0)
                            msUnit = ThatsNull(dr2(ix).Item("hUnit"))
                            dr2(ix).Delete()
                    End Select
                End If
            Next
        End If

        If Err.Number <> 0 Then
            Err.Clear()
        End If

    End Sub

    ''' <summary>
    ''' [ＭＤＢ構造変換]青森の数量計算（行変換）
    ''' </summary>
    ''' <param name="eTargetReport"></param>
    ''' <remarks></remarks>
    Private Sub SetMdbStreamHeadSpecialAomoriSuryoukeisan(ByVal eTargetReport As EnumReport)

        Dim lValNo As Integer '任意コード
        Dim lLevel As Integer 'レベル番号(1:レベル1,2:レベル2,...)

        Dim dr() As DataRow

        ''#4688 レベル１、大工区分の場合、1行目を削除
        dr = gdtHead.Select("ReportId=" & eTargetReport, "ReportNo,LineNo DESC")
        If Not dr Is Nothing AndAlso dr.Length > 0 Then
            ' lPageNo keeps the PageNo of the "レベル１" or "工事区分" row just deleted. Because LineNo
            ' runs descending, the next row visited is the one just above it on the sheet.
            Dim lPageNo As Integer = -1
            For ix As Integer = 0 To dr.Length - 1

                'ユーザーコードがページNoの場合、直前がレベル１ならば削除
                If ThatsNullInt(dr(ix).Item("PageNo"), 0) = lPageNo Then
                    dr(ix).Delete()
                    Continue For
                End If
                ' The reset means only the single row right after a deleted level row can be
                ' removed for matching its page.
                lPageNo = -1

                ' Converting to full-width before the compare lets a half-width spelling such as
                ' "レベル1" match "レベル１" too.
                Select Case VB.Trim(VB.StrConv(ThatsNull(dr(ix)("Level1")), VbStrConv.Wide))
                    Case "レベル１", "工事区分"
                        lPageNo = ThatsNullInt(dr(ix)("PageNo"), 0)
                        dr(ix).Delete()
                        Continue For
                    Case Else
                End Select

                '階層のレベルを求める
                If ThatsNull(dr(ix).Item("Level1")) <> "" Then
                    lLevel = 1
                ElseIf ThatsNull(dr(ix).Item("Level2")) <> "" Then
                    lLevel = 2
                ElseIf ThatsNull(dr(ix).Item("Level3")) <> "" Then
                    lLevel = 3
                Else
                    lLevel = -1
                End If

                ' Only rows with text in Level1, Level2 or Level3 are merged. hName, hStand and
                ' Temp1 are appended to that level column and then blanked; e.g. Level2 "A", hName
                ' "B", hStand "C" and Temp1 "D" give Level2 "A B C D".
                If lLevel > -1 Then
                    '一行に統合するため、一旦大工内訳1で処理
                    If ThatsNull(dr(ix).Item("hName")) <> "" _
                        OrElse ThatsNull(dr(ix).Item("hStand")) <> "" _
                        OrElse ThatsNull(dr(ix).Item("Temp1")) <> "" Then

                        '一行に統合
                        dr(ix).Item("Level" & lLevel) = ThatsNull(dr(ix).Item("Level" & lLevel)) & " " & VB.Trim(ThatsNull(dr(ix)("hName")) & " " & ThatsNull(dr(ix)("hStand")) & " " & ThatsNull(dr(ix)("Temp1")))

                        '消す
                        dr(ix).Item("hName") = ""
                        dr(ix).Item("hStand") = ""
                        dr(ix).Item("Temp1") = ""
                    End If
                End If

            Next
        End If

        ' Second pass in ascending LineNo order. lValNo counts the erepDaika1 reports created,
        ' lCode is the next LineNo inside the open one (-1 when no group is open), and lTimoto is
        ' the dr index of a parent still waiting for its first child. Trace: a row with hName "X"
        ' followed by rows with only Temp1 "a" and "b" makes report 1 with a new header at LineNo
        ' 0, "a" at LineNo 1 and "b" at LineNo 2.
        lValNo = 0
        Dim lCode As Integer = 1
        Dim lTimoto As Integer = -1
        dr = gdtHead.Select("ReportId=" & eTargetReport, "ReportNo,LineNo")
        If Not dr Is Nothing AndAlso dr.Length > 0 Then
            '数量計算の行データを１行目に移動
            For ix As Integer = 0 To dr.Length - 1
                ' A row carrying a level text closes any open group, so Temp1-only rows after it
                ' are not moved.
                If ThatsNull(dr(ix).Item("Level1")) <> "" _
                    OrElse ThatsNull(dr(ix).Item("Level2")) <> "" _
                    OrElse ThatsNull(dr(ix).Item("Level3")) <> "" Then
                    'レベル付の見出しはない為、大工内訳1へ
                    lTimoto = -1
                    lCode = -1
                Else
                    If ThatsNull(dr(ix).Item("hName")) <> "" Then
                        ' Any Temp1 on the parent itself is folded into its hStand before the row
                        ' waits for children.
                        If ThatsNull(dr(ix).Item("Temp1")) <> "" Then
                            dr(ix).Item("hStand") = VB.Trim(ThatsNull(dr(ix).Item("hStand")) & " " & ThatsNull(dr(ix).Item("Temp1")))
                            dr(ix).Item("Temp1") = ""
                        End If
                        ' This row becomes the parent for the Temp1-only rows that follow it. The
                        ' first such row turns it into report lValNo.
                        lTimoto = ix
                        lCode = 1
                    ElseIf ThatsNull(dr(ix).Item("Temp1")) <> "" Then
                        '一行に統合
                        If lCode > -1 Then
                            ' On the first child, ix is pointed at the parent so the parent edits
                            ' reuse the same code, and it is restored from l afterwards. The
                            ' UserCode and UserCodeType written here link the parent to the new
                            ' erepDaika1 report.
                            If lTimoto > -1 Then
                                Dim l As Integer = ix
                                ix = lTimoto
                                lValNo = lValNo + 1
                                dr(ix).Item("hStand") = VB.Trim(ThatsNull(dr(ix).Item("hStand")) & " " & ThatsNull(dr(ix).Item("Temp1")))
                                dr(ix).Item("UserCode") = lValNo
                                dr(ix).Item("UserCodeType") = EnumReport.erepDaika1
                                dr(ix).Item("Temp1") = ""

                                ' This new header row is not in the dr snapshot, so the loop never
                                ' visits it. It opens erepDaika1 report lValNo at LineNo 0, and the
                                ' moved rows below take LineNo 1, 2, … under it.
                                Dim dr2 As DataRow = gdtHead.NewRow
                                dr2("ReportId") = EnumReport.erepDaika1
                                dr2("ReportNo") = lValNo
                                dr2("LineNo") = 0
                                dr2("PageNo") = 1
                                dr2("Musi") = 0
                                dr2("BodyDelimiter") = 0
                                dr2("hName") = ThatsNull(dr(ix).Item("hName"))
                                dr2("hStand") = dr(ix).Item("hStand")
                                dr2("hUnit") = dr(ix).Item("hUnit")
                                ' The new header's quantity is the parent's Quantity2 when that is
                                ' nonzero; otherwise it is the parent's Quantity1.
                                If ThatsNullNum(dr(ix).Item("Quantity2"), 0) <> 0 Then
                                    dr2("Quantity1") = dr(ix).Item("Quantity2")
                                Else
                                    dr2("Quantity1") = dr(ix).Item("Quantity1")
                                End If
                                dr2("Quantity2") = 0
                                dr2("Outline1") = ""
                                dr2("Price1") = 0
                                dr2("Price2") = 0
                                dr2("Total1") = 0
                                dr2("Total2") = 0
                                dr2("UserCode") = lValNo
                                dr2("UserCodeType") = EnumReport.erepDaika1
                                dr2("KanriCode") = ""
                                gdtHead.Rows.Add(dr2)

                                ' Clearing lTimoto stops later children of the same parent from
                                ' creating a second header; they only move.
                                lTimoto = -1
                                ix = l
                            End If

                            ' Each Temp1-only row after a parent is moved out of eTargetReport
                            ' into erepDaika1 report lValNo, and its Quantity2 becomes its
                            ' quantity.
                            dr(ix).Item("ReportId") = EnumReport.erepDaika1
                            dr(ix).Item("ReportNo") = lValNo
                            ' Children are numbered from 1 upward because lCode starts at 1 when
                            ' the parent is seen.
                            dr(ix).Item("LineNo") = lCode
                            dr(ix).Item("PageNo") = 1
                            ' The child's old hName and hStand become its hStand, and its Temp1
                            ' becomes its hName.
                            dr(ix).Item("hStand") = VB.Trim(ThatsNull(dr(ix).Item("hName")) & " " & ThatsNull(dr(ix).Item("hStand")))
                            dr(ix).Item("hName") = ThatsNull(dr(ix).Item("Temp1"))
                            dr(ix).Item("Quantity1") = ThatsNullNum(dr(ix).Item("Quantity2"), 0)
                            dr(ix).Item("Quantity2") = 0
                            dr(ix).Item("Temp1") = ""

                            lCode = lCode + 1
                        Else
                            ' A Temp1-only row with no open group stays in eTargetReport; its
                            ' Temp1 simply becomes its hName.
                            dr(ix).Item("hName") = ThatsNull(dr(ix).Item("Temp1"))
                            dr(ix).Item("Temp1") = ""
                        End If
                    End If
                End If
            Next
        End If

        '行番号,ページ番号,数量２をメモリに反映
        dr = gdtHead.Select("ReportId=" & eTargetReport, "ReportNo,LineNo")
        If Not dr Is Nothing AndAlso dr.Length > 0 Then
            ' Numbering runs 1, 2, 3… across all remaining rows of eTargetReport in
            ' ReportNo,LineNo order and does not restart for each ReportNo.
            lCode = 1
            For ix As Integer = 0 To dr.Length - 1
                dr(ix).Item("LineNo") = lCode
                dr(ix).Item("PageNo") = 1
                dr(ix).Item("Quantity2") = 0
                lCode = lCode + 1
            Next
        End If

        If Err.Number <> 0 Then
            Err.Clear()
        End If
    End Sub


    ''' <summary>
    ''' [ＭＤＢ構造変換]一関市
    ''' </summary>
    ''' <param name="eTargetReport"></param>
    ''' <remarks></remarks>
    Private Sub SetMdbStreamHeadSpecialItinoseki(ByVal eTargetReport As EnumReport)

        Dim dr() As DataRow
        ' Each row is handled on its own here, so the sort order does not change the result.
        dr = gdtHead.Select("ReportId=" & eTargetReport, "ReportNo,LineNo DESC")
        If Not dr Is Nothing AndAlso dr.Length > 0 Then
            For ix As Integer = 0 To dr.Length - 1
                ' Only rows with text in TEMP1 and a positive even TEMP2 are rewritten.
                If ThatsNull(dr(ix)("TEMP1")) <> "" _
                    AndAlso ThatsNullNum(dr(ix)("TEMP2"), 0) > 0 _
                    AndAlso (ThatsNullNum(dr(ix)("TEMP2"), 0) Mod 2) = 0 Then

                    ' TEMP2 picks the column that receives TEMP1: 2 to Level0, 4 to Level1, 6 to
                    ' Level2, 8 to Level3 and 10 to hName, with the other four blanked. For
                    ' example, TEMP2 6 with TEMP1 "x" gives Level2 "x". Any other even value
                    ' copies nothing.
                    Select Case ThatsNullNum(dr(ix)("TEMP2"), 0)
                        Case 2
                            dr(ix)("Level0") = dr(ix)("TEMP1")
                            dr(ix)("Level1") = ""
                            dr(ix)("Level2") = ""
                            dr(ix)("Level3") = ""
                            dr(ix)("hName") = ""
                        Case 4
                            dr(ix)("Level0") = ""
                            dr(ix)("Level1") = dr(ix)("TEMP1")
                            dr(ix)("Level2") = ""
                            dr(ix)("Level3") = ""
                            dr(ix)("hName") = ""
                        Case 6
                            dr(ix)("Level0") = ""
                            dr(ix)("Level1") = ""
                            dr(ix)("Level2") = dr(ix)("TEMP1")
                            dr(ix)("Level3") = ""
                            dr(ix)("hName") = ""
                        Case 8
                            dr(ix)("Level0") = ""
                            dr(ix)("Level1") = ""
                            dr(ix)("Level2") = ""
                            dr(ix)("Level3") = dr(ix)("TEMP1")
                            dr(ix)("hName") = ""
                        Case 10
                            dr(ix)("Level0") = ""
                            dr(ix)("Level1") = ""
                            dr(ix)("Level2") = ""
                            dr(ix)("Level3") = ""
                            dr(ix)("hName") = dr(ix)("TEMP1")
                    End Select
                    ' TEMP1 and TEMP2 are cleared for every qualifying row, including one whose
                    ' TEMP2 matched no Case.
                    dr(ix)("TEMP1") = ""
                    dr(ix)("TEMP2") = ""

                End If
            Next
        End If

        If Err.Number <> 0 Then
            Err.Clear()
        End If
    End Sub

    ''' <summary>
    ''' [ＭＤＢ構造変換]秋田県一式内訳: 内訳(帳票4)の単位「１式」「1式」「一式」を単位「式」、数量1にする
    ''' </summary>
    Private Sub SetMdbStreamHeadSpecialAkitaken()
        ' Errors in the rewrite or in the follow-up call are swallowed and cleared at the end.
        On Error Resume Next

        ' The full-width and half-width spellings are rewritten to "一式", so the procedure called
        ' next sees a single spelling on erepUtiwake rows.
        For Each dr As DataRow In gdtHead.Select("ReportId=" & EnumReport.erepUtiwake & " AND (hUnit='１式' OR hUnit='1式')")
            dr("hUnit") = "一式"
        Next
        SetMdbStreamHeadSpecialSplitUnitIssiki(EnumReport.erepUtiwake)

        If Err.Number <> 0 Then
            Err.Clear()
        End If
    End Sub

    ''' <summary>
    ''' [ＭＤＢ構造変換]福井
    ''' </summary>
    ''' <param name="eTargetReport"></param>
    ''' <remarks></remarks>
    Private Sub SetMdbStreamHeadSpecialFukui(ByVal eTargetReport As EnumReport)

        ' First pass over every row of the table: UserCodeType erepDaika3 becomes erepDaika2, and
        ' rows of ReportId erepDaika2 with ReportNo of 0 or more move to erepEnd. The renumbering
        ' below then picks them up.
        For lLoopCount As Integer = 0 To gdtHead.Rows.Count - 1
            If ThatsNullInt(gdtHead.Rows(lLoopCount).Item("UserCodeType"), 0) = EnumReport.erepDaika3 Then
                gdtHead.Rows(lLoopCount).Item("UserCodeType") = EnumReport.erepDaika2
            End If
            If ThatsNullInt(gdtHead.Rows(lLoopCount).Item("ReportId"), 0) = EnumReport.erepDaika2 _
                AndAlso ThatsNullInt(gdtHead.Rows(lLoopCount).Item("ReportNo"), 0) > -1 Then
                gdtHead.Rows(lLoopCount).Item("ReportId") = EnumReport.erepEnd
            End If
        Next

        Dim dr As DataRow()

        Dim ix As Integer
        Dim lReportId As Integer
        Dim lReportNo As Integer
        Dim lMaxReportNo As Integer
        ' HashSet.Add returns False for a row already present, and that is how a renumbered row is
        ' kept from matching a later group.
        Dim drDone As New HashSet(Of DataRow)
        ' Each LineNo 0 row, taken in UserCode order, gives its whole ReportId/ReportNo group the
        ' next report number from 1 upward under erepDaika3. For example, three headers get 1, 2
        ' and 3. A row renumbered once is not taken again by a later group that had that number.
        dr = gdtHead.Select("(ReportId=" & EnumReport.erepEnd & " OR ReportId=" & EnumReport.erepDaika3 & ") AND LineNo=0", "UserCode")
        If Not dr Is Nothing AndAlso dr.Length > 0 Then
            For ix = 0 To dr.Length - 1
                ' lMaxReportNo starts at 0, so the first header gets report number 1.
                lMaxReportNo = lMaxReportNo + 1
                lReportId = ThatsNullInt(dr(ix).Item("ReportId"), 0)
                lReportNo = ThatsNullInt(dr(ix).Item("ReportNo"), 0)
                Dim iy As Integer
                ' The whole table is scanned for each header, so every row of that ReportId and
                ' ReportNo moves with it, not only the LineNo 0 row.
                For iy = 0 To gdtHead.Rows.Count - 1
                    If ThatsNullInt(gdtHead.Rows(iy).Item("ReportId"), 0) = lReportId _
                        AndAlso ThatsNullInt(gdtHead.Rows(iy).Item("ReportNo"), 0) = lReportNo _
                        AndAlso drDone.Add(gdtHead.Rows(iy)) Then
                        gdtHead.Rows(iy).Item("ReportId") = EnumReport.erepDaika3
                        gdtHead.Rows(iy).Item("ReportNo") = lMaxReportNo
                    End If
                Next
            Next
        End If

        If Err.Number <> 0 Then
            Err.Clear()
        End If
    End Sub

    ''' <summary>
    ''' [ＭＤＢ構造変換]地食補正用単価表の処理を追加
    ''' </summary>
    ''' <param name="eTargetReport"></param>
    ''' <remarks></remarks>
    Private Sub SetMdbStreamHeadSpecialZamaTankahyo(ByVal eTargetReport As EnumReport)

        Dim dr() As DataRow

        ' Only reports numbered above 0 and rows with a LineNo of 0 or more are read, bottom row
        ' first within each report.
        dr = gdtHead.Select("ReportId=" & eTargetReport & " AND ReportNo > 0 AND LineNo >= 0", "ReportNo,LineNo DESC")
        If Not dr Is Nothing AndAlso dr.Length > 0 Then
            Dim msQuantity As String = ""
            Dim msUnit As String = ""
            Dim lReportNo As Integer = -999
            For ix As Integer = 0 To dr.Length - 1
                ' Each report starts from quantity "1" and unit "式", which its header keeps if no
                ' per-unit row is found.
                If lReportNo <> ThatsNullInt(dr(ix).Item("ReportNo"), 0) Then
                    msQuantity = "1"
                    msUnit = "式"
                    lReportNo = ThatsNullInt(dr(ix).Item("ReportNo"), 0)
                End If
                ' A row whose hStand ends in "当り" supplies TEMP1 as the quantity and TEMP2 as the
                ' unit, and gets both Musi flags mlMUSI_ON_THIS and mlMUSI_ON_UNDER. For example,
                ' hStand "10m当り" with TEMP1 "10" and TEMP2 "m" gives the header Quantity1 10 and
                ' hUnit "m".
                If ThatsNull(dr(ix).Item("hStand")) Like "*当り" Then
                    msQuantity = ThatsNull(dr(ix).Item("TEMP1"))
                    msUnit = ThatsNull(dr(ix).Item("TEMP2"))
                    dr(ix).Item("Musi") = mlMUSI_ON_THIS Or mlMUSI_ON_UNDER
                Else
                    If lReportNo = ThatsNullInt(dr(ix).Item("ReportNo"), 0) _
                        AndAlso ThatsNullInt(dr(ix).Item("LineNo"), 0) = 0 Then

                        ' The header takes the carried unit and quantity, and any Temp1 text is
                        ' appended to its hStand.
                        dr(ix).Item("hUnit") = msUnit
                        dr(ix).Item("Quantity1") = ThatsNullNum(msQuantity, 0)
                        If ThatsNull(dr(ix).Item("Temp1")).Length > 0 Then
                            dr(ix).Item("hStand") = VB.Trim(ThatsNull(dr(ix).Item("hStand")) & " " & ThatsNull(dr(ix).Item("Temp1")))
                            dr(ix).Item("Temp1") = ""
                        End If
                    End If
                End If
            Next
        End If

        If Err.Number <> 0 Then
            Err.Clear()
        End If
    End Sub


    ''' <summary>
    ''' [ＭＤＢ構造変換]宮崎県用 農被単価 単位、数量の値入れ
    ''' </summary>
    ''' <param name="eTargetReport"></param>
    ''' <remarks></remarks>
    Private Sub SetMdbStreamHeadSpecialMiyazakikenNouValUnit(ByVal eTargetReport As EnumReport)

        Dim dr() As DataRow

        dr = gdtHead.Select("ReportId=" & eTargetReport & " AND ReportNo > 0 AND LineNo >= 0", "ReportNo,LineNo DESC")
        If Not dr Is Nothing AndAlso dr.Length > 0 Then
            '合計から拾って来る
            Dim msQuantity As String = ""
            Dim msUnit As String = ""
            Dim lReportNo As Integer = -999
            For ix As Integer = 0 To dr.Length - 1
                ' Only the first row seen in each report, its highest LineNo, is checked as a
                ' total row: hStand "合計" after ATrim, with Outline1 starting with "算出数量".
                If lReportNo <> ThatsNullInt(dr(ix).Item("ReportNo"), 0) Then
                    ' msQuantity is cleared for each report, so a report without such a total row
                    ' leaves its header quantity unchanged. msUnit is not cleared.
                    msQuantity = ""

                    If ATrim(ThatsNull(dr(ix).Item("hStand"))) = "合計" Then
                        Dim templine As String = ThatsNull(dr(ix).Item("Outline1"))
                        If templine.StartsWith("算出数量") Then
                            ' The four characters of "算出数量" are removed; e.g. "算出数量12.50m2" leaves
                            ' "12.50m2", whose number then comes from GetNumInText.
                            templine = templine.Substring(4, templine.Length - 4)
                            msQuantity = ThatsNull(GetNumInText(templine))
                            If templine.IndexOf(".") > -1 Then
                                ' The unit is the text after the digits that follow the first
                                ' "."; e.g. "2.500m2" and "2.5m2" yield "m2".
                                msUnit = templine.Substring(templine.IndexOf(".") + 1).TrimStart("0123456789".ToCharArray())
                            Else
                                ' Text with no "." takes its unit from RegFind, using a pattern of
                                ' digits followed by a tab.
                                msUnit = RegFind(templine, "\d+" & vbTab & ".*", 2)
                            End If
                            ' The total row is marked with mlMUSI_ON_THIS once its values have
                            ' been read.
                            dr(ix).Item("Musi") = mlMUSI_ON_THIS
                        End If
                    End If
                    lReportNo = ThatsNullInt(dr(ix).Item("ReportNo"), 0)

                Else
                    ' The LineNo 0 header gets the number from the total as Quantity1 whenever a
                    ' number was found; its hUnit is not changed.
                    If ThatsNullInt(dr(ix).Item("LineNo"), 0) = 0 AndAlso msQuantity.Length > 0 Then
                        If msUnit = "[各単位]" Then
                            dr(ix).Item("Quantity1") = ThatsNullNum(msQuantity, 0)
                        ElseIf msUnit = ThatsNull(dr(ix)("hUnit")) Then
                            dr(ix).Item("Quantity1") = ThatsNullNum(msQuantity, 0)
                        Else
                            dr(ix).Item("Quantity1") = ThatsNullNum(msQuantity, 0)
                        End If
                    End If
                End If
            Next
        End If

        If Err.Number <> 0 Then
            Err.Clear()
        End If
    End Sub

End Class
