' Flattens the rows of one report in the shared gdtHead table into the layouts used by two
' cost-breakdown formats, one method per format. Each method selects the report's rows ordered by
' ReportNo and LineNo, so each LineNo 0 row acts as a parent for the rows that follow it. Child
' rows are folded into the parent: their quantities become "key:value," pairs appended to the
' parent's Outline1, and their descriptive texts are merged into the parent's Temp2. The merged
' child rows are then blanked or deleted. Both methods run under On Error Resume Next, so a
' failing statement is skipped rather than stopping the pass.
Partial Friend Class ClassPdfDef

    Private Sub SetMdbStreamHeadSpecialPackageKyoto2019(ByVal eTargetReport As EnumReport)

        '京都(H31)積上げ書式（工事原価算出資料）対応
        '標準単価の集合を[Outline1]にいれる
        On Error Resume Next
        Dim iParentRow As Int32
        Dim tKey As String = ""
        Dim lCntNo As Int32 = 0
        Dim ltFlag As Boolean = False
        Dim ltblRow As DataRow()

        ' The sort guarantees that each parent row (LineNo 0) is reached before the children that
        ' share its ReportNo. The filter is built by concatenating the enum's numeric value.
        ltblRow = gdtHead.Select("ReportId=" & eTargetReport, "ReportNo,LineNo")

        If ltblRow IsNot Nothing AndAlso ltblRow.Length > 0 Then
            ' A value of -1 means no parent row has been seen yet.
            iParentRow = -1
            For i As Integer = 0 To ltblRow.Length - 1
                If ThatsNullInt(ltblRow(i)("ReportNo"), 0) > 0 Then
                    If ThatsNullInt(ltblRow(i)("LineNo"), 0) = 0 Then
                        'Level0
                        iParentRow = i
                        ' While ltFlag is set, the following rows are treated as cost-breakdown
                        ' children. The 【端数調整】 row clears it, and every later row until the next
                        ' parent goes to the mark-aggregation branch instead.
                        ltFlag = True
                        ' Item scale factor. Example: Quantity1 10 and hUnit "千m2" gives 10 × 1000
                        ' = 10000 and unit "m2". A 千/百 prefix sets the unit over hUnit. Quantity1 1,
                        ' blank or 0 with no prefix leaves everything as is.
                        Dim lQuantity As Decimal = 1
                        Dim tNewUnit As String = ""
                        If ThatsNullNum(ltblRow(i)("Quantity1"), 0) <> 1 AndAlso ThatsNullNum(ltblRow(i)("Quantity1"), 0) <> 0 Then
                            lQuantity *= ThatsNullNum(ltblRow(i)("Quantity1"), 0)
                            tNewUnit = ThatsNull(ltblRow(i)("hUnit"))
                        End If
                        If ThatsNull(ltblRow(i)("hUnit")).StartsWith("千") Then
                            lQuantity *= 1000
                            tNewUnit = ThatsNull(ltblRow(i)("hUnit")).Substring(1)
                        ElseIf ThatsNull(ltblRow(i)("hUnit")).StartsWith("百") Then
                            lQuantity *= 100
                            tNewUnit = ThatsNull(ltblRow(i)("hUnit")).Substring(1)
                        End If
                        If lQuantity <> 1 Then
                            ltblRow(i)("hUnit") = tNewUnit
                            ' The scaling reaches every gdtHead row with the same UserCode and
                            ' UserCodeType and LineNo above 0, not only rows in this report's
                            ' selection. The values are concatenated into the filter without
                            ' quotes.
                            Dim ltblRowL1 As DataRow() = gdtHead.Select("UserCode=" & ThatsNull(ltblRow(i)("UserCode")) _
                                                                           & " AND UserCodeType=" & ThatsNull(ltblRow(i)("UserCodeType")) _
                                                                           & " AND LineNo>0", "")
                            For j As Integer = 0 To ltblRowL1.Length - 1
                                ltblRowL1(j)("Quantity1") = ThatsNullNum(ltblRowL1(j)("Quantity1"), 0) * lQuantity
                                ltblRowL1(j)("hUnit") = tNewUnit
                            Next
                        End If
                    ElseIf ThatsNull(ltblRow(i)("hName")) = "【端数調整】" Then
                        ' The adjustment row itself is dropped from the output.
                        ltblRow(i).Delete() '行削除
                        ltFlag = False
                    ElseIf ltFlag Then
                        If iParentRow > -1 Then
                            ' Header rows set the key letter and restart numbering. For example,
                            ' 【機械】 with 30, two items with 5 and 7, then 【労務】 with 20 and one item
                            ' with 3 append "K:30,K1:5,K2:7,R:20,R1:3," to the parent's Outline1.
                            Select Case ThatsNull(ltblRow(i)("hName"))
                                Case "【機械】"
                                    tKey = "K"
                                    lCntNo = 1
                                    ltblRow(iParentRow)("Outline1") = ThatsNull(ltblRow(iParentRow)("Outline1")) & tKey + ":" + ThatsNull(ltblRow(i)("Quantity1")) + ","
                                Case "【労務】"
                                    tKey = "R"
                                    lCntNo = 1
                                    ltblRow(iParentRow)("Outline1") = ThatsNull(ltblRow(iParentRow)("Outline1")) & tKey + ":" + ThatsNull(ltblRow(i)("Quantity1")) + ","
                                Case "【材料】"
                                    tKey = "Z"
                                    lCntNo = 1
                                    ltblRow(iParentRow)("Outline1") = ThatsNull(ltblRow(iParentRow)("Outline1")) & tKey + ":" + ThatsNull(ltblRow(i)("Quantity1")) + ","
                                Case "【市場単価】"
                                    tKey = "S"
                                    lCntNo = 1
                                    ltblRow(iParentRow)("Outline1") = ThatsNull(ltblRow(iParentRow)("Outline1")) & tKey + ":" + ThatsNull(ltblRow(i)("Quantity1")) + ","
                                ' These "other" rows add nothing to Outline1 and do not advance
                                ' the counter.
                                Case "その他(機械)", "その他(労務)", "その他(材料)", "その他(市場単価)"
                                Case Else
                                    ltblRow(iParentRow)("Outline1") = ThatsNull(ltblRow(iParentRow)("Outline1")) & tKey + lCntNo.ToString + ":" + ThatsNull(ltblRow(i)("Quantity1")) + ","
                                    lCntNo += 1
                            End Select
                        End If
                        ' Once its quantity is recorded in the parent, the child's level and temp
                        ' texts are blanked, but the row itself is kept.
                        ltblRow(i)("Level0") = ""
                        ltblRow(i)("Level1") = ""
                        ltblRow(i)("Level2") = ""
                        ltblRow(i)("Temp1") = ""
                        ltblRow(i)("Temp2") = ""
                    Else
                        'Mark集計
                        Dim PrefixCollection As String() = ThatsNull(ltblRow(i)("Temp1")).Replace("[条件]", "").Replace(vbCrLf, vbLf).Split(vbLf)
                        Dim SuffixCollection As String() = ThatsNull(ltblRow(i)("Temp2")).Replace("[条件]", "").Replace(vbCrLf, vbLf).Split(vbLf)
                        Dim LevelNames As String()
                        Dim tMark As String, tTemp2 As String
                        Dim checkTempStr As String
                        ' A suffix whose last non-blank character is neither a digit nor "." loses
                        ' that character. For example, "5.0m" becomes "5.0", while "1.5" is kept.
                        For z As Integer = 0 To SuffixCollection.Length - 1
                            If SuffixCollection(z).Length > 0 Then
                                checkTempStr = SuffixCollection(z).Trim.Substring(SuffixCollection(z).Trim.Length - 1, 1)
                                If Not IsNumeric(checkTempStr) AndAlso checkTempStr <> "." Then
                                    SuffixCollection(z) = SuffixCollection(z).TrimEnd.Substring(0, SuffixCollection(z).TrimEnd.Length - 1)
                                End If
                            End If
                        Next
                        LevelNames = New String() {"Level0", "Level1", "Level2"}
                        tMark = ""
                        For iLevel As Integer = 0 To 2
                            Dim tStr As String = ThatsNull(ltblRow(i)(LevelNames(iLevel)))
                            ' Condition texts and texts ending in 号仕訳表 are left out of the mark.
                            If tStr.Length > 0 AndAlso Not tStr.StartsWith("[条件]") AndAlso Not tStr.Trim.EndsWith("号仕訳表") Then
                                ' Each "[" starts a new line, and a space is inserted after every
                                ' occurrence of a prefix or suffix so that the marker stands apart
                                ' from the text after it.
                                tStr = tStr.Replace("[", vbCrLf & "[")
                                For k As Integer = 0 To PrefixCollection.Length - 1
                                    If PrefixCollection(k).Length > 0 Then
                                        tStr = tStr.Replace(PrefixCollection(k), PrefixCollection(k) & " ")
                                    End If
                                Next
                                For k As Integer = 0 To SuffixCollection.Length - 1
                                    If SuffixCollection(k).Length > 0 Then
                                        tStr = tStr.Replace(SuffixCollection(k), SuffixCollection(k) & " ")
                                    End If
                                Next
                                If tStr <> "" Then
                                    tMark &= tStr
                                End If
                            End If
                        Next
                        ' The mark is appended to the current parent's Temp2. A CRLF at the very
                        ' start of the combined text, produced by a leading "[", is cut off. CRLFs
                        ' later in the text are kept.
                        tTemp2 = ThatsNull(ltblRow(iParentRow)("Temp2")) & tMark
                        If tTemp2.StartsWith(vbCrLf) Then
                            tTemp2 = tTemp2.Substring(2)
                        End If
                        ltblRow(iParentRow)("Temp2") = tTemp2
                        ' The source row is deleted after its text has been merged, so it no
                        ' longer appears as a line of its own.
                        ltblRow(i).Delete()
                    End If
                End If
            Next
        End If
        ' Any error skipped during the pass is cleared here, so no error state is left for the
        ' caller.
        If Err.Number Then
            Err.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Works in the same parent/child fashion as the Kyoto method. Here the parent's Outline1
    ''' already holds a composition-ratio text, which is rewritten into key:value pairs. Children
    ''' add coded quantities to Outline1 or lettered condition lines to TEMP2.
    ''' </summary>
    Private Sub SetMdbStreamHeadSpecialPackageKumamotoH28(ByVal eTargetReport As EnumReport)
        '熊本(H28)積上げ書式の対応
        '標準単価の集合を[Outline1]にいれる('標準単価をPRICE:単価でいれる)
        On Error Resume Next
        Dim OutlineTemp As String = ""
        Dim lRowIndex As Int32
        Dim llRow As DataRow()

        llRow = gdtHead.Select("ReportId=" & eTargetReport, "ReportNo,LineNo")


        If llRow IsNot Nothing AndAlso llRow.Length > 0 Then
            lRowIndex = -1
            For i As Integer = 0 To llRow.Length - 1
                If ThatsNullInt(llRow(i)("ReportNo"), 0) > 0 Then
                    If ThatsNullInt(llRow(i)("LineNo"), 0) = 0 Then
                        '計算結果
                        If lRowIndex > -1 Then
                            ' The previous parent's TEMP2 loses its leading CRLF when a new parent
                            ' begins. The last parent in the selection is handled after the loop.
                            If ThatsNull(llRow(lRowIndex)("TEMP2")).StartsWith(vbCrLf) Then
                                llRow(lRowIndex)("TEMP2") = ThatsNull(llRow(lRowIndex)("TEMP2")).Substring(2)
                            End If
                        End If
                        lRowIndex = i
                        OutlineTemp = ThatsNull(llRow(i)("Outline1"))
                        If OutlineTemp.StartsWith("［構成比］") Then

                            ' For example, "［構成比］機械：30%労務：50%材料：20%市場単価：0%標準単価：12000" becomes
                            ' "K:30,R:50,Z:20,S:0,PRICE:12000,". It is then passed through
                            ' DeletePackageStandardPriceComma.
                            OutlineTemp = OutlineTemp.Replace("［構成比］機械：", "K:").Replace("%労務：", ",R:").Replace("%材料：", ",Z:").Replace("%市場単価：", ",S:").Replace("%標準単価：", ",PRICE:").Replace("%", ",") & ","
                            OutlineTemp = Me.DeletePackageStandardPriceComma(OutlineTemp)
                        Else
                            ' A parent without the ratio prefix has its Outline1 cleared and turns
                            ' off child handling. Its children are left unchanged until the next
                            ' parent.
                            lRowIndex = -1
                            OutlineTemp = ""
                        End If
                        llRow(i)("Outline1") = OutlineTemp
                    Else
                        If lRowIndex > -1 Then
                            ' Narrow conversion lets full-width codes such as "Ｋ１" match the
                            ' half-width list, and they are recorded half-width.
                            Select Case StrConv(ThatsNull(llRow(i)("Outline1")), VbStrConv.Narrow)
                                Case "K1", "K2", "K3", "K4", "R1", "R2", "R3", "R4", "Z1", "Z2", "Z3", "Z4", "S1", "S2", "S3", "S4"
                                    llRow(lRowIndex)("Outline1") = ThatsNull(llRow(lRowIndex)("Outline1")) _
                                    & StrConv(ThatsNull(llRow(i)("Outline1")), VbStrConv.Narrow) & ":" & ThatsNull(llRow(i)("Quantity1")) & ","
                                Case ""
                                    ' A child with no code contributes condition lines, but only
                                    ' when its first Level0 line starts with a letter from A to J
                                    ' followed by "=".
                                    Dim PrefixCollection As String() = Split(ThatsNull(llRow(i)("Level0")), vbCrLf)
                                    Dim level1Lines As String() = Split(ThatsNull(llRow(i)("Level1")), vbCrLf)
                                    Dim level2Lines As String() = Split(ThatsNull(llRow(i)("Level2")), vbCrLf)
                                    Dim level3Lines As String() = Split(ThatsNull(llRow(i)("Level3")), vbCrLf)

                                    If PrefixCollection.Length > 0 Then
                                        Dim existsFlg As Boolean = False
                                        ' Chr(65 + ll) gives the letters A through J for ll from 0
                                        ' to 9.
                                        For ll As Int32 = 0 To 9
                                            If PrefixCollection(0).StartsWith(Chr(65 + ll) & "=") Then
                                                existsFlg = True
                                                Exit For
                                            End If
                                        Next
                                        If existsFlg Then
                                            Dim other_temp As String = ""
                                            For ll As Int32 = 0 To PrefixCollection.Length - 1
                                                ' Each Level0 line is paired with the Level1 line at
                                                ' the same index; a missing Level1 line counts as
                                                ' empty.
                                                other_temp &= vbCrLf & PrefixCollection(ll) & " " & If(level1Lines.Length > ll, level1Lines(ll), "")
                                                ' A Level2/Level3 pair is added only where Level2
                                                ' has text at that index; a missing Level3 line
                                                ' counts as empty.
                                                If level2Lines.Length > ll AndAlso level2Lines(ll).Length > 0 Then
                                                    other_temp &= vbCrLf & level2Lines(ll) & " " & If(level3Lines.Length > ll, level3Lines(ll), "")
                                                End If
                                            Next
                                            ' Each pair starts with a CRLF, so TEMP2 begins with
                                            ' one until it is trimmed on the next parent or after
                                            ' the loop.
                                            llRow(lRowIndex)("TEMP2") = ThatsNull(llRow(lRowIndex)("TEMP2")) & other_temp
                                        End If
                                    End If
                            End Select
                            ' All four level texts of a handled child are blanked, whatever its
                            ' code, but the row is kept.
                            llRow(i)("Level0") = ""
                            llRow(i)("Level1") = ""
                            llRow(i)("Level2") = ""
                            llRow(i)("Level3") = ""
                        End If
                    End If
                End If
            Next
        End If
        ' Strips the leading CRLF from the final parent, which no later parent row would trigger.
        If lRowIndex > -1 Then
            If ThatsNull(llRow(lRowIndex)("TEMP2")).StartsWith(vbCrLf) Then
                llRow(lRowIndex)("TEMP2") = ThatsNull(llRow(lRowIndex)("TEMP2")).Substring(2)
            End If
        End If
        ' Errors skipped by On Error Resume Next are cleared before returning.
        If Err.Number Then
            Err.Clear()
        End If
    End Sub

End Class
