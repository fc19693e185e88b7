' Turns the text runs of one page into rows of the global head table. Each run is placed in the
' head area or the body area by the base corner points and converted to local coordinates. Body
' runs then get a row number from a fixed row height, from horizontal lines or from a grid
' analysis, and every column is evaluated through CalcStack. Body values fill a pending gdtHead
' row per line number, which is stored when the row number changes and once more at the end. Head
' values go into a Static array that outlives the call and is written out afterwards as LineNo 0
' rows, while the caller's accumulator arrays and the ByRef counters are cleared and refilled
' here. In staff mode the base areas and each column's area are also drawn into gdtTj as rows with
' ObjOrder -1.
Imports EldeBex.LpPdf2026.ModuleDataBase

Partial Friend Class ClassPdfDef

    '20100922 3710    元々テキストとして探していた場所で、直線も探すように変更するため、直線用に作った
    '                   ものをテキスト用に統合するサブルーチンを作成する（処理類似するため、複雑にならないよう）
    Private Sub SetMdbStreamTjToMdbStreamHeadDetail( _
                ByRef eReport As EnumReport, _
                ByRef lPageNo As Integer, _
                ByRef cBaseX() As Decimal, _
                ByRef cBaseY() As Decimal, _
                ByRef bBaseFill() As Boolean, _
                ByRef cPageConDiffH As Decimal, _
                ByRef cPageConDiffB As Decimal, _
                ByRef cRowHeight As Decimal, _
                ByRef lBasePointCnt As Integer, _
                ByRef lReportNo As Integer, _
                ByRef vTableValue() As Object, _
                ByRef sTableConText() As String, _
                ByRef cXMin() As Decimal, _
                ByRef cYMin() As Decimal, _
                ByRef bNeedUpdate As Boolean, _
                ByRef sInArea() As String, _
                ByRef sTableConTextLine() As String, _
                ByRef cTableConTextLineY() As Decimal, _
                ByRef sTableConTextLineWithY() As String, _
                ByRef targetRow() As DataRow, _
                ByRef targetRowLine() As DataRow)

        ' Any failing statement, such as a missing column or a bad conversion, is skipped and
        ' execution goes on with the next line; the error left in Err is cleared at the end of the
        ' sub.
        On Error Resume Next

        Dim bFirst As Boolean
        Dim sText As String
        Dim cX1 As Decimal, cY1 As Decimal, cTfs As Decimal
        Dim eSec(1) As EnumSection, sec As EnumSection
        Dim eSecInArea As EnumSection
        Dim cLocalX As Decimal, cLocalY As Decimal, lRow As Integer, eCol As EnumCol
        ' Static, so head values survive between calls and a continued report can gather its head
        ' over several pages. The index is the column number; Chr(0) marks a column with no head
        ' value yet, and only other entries are written out as head rows.
        Static sHead(55) As String
        Dim sTekiyo As String = ""
        Dim vValue As Object
        Dim lLp As Integer, lLineNo As Integer
        Dim lRowPrev As Integer
        Dim cDiff As Decimal
        Dim bInArea As Boolean
        Dim sVarVal() As String
        Dim sStandLine As String
        Dim bHeadRead As Boolean
        Dim drNew As DataRow = Nothing
        Dim objSource As ClassAnalyzeAsGrid = New ClassAnalyzeAsGrid()

        ' bFirst makes the counter increase and the first reset happen at most once per call;
        ' lRowPrev at -1 forces the first accepted text to open a new row.
        bFirst = True
        lRowPrev = -1

        '--------------------------------------------[ 20100526 ]  【開発番号】 3410 直線による行変換
        If cPageConDiffH = Decimal.Zero Then
            ' A zero head offset starts a new head, so the head columns are reset to the Chr(0)
            ' marker; with a non-zero offset the values from earlier calls are kept and merged
            ' with this page.
            For eCol = EnumCol.ecolMusi To 53
                sHead(eCol) = Chr(0)
            Next
        End If
        ' ----------------------------------------------[ END ]----------------------------------------------


        '20240821 8695
        If gbInitValueAnalyzeAsGrid Then
            ' The grid analysis is built from the text rows and line rows with PageNo set to this
            ' page; objSource is later asked for row numbers when the row height is -2, and it is
            ' handed to CalcStack for every column.
            objSource.PageNo = lPageNo
            objSource.NotTrim = gbInitValueAnalyzeAsGridNotTrim
            objSource.Analyze(targetRow, targetRowLine)
        End If

        If Not targetRow Is Nothing AndAlso targetRow.Length > 0 Then
            ' A row height of -1 means rows are cut by horizontal lines: the Y correction value
            ' and the line setting are read from the body-info condition first, and the row
            ' boundaries are built only when a setting is present, over the body's Y range from
            ' cBaseY(2) to cBaseY(3).
            If cRowHeight = -1 Then
                '20080716 検証用
                mcRowAnalyzeHLineHoseiY = ThatsNullNum(CalcStack(mtJokenValue, eReport, EnumSection.esecBodyInfo, EnumCol.ecolRowAnalyzeHLineHoseiY, , , , , , , , , , , , cRowHeight, cBaseY(2), , , lPageNo))
                sTekiyo = ThatsNull(CalcStack(mtJokenValue, eReport, EnumSection.esecBodyInfo, EnumCol.ecolRowAnalyzeHLineX, , , , , , , , , , , , cRowHeight, cBaseY(2), , , lPageNo))
                If ThatsNull(sTekiyo).Length > 0 Then
                    '動的行分割　⇒　縦線（ｂｏｄｙのすべてのcellを見る必要なし）
                    InitRowFromHorizontalLine(sTekiyo, cBaseY(2), cBaseY(3), eReport, lPageNo, targetRowLine)
                End If
            End If

            ' Staff mode draws the head rectangle (corners 0 and 1) and the body rectangle
            ' (corners 2 and 3) into gdtTj as TEST_BASE rows so the base areas can be checked by
            ' eye.
            If gbStaffMode Then
                drNew = gdtTj.NewRow()
                drNew("PageNo") = lPageNo
                drNew("ReportId") = eReport
                drNew("ObjOrder") = (-1)
                drNew("Operator") = "TEST_BASE"
                drNew("Text") = "B"
                drNew("X1") = cBaseX(0)
                drNew("Y1") = cBaseY(0)
                drNew("X2") = cBaseX(1)
                drNew("Y2") = cBaseY(1)
                drNew("Tfs") = 0
                gdtTj.Rows.Add(drNew)
                drNew = gdtTj.NewRow()
                drNew("PageNo") = lPageNo
                drNew("ReportId") = eReport
                drNew("ObjOrder") = (-1)
                drNew("Operator") = "TEST_BASE"
                drNew("Text") = "B"
                drNew("X1") = cBaseX(2)
                drNew("Y1") = cBaseY(2)
                drNew("X2") = cBaseX(3)
                drNew("Y2") = cBaseY(3)
                drNew("Tfs") = 0
                gdtTj.Rows.Add(drNew)
            End If

            ' targetRow is expected to be ordered by page: the scan stops at the first row of a
            ' later page and skips rows of earlier pages.
            For lLp = 0 To targetRow.Length - 1
                If ThatsNullInt(targetRow(lLp)("PageNo")) > lPageNo Then Exit For

                If ThatsNullInt(targetRow(lLp)("PageNo")) = lPageNo Then

                    sText = ThatsNull(targetRow(lLp)("Text"))
                    cX1 = ThatsNullNum(targetRow(lLp)("X1"))
                    cY1 = ThatsNullNum(targetRow(lLp)("Y1"))
                    cTfs = ThatsNullNum(targetRow(lLp)("TFS"))

                    ' Empty text is ignored, so it neither opens a row nor changes any column.
                    If Len(sText) > 0 Then

                        ' Head test: the text's start point must lie in the rectangle of corners 0
                        ' and 1. Local coordinates are measured from corner 0, or stay absolute
                        ' when a corner value is -999, and the head's page offset is added to Y.
                        eSec(0) = EnumSection.esecNone
                        If bBaseFill(0) Then
                            If GetInArea(cX1, cY1, cBaseX(0), cBaseY(0), cBaseX(1), cBaseY(1)) Then

                                eSec(0) = EnumSection.esecHeadCol
                                If cBaseX(0) = -999 Then
                                    cLocalX = cX1
                                Else
                                    cLocalX = cX1 - cBaseX(0)
                                End If
                                If cBaseY(0) = -999 Then
                                    cLocalY = cY1
                                Else
                                    cLocalY = cY1 - cBaseY(0)
                                End If
                                cLocalY = cLocalY + cPageConDiffH

                            End If
                        End If

                        ' The body test works the same way with corners 2 and 3 and the body
                        ' offset. When both areas hold the point, cLocalX and cLocalY keep the
                        ' body values because they are written last.
                        eSec(1) = EnumSection.esecNone
                        If bBaseFill(2) Then
                            If GetInArea(cX1, cY1, cBaseX(2), cBaseY(2), cBaseX(3), cBaseY(3)) Then

                                eSec(1) = EnumSection.esecBodyCol
                                If cBaseX(2) = -999 Then
                                    cLocalX = cX1
                                Else
                                    cLocalX = cX1 - cBaseX(2)
                                End If
                                If cBaseY(2) = -999 Then
                                    cLocalY = cY1
                                Else
                                    cLocalY = cY1 - cBaseY(2)
                                End If
                                cLocalY = cLocalY + cPageConDiffB

                            End If
                        End If

                        ' When the point lies in both areas the head wins by default, and the body
                        ' wins when gbInitValuePreCheckRangeBody is set; with only one match that
                        ' section is used.
                        If Not gbInitValuePreCheckRangeBody Then
                            sec = IIf(eSec(0) <> EnumSection.esecNone, eSec(0), eSec(1))
                        Else
                            sec = IIf(eSec(1) <> EnumSection.esecNone, eSec(1), eSec(0))
                        End If

                        ' Only a non-zero section value goes on to row and column handling.
                        If sec <> 0 Then

                            Select Case sec
                                Case EnumSection.esecHeadCol
                                    ' Head text is always row 0; body rows are numbered from 1.
                                    lRow = 0
                                Case EnumSection.esecBodyCol
                                    If cRowHeight > Decimal.Zero Then
                                        ' Fixed row height: the whole-row count gives the row and
                                        ' cLocalY becomes the offset inside that row. For example,
                                        ' local Y 37.5 with height 12 gives Int(3.125) = 3, an
                                        ' offset of 37.5 - 36 = 1.5 and row 4.
                                        lRow = Int(cLocalY / cRowHeight)
                                        cLocalY = cLocalY - (lRow * cRowHeight)
                                        lRow = lRow + 1
                                    ElseIf cRowHeight = -1 Then
                                        ' Line-cut rows: the row's top found from the horizontal
                                        ' lines is subtracted to give the offset inside the row,
                                        ' and the row number comes from the same line table.
                                        cLocalY = cLocalY - GetRowPosYSFromHorizontalLine(cY1, cBaseY(2), True)
                                        lRow = GetRowFromHorizontalLine(cY1)
                                    ElseIf cRowHeight = -2 Then
                                        ' Grid rows: -1 from the grid means the Y lies in no row,
                                        ' and leaving the Select keeps lRow at -1 so the text is
                                        ' dropped below; otherwise the zero-based grid row is
                                        ' shifted to start at 1.
                                        lRow = objSource.SetYtoRow(cY1, True)
                                        If lRow = -1 Then
                                            Exit Select
                                        End If
                                        lRow = lRow + 1
                                    End If
                            End Select

                            ' Row 0 (head) and body rows go on; only -1 is dropped.
                            If lRow > -1 Then
                                ' First accepted text of the call: one more base point and report
                                ' number for the caller, and every per-column accumulator is
                                ' reset.
                                If bFirst Then
                                    lBasePointCnt = lBasePointCnt + 1
                                    lReportNo = lReportNo + 1
                                    Array.Clear(vTableValue, 0, vTableValue.Length)
                                    Array.Clear(sTableConText, 0, sTableConText.Length)
                                    Array.Clear(sTableConTextLine, 0, sTableConTextLine.Length)
                                    Array.Clear(sTableConTextLineWithY, 0, sTableConTextLineWithY.Length)
                                    ' Array.Clear leaves Nothing in the string arrays; filling
                                    ' them with empty strings lets the later appends and the
                                    ' .Length test on sTableConTextLineWithY work.
                                    ' sTableConTextLineWithY is filled by the sTableConTextLine
                                    ' loop, so both arrays are taken to be equally long.
                                    For i As Integer = 0 To sTableConText.Length - 1
                                        sTableConText(i) = ""
                                    Next
                                    For i As Integer = 0 To sTableConTextLine.Length - 1
                                        sTableConTextLine(i) = ""
                                        sTableConTextLineWithY(i) = ""
                                    Next
                                    ' -999 marks "no value yet" for the minimum X and Y and for
                                    ' the last line Y; the line test below treats -999 as the
                                    ' start of the first line.
                                    For eCol = EnumCol.ecolNone To 53
                                        cXMin(eCol) = -999
                                        cYMin(eCol) = -999
                                        cTableConTextLineY(eCol) = -999
                                    Next
                                    bFirst = False
                                End If

                                ' A new row number starts a new output row, and the accumulators
                                ' are cleared so text never carries over from one row to the next.
                                If lRowPrev <> lRow Then

                                    Array.Clear(vTableValue, 0, vTableValue.Length)
                                    Array.Clear(sTableConText, 0, sTableConText.Length)
                                    Array.Clear(sTableConTextLine, 0, sTableConTextLine.Length)
                                    Array.Clear(sTableConTextLineWithY, 0, sTableConTextLineWithY.Length)
                                    For i As Integer = 0 To sTableConText.Length - 1
                                        sTableConText(i) = ""
                                    Next
                                    For i As Integer = 0 To sTableConTextLine.Length - 1
                                        sTableConTextLine(i) = ""
                                        sTableConTextLineWithY(i) = ""
                                    Next

                                    For eCol = EnumCol.ecolNone To 53
                                        cXMin(eCol) = -999
                                        cYMin(eCol) = -999
                                        cTableConTextLineY(eCol) = -999
                                    Next

                                    ' The pending row must be stored before drNew is reused by the
                                    ' staff-mode block and by the new row below. Only rows
                                    ' numbered above 0 are added, so the row opened for the head
                                    ' (row 0) is never stored here; head values go to sHead
                                    ' instead.
                                    If bNeedUpdate Then
                                        If lRowPrev > 0 Then
                                            gdtHead.Rows.Add(drNew)
                                        End If
                                        bNeedUpdate = False
                                    End If

                                    ' Staff mode: each column's area string (x1,y1,x2,y2, recorded
                                    ' in sInArea further below) has the section's page offset
                                    ' taken off its Y values. It is drawn into gdtTj as a
                                    ' TEST_INAREA rectangle when its first point lies inside that
                                    ' section's base area; eSecInArea is the section of the last
                                    ' text that set an area.
                                    If gbStaffMode Then
                                        For eCol = EnumCol.ecolLevel0 To 53
                                            If ThatsNull(sInArea(eCol)).Length > 0 Then

                                                sVarVal = Split(sInArea(eCol), ",", , CompareMethod.Binary)
                                                cDiff = Decimal.Zero
                                                If eSecInArea = EnumSection.esecHeadCol Then
                                                    cDiff = cPageConDiffH
                                                ElseIf eSecInArea = EnumSection.esecBodyCol Then
                                                    cDiff = cPageConDiffB
                                                End If
                                                bInArea = False
                                                If eSecInArea = EnumSection.esecHeadCol Then
                                                    bInArea = GetInArea(ThatsNullNum(sVarVal(0)), ThatsNullNum(sVarVal(1)) - cDiff, cBaseX(0), cBaseY(0), cBaseX(1), cBaseY(1))
                                                ElseIf eSecInArea = EnumSection.esecBodyCol Then
                                                    bInArea = GetInArea(ThatsNullNum(sVarVal(0)), ThatsNullNum(sVarVal(1)) - cDiff, cBaseX(2), cBaseY(2), cBaseX(3), cBaseY(3))
                                                End If
                                                If bInArea Then

                                                    drNew = gdtTj.NewRow()
                                                    drNew("PageNo") = lPageNo
                                                    drNew("ReportId") = eReport
                                                    drNew("ObjOrder") = (-1)
                                                    drNew("Operator") = "TEST_INAREA"
                                                    drNew("Text") = "B"
                                                    drNew("X1") = sVarVal(0)
                                                    drNew("Y1") = CDbl(sVarVal(1)) - cDiff
                                                    drNew("X2") = sVarVal(2)
                                                    drNew("Y2") = CDbl(sVarVal(3)) - cDiff
                                                    drNew("Tfs") = 0
                                                    gdtTj.Rows.Add(drNew)

                                                End If
                                            End If
                                        Next
                                        ' Areas are cleared after drawing so each row shows only
                                        ' its own.
                                        Array.Clear(sInArea, 0, sInArea.Length)
                                        For i As Integer = 0 To sInArea.Length - 1
                                            sInArea(i) = ""
                                        Next
                                    End If

                                    ' The new pending row gets its report and line numbers and
                                    ' zero or empty defaults for the required fields; it is stored
                                    ' later, when the row changes or the scan ends.
                                    drNew = gdtHead.NewRow()
                                    drNew("ReportId") = eReport
                                    drNew("ReportNo") = lReportNo
                                    drNew("LineNo") = lRow
                                    drNew("PageNo") = lPageNo
                                    drNew("Musi") = 0
                                    drNew("Level3") = ""
                                    drNew("hName") = ""
                                    drNew("Musi") = 0
                                    drNew("BodyDelimiter") = 0
                                    drNew("Quantity1") = 0
                                    drNew("Quantity2") = 0
                                    drNew("Price1") = 0
                                    drNew("Price2") = 0
                                    drNew("Total1") = 0
                                    drNew("Total2") = 0
                                    drNew("UserCode") = 0
                                    drNew("UserCodeType") = 0
                                    bNeedUpdate = True


                                End If
                                ' Every column from ecolMusi to 53 is evaluated for this text.
                                ' CalcStack receives the column's gathered text, last value,
                                ' minimum X and Y, the local and absolute position, font size, row
                                ' data and the grid object, and a Nothing result leaves the column
                                ' unchanged.
                                For eCol = EnumCol.ecolMusi To 53

                                    vValue = CalcStack(mtJokenValue, eReport, sec, eCol, sTableConText(eCol), vTableValue(eCol), cXMin(eCol), cYMin(eCol), cLocalX, cLocalY, sText, cX1, cY1, cTfs, sTekiyo, cRowHeight, cBaseY(2), sTableConTextLine(eCol), cTableConTextLineY(eCol), lPageNo, objSource, sTableConTextLineWithY(eCol))
                                    ' A non-empty sTekiyo after the call is taken as the column's
                                    ' area. An "S," prefix marks coordinates relative to the
                                    ' section, which are turned into page coordinates from corner
                                    ' 0 for the head, or from corner 2 plus the row's top for the
                                    ' body; any other value just loses its first two characters.
                                    If ThatsNull(sTekiyo).Length > 0 Then
                                        '20190308_1
                                        sInArea(eCol) = sTekiyo
                                        eSecInArea = sec
                                        If Left(ThatsNull(sInArea(eCol)), 2) = "S," Then

                                            sInArea(eCol) = CutLeftStr(sInArea(eCol), 2)
                                            Select Case sec
                                                Case EnumSection.esecHeadCol
                                                    sInArea(eCol) = GetSoutaiXYToZettaiXY(sInArea(eCol), cBaseX(0), cBaseY(0))
                                                Case EnumSection.esecBodyCol
                                                    ' A fixed height (or zero) puts the row's top at
                                                    ' (lRow - 1) * cRowHeight, so row 4 with height 12
                                                    ' gives 36. Line-cut rows use the top found from the
                                                    ' horizontal lines.
                                                    If cRowHeight > Decimal.MinusOne Then
                                                        sInArea(eCol) = GetSoutaiXYToZettaiXY(sInArea(eCol), cBaseX(2), cBaseY(2), (lRow - 1) * cRowHeight)
                                                    ElseIf cRowHeight = -1 Then
                                                        sInArea(eCol) = GetSoutaiXYToZettaiXY(sInArea(eCol), cBaseX(2), cBaseY(2), GetRowPosYSFromHorizontalLine(cY1, cBaseY(2), True))
                                                    Else
                                                        ' Grid rows (-2) leave YS relative to the body's top edge.
                                                        sInArea(eCol) = GetSoutaiXYToZettaiXY(sInArea(eCol), cBaseX(2), cBaseY(2))
                                                    End If
                                            End Select

                                        Else
                                            sInArea(eCol) = CutLeftStr(sInArea(eCol), 2)
                                        End If

                                    End If
                                    If Not IsNothing(vValue) Then

                                        ' Text on the same Y as the last piece, or the first
                                        ' piece, is joined on one line; a new Y starts a new line
                                        ' in sTableConTextLine and a new "x,y" line in
                                        ' sTableConTextLineWithY. sTableConText is always joined
                                        ' without breaks, so "AB" at Y 100 then "C" at Y 112 gives
                                        ' "ABC", "AB" CRLF "C" and two "x,y" lines.
                                        If cY1 = cTableConTextLineY(eCol) OrElse cTableConTextLineY(eCol) = -999 Then
                                            sTableConText(eCol) = sTableConText(eCol) & sText
                                            sTableConTextLine(eCol) = sTableConTextLine(eCol) & sText
                                            If sTableConTextLineWithY(eCol).Length = 0 Then sTableConTextLineWithY(eCol) = ThatsNull(cX1) & "," & ThatsNull(cY1)
                                        Else
                                            sTableConText(eCol) = sTableConText(eCol) & sText
                                            sTableConTextLine(eCol) = sTableConTextLine(eCol) & vbCrLf & sText
                                            sTableConTextLineWithY(eCol) = sTableConTextLineWithY(eCol) & vbCrLf & ThatsNull(cX1) & "," & ThatsNull(cY1)
                                        End If
                                        ' The Y of the last piece is kept so the next piece can
                                        ' tell whether it starts a new line.
                                        cTableConTextLineY(eCol) = cY1

                                        ' The value is kept so the next text of the same row
                                        ' reaches CalcStack with it.
                                        vTableValue(eCol) = vValue

                                        ' sTekiyo is reused: it now holds the upper-case column
                                        ' name, used to find the matching gdtHead column by
                                        ' caption without regard to case.
                                        sTekiyo = ColIdToColName(eCol).ToUpperInvariant

                                        For i As Integer = 0 To gdtHead.Columns.Count - 1
                                            If gdtHead.Columns(i).Caption.ToUpperInvariant = sTekiyo Then
                                                '054,055 20200330 9010
                                                sTekiyo = Trim(DeleteDoubleSpace(ThatsNull(vValue)))

                                                ' Unless gbInitValueNotDeleteCrAfterSpace is set,
                                                ' each line is trimmed on its own: every part is
                                                ' joined with a leading CRLF and Mid(..., 3) drops
                                                ' the first CRLF, so " a " CRLF " b" becomes "a"
                                                ' CRLF "b".
                                                If gbInitValueNotDeleteCrAfterSpace = False Then
                                                    If InStr(sTekiyo, vbCrLf) > 0 Then
                                                        sVarVal = Split(sTekiyo, vbCrLf)
                                                        sTekiyo = ""
                                                        For i2 As Integer = 0 To UBound(sVarVal)
                                                            sTekiyo = sTekiyo & vbCrLf & Trim(sVarVal(i2))
                                                        Next
                                                        sTekiyo = Mid(sTekiyo, 3)
                                                    End If
                                                End If

                                                Select Case gdtHead.Columns(i).Caption.ToUpperInvariant
                                                    Case "HSTAND"

                                                        ' hStand gets extra line handling. After trimming, a
                                                        ' text with a line break loses its breaks when
                                                        ' GetLineCnt reports 1 and the first line is over
                                                        ' 127 by GetLenB, or when GetLineCnt reports any
                                                        ' other count.
                                                        sTekiyo = TrimSpCrLf(sTekiyo)
                                                        lLineNo = InStr(sTekiyo, vbCrLf)
                                                        If lLineNo > 0 Then
                                                            If GetLineCnt(sTekiyo) = 1 Then
                                                                If GetLenB(Left(sTekiyo, lLineNo - 1)) > 127 Then sTekiyo = DeleteCrLf(sTekiyo)
                                                            Else
                                                                sTekiyo = DeleteCrLf(sTekiyo)
                                                            End If
                                                        End If

                                                        ' When the joined text is still over 127, it is
                                                        ' split once after the longest leading part that
                                                        ' CarefulLeftB allows within 127. Len(sStandLine) + 1 is
                                                        ' the character position just after that part.
                                                        If GetLenB(sTekiyo) > 127 Then
                                                            sTekiyo = DeleteCrLf(sTekiyo)
                                                            sStandLine = CarefulLeftB(sTekiyo, 127)
                                                            sTekiyo = sStandLine & vbCrLf & Mid(sTekiyo, Len(sStandLine) + 1)
                                                        End If

                                                End Select

                                                ' String columns are cut to MaxLength by GetLenB
                                                ' through CarefulLeftB; a MaxLength of 0 or below
                                                ' means no limit here.
                                                If gdtHead.Columns(i).DataType Is GetType(String) Then
                                                    If ThatsNullNum(gdtHead.Columns(i).MaxLength) > 0 Then
                                                        If GetLenB(sTekiyo) > gdtHead.Columns(i).MaxLength Then
                                                            sTekiyo = CarefulLeftB(sTekiyo, gdtHead.Columns(i).MaxLength)
                                                        End If
                                                    End If

                                                    ' Columns that accept null take the value even when
                                                    ' it is empty; head values go to sHead instead of
                                                    ' the pending row.
                                                    If gdtHead.Columns(i).AllowDBNull Then
                                                        If sec <> EnumSection.esecHeadCol Then
                                                            drNew(i) = sTekiyo
                                                        Else
                                                            sHead(eCol) = sTekiyo
                                                        End If
                                                    Else
                                                        ' Columns that do not accept null are written only
                                                        ' with non-empty text, except Name and Unit, which
                                                        ' get a full-width space instead when the text is
                                                        ' empty.
                                                        If Len(sTekiyo) > 0 Then
                                                            If sec <> EnumSection.esecHeadCol Then
                                                                drNew(i) = sTekiyo
                                                            Else
                                                                sHead(eCol) = sTekiyo
                                                            End If
                                                        Else

                                                            '20120524 txtname 値が空の場合「全角空白」とする
                                                            Select Case eCol
                                                                Case EnumCol.ecolName, EnumCol.ecolUnit
                                                                    If sec <> EnumSection.esecHeadCol Then
                                                                        drNew(i) = "　"
                                                                    Else
                                                                        sHead(eCol) = "　"
                                                                    End If
                                                            End Select
                                                            ' --------------------------------------------------------------------------------------------

                                                        End If
                                                    End If
                                                Else
                                                    ' Other column types take the value only when it is
                                                    ' numeric; anything else leaves the default in
                                                    ' place.
                                                    If IsNumeric(sTekiyo) Then
                                                        If sec <> EnumSection.esecHeadCol Then
                                                            drNew(i) = sTekiyo
                                                        Else
                                                            sHead(eCol) = sTekiyo
                                                        End If
                                                    End If
                                                End If

                                                ' A head value matched to a column makes the head
                                                ' rows be written after the scan.
                                                If sec = EnumSection.esecHeadCol Then bHeadRead = True

                                                ' Only the first column with the matching caption is
                                                ' filled.
                                                Exit For

                                            End If
                                        Next

                                    End If
                                Next

                                ' Remembered so the next text in the same row keeps adding to the
                                ' same output row.
                                lRowPrev = lRow

                            End If

                        End If

                    End If

                End If

            Next

            ' The last pending body row is stored here, under the same rule as on a row change.
            If bNeedUpdate Then
                If lRowPrev > 0 Then
                    gdtHead.Rows.Add(drNew)
                End If
                bNeedUpdate = False
            End If

            ' Head rows are written when this call read a head value or when a head offset is
            ' given; with no offset a single LineNo 0 row is added for lReportNo.
            If bHeadRead OrElse cPageConDiffH <> Decimal.Zero Then

                If cPageConDiffH = Decimal.Zero Then
                    lLp = 0
                Else
                    ' With an offset, the head also belongs to the previous report. Its LineNo 0
                    ' rows for lReportNo - 1 are deleted, and two head rows are built from the
                    ' merged sHead, for lReportNo - 1 and lReportNo; with lReportNo 5, report 4's
                    ' head row is replaced and one for report 5 is added.
                    lLp = 1

                    ' Walking backwards keeps the indexes valid when Delete removes rows that were
                    ' added and not yet accepted.
                    For lDel As Integer = gdtHead.Rows.Count - 1 To 0 Step -1

                        If ThatsNullInt(gdtHead.Rows(lDel).Item("ReportId")) = eReport AndAlso _
                            ThatsNullInt(gdtHead.Rows(lDel).Item("LineNo")) = 0 AndAlso _
                            ThatsNullInt(gdtHead.Rows(lDel).Item("ReportNo")) = lReportNo - 1 Then
                            gdtHead.Rows(lDel).Delete()
                        End If
                    Next

                End If

                Do While lLp >= 0
                    drNew = gdtHead.NewRow()
                    drNew("ReportId") = eReport
                    ' lLp counts down, so the older report's head row is added first.
                    drNew("ReportNo") = lReportNo - lLp
                    drNew("LineNo") = 0
                    drNew("PageNo") = lPageNo
                    drNew("Musi") = 0                                 'No.1(1)
                    drNew("hName") = ""                               'No1(6),No1(18)
                    drNew("BodyDelimiter") = 0                        'No.1(5)
                    drNew("Quantity1") = 0                            'No.1(7)
                    drNew("Quantity2") = 0                            'No.1(7)
                    drNew("Price1") = 0                               'No.1(8),No.1(9),0725
                    drNew("Price2") = 0                               'No.1(10)
                    drNew("Total1") = 0                               'No.1(11)
                    drNew("Total2") = 0                               'No.1(12)
                    drNew("UserCode") = 0                             '20030104
                    drNew("UserCodeType") = 0                         '20030106

                    For eCol = EnumCol.ecolMusi To 53

                        ' Only columns that received a head value are written; the rest keep the
                        ' defaults set above.
                        If sHead(eCol) <> Chr(0) Then

                            sTekiyo = ColIdToColName(eCol).ToUpperInvariant

                            For lLineNo = 0 To gdtHead.Columns.Count - 1
                                If gdtHead.Columns(lLineNo).Caption.ToUpperInvariant = sTekiyo Then
                                    Select Case gdtHead.Columns(lLineNo).Caption.ToUpperInvariant

                                        Case "HSTAND"

                                            ' The stored head text goes through the same hStand
                                            ' rule as body values, then is cut to the column's
                                            ' MaxLength when one is set.
                                            sTekiyo = TrimSpCrLf(sHead(eCol))
                                            If InStr(sTekiyo, vbCrLf) > 0 Then
                                                If GetLineCnt(sTekiyo) = 1 Then

                                                    If GetLenB(Left(sTekiyo, (InStr(sTekiyo, vbCrLf) - 1))) > 127 Then sTekiyo = DeleteCrLf(sTekiyo)
                                                Else
                                                    sTekiyo = DeleteCrLf(sTekiyo)
                                                End If
                                            End If
                                            If GetLenB(sTekiyo) > 127 Then
                                                sTekiyo = DeleteCrLf(sTekiyo)
                                                sStandLine = CarefulLeftB(sTekiyo, 127)
                                                sTekiyo = sStandLine & vbCrLf & Mid(sTekiyo, Len(sStandLine) + 1)
                                            End If
                                            If gdtHead.Columns(lLineNo).MaxLength > 0 AndAlso GetLenB(sTekiyo) > gdtHead.Columns(lLineNo).MaxLength Then
                                                drNew(lLineNo) = CarefulLeftB(sTekiyo, gdtHead.Columns(lLineNo).MaxLength)
                                            Else
                                                drNew(lLineNo) = sTekiyo
                                            End If

                                        Case Else
                                            ' Other head columns are only cut to MaxLength by
                                            ' GetLenB when a length is set.
                                            If gdtHead.Columns(lLineNo).MaxLength > 0 AndAlso GetLenB(sHead(eCol)) > gdtHead.Columns(lLineNo).MaxLength Then
                                                drNew(lLineNo) = CarefulLeftB(sHead(eCol), gdtHead.Columns(lLineNo).MaxLength)
                                            Else
                                                drNew(lLineNo) = sHead(eCol)
                                            End If
                                    End Select

                                    Exit For

                                End If
                            Next

                        End If
                    Next
                    gdtHead.Rows.Add(drNew)
                    lLp = lLp - 1
                Loop

            End If

            ' The areas still held from the final row are drawn the same way as on a row change,
            ' here with the section value stored in Tfs instead of 0, and are then cleared.
            If gbStaffMode Then

                For eCol = EnumCol.ecolLevel0 To 53
                    If ThatsNull(sInArea(eCol)).Length > 0 Then

                        sVarVal = Split(sInArea(eCol), ",", , CompareMethod.Binary)
                        cDiff = Decimal.Zero
                        If eSecInArea = EnumSection.esecHeadCol Then
                            cDiff = cPageConDiffH
                        ElseIf eSecInArea = EnumSection.esecBodyCol Then
                            cDiff = cPageConDiffB
                        End If
                        bInArea = False
                        If eSecInArea = EnumSection.esecHeadCol Then
                            bInArea = GetInArea(ThatsNullNum(sVarVal(0)), ThatsNullNum(sVarVal(1)) - cDiff, cBaseX(0), cBaseY(0), cBaseX(1), cBaseY(1))
                        ElseIf eSecInArea = EnumSection.esecBodyCol Then
                            bInArea = GetInArea(ThatsNullNum(sVarVal(0)), ThatsNullNum(sVarVal(1)) - cDiff, cBaseX(2), cBaseY(2), cBaseX(3), cBaseY(3))
                        End If
                        If bInArea Then

                            drNew = gdtTj.NewRow()
                            drNew("PageNo") = lPageNo
                            drNew("ReportId") = eReport
                            drNew("ObjOrder") = (-1)
                            drNew("Operator") = "TEST_INAREA"
                            drNew("Text") = "B"
                            drNew("X1") = sVarVal(0)
                            drNew("Y1") = CDbl(sVarVal(1)) - cDiff
                            drNew("X2") = sVarVal(2)
                            drNew("Y2") = CDbl(sVarVal(3)) - cDiff
                            drNew("Tfs") = eSecInArea
                            gdtTj.Rows.Add(drNew)

                        End If

                    End If
                Next

                Array.Clear(sInArea, 0, sInArea.Length)
                For i As Integer = 0 To sInArea.Length - 1
                    sInArea(i) = ""
                Next

            End If

        End If

        '20240821 8695
        If gbInitValueAnalyzeAsGrid Then
            ' Drops this call's reference to the grid object.
            objSource = Nothing
        End If

        ' Clears any error swallowed by On Error Resume Next so the caller does not find it in
        ' Err.
        If Err.Number Then Err.Clear()
    End Sub

End Class
