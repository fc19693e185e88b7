' Works out which report each page of extracted PDF text belongs to. SetMdbPdfStreamTjToReportId
' takes the page range and passes each page's text rows to SetMdbPdfStreamTjToReportIdSub, which
' feeds the text through CalcStack for every candidate report until one completes. A page that
' matches nothing while the previous page had a report is tried again against the continuation
' column. The result is written to every gdtTj row of that page, and a second match copies the
' page's rows under the second ID. mePreviousReportId carries each page's ID into the next
' iteration, so pages must be processed in ascending order.
Partial Friend Class ClassPdfDef

    ''' <summary>
    ''' The level values form a consecutive range, from -1 for none to 5 for the end.
    ''' </summary>
    Const mlLEVELNONE As Integer = -1
    Const mlLEVELREPORT As Integer = 0  'これらの順番の変更不可
    Const mlLEVELSECTION As Integer = 1
    Const mlLEVELCOL As Integer = 2
    Const mlLEVELSTACKTYPE As Integer = 3
    Const mlLEVELSTACKVALUE As Integer = 4
    Const mlLEVELEND As Integer = 5

    ''' <summary>
    ''' Sorts columns into three groups. Quantity, price, total, code and flag columns give 1. The
    ''' level, name, stand, unit, outline, kanri-code and Temp1–Temp16 columns give 2. Any other
    ''' column gives 0, which is also what stays in place if an error is swallowed.
    ''' </summary>
    Private Function GetTypeOfCol(ByRef eCol As EnumCol) As Integer
        'カラムの種類によって分岐処理する場合に使用、呼出し元は主にCalcStack、高速化

        On Error Resume Next

        GetTypeOfCol = 0    'エラー処理
        Select Case eCol
            Case EnumCol.ecolMusi, _
                EnumCol.ecolBodyDelimiter, _
                EnumCol.ecolQuant1, _
                EnumCol.ecolQuant2, _
                EnumCol.ecolPrice1, _
                EnumCol.ecolPrice2, _
                EnumCol.ecolTotal1, _
                EnumCol.ecolTotal2, _
                EnumCol.ecolUserCode, _
                EnumCol.ecolUserCodeType, _
                EnumCol.ecolIsPackage
                GetTypeOfCol = 1    '数量等
            Case EnumCol.ecolLevel0, _
                EnumCol.ecolLevel1, _
                EnumCol.ecolLevel2, _
                EnumCol.ecolLevel3, _
                EnumCol.ecolName, _
                EnumCol.ecolStand, _
                EnumCol.ecolUnit, _
                EnumCol.ecolOutline1, _
                EnumCol.ecolKanriCode, _
                EnumCol.ecolTemp1, EnumCol.ecolTemp2, EnumCol.ecolTemp3, EnumCol.ecolTemp4, EnumCol.ecolTemp5, EnumCol.ecolTemp6, EnumCol.ecolTemp7, EnumCol.ecolTemp8, EnumCol.ecolTemp9, EnumCol.ecolTemp10, EnumCol.ecolTemp11, EnumCol.ecolTemp12, EnumCol.ecolTemp13, EnumCol.ecolTemp14, EnumCol.ecolTemp15, EnumCol.ecolTemp16
                GetTypeOfCol = 2
        End Select

        ' Clears the error suppressed by On Error Resume Next so it is not left in Err for the
        ' caller.
        If Err.Number Then Err.Clear()

    End Function

    ''' <summary>
    ''' Returns True as soon as any page in the range gets a first report ID, and stays False when
    ''' no Tj/TJ rows exist.
    ''' </summary>
    Friend Function SetMdbPdfStreamTjToReportId() As Boolean
        On Error Resume Next

        SetMdbPdfStreamTjToReportId = False
        Dim lStart As Integer = 1
        Dim lEnd As Integer
        Dim lPageNo As Integer
        Dim erepGetReportID(1) As EnumReport
        Dim cCol As EnumCol
        Dim eReport As EnumReport

        gclsPdf.RaiseEventProgress("設計書ファイルを解析中...", "3/4", 0)

        ' The page loop below runs from lStart to lEnd as they stand after this call.
        Call GetMdbPdfStreamTjToPageNoMax(lStart, lEnd)

        areaTexts.Clear()

        ' Only text-show operators are analysed. They are sorted by page first, so the sub-routine
        ' can stop at the first row past its page, then by Y, X and object order.
        Dim targetRows = gdtTj.Select("Operator='Tj' OR Operator='TJ'", "PageNo,Y1,X1,ObjOrder")
        If targetRows IsNot Nothing AndAlso targetRows.Length > 0 Then
            ' Reset before the first page, so no continuation retry can happen on it.
            mePreviousReportId = EnumReport.erepNone
            For lPageNo = lStart To lEnd
                cCol = EnumCol.ecolIsReport
                eReport = EnumReport.erepInfo
                Call SetMdbPdfStreamTjToReportIdSub(lPageNo, cCol, eReport, erepGetReportID(0), erepGetReportID(1), targetRows)
                ' A page is retried when the previous page had a report but this page matched
                ' none. The retry uses the continuation column and starts the search at the
                ' previous report. The result is kept only if that same report comes back first;
                ' otherwise both IDs are cleared, so a different report is never assigned through
                ' the continuation path.
                If mePreviousReportId <> EnumReport.erepNone AndAlso erepGetReportID(0) = EnumReport.erepNone Then
                    cCol = EnumCol.ecolIsReportNext
                    Call SetMdbPdfStreamTjToReportIdSub(lPageNo, cCol, mePreviousReportId, erepGetReportID(0), erepGetReportID(1), targetRows)
                    If mePreviousReportId = erepGetReportID(0) Then
                    Else
                        erepGetReportID(0) = EnumReport.erepNone
                        erepGetReportID(1) = EnumReport.erepNone
                    End If
                End If
                ' Every gdtTj row of the page is stamped, not just the Tj/TJ rows that were
                ' examined.
                If erepGetReportID(0) Then
                    For i As Integer = 0 To gdtTj.Rows.Count - 1
                        If ThatsNullInt(gdtTj.Rows(i)("PageNo"), 0) = lPageNo Then
                            gdtTj.Rows(i)("ReportId") = erepGetReportID(0)
                        End If
                    Next
                    SetMdbPdfStreamTjToReportId = True
                End If

                'ページ内に複数の別の帳票がある
                If erepGetReportID(1) Then
                    For i As Integer = 0 To gdtTj.Rows.Count - 1
                        If ThatsNullInt(gdtTj.Rows(i)("PageNo"), 0) = lPageNo Then
                            Dim newRow As DataRow = gdtTj.NewRow
                            newRow("PageNo") = gdtTj.Rows(i)("PageNo")
                            newRow("ReportId") = erepGetReportID(1)
                            newRow("ObjOrder") = gdtTj.Rows(i)("ObjOrder")
                            newRow("Operator") = gdtTj.Rows(i)("Operator")
                            newRow("Text") = gdtTj.Rows(i)("Text")
                            newRow("X1") = gdtTj.Rows(i)("X1")
                            newRow("Y1") = gdtTj.Rows(i)("Y1")
                            newRow("X2") = gdtTj.Rows(i)("X2")
                            newRow("Y2") = gdtTj.Rows(i)("Y2")
                            newRow("Tfs") = gdtTj.Rows(i)("Tfs")
                            gdtTj.Rows.Add(newRow)
                        End If
                    Next
                End If
                ' Chooses the report the next page may continue from. Single-document mode always
                ' uses the first ID. Multi-document mode uses the second ID when present, since it
                ' completed later in the page's text order.
                If gbInitValueCheckMultiDoc = False Then
                    mePreviousReportId = erepGetReportID(0)
                ElseIf erepGetReportID(1) = EnumReport.erepNone Then
                    mePreviousReportId = erepGetReportID(0)
                Else
                    mePreviousReportId = erepGetReportID(1)
                End If
                ' lPageNo / lEnd is floating division; page 3 of 8 gives 37.5, which CInt rounds to 38.
                If lEnd <> 0 Then gclsPdf.RaiseEventProgress("設計書ファイルを解析中...", "3/4", CInt(lPageNo / lEnd * 100))
            Next
        End If
        gclsPdf.RaiseEventProgress("設計書ファイルを解析中...", "3/4", 100)

        If Err.Number Then Err.Clear()

    End Function
    Private Function SetMdbPdfStreamTjToReportIdSub(ByRef lPageNo As Integer, ByRef ecolReport As EnumCol, ByRef eReportFindStart As EnumReport, ByRef eGetReportID1 As EnumReport, ByRef eGetReportID2 As EnumReport, ByRef targetRow() As DataRow) As Boolean
        On Error Resume Next

        SetMdbPdfStreamTjToReportIdSub = False
        Dim erepThis As EnumReport

        Dim r As Object

        Dim sText As String
        Dim cX1 As Decimal
        Dim cY1 As Decimal
        Dim cTfs As Decimal
        Dim rowTxtTmp(16) As String
        Dim rowTxtPre(16) As String
        Dim rowTxtOut(16) As String
        Dim rowYPre(16) As Decimal
        Dim JokenOldTemp(16) As Object
        Dim rowYFirst(16) As Decimal
        Dim rowYLast(16) As Decimal

        ' Both outputs are cleared first, so a page with no match returns erepNone in each.
        eGetReportID1 = EnumReport.erepNone
        eGetReportID2 = EnumReport.erepNone

        If targetRow IsNot Nothing AndAlso targetRow.Length > 0 Then

            ' Each per-report state slot is indexed by the report ID. The value -999 means no line
            ' has been seen yet for that report.
            For erepThis = EnumReport.erepInfo To EnumReport.erepOther
                rowYFirst(erepThis) = -999
                rowYLast(erepThis) = -999
                rowYPre(erepThis) = -999
            Next

            For i As Integer = 0 To targetRow.Length - 1
                ' Rows are sorted by PageNo, so the first row beyond this page ends the scan.
                If ThatsNullInt(targetRow(i)("PageNo"), 0) > lPageNo Then
                    Exit For
                End If
                If ThatsNullInt(targetRow(i)("PageNo"), 0) = lPageNo Then
                    sText = ThatsNull(targetRow(i)("Text"))
                    cX1 = ThatsNullNum(targetRow(i)("X1"), 0)
                    cY1 = ThatsNullNum(targetRow(i)("Y1"), 0)
                    cTfs = ThatsNullNum(targetRow(i)("Tfs"), 0)

                    ' Cleared so that a result from the previous text row cannot be mistaken for a
                    ' match on this one.
                    r = Nothing
                    ' Each candidate keeps its own accumulated text and its previous CalcStack
                    ' result. The report already recorded as the first match is skipped, so
                    ' multi-document mode can only find a different second report.
                    For erepThis = eReportFindStart To EnumReport.erepOther
                        If erepThis = eGetReportID1 Then
                        Else
                            'レポート全体組み合わせ判定
                            r = CalcStack(mtJokenValue, erepThis, EnumSection.esecReport, ecolReport, rowTxtTmp(erepThis), JokenOldTemp(erepThis), rowYFirst(erepThis), rowYLast(erepThis), 0, 0, sText, cX1, cY1, cTfs, "", 0, 0, rowTxtPre(erepThis), rowYPre(erepThis), lPageNo, (Nothing), rowTxtOut(erepThis))
                            ' A non-Nothing result means the text still fits this report's
                            ' pattern, and True means the pattern is complete.
                            If IsNothing(r) = False Then
                                rowTxtTmp(erepThis) = String.Concat(rowTxtTmp(erepThis), sText)
                                JokenOldTemp(erepThis) = r
                                ' For example, texts A and B at Y 700 and C at Y 680 build "AB", a
                                ' CrLf, then "C". The first text gets no break because rowYPre is
                                ' still -999.
                                If cY1 = rowYPre(erepThis) OrElse rowYPre(erepThis) = -999 Then
                                    rowTxtPre(erepThis) = String.Concat(rowTxtPre(erepThis), sText)
                                Else
                                    rowTxtPre(erepThis) = String.Concat(rowTxtPre(erepThis), vbCrLf, sText)
                                End If
                                rowYPre(erepThis) = cY1
                                If r = True Then Exit For
                            End If
                        End If
                    Next

                    ' r is True here only after an Exit For, so erepThis still names the matching
                    ' report. In single-document mode the first completed match ends the page. In
                    ' multi-document mode the first match is kept and scanning goes on until a
                    ' second report completes.
                    If r = True Then
                        If gbInitValueCheckMultiDoc = False Then
                            eGetReportID1 = erepThis
                            Exit For
                        ElseIf eGetReportID1 = EnumReport.erepNone Then
                            eGetReportID1 = erepThis
                        Else
                            eGetReportID2 = erepThis
                            Exit For
                        End If
                    End If
                End If
            Next
        End If

        If Err.Number Then Err.Clear()

    End Function


    ''' <summary>
    ''' Report ID of the last processed page. The page loop uses it to decide whether a page with no
    ''' match should be treated as a continuation.
    ''' </summary>
    Dim mePreviousReportId As EnumReport

    ''' <summary>
    ''' Each of these values is a distinct power of two, so they can be combined with Or and tested
    ''' with And.
    ''' </summary>
    Const mlMUSI_NONE As Integer = 0
    Const mlMUSI_ON_THIS As Integer = 1
    Const mlMUSI_ON_UNDER As Integer = 2
    Const mlMUSI_OFF_THIS As Integer = 4
    Const mlMUSI_OFF_UNDER As Integer = 8
    Const mlMUSI_OFF_UNDER_NEXTPAGE As Integer = 64

    ''' <summary>
    ''' Consecutive values from -1 for none to 4 for the last X position.
    ''' </summary>
    Const mlBASEKINDNONE As Integer = -1
    Const mlBASEKINDHEADSTART As Integer = 0    '横線があればそれ横線の位置を使用　の試験用
    Const mlBASEKINDHEADEND As Integer = 1  '帳票上部分類
    Const mlBASEKINDBODYSTART As Integer = 2
    Const mlBASEKINDBODYEND As Integer = 3  '帳票明細部分類
    Const mlBASEKINDEND As Integer = 4  '最後のX位置

    Dim mcRowFromHorizontalLineX As Decimal
    Dim mcRowFromHorizontalLineY() As Decimal   'UBound複数行対応
    Dim mcRowAnalyzeHLineHoseiY As Decimal

End Class
