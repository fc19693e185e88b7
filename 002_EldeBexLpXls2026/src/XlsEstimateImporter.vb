' Imports the sheets of an estimate workbook into the PdfStreamHead work table through gclsDbWork,
' one sheet per call to XlsToMdb, which picks a reader by sheet name and reports progress through
' gclsXls. The readers walk a fixed page layout: records start at row 6, each record spans four
' rows, and each page holds nine records followed by nine skipped rows. Each record is staged in
' the 42-slot sLineData array and passed to SaveDBLineData with a report id, report number, line
' number and page number. XlsToMdbMeisai and XlsToMdbDaika continue numbering from the highest
' ReportNo already stored for their report, and XlsToMdbMeisai takes its report kind from
' UserCodeType values already stored under eUtiwake. Every routine runs under On Error Resume
' Next, so a failing statement is skipped and the routine goes on.
Option Strict Off
Option Explicit On

Public Class XlsEstimateImporter

    ''' <summary>
    ''' Returns a single empty file name: the caller's array is replaced by a one-element array, so
    ''' any earlier contents are lost.
    ''' </summary>
    Public Sub GetFileNames(ByRef sFileNames() As String)
        On Error Resume Next

        ReDim sFileNames(0)
        sFileNames(0) = ""

        If Err.Number <> 0 Then
            Err.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Resizes the array to three slots and fills only slot 0, with the "*" wildcard; slots 1 and 2
    ''' stay Nothing.
    ''' </summary>
    Public Sub GetSheetNames(ByRef sSheetNames() As String)
        On Error Resume Next

        ReDim sSheetNames(2)
        sSheetNames(0) = "*"

        If Err.Number <> 0 Then
            Err.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Fills row 0 with document titles and row 1 with a prefix,suffix pair for each reference
    ''' code; eDoc5 gets a title only. The array is not resized here, so the caller must supply at
    ''' least two rows and a column for eDoc11; under Resume Next an out-of-range assignment is
    ''' simply skipped.
    ''' </summary>
    Public Sub GetDocumentNames(ByRef sDocumentNames(,) As String)
        On Error Resume Next

        sDocumentNames(0, GEnumDocumentName.eDoc5) = "内訳表"
        sDocumentNames(0, GEnumDocumentName.eDoc7) = "明細書"
        ' These prefix,suffix pairs match the hName values written by XlsToMdbInitType, and their
        ' prefixes are the characters the readers' Like patterns test, such as "第 *号".
        sDocumentNames(1, GEnumDocumentName.eDoc7) = "第,号"
        sDocumentNames(0, GEnumDocumentName.eDoc8) = "明細書"
        sDocumentNames(1, GEnumDocumentName.eDoc8) = "明,号"
        sDocumentNames(0, GEnumDocumentName.eDoc9) = "施工単価表"
        sDocumentNames(1, GEnumDocumentName.eDoc9) = "施,号"
        sDocumentNames(0, GEnumDocumentName.eDoc10) = "単価表"
        sDocumentNames(1, GEnumDocumentName.eDoc10) = "単,号"
        sDocumentNames(0, GEnumDocumentName.eDoc11) = "施工Ｐ単価表"
        sDocumentNames(1, GEnumDocumentName.eDoc11) = "Ｐ,号"

        If Err.Number <> 0 Then
            Err.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Reports no conversion package and no special name by clearing both ByRef strings.
    ''' </summary>
    Public Sub GetConvertPackageName(ByRef sConvertPackageName As String, ByRef sConvertSpecialName As String)
        On Error Resume Next

        sConvertPackageName = ""
        sConvertSpecialName = ""

        If Err.Number <> 0 Then
            Err.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Writes one PdfStreamHead row for each of the five eDaika reports, with that report's
    ''' prefix,suffix code format in hName under Level3 "UserCodeFormat". ReportNo, LineNo and
    ''' PageNo are -1, so these rows never match the LineNo=0 header query or the LineNo&gt;0 name
    ''' lookup used by the readers. Each row is built by AddNew, then one AddData per column, then
    ''' AddUpdate.
    ''' </summary>
    Public Function XlsToMdbInitType() As Integer
        On Error Resume Next

        'PdfStreamHead設定
        gclsDbWork.AddNew("PdfStreamHead")
        gclsDbWork.AddData("ReportId", GEnumReport.eDaika1)
        gclsDbWork.AddData("ReportNo", -1)
        gclsDbWork.AddData("LineNo", -1)
        gclsDbWork.AddData("PageNo", -1)
        gclsDbWork.AddData("Level3", "UserCodeFormat")
        gclsDbWork.AddData("hName", "第,号")
        gclsDbWork.AddUpdate()
        gclsDbWork.AddNew("PdfStreamHead")
        gclsDbWork.AddData("ReportId", GEnumReport.eDaika2)
        gclsDbWork.AddData("ReportNo", -1)
        gclsDbWork.AddData("LineNo", -1)
        gclsDbWork.AddData("PageNo", -1)
        gclsDbWork.AddData("Level3", "UserCodeFormat")
        gclsDbWork.AddData("hName", "明,号")
        gclsDbWork.AddUpdate()
        gclsDbWork.AddNew("PdfStreamHead")
        gclsDbWork.AddData("ReportId", GEnumReport.eDaika3)
        gclsDbWork.AddData("ReportNo", -1)
        gclsDbWork.AddData("LineNo", -1)
        gclsDbWork.AddData("PageNo", -1)
        gclsDbWork.AddData("Level3", "UserCodeFormat")
        gclsDbWork.AddData("hName", "施,号")
        gclsDbWork.AddUpdate()
        gclsDbWork.AddNew("PdfStreamHead")
        gclsDbWork.AddData("ReportId", GEnumReport.eDaika4)
        gclsDbWork.AddData("ReportNo", -1)
        gclsDbWork.AddData("LineNo", -1)
        gclsDbWork.AddData("PageNo", -1)
        gclsDbWork.AddData("Level3", "UserCodeFormat")
        gclsDbWork.AddData("hName", "単,号")
        gclsDbWork.AddUpdate()
        gclsDbWork.AddNew("PdfStreamHead")
        gclsDbWork.AddData("ReportId", GEnumReport.eDaika5)
        gclsDbWork.AddData("ReportNo", -1)
        gclsDbWork.AddData("LineNo", -1)
        gclsDbWork.AddData("PageNo", -1)
        gclsDbWork.AddData("Level3", "UserCodeFormat")
        gclsDbWork.AddData("hName", "Ｐ,号")
        gclsDbWork.AddUpdate()

        If Err.Number <> 0 Then
            Err.Clear()
        End If
    End Function

    ''' <summary>
    ''' Routes one sheet to a reader by a substring of its name and returns that reader's result,
    ''' which is the most recent error number or 0. A name that matches no test leaves lRet at 0 and
    ''' imports nothing.
    ''' </summary>
    Public Function XlsToMdb(ByRef xlsBook As C1.C1Excel.C1XLBook, ByRef sSheetName As String) As Integer
        On Error Resume Next

        Dim lRet As Integer

        ' The order of the tests matters: "施工Ｐ単価表" and "施工単価表" both contain "単価表", so each must be
        ' tested before the plain "単価表" branch, or it would be read as eDaika4.
        If sSheetName.IndexOf("工事費内訳書") > -1 Then
            gclsXls.RaiseEventProgress("内訳表を読込中...", "3/4", 10)
            lRet = XlsToMdbUtiwake(xlsBook, sSheetName, "内訳表を読込中...", "3/4", 10, 40)
        ElseIf sSheetName.IndexOf("明細書") > -1 Then
            gclsXls.RaiseEventProgress("明細書を読込中...", "3/4", 40)
            lRet = XlsToMdbMeisai(xlsBook, sSheetName, "明細書を読込中...", "3/4", 40, 70)
        ElseIf sSheetName.IndexOf("施工Ｐ単価表") > -1 Then
            lRet = XlsToMdbDaika(xlsBook, sSheetName, GEnumReport.eDaika5, "施工Ｐ単価表を読込中...", "3/4", 80, 90)
        ElseIf sSheetName.IndexOf("施工単価表") > -1 Then
            gclsXls.RaiseEventProgress("施工単価表を読込中...", "3/4", 70)
            lRet = XlsToMdbDaika(xlsBook, sSheetName, GEnumReport.eDaika3, "施工単価表を読込中...", "3/4", 70, 80)
        ElseIf sSheetName.IndexOf("単価表") > -1 Then
            gclsXls.RaiseEventProgress("単価表を読込中...", "3/4", 80)
            lRet = XlsToMdbDaika(xlsBook, sSheetName, GEnumReport.eDaika4, "単価表を読込中...", "3/4", 80, 90)
        End If

        XlsToMdb = lRet

        If Err.Number <> 0 Then
            ShowError()
        End If

        If Err.Number <> 0 Then
            Err.Clear()
        End If
    End Function

    ''' <summary>
    ''' Reads the breakdown sheet and saves each level row and detail row under eUtiwake, report 1.
    ''' It first decides how levels are marked: by "Lv1" to "Lv4" tags in column 6 (grid mode) or by
    ''' the count of leading spaces in column 1. Level rows fill slots 20 to 23 and carry a unit and
    ''' quantity down to the detail rows below them, which fill slots 24 to 27.
    ''' </summary>
    Private Function XlsToMdbUtiwake(ByRef xlsBook As C1.C1Excel.C1XLBook, ByVal sSheetName As String, ByVal sMessage As String, ByVal sStep As String, ByVal lMsgStart As Integer, ByVal lMsgEnd As Integer) As Integer
        On Error Resume Next

        Dim sh As C1.C1Excel.XLSheet, lRowCount As Integer, lXlsY As Integer
        Dim sLineData(41) As String
        Dim lCellLv As Integer, bGrid As Boolean, lCellHoldLv As Integer
        Dim bValid As Boolean, bHold As Boolean
        Dim bKsagyou As Boolean

        gclsXls.RaiseEventProgress(sMessage, sStep, lMsgStart)

        sh = xlsBook.Sheets(sSheetName)

        lXlsY = 6
        Dim lLineNo As Integer = 1
        Dim lPageNo As Integer = 1
        With sh
            lRowCount = .Rows.Count
            Dim lCelly As Integer = 6
            Dim lCelly2 As Integer = 1
            Dim dbnCellUnit As String = ""
            Dim decCellNum As Decimal = 0
            ' Probes the first row of each of the nine record slots on page 1 (rows 6, 10, ...,
            ' 38). A "Lv" tag in column 6 selects grid mode. Otherwise, the first record whose
            ' reference cell two rows down is filled sets lCellHoldLv to its leading-space count,
            ' the indent at which rows count as detail rows. If neither is found, grid mode stays
            ' off and lCellHoldLv stays 0.
            Do
                If ThatsNull(.Item(lCelly, 6).Text).Trim.StartsWith("Lv") Then
                    bGrid = True
                    Exit Do
                End If
                If ThatsNull(.Item(lCelly + 2, 6).Text).Trim <> "" Then
                    ' 左のスペース数を取得
                    Dim sRawName As String = ThatsNull(.Item(lCelly, 1).Text)
                    lCellHoldLv = sRawName.Length - sRawName.TrimStart.Length
                    Exit Do
                End If
                lCelly += 4
            Loop Until (lCelly > 38)

            ' bValid gates saving, bHold waits for the first non-blank name after a "合計" row, and
            ' bKsagyou marks that the next saved record gets the flag in slot 19.
            bValid = True
            bKsagyou = False

            ' A "直接工事費計" row turns saving off from that row on. After a "合計" row, saving turns
            ' back on at the next row whose name cell is non-blank, and that row is itself saved.
            Do While lXlsY < lRowCount - 1
                '直接工事費計が来たら##
                If InStr(.Item(lXlsY, 1).Text, "直接工事費計") > 0 Then
                    bValid = False
                ElseIf ThatsNull(.Item(lXlsY, 1).Text).Trim = "合計" Then
                    bHold = True
                    bKsagyou = True
                ElseIf bHold Then
                    '合計があった場合、空白で終了
                    If ThatsNull(.Item(lXlsY, 1).Text).Trim <> "" Then
                        bValid = True
                        bHold = False
                    End If
                End If
                If bValid Then

                    ' Each record starts from a cleared array with both control slots and slots 27
                    ' to 34 set to "0", so nothing from the previous record carries over; the
                    ' other readers reset sLineData the same way.
                    System.Array.Clear(sLineData, 0, sLineData.Length)
                    sLineData(18) = "0"  '上段制御
                    sLineData(19) = "0"  '下段制御
                    sLineData(27) = "0"
                    sLineData(28) = "0"
                    sLineData(29) = "0"
                    sLineData(30) = "0"
                    sLineData(31) = "0"
                    sLineData(32) = "0"
                    sLineData(33) = "0"
                    sLineData(34) = "0"

                    Dim dbnDanItem As String '段
                    Dim dbnKName As String '工事区分
                    Dim dbnStand As String    '大項目（第？号）
                    dbnDanItem = ThatsNull(.Item(lXlsY, 6).Text)
                    dbnKName = ThatsNull(.Item(lXlsY, 1).Text).Trim
                    ' The name comes from the record's first row and the specification from its
                    ' next two rows, joined by a space; Trim drops the space when either part is
                    ' empty.
                    dbnStand = (ThatsNull(.Item(lXlsY + 1, 1).Text).Trim + " " + ThatsNull(.Item(lXlsY + 2, 1).Text).Trim).Trim
                    If bGrid Then
                        ' lCellLv 0 to 3 marks a level row, 4 marks a detail row and -1 means the
                        ' row is not saved. Only a Lv4 row sets the unit and quantity that later
                        ' detail rows inherit, read from columns 3 and 2 of its fourth row.
                        Select Case dbnDanItem
                            Case "Lv1"
                                sLineData(20) = (dbnKName + " " + dbnStand).Trim
                                lCellLv = 0
                            Case "Lv2"
                                sLineData(21) = (dbnKName + " " + dbnStand).Trim
                                lCellLv = 1
                            Case "Lv3"
                                sLineData(22) = (dbnKName + " " + dbnStand).Trim
                                lCellLv = 2
                            Case "Lv4"
                                sLineData(23) = (dbnKName + " " + dbnStand).Trim
                                dbnCellUnit = ThatsNull(.Item(lXlsY + 3, 3).Text).Trim
                                decCellNum = ThatsNullNum(.Item(lXlsY + 3, 2).Text)
                                lCellLv = 3
                            Case Else

                                Dim dbnCellUnit2 As String = ThatsNull(.Item(lXlsY + 3, 3).Text).Trim
                                Dim decCellNum2 As Decimal = ThatsNullNum(.Item(lXlsY + 3, 2).Text)
                                ' A detail row is one whose name starts with a half-width or
                                ' full-width space. Under a Lv4 row of quantity 1 and unit "式", a
                                ' detail row keeps its own unit and quantity when both are
                                ' present; under any other Lv4 row it always takes the Lv4 values.
                                ' Example: Lv4 is 1 式 and the detail row shows 5 m, giving 26 =
                                ' "m" and 27 = "5"; if the detail row shows no unit, it gets 26 =
                                ' "式" and 27 = "1".
                                If ThatsNull(.Item(lXlsY, 1).Text).StartsWith(" ") Or _
                                   ThatsNull(.Item(lXlsY, 1).Text).StartsWith("　") Then
                                    sLineData(24) = dbnKName
                                    sLineData(25) = dbnStand
                                    If dbnCellUnit = "式" AndAlso decCellNum = 1 Then
                                        If dbnCellUnit2 = "" OrElse decCellNum2 = 0 Then
                                            sLineData(26) = dbnCellUnit
                                            sLineData(27) = ThatsNull(decCellNum)
                                        Else
                                            sLineData(26) = dbnCellUnit2
                                            sLineData(27) = ThatsNull(decCellNum2)
                                        End If
                                    Else
                                        sLineData(26) = dbnCellUnit
                                        sLineData(27) = ThatsNull(decCellNum)
                                    End If
                                    lCellLv = 4
                                Else
                                    ' An unindented, untagged row ends the inherited unit and
                                    ' quantity and is not saved.
                                    dbnCellUnit = ""
                                    decCellNum = 0
                                    lCellLv = -1
                                End If
                        End Select
                    Else
                        ' Indentation mode: the number of characters TrimStart removes selects the
                        ' level, and full-width spaces count because TrimStart removes all white
                        ' space.
                        Dim sRawName As String = ThatsNull(.Item(lXlsY, 1).Text)
                        Dim lVal As Integer = sRawName.Length - sRawName.TrimStart.Length
                        ' Cases are tried in order, so any indent at or above lCellHoldLv is a
                        ' detail row, even when it is also 2, 4, 6 or 8. With lCellHoldLv = 10, an
                        ' indent of 6 fills slot 22 as level 2, an indent of 12 is a detail row,
                        ' and indents of 0 or 3 are dropped. With lCellHoldLv = 0, every row goes
                        ' to the first case.
                        Select Case lVal
                            Case Is >= lCellHoldLv
                                Dim dbnCellUnit2 As String = ThatsNull(.Item(lXlsY + 3, 3).Text).Trim
                                Dim decCellNum2 As Decimal = ThatsNullNum(.Item(lXlsY + 3, 2).Text)
                                If ThatsNull(.Item(lXlsY, 1).Text).StartsWith(" ") Or _
                                   ThatsNull(.Item(lXlsY, 1).Text).StartsWith("　") Then
                                    sLineData(24) = dbnKName
                                    sLineData(25) = dbnStand
                                    ' Unlike grid mode, a detail row here prefers its own unit and
                                    ' quantity. It falls back to the values from the last indent-8
                                    ' row only when its unit is empty or its quantity is 0.
                                    If dbnCellUnit2 = "" OrElse decCellNum2 = 0 Then
                                        sLineData(26) = dbnCellUnit
                                        sLineData(27) = ThatsNull(decCellNum)
                                    Else
                                        sLineData(26) = dbnCellUnit2
                                        sLineData(27) = ThatsNull(decCellNum2)
                                    End If
                                    lCellLv = 4
                                Else
                                    dbnCellUnit = ""
                                    decCellNum = 0
                                    lCellLv = -1
                                End If
                            Case 2
                                sLineData(20) = (dbnKName + " " + dbnStand).Trim
                                lCellLv = 0
                            Case 4
                                sLineData(21) = (dbnKName + " " + dbnStand).Trim
                                lCellLv = 1
                            Case 6
                                sLineData(22) = (dbnKName + " " + dbnStand).Trim
                                lCellLv = 2
                            Case 8
                                sLineData(23) = (dbnKName + " " + dbnStand).Trim
                                dbnCellUnit = ThatsNull(.Item(lXlsY + 3, 3).Text).Trim
                                decCellNum = ThatsNullNum(.Item(lXlsY + 3, 2).Text)
                                lCellLv = 3
                            Case Else
                                lCellLv = -1
                        End Select

                    End If

                    ' The reference cell is column 6 of the record's third row. Each pattern needs
                    ' the prefix character, a space and a closing "号". The prefix picks the report
                    ' kind in slot 34, and GetNumInText supplies the number in slot 33. A cell
                    ' that matches none leaves both slots at "0".
                    Dim dbnKijyun As String = ThatsNull(.Item(lXlsY + 2, 6).Text).Trim

                    If dbnKijyun Like "第 *号" Then
                        sLineData(33) = GetNumInText(dbnKijyun)
                        sLineData(34) = GEnumReport.eDaika1
                    ElseIf dbnKijyun Like "明 *号" Then
                        sLineData(33) = GetNumInText(dbnKijyun)
                        sLineData(34) = GEnumReport.eDaika2
                    ElseIf dbnKijyun Like "施 *号" Then
                        sLineData(33) = GetNumInText(dbnKijyun)
                        sLineData(34) = GEnumReport.eDaika3
                    ElseIf dbnKijyun Like "単 *号" Then
                        sLineData(33) = GetNumInText(dbnKijyun)
                        sLineData(34) = GEnumReport.eDaika4
                    ElseIf dbnKijyun Like "Ｐ *号" Then
                        sLineData(33) = GetNumInText(dbnKijyun)
                        sLineData(34) = GEnumReport.eDaika5
                    End If

                    sLineData(35) = ThatsNull(.Item(lXlsY + 3, 7).Text).Trim
                    ' Only rows that resolved to a level or detail row are saved. The slot-19 flag
                    ' goes to the first record saved after a "合計" row; that is the "合計" row itself
                    ' when saving was already on and the row resolved to a level.
                    If lCellLv >= 0 And lCellLv <= 4 Then
                        If bKsagyou Then
                            sLineData(19) = "1"
                            bKsagyou = False
                        End If
                        SaveDBLineData(GEnumReport.eUtiwake, 1, lLineNo, lPageNo, sLineData)
                    End If
                End If
                lLineNo += 1

                ' After 9 four-row records, 9 more rows are skipped to reach the next page, so
                ' pages start at rows 6, 51, 96. lLineNo counts every record slot, saved or not, and
                ' lPageNo numbers the page.
                lXlsY = lXlsY + 4
                lCelly2 = lCelly2 + 1
                If lCelly2 >= 10 Then
                    lPageNo += 1
                    lXlsY = lXlsY + 9
                    lCelly2 = 1
                End If
            Loop
        End With
        sh = Nothing

        ' The result is the most recent error raised while reading, or 0; it is read before
        ' ShowError and Err.Clear run.
        XlsToMdbUtiwake = Err.Number

        If Err.Number <> 0 Then
            ShowError()
        End If

        If Err.Number <> 0 Then
            Err.Clear()
        End If
    End Function

    Private Function XlsToMdbMeisai(ByRef xlsBook As C1.C1Excel.C1XLBook, ByVal sSheetName As String, ByVal sMessage As String, ByVal sStep As String, ByVal lMsgStart As Integer, ByVal lMsgEnd As Integer) As Integer
        On Error Resume Next

        Dim sh As C1.C1Excel.XLSheet, lRowCount As Integer, i As Integer
        Dim sLineData(41) As String
        Dim sCode As String, lPageNo As Integer, lLineNo As Integer, lKijyun As Integer


        gclsXls.RaiseEventProgress(sMessage, sStep, lMsgStart)
        ' Picks the report kind from the UserCodeType values stored under eUtiwake, and the first
        ' value equal to eDaika1 or eDaika2 wins. If neither appears, eRpt keeps the default enum
        ' value 0.
        Dim s大項目規格参照 As System.Data.DataTable = gclsDbWork.DataTable("SELECT UserCodeType FROM PdfStreamHead WHERE ReportId=" & ThatsNull(ThatsNullNum(GEnumReport.eUtiwake)))
        Dim eRpt As GEnumReport
        For i = 0 To s大項目規格参照.Rows.Count - 1
            Dim iKijyun As Integer = ThatsNullInt(s大項目規格参照.Rows(i)(0))
            If iKijyun = GEnumReport.eDaika1 Then
                eRpt = GEnumReport.eDaika1
                Exit For
            End If
            If iKijyun = GEnumReport.eDaika2 Then
                eRpt = GEnumReport.eDaika2
                Exit For
            End If
        Next
        sh = xlsBook.Sheets(sSheetName)
        With sh
            lRowCount = .Rows.Count
            lPageNo = 0
            lLineNo = 1
            Dim lCelly As Integer = 6
            sCode = ""
            ' Report numbers continue from the highest number among existing header rows (LineNo
            ' 0) of this kind. With stored groups 1 to 3, the first new group gets 4.
            lKijyun = ThatsNullInt(gclsDbWork.DataTable("SELECT MAX(ReportNo) FROM PdfStreamHead WHERE LineNo=0 AND ReportId=@p0", CInt(eRpt)).Rows(0)(0))
            Dim lCelly2 As Integer = 1
            Do While lCelly < lRowCount - 1
                If lCelly2 = 1 Then
                    ' lIdx is the first row of the page header, four rows above the page's first
                    ' record; on the first page that is row 2.
                    Dim lIdx As Integer = lCelly - 4
                    ' Progress scales the row position into the lMsgStart to lMsgEnd range. With
                    ' 200 rows, lCelly 51 and the range 40 to 70, 51 / 200 * 30 = 7.65, which
                    ' truncates to 7 and reports 47.
                    gclsXls.RaiseEventProgress(sMessage, sStep, Int(lCelly / lRowCount * (lMsgEnd - lMsgStart)) + lMsgStart)

                    System.Array.Clear(sLineData, 0, sLineData.Length)
                    sLineData(18) = "0"  '上段制御
                    sLineData(19) = "0"  '下段制御
                    sLineData(27) = "0"
                    sLineData(28) = "0"
                    sLineData(29) = "0"
                    sLineData(30) = "0"
                    sLineData(31) = "0"
                    sLineData(32) = "0"
                    sLineData(33) = "0"
                    sLineData(34) = eRpt

                    sLineData(24) = ThatsNull(.Item(lIdx + 1, 1).Text).Trim
                    ' The column-7 text is split at single spaces after DeleteDoubleSpace; token 0
                    ' becomes the quantity in slot 27 and token 1 the unit in slot 26. ReDim
                    ' Preserve keeps exactly two tokens: extra tokens are dropped, and text with
                    ' no space leaves the unit Nothing.
                    Dim aryMsg() As String = DeleteDoubleSpace(ThatsNull(.Item(lIdx + 1, 7).Text)).Trim.Split(" ")
                    ReDim Preserve aryMsg(1)
                    sLineData(26) = aryMsg(1)
                    sLineData(27) = aryMsg(0)
                    sLineData(33) = ThatsNull(GetNumInText(ThatsNull(.Item(lIdx, 1).Text)))
                    ' A page with the same reference number as the previous page continues that
                    ' group, so lLineNo keeps counting. A new number starts a group, stores the
                    ' header with line 0 and restarts lLineNo at 1.
                    If (sCode = sLineData(33)) Then
                        lPageNo = lPageNo + 1
                    Else
                        lPageNo = lPageNo + 1
                        lKijyun = lKijyun + 1
                        lLineNo = 1

                        SaveDBLineData(eRpt, lKijyun, 0, lPageNo, sLineData)
                        sCode = sLineData(33)
                    End If
                End If
                System.Array.Clear(sLineData, 0, sLineData.Length)
                sLineData(18) = "0"  '上段制御
                sLineData(19) = "0"  '下段制御
                sLineData(27) = "0"
                sLineData(28) = "0"
                sLineData(29) = "0"
                sLineData(30) = "0"
                sLineData(31) = "0"
                sLineData(32) = "0"
                sLineData(33) = "0"
                sLineData(34) = "0"
                ' Record layout matches the breakdown sheet: the name in the first row, the
                ' specification from the second and third rows, and the unit and quantity from
                ' columns 3 and 2 of the fourth row.
                sLineData(24) = ThatsNull(.Item(lCelly, 1).Text).Trim
                sLineData(25) = (ThatsNull(.Item(lCelly + 1, 1).Text).Trim + " " + ThatsNull(.Item(lCelly + 2, 1).Text).Trim).Trim
                sLineData(26) = ThatsNull(.Item(lCelly + 3, 3).Text).Trim
                sLineData(27) = ThatsNullNum(.Item(lCelly + 3, 2).Text)

                Dim dbnKijyun As String = ThatsNull(.Item(lCelly + 2, 6).Text).Trim

                If dbnKijyun Like "第 *号" Then
                    sLineData(33) = GetNumInText(dbnKijyun)
                    sLineData(34) = GEnumReport.eDaika1
                ElseIf dbnKijyun Like "明 *号" Then
                    sLineData(33) = GetNumInText(dbnKijyun)
                    sLineData(34) = GEnumReport.eDaika2
                ElseIf dbnKijyun Like "施 *号" Then
                    sLineData(33) = GetNumInText(dbnKijyun)
                    sLineData(34) = GEnumReport.eDaika3
                ElseIf dbnKijyun Like "単 *号" Then
                    sLineData(33) = GetNumInText(dbnKijyun)
                    sLineData(34) = GEnumReport.eDaika4
                ElseIf dbnKijyun Like "Ｐ *号" Then
                    sLineData(33) = GetNumInText(dbnKijyun)
                    sLineData(34) = GEnumReport.eDaika5
                End If

                ' Slot 35 joins column 7 of the record's third and fourth rows.
                sLineData(35) = (ThatsNull(.Item(lCelly + 2, 7).Text).Trim + " " + ThatsNull(.Item(lCelly + 3, 7).Text).Trim).Trim


                ' Summary and per-unit lines are not stored, but lLineNo still advances, so stored
                ' line numbers can have gaps.
                Select Case sLineData(24)
                    Case "計", "", "単位当たり", "単位当り"
                    Case Else
                        SaveDBLineData(eRpt, lKijyun, lLineNo, lPageNo, sLineData)
                End Select
                lLineNo = lLineNo + 1

                ' lPageNo advances at each page end as well as at the next page start, so it grows by
                ' 2 per page.
                lCelly = lCelly + 4
                lCelly2 = lCelly2 + 1
                If lCelly2 >= 10 Then
                    lPageNo += 1
                    lCelly = lCelly + 9
                    lCelly2 = 1
                End If
            Loop

        End With
        sh = Nothing

        ' Runs after the whole sheet has been walked, even when earlier statements failed, because
        ' Resume Next carries execution to this point.
        SetMdbStreamHeadUpperStand(eRpt)

        XlsToMdbMeisai = Err.Number

        If Err.Number <> 0 Then
            ShowError()
        End If

        If Err.Number <> 0 Then
            Err.Clear()
        End If
    End Function

    ''' <summary>
    ''' Reads a unit-price sheet for report kind eReport, using the same page and header layout as
    ''' XlsToMdbMeisai. The header name comes first from an already stored line that refers to this
    ''' page's number, with the sheet's own header text as the fallback. Within a group, the first
    ''' summary or per-unit line stops saving until a new reference number starts the next group.
    ''' </summary>
    Private Function XlsToMdbDaika(ByRef xlsBook As C1.C1Excel.C1XLBook, ByVal sSheetName As String, ByVal eReport As GEnumReport, ByVal sMessage As String, ByVal sStep As String, ByVal lMsgStart As Integer, ByVal lMsgEnd As Integer) As Integer
        On Error Resume Next

        Dim sh As C1.C1Excel.XLSheet, lRowCount As Integer
        Dim sLineData(41) As String
        Dim sCode As String, lPageNo As Integer, lLineNo As Integer, lKijyun As Integer

        gclsXls.RaiseEventProgress(sMessage, sStep, lMsgStart)

        sh = xlsBook.Sheets(sSheetName)

        With sh
            lRowCount = .Rows.Count
            lPageNo = 0
            lLineNo = 1
            Dim lCelly As Integer = 6
            sCode = ""
            lKijyun = ThatsNullInt(gclsDbWork.DataTable("SELECT MAX(ReportNo) FROM PdfStreamHead WHERE LineNo=0 AND ReportId=@p0", CInt(eReport)).Rows(0)(0))
            Dim lCelly2 As Integer = 1
            Dim bValid As Boolean = True
            Do While lCelly < lRowCount - 1
                If lCelly2 = 1 Then
                    Dim lIdx As Integer = lCelly - 4
                    gclsXls.RaiseEventProgress(sMessage, sStep, Int(lCelly / lRowCount * (lMsgEnd - lMsgStart)) + lMsgStart)

                    System.Array.Clear(sLineData, 0, sLineData.Length)
                    sLineData(18) = "0"  '上段制御
                    sLineData(19) = "0"  '下段制御
                    sLineData(27) = "0"
                    sLineData(28) = "0"
                    sLineData(29) = "0"
                    sLineData(30) = "0"
                    sLineData(31) = "0"
                    sLineData(32) = "0"
                    sLineData(33) = "0"
                    sLineData(34) = eReport

                    Dim hName As String = ""
                    Dim hStand As String = ""
                    sLineData(33) = ThatsNull(GetNumInText(ThatsNull(.Item(lIdx, 1).Text)))
                    ' Looks for a stored line (LineNo above 0) whose UserCodeType is this report
                    ' kind and whose UserCode is this page's number, with a non-null hName. Only
                    ' the first returned row is used, and its hName and hStand name the group.
                    Dim s細別量 As System.Data.DataTable = gclsDbWork.DataTable _
                    ("SELECT hName,hStand FROM PdfStreamHead WHERE UserCodeType=" & _
                     ThatsNull(ThatsNullNum(eReport)) & _
                     " AND UserCode=" & sLineData(33) & _
                     " AND LineNo>0 AND Not ISNULL(hName);")
                    If s細別量.Rows.Count > 0 Then
                        hName = ThatsNull(s細別量.Rows(0)(0))
                        hStand = ThatsNull(s細別量.Rows(0)(1))
                    End If
                    ' Without a match, the name comes from the sheet, and the specification holds
                    ' only the header's third row.
                    If hName = "" Then
                        hName = ThatsNull(.Item(lIdx + 1, 1).Text).Trim
                        hStand = ""
                    End If
                    sLineData(24) = hName
                    sLineData(25) = (hStand + " " + (DeleteDoubleSpace(ThatsNull(.Item(lIdx + 2, 1).Text)))).Trim
                    Dim aryMsg() As String = DeleteDoubleSpace(ThatsNull(.Item(lIdx + 1, 7).Text)).Trim.Split(" ")
                    ReDim Preserve aryMsg(1)
                    sLineData(26) = aryMsg(1)
                    sLineData(27) = aryMsg(0)

                    ' A page that repeats the previous reference number continues the group.
                    ' bValid is reset only when a new number starts a group, so a group stopped by
                    ' a summary line stays stopped across its continuation pages.
                    If (sCode = sLineData(33)) Then
                        lPageNo = lPageNo + 1
                    Else
                        lPageNo = lPageNo + 1
                        lKijyun = lKijyun + 1
                        lLineNo = 1
                        bValid = True

                        SaveDBLineData(eReport, lKijyun, 0, lPageNo, sLineData)
                        sCode = sLineData(33)
                    End If
                End If
                If bValid Then
                    System.Array.Clear(sLineData, 0, sLineData.Length)
                    sLineData(18) = "0"  '上段制御
                    sLineData(19) = "0"  '下段制御
                    sLineData(27) = "0"
                    sLineData(28) = "0"
                    sLineData(29) = "0"
                    sLineData(30) = "0"
                    sLineData(31) = "0"
                    sLineData(32) = "0"
                    sLineData(33) = "0"
                    sLineData(34) = "0"
                    sLineData(24) = ThatsNull(.Item(lCelly, 1).Text).Trim
                    sLineData(25) = (ThatsNull(.Item(lCelly + 1, 1).Text).Trim + " " + ThatsNull(.Item(lCelly + 2, 1).Text).Trim).Trim
                    sLineData(26) = ThatsNull(.Item(lCelly + 3, 3).Text).Trim
                    sLineData(27) = ThatsNullNum(.Item(lCelly + 3, 2).Text)

                    Dim dbnKijyun As String = ThatsNull(.Item(lCelly + 2, 6).Text).Trim

                    If dbnKijyun Like "第 *号" Then
                        sLineData(33) = GetNumInText(dbnKijyun)
                        sLineData(34) = GEnumReport.eDaika1
                    ElseIf dbnKijyun Like "明 *号" Then
                        sLineData(33) = GetNumInText(dbnKijyun)
                        sLineData(34) = GEnumReport.eDaika2
                    ElseIf dbnKijyun Like "施 *号" Then
                        sLineData(33) = GetNumInText(dbnKijyun)
                        sLineData(34) = GEnumReport.eDaika3
                    ElseIf dbnKijyun Like "単 *号" Then
                        sLineData(33) = GetNumInText(dbnKijyun)
                        sLineData(34) = GEnumReport.eDaika4
                    ElseIf dbnKijyun Like "Ｐ *号" Then
                        sLineData(33) = GetNumInText(dbnKijyun)
                        sLineData(34) = GEnumReport.eDaika5
                    End If

                    sLineData(35) = (ThatsNull(.Item(lCelly + 2, 7).Text).Trim + " " + ThatsNull(.Item(lCelly + 3, 7).Text).Trim).Trim

                    ' Example: in a group whose seventh record is "計", records 1 to 6 are saved,
                    ' while record 7, records 8 and 9 and any later pages with the same number are
                    ' skipped. lLineNo still advances for each skipped slot.
                    Select Case sLineData(24)
                        Case "計", "", "単位当たり", "単位当り"
                            bValid = False
                        Case Else
                            SaveDBLineData(eReport, lKijyun, lLineNo, lPageNo, sLineData)
                    End Select
                End If
                lLineNo = lLineNo + 1

                ' lPageNo advances at each page end as well as at the next page start, so it grows by
                ' 2 per page.
                lCelly = lCelly + 4
                lCelly2 = lCelly2 + 1
                If lCelly2 >= 10 Then
                    lPageNo += 1
                    lCelly = lCelly + 9
                    lCelly2 = 1
                End If
            Loop
        End With
        sh = Nothing

        ' Returns the most recent error number or 0, read before ShowError and Err.Clear, as the
        ' other readers do.
        XlsToMdbDaika = Err.Number

        If Err.Number <> 0 Then
            ShowError()
        End If

        If Err.Number <> 0 Then
            Err.Clear()
        End If
    End Function

End Class
