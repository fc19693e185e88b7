' Moves the design text of each report from the gdtTj rows into the header table in gdtHead, then
' runs a fixed chain of header post-processing steps. Each report first gets an unconditional
' UserCodeFormat row if it has that condition. Its Tj/TJ text rows are then walked in page, Y, X,
' ObjOrder order while four base points are tracked: head start, head end, body start and body
' end. A block found on a page is written through SetMdbStreamTjToMdbStreamHeadDetail, and a base
' point below the configured table page end carries over to the next page. Progress is raised
' across this loop in slices for the reports that got a UserCodeFormat row.
Partial Friend Class ClassPdfDef

    Friend Sub SetMdbStreamTjToMdbStreamHead()

        ' Any statement that raises an error is skipped and the loop carries on with the next one,
        ' as under On Error Resume Next, so a bad coordinate or a failed lookup drops only that
        ' step. The first such error is kept and left in Err for the caller at the end.
        Dim lErrNumber As Integer, sErrDescription As String = ""
        On Error GoTo ErrorResume

        Dim lPageMemory As Integer              '現在処理しているページ番号
        Dim lCheck As Boolean                   'ページ切替の判定
        Dim lReturn As Object                   '条件取得の戻り値
        Dim lcnt As Integer                     '面積基点数（最大）
        Dim lRowHeight As Decimal               '明細部分の１行の高さ
        Dim lOutputNo As Integer                '出力NO
        Dim lReportId As EnumReport             'レポートID
        Dim lColNo As EnumCol                   'カラム
        Dim lText As String                     'テキストデータ
        Dim lX1 As Decimal                      'X座標
        Dim lY1 As Decimal                      'Y座標
        Dim lTfs As Decimal                     'フォントサイズ
        Dim lPrint As Boolean                   '明細部分の出力
        Dim lLineJoken As String                '線区切り線判定条件
        ' Index 0 and 1 hold the head start and head end lookups, 2 and 3 the body start and body
        ' end; every per-column array below uses the same 0 to 3 order.
        Dim lSection(4) As EnumSection
        Dim lSectionCol(4) As EnumCol
        Dim lHTjYmin(4) As Boolean              'Tjブレークフラグ
        Dim lCol As Integer
        Dim lColX As Integer
        Dim lTablePageStart As Decimal
        Dim lTablePageEnd As Decimal
        Dim lArea2(4) As Decimal
        ' Set when a head base point passes the table page end, and handed to the block flush;
        ' reset to 0 after each flush.
        Dim lExcessBasePointStart As Decimal    '基点開始前台帳張数
        Dim lExcessBasePointEnd As Decimal      '基点終了前台帳張数
        Dim lStringOutput(4) As String          'ボディデータ
        Dim lStringOutput2(4) As String         'ボディデータ(複数行)
        Dim lY1Memory(4) As Decimal             'Y座標メモリー
        Dim lHx1(4) As Decimal                  'ヘッダーX1(-999で未使用)
        Dim lHy1(4) As Decimal                  'ヘッダーY1(-999で未使用)
        Dim lTextMemory(4) As Decimal           'メモリー中の明細
        Dim lHTextMemory(4) As Decimal          'メモリー中のヘッダー
        ' The arrays sized 54 are indexed by EnumCol value and carry per-column output between the
        ' calls to SetMdbStreamTjToMdbStreamHeadDetail.
        Dim lValueOutput(54) As String
        Dim lMusiDelKetaKey(54) As String
        Dim lMusiDelKetaValue(54) As String
        Dim lX1Y1ValueOutput(54) As Decimal
        Dim lObjOrderOutput(54) As Object
        Dim lAreaNo(54) As Decimal
        Dim lDrawNo(54) As Decimal

        Dim lStringArray() As String
        Dim lPrintNum As Decimal

        Dim xProgressRemaining As Integer
        Dim lStartAddProgress As Integer
        Dim xRatio As Integer
        Dim lProgressValue As Integer
        Dim xProgressMemory As Integer
        Dim lFTjCnt As Integer

        Dim lpackage As String = ""   'パッケージ
        Dim lHead3Key(54) As String

        Dim lPageNo As Integer                  'PDFページ番号
        Dim lTjNextPageFr As Integer
        Dim i As Integer                        'ループカウンタ
        Dim lNewRow As DataRow

        gclsPdf.RaiseEventProgress("設計書ファイルを変換中...", "4/4", 0)

        'Qのテーブルより基点のカラム位置を取得
        lSection(0) = EnumSection.esecHeadInfo
        lSection(1) = EnumSection.esecHeadInfo
        lSection(2) = EnumSection.esecBodyInfo
        lSection(3) = EnumSection.esecBodyInfo

        lSectionCol(0) = EnumCol.ecolBasePointStart
        lSectionCol(1) = EnumCol.ecolBasePointEnd
        lSectionCol(2) = EnumCol.ecolBasePointStart
        lSectionCol(3) = EnumCol.ecolBasePointEnd

        ' String arrays start as Nothing, so each slot is set to "" before any concatenation or
        ' comparison.
        For j As Integer = 0 To lStringOutput.Length - 1
            lStringOutput(j) = ""
        Next

        For j As Integer = 0 To lStringOutput2.Length - 1
            lStringOutput2(j) = ""
        Next

        For j As Integer = 0 To lValueOutput.Length - 1
            lValueOutput(j) = ""
        Next

        '無視文字(部分一致)が適用されるもの
        For j As Integer = 0 To lMusiDelKetaKey.Length - 1
            lMusiDelKetaKey(j) = ""
            lMusiDelKetaValue(j) = ""
        Next

        For j As Integer = 0 To lHead3Key.Length - 1
            lHead3Key(j) = ""
        Next

        '地番補助入力フォーマットは無条件でヘッダーに移動
        For lReportId = EnumReport.erepInfo To EnumReport.erepOther
            ' Only reports with a UserCodeFormat condition get a row here, and only those reports
            ' are counted in xProgressRemaining and listed in lpackage.
            lReturn = CalcStack(mtJokenValue, lReportId, EnumSection.esecReport, EnumCol.ecolUserCodeFormat)
            If IsNothing(lReturn) = False Then
                lNewRow = gdtHead.NewRow
                With lNewRow
                    .Item("ReportId") = lReportId
                    ' ReportNo, LineNo and PageNo of -1 keep this row apart from rows tied to a
                    ' position in the drawing.
                    .Item("ReportNo") = -1
                    .Item("LineNo") = -1
                    .Item("PageNo") = -1
                    .Item("Musi") = 0
                    .Item("Level3") = "UserCodeFormat"
                    .Item("hName") = lReturn
                    .Item("Musi") = 0
                    .Item("BodyDelimiter") = 0
                    .Item("Quantity1") = 0
                    .Item("Quantity2") = 0
                    .Item("Price1") = 0
                    .Item("Price2") = 0
                    .Item("Total1") = 0
                    .Item("Total2") = 0
                    .Item("UserCode") = 0
                    .Item("UserCodeType") = 0
                End With
                gdtHead.Rows.Add(lNewRow)
                xProgressRemaining = xProgressRemaining + 1
                ' Each id is wrapped in commas, so the IndexOf checks below match whole ids; ",1,"
                ' cannot match inside ",11,".
                lpackage = lpackage & "," & CStr(lReportId) & ","
            End If
        Next

        '引継ぎを必要としないカラム番号は全てをマイナス値にしておく。
        For lColNo = EnumCol.ecolNone To 53
            ' -999 marks a column as holding no value, and later code tests for exactly that
            ' number.
            lAreaNo(lColNo) = -999
            lDrawNo(lColNo) = -999  '図面上の順番（初期設定）を-999とする。
            lX1Y1ValueOutput(lColNo) = -999
        Next

        For lCol = 0 To 3
            '3点目と4点目の連結の為
            lTextMemory(lCol) = -999
            lHTextMemory(lCol) = -999
            lY1Memory(lCol) = -999
        Next

        '明細から取得して、ヘッダーに移動する処理で１行でも書き込みがあったかをしらべるフラグ
        lPrint = False

        lStartAddProgress = 0

        If xProgressRemaining > 0 Then
            ' With 3 counted reports: 80 / 3 - 0.5 = 26.17, which CInt turns into 26, so each
            ' counted report advances progress by 26 points.
            xRatio = CInt(80 / xProgressRemaining - 0.5)
        Else
            xRatio = 80
        End If

        '前回の割合
        lProgressValue = -1

        'レポートの順番に設計書の移し変えをする。
        For lReportId = EnumReport.erepInfo To EnumReport.erepOther
            ' lPageMemory starts at 0, so the first text of a report counts as a page switch
            ' unless its PageNo is 0.
            lPageMemory = 0
            lOutputNo = 0
            For lCol = 0 To 3
                lHTjYmin(lCol) = False
                lHx1(lCol) = -999
                lHy1(lCol) = -999
                lArea2(lCol) = -999
            Next

            '行数を取得するIF文(最優先で処理する)
            lcnt = ThatsNullInt(CalcStack(mtJokenValue, lReportId, EnumSection.esecReport, EnumCol.ecolBasePointCntMax), 0)

            '明細部分の１行の高さ
            lRowHeight = ThatsNullNum(CalcStack(mtJokenValue, lReportId, EnumSection.esecBodyInfo, EnumCol.ecolRowHeight), 0)

            ' The table page bounds stay -999 unless the ecolBasePageCon condition gives a
            ' "start,end" pair; every carry-over test below checks for -999 first.
            lTablePageStart = -999
            lTablePageEnd = -999

            lReturn = CalcStack(mtJokenValue, lReportId, EnumSection.esecReport, EnumCol.ecolBasePageCon)

            If IsNothing(lReturn) = False Then
                lStringArray = Split(ThatsNull(lReturn), ",")

                If CheckArray(lStringArray, 1, True) Then
                    ' A part that is not numeric makes CDec fail; under the Resume Next handler
                    ' that bound stays at -999.
                    lTablePageStart = CDec(lStringArray(0))
                    lTablePageEnd = CDec(lStringArray(1))
                End If
                Erase lStringArray
            End If

            ' Tj and TJ are the PDF text-showing operators; S and F are the path stroke and fill
            ' operators. Both sets are sorted by page, then Y, then X, then ObjOrder, which sets
            ' the order in which base points are met.
            Dim larrTj() As DataRow = gdtTj.Select _
                    ("ReportId=" & CInt(lReportId) _
                    & " AND (Operator='Tj' OR Operator='TJ')" _
                    , "PageNo,Y1,X1,ObjOrder")
            Dim larrSF() As DataRow = gdtTj.Select _
                    ("ReportId=" & CInt(lReportId) _
                    & " AND (Operator='S' OR Operator='F')" _
                    , "PageNo,Y1,X1,ObjOrder")

            If Not larrTj Is Nothing Then
                If larrTj.Length > 0 Then
                    For i = 0 To larrTj.Length - 1
                        lText = ThatsNull(larrTj(i).Item("Text"))
                        lX1 = ThatsNullNum(larrTj(i).Item("X1"), 0)
                        lY1 = ThatsNullNum(larrTj(i).Item("Y1"), 0)
                        lTfs = ThatsNullNum(larrTj(i).Item("Tfs"), 0)
                        lPageNo = ThatsNullInt(larrTj(i).Item("PageNo"), 0)
                        ' The total text count of the report is the denominator of the in-report
                        ' progress step below.
                        lFTjCnt = larrTj.Length
                        ' Empty texts are skipped entirely, including the page tracking at the end
                        ' of the loop body.
                        If Len(lText) > 0 Then
                            lCheck = Not (lPageMemory = lPageNo)
                            If lCheck Then
                                ' At a page switch, a head or body block still open on the
                                ' previous page is flushed before the new page starts.
                                If lHTjYmin(0) = True OrElse lHTjYmin(2) = True Then
                                    If lHy1(1) > lTablePageEnd AndAlso lTablePageEnd <> -999 Then
                                        lHy1(1) = lTablePageEnd
                                    End If
                                    If lHy1(3) > lTablePageEnd AndAlso lTablePageEnd <> -999 Then
                                        lHy1(3) = lTablePageEnd
                                    End If
                                    '出力処理(メモリーから)
                                    SetMdbStreamTjToMdbStreamHeadDetail(lReportId, lPageNo - (lPageNo - lPageMemory), lHx1, lHy1, lHTjYmin, 0, 0, lRowHeight, lTjNextPageFr, lOutputNo, lObjOrderOutput, lValueOutput, lAreaNo, lDrawNo, lPrint, lHead3Key, lMusiDelKetaKey, lX1Y1ValueOutput, lMusiDelKetaValue, larrTj, larrSF)
                                    ' A body start still open at the switch, with no carried
                                    ' value, resumes on the next page at the table page start.
                                    If lHTjYmin(2) = True Then
                                        If lArea2(2) = -999 Then
                                            If Not lTablePageStart = -999 Then
                                                lArea2(2) = lTablePageStart
                                                lHTjYmin(3) = False
                                            End If
                                        End If
                                    End If

                                    ' Columns with a carried value reopen on the new page at that
                                    ' Y. Every other column is cleared so that no half-found block
                                    ' spills over.
                                    For lCol = 0 To 3
                                        If lArea2(lCol) = -999 Then
                                            lHTjYmin(lCol) = False
                                            lHx1(lCol) = -999
                                            lHy1(lCol) = -999
                                        Else
                                            lHTjYmin(lCol) = True
                                            lHy1(lCol) = lArea2(lCol)
                                            lArea2(lCol) = -999
                                        End If
                                    Next
                                End If

                                ' The head carry-over is cleared after the switch handling,
                                ' whether or not a flush ran.
                                lArea2(0) = -999
                                lArea2(1) = -999

                                ' lTjNextPageFr goes back to 0 on every page, so the lcnt limit
                                ' applies per page.
                                lTjNextPageFr = 0

                                If gbInitValueGetLine = True OrElse gbOutputLine = True Then    '初期設定時のみ行スルー時
                                    'mtJokenValueから条件取得
                                    lLineJoken = ThatsNull(CalcStack(mtJokenValue, _
                                                lReportId, EnumSection.esecBodyInfo, EnumCol.ecolRowAnalyzeHLineX, , , , , , , , , , , , -1, lHy1(2)))

                                    If ThatsNull(lLineJoken).Length > 0 Then
                                        InitRowFromHorizontalLine(lLineJoken, 0, 9999, lReportId, lPageNo, larrSF)
                                    End If
                                End If

                                If lpackage.IndexOf("," & CStr(lReportId) & ",") > -1 Then
                                    ' Example: xRatio 26, 100 texts, i = 60 gives 26 / 100 * 60 -
                                    ' 0.5 = 15.1, rounded to 15, added to the slice start. An
                                    ' event is raised only when the value changes.
                                    lProgressValue = lStartAddProgress + CInt(xRatio / lFTjCnt * i - 0.5)
                                    If lProgressValue <> xProgressMemory Then
                                        gclsPdf.RaiseEventProgress("設計書ファイルを変換中...", "4/4", lProgressValue)
                                        xProgressMemory = lProgressValue
                                    End If
                                End If

                            End If

                            If lTjNextPageFr < lcnt Then
                                '行の読み込みスタート
                                For lCol = 0 To 3

                                    ' CalcStack receives the text, its coordinates and font size,
                                    ' the row height, the page, and each column's accumulated
                                    ' strings and memories. A result that is not Nothing either
                                    ' marks a base point as "x,y" or asks for the text to be
                                    ' concatenated.
                                    lReturn = CalcStack(mtJokenValue, _
                                                lReportId, lSection(lCol), lSectionCol(lCol), lStringOutput(lCol), , lTextMemory(lCol), lHTextMemory(lCol), , , lText, lX1, lY1, lTfs, , lRowHeight, , lStringOutput2(lCol), lY1Memory(lCol), lPageNo)

                                    If Not IsNothing(lReturn) Then
                                        lStringArray = Split(ThatsNull(lReturn), ",")
                                        If CheckArray(lStringArray, 1, True) Then
                                            lPrintNum = ThatsNullNum(lStringArray(1), 0)
                                            'エリアチェックの場合、次の行の基点はクリアー
                                            Select Case lCol
                                                ' A new start clears its own column and every later
                                                ' one. A head start resets all four columns; a body
                                                ' start resets only the body columns.
                                                Case 0, 2
                                                    For lColX = lCol To 3
                                                        lHTjYmin(lColX) = False
                                                        lHx1(lColX) = -999
                                                        lHy1(lColX) = -999
                                                        lArea2(lColX) = -999
                                                    Next
                                            End Select
                                            lHTjYmin(lCol) = True
                                            lHx1(lCol) = CDec(lStringArray(0))
                                            lHy1(lCol) = lPrintNum
                                            'BODYは文字連結だから別のカラムは必要としない
                                            lStringOutput(lCol) = ""

                                            ' A base point below the table page end is carried to
                                            ' the next page as an offset from the table page
                                            ' start.
                                            If lPrintNum > lTablePageEnd AndAlso lTablePageEnd <> -999 Then
                                                Select Case lCol
                                                    Case 0
                                                        ' Example: start 100, end 700, base point at 750
                                                        ' gives a carry of 750 - 700 + 100 = 150, and an
                                                        ' excess of 50.
                                                        lArea2(0) = lPrintNum - lTablePageEnd + lTablePageStart
                                                        lExcessBasePointStart = lPrintNum - lTablePageEnd
                                                    Case 1
                                                        If lArea2(0) = -999 Then
                                                            lArea2(0) = lTablePageStart
                                                        End If
                                                        lArea2(1) = lPrintNum - lTablePageEnd + lTablePageStart
                                                        ' For a head end past the page end, the excess is
                                                        ' the part of the head from its start down to the
                                                        ' page end.
                                                        lExcessBasePointStart = lTablePageEnd - lHy1(0)
                                                    Case 2
                                                        lArea2(2) = lPrintNum - lTablePageEnd + lTablePageStart
                                                    Case 3
                                                        If lArea2(2) = -999 Then
                                                            lArea2(2) = lTablePageStart
                                                        End If
                                                        lArea2(3) = lPrintNum - lTablePageEnd + lTablePageStart
                                                        ' The body excess is measured the same way, from the
                                                        ' body start down to the page end.
                                                        lExcessBasePointEnd = lTablePageEnd - lHy1(2)
                                                End Select
                                            End If

                                        Else
                                            '縦に連結するもの
                                            lStringOutput(lCol) = lStringOutput(lCol) & lText

                                            'Y座標が異なったら改行して連結
                                            If lY1 = lY1Memory(lCol) OrElse lY1Memory(lCol) = -999 Then
                                                lStringOutput2(lCol) = lStringOutput2(lCol) & lText
                                            Else
                                                lStringOutput2(lCol) = lStringOutput2(lCol) & vbCrLf & lText
                                            End If
                                            lY1Memory(lCol) = lY1

                                        End If
                                        Erase lStringArray
                                    End If
                                Next lCol
                            End If

                            ' A block is written as soon as both its body start and body end are
                            ' found; head values found earlier ride along in the same call.
                            If lHTjYmin(2) = True AndAlso lHTjYmin(3) = True Then

                                ' The end base points are clamped to the table page end, so a
                                ' block that spans pages is written only up to the page boundary.
                                If lHy1(1) > lTablePageEnd AndAlso lTablePageEnd <> -999 Then
                                    lHy1(1) = lTablePageEnd
                                End If
                                If lHy1(3) > lTablePageEnd AndAlso lTablePageEnd <> -999 Then
                                    lHy1(3) = lTablePageEnd
                                End If
                                '出力処理(メモリーから)
                                SetMdbStreamTjToMdbStreamHeadDetail(lReportId, lPageNo, lHx1, lHy1, lHTjYmin, lExcessBasePointStart, lExcessBasePointEnd, lRowHeight, lTjNextPageFr, lOutputNo, lObjOrderOutput, lValueOutput, lAreaNo, lDrawNo, lPrint, lHead3Key, lMusiDelKetaKey, lX1Y1ValueOutput, lMusiDelKetaValue, larrTj, larrSF)
                                ' The block's body start, for the horizontal line rule below.
                                Dim lBodyY1 As Decimal = lHy1(2)

                                ' After a flush all four columns, their memories and text buffers
                                ' are reset, so the next block starts clean.
                                For lColX = 0 To 3
                                    'コラムをクリア
                                    lHTjYmin(lColX) = False
                                    lHx1(lColX) = -999
                                    lHy1(lColX) = -999
                                    lArea2(lColX) = -999
                                    lTextMemory(lColX) = -999
                                    lHTextMemory(lColX) = -999
                                    lY1Memory(lColX) = -999
                                    lStringOutput(lColX) = ""
                                    lStringOutput2(lColX) = ""
                                Next
                                lExcessBasePointStart = 0
                                lExcessBasePointEnd = 0

                                If gbInitValueGetLine = True OrElse gbOutputLine = True Then    '初期設定時のみ行スルー時
                                    'mtJokenValueから条件取得
                                    lLineJoken = ThatsNull(CalcStack(mtJokenValue, _
                                                lReportId, EnumSection.esecBodyInfo, EnumCol.ecolRowAnalyzeHLineX, , , , , , , , , , , , -1, lBodyY1, , , lPageNo))

                                    If ThatsNull(lLineJoken).Length > 0 Then
                                        InitRowFromHorizontalLine(lLineJoken, 0, 9999, lReportId, lPageNo, larrSF)
                                    End If
                                End If

                            End If

                            ' Each non-empty text records its page, which is how the next text
                            ' detects a page switch.
                            lPageMemory = lPageNo

                        End If
                    Next i
                End If
            End If

            ' After the last text of the report, a block that is still open is flushed, as at a
            ' page switch.
            If lHTjYmin(0) = True OrElse lHTjYmin(2) = True Then
                ' The clamp is the same as at a page switch, so a final block spanning pages also
                ' ends at the page boundary.
                If lHy1(1) > lTablePageEnd AndAlso lTablePageEnd <> -999 Then
                    lHy1(1) = lTablePageEnd
                End If
                If lHy1(3) > lTablePageEnd AndAlso lTablePageEnd <> -999 Then
                    lHy1(3) = lTablePageEnd
                End If
                '出力処理(メモリーから)
                SetMdbStreamTjToMdbStreamHeadDetail(lReportId, lPageNo, lHx1, lHy1, lHTjYmin, 0, 0, lRowHeight, lTjNextPageFr, lOutputNo, lObjOrderOutput, lValueOutput, lAreaNo, lDrawNo, lPrint, lHead3Key, lMusiDelKetaKey, lX1Y1ValueOutput, lMusiDelKetaValue, larrTj, larrSF)

            End If

            '一つのレポートの処理終了処理
            If lpackage.IndexOf("," & CStr(lReportId) & ",") > -1 Then
                lStartAddProgress = lStartAddProgress + xRatio
                lProgressValue = lStartAddProgress
                gclsPdf.RaiseEventProgress("設計書ファイルを変換中...", "4/4", lProgressValue)
            End If

        Next lReportId

        If lPrint = True Then
            lPrint = False
        End If

        ' Array.Clear leaves string slots as Nothing, so the loops that follow set them back to
        ' "".
        Array.Clear(lStringOutput, 0, lStringOutput.Length)
        Array.Clear(lStringOutput2, 0, lStringOutput2.Length)
        Array.Clear(lMusiDelKetaValue, 0, lMusiDelKetaValue.Length)
        Array.Clear(lY1Memory, 0, lY1Memory.Length)

        For j As Integer = 0 To lStringOutput.Length - 1
            lStringOutput(j) = ""
        Next

        For j As Integer = 0 To lStringOutput2.Length - 1
            lStringOutput2(j) = ""
            lMusiDelKetaValue(j) = ""
        Next

        Array.Clear(lObjOrderOutput, 0, lObjOrderOutput.Length)
        Array.Clear(lValueOutput, 0, lValueOutput.Length)
        Array.Clear(lMusiDelKetaKey, 0, lMusiDelKetaKey.Length)
        Array.Clear(lX1Y1ValueOutput, 0, lX1Y1ValueOutput.Length)

        For j As Integer = 0 To lValueOutput.Length - 1
            lValueOutput(j) = ""
        Next

        For j As Integer = 0 To lMusiDelKetaKey.Length - 1
            lMusiDelKetaKey(j) = ""
        Next

        '無視文字(部分一致)移動
        SetMdbStreamHeadMusiDelFirst()

        'TJデータ移動テーブルのフイールドをヘッダーテーブルに移動
        SetMdbStreamTjToMdbStreamHead2()

        '特殊処理
        SetMdbStreamHeadSpecial()

        '複数冊のチェック
        SetMdbStreamHeadCheckMultipleBook()

        '上に並ぶ可能性がある件数１~２
        SetMdbStreamHeadUpperStand()

        '無視文字移動
        SetMdbStreamHeadMusiDel()

        '単位チェック
        SetMdbStreamHeadCheckNullUnit()

        '代価チェック
        SetMdbStreamHeadCheckNullDaikaNum()

        '同一不動産番号、同一地図管理番号チェック
        SetMdbStreamHeadCheckSameDocNo()

        '進捗表示終了
        gclsPdf.RaiseEventProgress("設計書ファイルを変換中...", "4/4", 100)

        ' Hands the first error on to the caller: raised under Resume Next, it stays in Err.
        On Error Resume Next
        If lErrNumber <> 0 Then Err.Raise(lErrNumber, , sErrDescription)
        Exit Sub

ErrorResume:
        ' Only the first error is kept; later errors are passed over by Resume Next without
        ' replacing it.
        If lErrNumber = 0 Then lErrNumber = Err.Number : sErrDescription = Err.Description
        Resume Next

    End Sub

End Class
