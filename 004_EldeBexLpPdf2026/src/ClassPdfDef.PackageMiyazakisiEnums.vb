' Rewrites the rows of gdtHead for one report before printing, folding each child line into the
' LineNo 0 parent row that heads its ReportNo group, and declares enums for columns, reports,
' user-code types, sections and stack types. Both methods select the report's rows sorted by
' ReportNo then LineNo and walk them once, keeping the index of the latest parent in nTopPackage.
' Child rows are marked with mlMUSI_ON_THIS, summarized into the parent's Outline1, or have their
' condition text appended to the parent's TEMP2, and then have their Level and Temp columns
' blanked. Each appended condition line starts with a CRLF, and that leading CRLF is removed from
' a parent when the next parent starts and once more after the loop for the last parent.
Option Explicit On
Option Strict On

Imports C1.Win.C1FlexGrid

Partial Friend Class ClassPdfDef


#Region "作表用メンバー"

    ''' <summary>
    ''' For a package report, scales the quantities of each parent's linked lines and writes a
    ''' per-category quantity summary into the parent's Outline1. After a 【端数調整】 line it moves the
    ''' [条件] text into the parent's TEMP2 instead.
    ''' </summary>
    Private Sub SetMdbStreamHeadSpecialPackageMiyazakisi2025(eTargetReport As EnumReport)
        Dim nTopPackage As Integer = -1, bIsCnt As Boolean, strType As String = "", nCount As Integer, bIsJyoken As Boolean
        ' The enum joins the filter as its number, so erepDaika1 gives ReportId=6. The sort puts a
        ' LineNo 0 parent ahead of the positive LineNo lines of its ReportNo.
        Dim rows As DataRow() = gdtHead.Select("ReportId=" & eTargetReport, "ReportNo,LineNo")
        If rows IsNot Nothing AndAlso rows.Length > 0 Then
            nTopPackage = -1
            For i = 0 To rows.Length - 1
                ' Rows whose ReportNo reads as 0 or less are left untouched.
                If ThatsNullInt(rows(i)("ReportNo"), 0) > 0 Then
                    If ThatsNullInt(rows(i)("LineNo"), 0) = 0 Then
                        '----２階層目以降Plineなら＆１階層目があって２階層目
                        If nTopPackage > -1 AndAlso ThatsNull(rows(nTopPackage)("TEMP2")).StartsWith(vbCrLf) Then
                            rows(nTopPackage)("TEMP2") = ThatsNull(rows(nTopPackage)("TEMP2")).Substring(2)
                        End If
                        '----製作情報更新
                        nTopPackage = i
                        ' bIsCnt turns on quantity summarizing for the new parent's children until
                        ' a 【端数調整】 line. bIsJyoken restarts condition gathering.
                        bIsCnt = True
                        bIsJyoken = False
                        '単位重複
                        Dim nC As Decimal = 1, strU As String = ""
                        ' The scale factor is the parent's quantity times 1000 or 100 from a 千 or
                        ' 百 prefix on hUnit. For example, Quantity1 5 with hUnit "千m" gives nC
                        ' 5000 and hUnit "m", and Quantity1 2.5 gives 2.5. A blank or zero quantity
                        ' scales nothing.
                        If ThatsNullNum(rows(i)("Quantity1"), 0) <> 1 AndAlso ThatsNullNum(rows(i)("Quantity1"), 0) <> 0 Then
                            nC = nC * ThatsNullNum(rows(i)("Quantity1"), 0)
                            strU = ThatsNull(rows(i)("hUnit"))
                        End If
                        If ThatsNull(rows(i)("hUnit")).StartsWith("千") Then
                            nC = nC * 1000
                            strU = ThatsNull(rows(i)("hUnit")).Substring(1)
                        ElseIf ThatsNull(rows(i)("hUnit")).StartsWith("百") Then
                            nC = nC * 100
                            strU = ThatsNull(rows(i)("hUnit")).Substring(1)
                        End If
                        ' nC stays 1 when the quantity is 0 or 1 and the unit has no prefix, and
                        ' then nothing is rewritten. The parent's own Quantity1 is kept; only its
                        ' unit loses the prefix.
                        If nC <> 1 Then
                            rows(i)("hUnit") = strU

                            ' Linked lines are matched by UserCode and UserCodeType across all of
                            ' gdtHead, not only this report. Each LineNo>0 match is scaled, so nC
                            ' 5000 turns a Quantity1 of 0.2 into 1000. If this report's own
                            ' children match, the summary below reads their already scaled
                            ' quantities.
                            Dim hrows As DataRow() = gdtHead.Select("UserCode=" & ThatsNull(rows(i)("UserCode")) &
                                            " AND UserCodeType=" & ThatsNull(rows(i)("UserCodeType")) &
                                            " AND LineNo>0", "")
                            For h = 0 To hrows.Length - 1
                                hrows(h)("Quantity1") = ThatsNullNum(hrows(h)("Quantity1"), 0) * nC
                                hrows(h)("hUnit") = strU
                            Next
                        End If

                    Else
                        ' A 【端数調整】 line is suppressed and ends the summary for the rest of this
                        ' parent. Later lines are only checked for condition text.
                        If ATrim(ThatsNull(rows(i)("hName"))) = "【端数調整】" Then
                            '2025/4/16 データが合っても、次の商品行に数量クリアバグ
                            rows(i)("Musi") = mlMUSI_ON_THIS
                            bIsCnt = False
                        Else
                            If bIsCnt Then
                                If nTopPackage > -1 Then
                                    ' Each category marker resets nCount and writes its letter
                                    ' with its own quantity, and following item lines are numbered
                                    ' from 1 under that letter. For example, 【労務】 reading 3
                                    ' followed by items reading 1 and 2 appends R:3,R1:1,R2:2, to
                                    ' Outline1.
                                    Select Case ATrim(ThatsNull(rows(i)("hName")))
                                        Case "【機械】"
                                            strType = "K"
                                            nCount = 1
                                            rows(nTopPackage)("Outline1") = ThatsNull(rows(nTopPackage)("Outline1")) & strType & ":" & ThatsNull(rows(i)("Quantity1")) & ","
                                        Case "【労務】"
                                            strType = "R"
                                            nCount = 1
                                            rows(nTopPackage)("Outline1") = ThatsNull(rows(nTopPackage)("Outline1")) & strType & ":" & ThatsNull(rows(i)("Quantity1")) & ","
                                        Case "【材料】"
                                            strType = "Z"
                                            nCount = 1
                                            rows(nTopPackage)("Outline1") = ThatsNull(rows(nTopPackage)("Outline1")) & strType & ":" & ThatsNull(rows(i)("Quantity1")) & ","
                                        Case "【市場単価】"
                                            strType = "S"
                                            nCount = 1
                                            rows(nTopPackage)("Outline1") = ThatsNull(rows(nTopPackage)("Outline1")) & strType & ":" & ThatsNull(rows(i)("Quantity1")) & ","
                                        ' The その他 lines match this empty case, so they neither add
                                        ' an entry nor advance nCount.
                                        Case "その他(機械)", "その他(労務)", "その他(材料)", "その他(市場単価)"
                                        Case Else
                                            rows(nTopPackage)("Outline1") = ThatsNull(rows(nTopPackage)("Outline1")) & strType & nCount.ToString & ":" & ThatsNull(rows(i)("Quantity1")) & ","
                                            nCount = nCount + 1
                                    End Select
                                End If
                            Else
                                ' Once a line's TEMP1 starts with [条件], that line and every later
                                ' child of the same parent are suppressed and their text is
                                ' gathered into the parent's TEMP2.
                                If ThatsNull(rows(i)("TEMP1")).StartsWith("[条件]") Then
                                    bIsJyoken = True
                                End If
                                If bIsJyoken Then
                                    rows(i)("Musi") = mlMUSI_ON_THIS
                                    ' Split always returns at least one element, so v1(0) is
                                    ' valid. The lines left over in the longer of Temp1 and Temp2
                                    ' are appended alone.
                                    Dim v1() As String = Split(ThatsNull(rows(i)("Temp1")), vbCrLf)
                                    If v1.Length > 0 Then
                                        Dim v2() As String = Split(ThatsNull(rows(i)("Temp2")), vbCrLf)
                                        Dim s As String = "", ii As Integer = 0, i2 As Integer = 0
                                        ' Skipping a leading [条件] line shifts Temp1 one line ahead
                                        ' of Temp2. A blank Temp1 splits to one empty line, so
                                        ' Temp2 "x" then gives CRLF CRLF "x".
                                        If v1(ii) = "[条件]" Then ii = ii + 1

                                        'TEMP1=[条件] TEMP2=条件文
                                        Do While ii <= v1.Length - 1 OrElse i2 <= v2.Length - 1
                                            ' Temp2 line n is paired with Temp1 line n+1 when the
                                            ' first line was "[条件]". For example, Temp1 "[条件]",
                                            ' "A" with Temp2 "x" gives CRLF "A" CRLF "x", and Temp1
                                            ' "[条件]" alone with Temp2 "x" gives CRLF "x".
                                            If ii <= v1.Length - 1 Then s = s & vbCrLf & v1(ii).Trim
                                            If i2 <= v2.Length - 1 Then s = s & vbCrLf & v2(i2).Trim
                                            ii = ii + 1
                                            i2 = i2 + 1
                                        Loop

                                        If s <> "" Then
                                            rows(nTopPackage)("TEMP2") = ThatsNull(rows(nTopPackage)("TEMP2")) & s
                                        End If
                                    End If
                                End If
                            End If
                        End If

                        ' This runs for every child row, including 【端数調整】 and summarized lines,
                        ' and only after their Temp values were read above, so the order must
                        ' stay. TEMP1 and Temp1 reach the same column because DataRow lookup by
                        ' name ignores case when no two columns differ only by case.
                        rows(i)("Level0") = ""
                        rows(i)("Level1") = ""
                        rows(i)("Level2") = ""
                        rows(i)("Level3") = ""
                        rows(i)("Temp1") = ""
                        rows(i)("Temp2") = ""
                        rows(i)("Temp3") = ""
                    End If

                End If
            Next i

        End If

        '----最後の１階層目の空行改行削除
        If nTopPackage > -1 AndAlso ThatsNull(rows(nTopPackage)("TEMP2")).StartsWith(vbCrLf) Then
            rows(nTopPackage)("TEMP2") = ThatsNull(rows(nTopPackage)("TEMP2")).Substring(2)
        End If

        ' Resets any error number left in the VB Err object before returning.
        If Err.Number <> 0 Then Err.Clear()
    End Sub

    ''' <summary>
    ''' Condition-report variant with no quantity scaling or summary. 計 and 単位当たり lines are only
    ''' suppressed, and condition text is gathered from the first [条件] child onward into the
    ''' parent's TEMP2.
    ''' </summary>
    Private Sub SetMdbStreamHeadSpecialConditionMiyazakisi2025(eTargetReport As EnumReport)
        Dim nTopPackage As Integer = -1, bIsJyoken As Boolean
        Dim rows As DataRow() = gdtHead.Select("ReportId=" & eTargetReport, "ReportNo,LineNo")
        If rows IsNot Nothing AndAlso rows.Length > 0 Then
            nTopPackage = -1
            For i = 0 To rows.Length - 1
                If ThatsNullInt(rows(i)("ReportNo"), 0) > 0 Then
                    If ThatsNullInt(rows(i)("LineNo"), 0) = 0 Then
                        '----２階層目以降Plineなら＆１階層目があって２階層目
                        If nTopPackage > -1 AndAlso ThatsNull(rows(nTopPackage)("TEMP2")).StartsWith(vbCrLf) Then
                            rows(nTopPackage)("TEMP2") = ThatsNull(rows(nTopPackage)("TEMP2")).Substring(2)
                        End If
                        '----製作情報更新
                        nTopPackage = i
                        bIsJyoken = False
                    Else
                        ' 計 and 単位当たり lines neither start nor stop condition gathering, so a
                        ' gathering run continues past them.
                        Select Case ATrim(ThatsNull(rows(i)("hName")))
                            Case "計", "単位当たり"
                                rows(i)("Musi") = mlMUSI_ON_THIS
                            Case Else
                                If ThatsNull(rows(i)("TEMP1")).StartsWith("[条件]") Then bIsJyoken = True
                                If bIsJyoken Then
                                    rows(i)("Musi") = mlMUSI_ON_THIS
                                    Dim v1() As String = Split(ThatsNull(rows(i)("Temp1")), vbCrLf)
                                    If v1.Length > 0 Then
                                        Dim v2() As String = Split(ThatsNull(rows(i)("Temp2")), vbCrLf)
                                        Dim s As String = "", ii As Integer = 0, i2 As Integer = 0
                                        If v1(ii) = "[条件]" Then ii = ii + 1

                                        'TEMP1=[条件] TEMP2=条件文
                                        Do While ii <= v1.Length - 1
                                            ' Unlike the package version, this loop stops when
                                            ' Temp1 runs out, so surplus Temp2 lines are dropped.
                                            ' Temp1 "[条件]", "A" with Temp2 "x", "y" gives CRLF "A"
                                            ' CRLF "x". Temp1 "[条件]" alone leaves s empty and
                                            ' TEMP2 unchanged.
                                            s = s & vbCrLf & v1(ii).Trim
                                            If i2 <= v2.Length - 1 Then s = s & vbCrLf & v2(i2).Trim
                                            ii = ii + 1
                                            i2 = i2 + 1
                                        Loop

                                        If s <> "" Then
                                            rows(nTopPackage)("TEMP2") = ThatsNull(rows(nTopPackage)("TEMP2")) & s
                                        End If
                                    End If
                                End If
                        End Select

                        ' Clearing follows the reads above and applies to every child row,
                        ' suppressed or not.
                        rows(i)("Level0") = ""
                        rows(i)("Level1") = ""
                        rows(i)("Level2") = ""
                        rows(i)("Level3") = ""
                        rows(i)("Temp1") = ""
                        rows(i)("Temp2") = ""
                        rows(i)("Temp3") = ""
                    End If

                End If
            Next i

        End If

        '----最後の１階層目の空行改行削除
        If nTopPackage > -1 AndAlso ThatsNull(rows(nTopPackage)("TEMP2")).StartsWith(vbCrLf) Then
            rows(nTopPackage)("TEMP2") = ThatsNull(rows(nTopPackage)("TEMP2")).Substring(2)
        End If

        If Err.Number <> 0 Then Err.Clear()
    End Sub

#End Region

    ''' <summary>
    ''' Members number from 0 in declaration order. The None and End pairs bracket report-level
    ''' settings and table columns, so a member inserted inside a pair joins that group and shifts
    ''' every later value.
    ''' </summary>
    Private Enum EnumCol As Integer
        ecolNone
        ecolReportColNone
        ecolDocumentName
        ecolIsReport
        ecolIsReportNext
        ecolAreaS
        ecolBasePointCntMax
        ecolBasePointStart
        ecolBasePointEnd
        ecolBasePageCon
        ecolRowHeight
        ecolRowAnalyzeHLineX
        ecolRowAnalyzeHLineHoseiY
        ecolUserCodeFormat
        ecolUpperStand
        ecolSpecial
        ecolReportColEnd
        ecolTableColNone
        ecolMusi
        ecolBodyDelimiter
        ecolLevel0
        ecolLevel1
        ecolLevel2
        ecolLevel3
        ecolName
        ecolStand
        ecolUnit
        ecolQuant1
        ecolQuant2
        ecolPrice1
        ecolPrice2
        ecolTotal1
        ecolTotal2
        ecolUserCode
        ecolUserCodeType
        ecolOutline1
        ecolKanriCode
        ecolTemp1
        ecolTemp2
        ecolTemp3
        ecolIsPackage
        ecolTemp4
        ecolTemp5
        ecolTemp6
        ecolTemp7
        ecolTemp8
        ecolTemp9
        ecolTemp10
        ecolTemp11
        ecolTemp12
        ecolTemp13
        ecolTemp14
        ecolTemp15
        ecolTemp16
        ecolTableColEnd
        eColEnd
    End Enum

    ''' <summary>
    ''' erepNone is 0, so erepInfo is 1 and erepDaika1 is 6. The methods above match this number
    ''' against the ReportId column.
    ''' </summary>
    Private Enum EnumReport As Integer
        erepNone
        erepInfo
        erepCover
        erepKutiwake
        erepUtiwake
        erepMeisai
        erepDaika1
        erepDaika2
        erepDaika3
        erepDaika4
        erepDaika5
        erepDaika6
        erepDaika7
        erepDaika8
        erepDaika9
        erepOther
        erepEnd
        ' Report that receives the blocks built from an item's own lines (KOKUDOKOUSTUUSYOU). Its
        ' value is given explicitly, so it must stay the last member.
        Head = erepDaika1
    End Enum

    ''' <summary>UserCodeType values: the report that holds the linked block.</summary>
    Private Enum EnumUserCodeType As Integer
        ''' <summary>
        ''' Takes the same number as EnumReport.Head, which is 6.
        ''' </summary>
        Head = EnumReport.Head
    End Enum

    ''' <summary>
    ''' Members number from 0 in declaration order, so esecNone is 0 and esecEnd is 6.
    ''' </summary>
    Private Enum EnumSection As Integer
        esecNone
        esecReport
        esecHeadInfo
        esecHeadCol
        esecBodyInfo
        esecBodyCol
        esecEnd
    End Enum

    ''' <summary>
    ''' The members alternate Joken and Value across three numbered levels, valued 1 through 6,
    ''' between esttNone at 0 and esttEnd at 7.
    ''' </summary>
    Private Enum EnumStackType As Integer
        esttNone
        esttJoken
        esttValue
        esttJoken2
        esttValue2
        esttJoken3
        esttValue3
        esttEnd
    End Enum

End Class
