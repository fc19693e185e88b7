' Converts sheets of an open C1Excel workbook into PdfStreamHead rows through gclsDbWork, covering
' one cover sheet, a work breakdown sheet and three kinds of unit price table. A run calls
' XlsToMdbInitType once, which writes the code-format rows and resets the cover flag. It then
' calls XlsToMdb for each sheet name, which finds the sheet's index and picks a reader by the
' name. Each reader walks fixed cell positions, fills a 42-slot string array per record and hands
' it to SaveDBLineData. The table readers number their tables on from the highest ReportNo already
' stored for their kind, so several sheets of one kind follow on from each other.
Option Strict Off
Option Explicit On

Imports C1.C1Excel

Public Class XlsToMdbExporter

    Private mbMakedCover As Boolean
    Private mcKousyuUpperQuant As Decimal
    Private mnHeadCount As Integer
    Private mnPageNo As Integer = 1
    Private mnLineNoMax As Integer = 1
    Private mnKousyuLineNo As Integer = 1
    Dim mlCalcSheetCount As Integer = 0

    ''' <summary>
    ''' Hands back a one-element array holding an empty string; the ReDim discards whatever the
    ''' caller's array held.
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
    ''' Hands back a single "*" entry, replacing whatever the caller's array held.
    ''' </summary>
    Public Sub GetSheetNames(ByRef sSheetNames() As String)

        On Error Resume Next

        ReDim sSheetNames(0)

        sSheetNames(0) = "*"

        If Err.Number <> 0 Then
            Err.Clear()
        End If

    End Sub

    ''' <summary>
    ''' Row 0 gets the title for each report kind and row 1 the code format text, which is the same
    ''' text XlsToMdbInitType writes to hName. Nothing here resizes the array, so the caller must
    ''' pass one already sized for these indexes; under On Error Resume Next a missing slot is
    ''' simply skipped.
    ''' </summary>
    Public Sub GetDocumentNames(ByRef sDocumentNames(,) As String)

        On Error Resume Next

        sDocumentNames(0, GEnumReport.eUtiwake) = "本工事費内訳書"
        sDocumentNames(0, GEnumReport.eDaika1) = "単価表"
        sDocumentNames(1, GEnumReport.eDaika1) = "単,号"
        sDocumentNames(0, GEnumReport.eDaika2) = "施工単価表"
        sDocumentNames(1, GEnumReport.eDaika2) = "施,号"
        sDocumentNames(0, GEnumReport.eDaika3) = "施工パッケージ"
        sDocumentNames(1, GEnumReport.eDaika3) = "Ｐ,号"

        If Err.Number <> 0 Then
            Err.Clear()
        End If

    End Sub

    ''' <summary>
    ''' Both out values receive the same fixed name.
    ''' </summary>
    Public Sub GetConvertPackageName(ByRef sConvertPackageName As String, ByRef sConvertSpecialName As String)

        On Error Resume Next

        sConvertPackageName = "syrato2026"
        sConvertSpecialName = "syrato2026"

        If Err.Number <> 0 Then
            Err.Clear()
        End If

    End Sub

    ''' <summary>
    ''' Writes one PdfStreamHead row per unit price kind, with ReportNo, LineNo and PageNo all -1
    ''' and the code format in hName, then resets the cover flag; it has to run before the run's
    ''' XlsToMdb calls. Because these rows carry ReportNo -1, the MAX(ReportNo) query in the table
    ''' readers returns -1 until a real table is saved, and Math.Max lifts that to 0.
    ''' </summary>
    Public Function XlsToMdbInitType() As Integer

        On Error Resume Next

        gclsDbWork.AddNew("PdfStreamHead")
        gclsDbWork.AddData("ReportId", GEnumReport.eDaika1)
        gclsDbWork.AddData("ReportNo", -1)
        gclsDbWork.AddData("LineNo", -1)
        gclsDbWork.AddData("PageNo", -1)
        gclsDbWork.AddData("Level3", "UserCodeFormat")
        gclsDbWork.AddData("hName", "単,号")
        gclsDbWork.AddUpdate()

        gclsDbWork.AddNew("PdfStreamHead")
        gclsDbWork.AddData("ReportId", GEnumReport.eDaika2)
        gclsDbWork.AddData("ReportNo", -1)
        gclsDbWork.AddData("LineNo", -1)
        gclsDbWork.AddData("PageNo", -1)
        gclsDbWork.AddData("Level3", "UserCodeFormat")
        gclsDbWork.AddData("hName", "施,号")
        gclsDbWork.AddUpdate()

        gclsDbWork.AddNew("PdfStreamHead")
        gclsDbWork.AddData("ReportId", GEnumReport.eDaika3)
        gclsDbWork.AddData("ReportNo", -1)
        gclsDbWork.AddData("LineNo", -1)
        gclsDbWork.AddData("PageNo", -1)
        gclsDbWork.AddData("Level3", "UserCodeFormat")
        gclsDbWork.AddData("hName", "Ｐ,号")
        gclsDbWork.AddUpdate()

        ' A new conversion run builds its own cover.
        mbMakedCover = False

        If Err.Number <> 0 Then
            Err.Clear()
        End If

    End Function

    Public Function XlsToMdb(ByRef xlsBook As C1XLBook, ByRef sSheetName As String) As Integer

        On Error Resume Next

        Dim iRet As Integer
        Dim iSheetCount As Integer
        Dim iSheetMax As Integer = xlsBook.Sheets.Count - 1
        ' The loop leaves iSheetCount at the matching index, which is later passed on as
        ' lSheetNumber.
        For iSheetCount = 0 To iSheetMax
            If xlsBook.Sheets(iSheetCount).Name = sSheetName Then Exit For
        Next
        ' The percentage runs from 10 to 90, e.g. sheet 5 with iSheetMax 10 gives 10 + 40 = 50.
        gclsXls.RaiseEventProgress((iSheetCount).ToString & "シート目を読込中...", "", CInt(10 + Int(iSheetCount / Math.Max(iSheetMax, 1) * 80)))
        ' A name matching none of the prefixes or suffixes below writes nothing, and the function
        ' returns 0 because iRet keeps its default.
        If sSheetName.StartsWith("積算情報書<鑑>") Then

            iRet = XlsToMdbHyousi(xlsBook, sSheetName)
        ElseIf sSheetName.StartsWith("本工事費内訳書（金抜）") Then
            iRet = XlsToMdbUtiwake(xlsBook, sSheetName, iSheetCount)

        ElseIf sSheetName.EndsWith("号 単価表（金抜）") Then
            iRet = XlsToMdbDaika(xlsBook, sSheetName, iSheetCount, GEnumReport.eDaika1)

        ElseIf sSheetName.EndsWith("号 施工単価表（金抜）") Then
            iRet = XlsToMdbDaika(xlsBook, sSheetName, iSheetCount, GEnumReport.eDaika2)
            ' Runs after each 施工単価表 and 施工パッケージ sheet, but not after 単価表 sheets.
            SetMdbStreamHeadUpperStand(GEnumReport.eDaika2)

        ElseIf sSheetName.EndsWith("号 施工パッケージ（金抜）") Then
            iRet = XlsToMdbDaikaPackage(xlsBook, sSheetName, iSheetCount, GEnumReport.eDaika3)
            SetMdbStreamHeadUpperStand(GEnumReport.eDaika3)
        End If
        ' The result is the reader's return value, which is that reader's Err.Number, so 0 means
        ' it finished without error.
        XlsToMdb = iRet

        If Err.Number <> 0 Then
            ShowError()
            Err.Clear()
        End If

    End Function
    ''' <summary>表紙</summary>
    Private Function XlsToMdbHyousi(ByRef xlsBook As C1XLBook, ByVal sSheetName As String) As Integer

        On Error Resume Next

        ' Only one cover is built per conversion run. The flag is set before the 工事年度 check, so later
        ' cover sheets are ignored even when the first one had no such cell.
        If mbMakedCover = True Then Exit Function
        mbMakedCover = True
        ' The cover record is written only when the cell at row 3, column 6 reads 工事年度; otherwise
        ' the sheet is passed over, and the flag above still blocks any later cover sheet.
        Dim sHeader(41) As String
        With xlsBook.Sheets(sSheetName)
            If ThatsNull(.Item(3, 6).Text) = "工事年度" Then
                Array.Clear(sHeader, 0, sHeader.Length)
                ' These slots are preset to "0" here and in the other record builders before the
                ' specific columns are filled.
                sHeader(18) = "0"
                sHeader(19) = "0"
                sHeader(27) = "0"
                sHeader(28) = "0"
                sHeader(29) = "0"
                sHeader(30) = "0"
                sHeader(31) = "0"
                sHeader(32) = "0"
                sHeader(33) = "0"
                sHeader(34) = "0"
                sHeader(GColumn2表紙.工事件名) = ThatsNull(.Item(5, 19).Text)
                sHeader(GColumn2表紙.単位数量) = "1"

                sHeader(GColumn2表紙.単位) = "式"

                SaveDBLineData(GEnumReport.eCover, 1, 0, 0, sHeader)
            End If
        End With

        ' Returns 0 unless a step failed, including when the sheet was skipped because a cover
        ' already exists.
        XlsToMdbHyousi = Err.Number

        If Err.Number <> 0 Then
            ShowError()
            Err.Clear()
        End If

    End Function
    ''' <summary>本工事費内訳書</summary>
    Private Function XlsToMdbUtiwake(ByRef xlsBook As C1XLBook, ByVal sSheetName As String, lSheetNumber As Integer) As Integer

        ' Reads the breakdown as three-row items. The name sits in column 1 of the first row,
        ' continuation text in column 1 of the next two rows, and quantity, unit and code text in
        ' columns 2, 3 and 6 of the third row. Each saved line goes to SaveDBLineData with 1, a
        ' running line number counting from 1 across all pages, and the sheet index.
        On Error Resume Next

        Dim sHeader(41) As String
        Dim xlsSheet As C1.C1Excel.XLSheet = xlsBook.Sheets(sSheetName)
        With xlsSheet

            Dim iTotalRowcount As Integer = .Rows.Count
            Dim iReportNo As Integer = lSheetNumber
            Dim iInsertCount As Integer = 1
            Dim iRowCount As Integer = 0
            ' Skips everything up to and including the column heading row, which is matched after
            ' full-width and half-width spaces are removed; reading starts on the row below it. If
            ' the heading is never found, the counter reaches the end and the item loop below does
            ' not run.
            Do While iRowCount < iTotalRowcount - 1

                If ThatsNull(.Item(iRowCount, 1).Text).Replace("　", "").Replace(" ", "") = "費目・工種・種別・細目" Then
                    iRowCount = iRowCount + 1
                    Exit Do
                End If
                iRowCount = iRowCount + 1
            Loop
            Do While iRowCount < iTotalRowcount - 1


                Array.Clear(sHeader, 0, sHeader.Length)
                sHeader(18) = "0"
                sHeader(19) = "0"
                sHeader(27) = "0"
                sHeader(28) = "0"
                sHeader(29) = "0"
                sHeader(30) = "0"
                sHeader(31) = "0"
                sHeader(32) = "0"
                sHeader(33) = "0"
                sHeader(34) = "0"

                ' Line feeds and carriage returns are stripped so that wrapped cell text is tested
                ' for leading spaces as one line; sNameNext joins the next two rows' column 1 text
                ' with a space.
                Dim sName As String = ThatsNull(.Item(iRowCount, 1).Text).Replace(ControlChars.Lf, "").Replace(ControlChars.Cr, "")
                Dim sNameNext As String = (ThatsNull(.Item(iRowCount + 1, 1).Text).Replace(ControlChars.Lf, "").Replace(ControlChars.Cr, "") & " " & ThatsNull(.Item(iRowCount + 2, 1).Text).Replace(ControlChars.Lf, "").Replace(ControlChars.Cr, "")).Trim()
                Dim sCodeName As String = ThatsNull(.Item(iRowCount + 2, 6).Text).Replace(ControlChars.Lf, "").Replace(ControlChars.Cr, "")
                ' The 直接工事費計 total row ends the sheet, and nothing after it is read.
                If sName = "直接工事費計" Then Exit Do

                ' The level comes from the code cell first, then from leading half-width spaces,
                ' tested from longest to shortest because a six-space name also starts with four
                ' and with two spaces. For example, four leading spaces and no code give level 3,
                ' filed under 種別. Three spaces count as level 2, and exactly one space gives -1,
                ' which is not saved.
                Dim iLevel As Integer
                If sCodeName <> "" Then
                    sHeader(GColumn2内訳書.工事区分) = sName.Trim
                    iLevel = 4
                ElseIf sName.StartsWith("      ") Then
                    sHeader(GColumn2内訳書.工事区分) = sName.Trim
                    iLevel = 4
                ElseIf sName.StartsWith("    ") Then
                    sHeader(GColumn2内訳書.種別) = (sName & " " & sNameNext).Trim
                    iLevel = 3
                ElseIf sName.StartsWith("  ") Then
                    sHeader(GColumn2内訳書.細目) = (sName & " " & sNameNext).Trim
                    iLevel = 2
                ElseIf Strings.Left(sName, 1) <> " " Then
                    sHeader(GColumn2内訳書.工種) = (sName & " " & sNameNext).Trim
                    iLevel = 1
                Else
                    iLevel = -1
                End If

                ' Levels 1 to 3 are group rows saved as a lump sum (式, quantity 1). Level 4 rows
                ' take spec, unit and quantity from the item's third row, plus the table number
                ' and kind GetUserCode finds in the code text, when there is one.
                If iLevel >= 0 Then
                    If iLevel < 4 Then
                        sHeader(GColumn2内訳書.単位) = "式"
                        sHeader(GColumn2内訳書.単位数量) = "1"
                    Else
                        sHeader(GColumn2内訳書.規格) = sNameNext
                        sHeader(GColumn2内訳書.単位) = ThatsNull(.Item(iRowCount + 2, 3).Text)
                        sHeader(GColumn2内訳書.単位数量) = ThatsNullNum(.Item(iRowCount + 2, 2).Text)
                        Dim iUserCode As Integer
                        Dim eReport As GEnumReport
                        GetUserCode(sCodeName, iUserCode, eReport)
                        If iUserCode <> 0 Then
                            sHeader(GColumn2内訳書.設計単価番号) = iUserCode
                            sHeader(GColumn2内訳書.設計単価区分) = eReport
                        End If

                    End If
                    SaveDBLineData(GEnumReport.eUtiwake, 1, iInsertCount, iReportNo, sHeader)
                    iInsertCount = iInsertCount + 1

                End If
                ' Every item uses three rows, whether or not it was saved.
                iRowCount = iRowCount + 3
                ' After every 12th saved line, rows are skipped up to the next column heading; for
                ' example, after the 12th save iInsertCount is 13 and 12 Mod 12 = 0. An unsaved
                ' level -1 item never triggers this skip.
                If iLevel >= 0 AndAlso (iInsertCount - 1) Mod 12 = 0 Then
                    Do While iRowCount < iTotalRowcount - 1
                        If ThatsNull(.Item(iRowCount, 1).Text).Replace("　", "").Replace(" ", "") = "費目・工種・種別・細目" Then
                            iRowCount = iRowCount + 1
                            Exit Do
                        End If
                        iRowCount = iRowCount + 1
                    Loop
                End If
            Loop
        End With

        XlsToMdbUtiwake = Err.Number

        ' The error is shown before it is cleared, and the returned value is the error number
        ' taken before either step.
        If Err.Number <> 0 Then
            ShowError()
        End If
        If Err.Number <> 0 Then
            Err.Clear()
        End If

    End Function

    ''' <summary>
    ''' Turns a code text such as 単12号, or a table title ending in 号 単価表 】, into a table kind and
    ''' number. The first matching pattern wins, checked in the order 単価表, 施工単価表, 施工パッケージ. The
    ''' number is what GetNumInText finds in the trimmed text, passed through ThatsNullInt. When
    ''' that number is 0 the kind goes back to eNone, so callers only test nUserCode &lt;&gt; 0; the
    ''' return value equals nUserCode.
    ''' </summary>
    Private Function GetUserCode(ByVal sOutline As String, ByRef nUserCode As Integer, ByRef eUserCodeType As GEnumReport) As Integer

        eUserCodeType = GEnumReport.eNone
        nUserCode = 0
        sOutline = sOutline.Trim


        If sOutline Like "単*号" _
            OrElse sOutline Like "*号 単価表 】" Then
            eUserCodeType = GEnumReport.eDaika1
            nUserCode = ThatsNullInt(GetNumInText(sOutline))

        ElseIf sOutline Like "施*号" _
            OrElse sOutline Like "*号 施工単価表 】" Then
            eUserCodeType = GEnumReport.eDaika2
            nUserCode = ThatsNullInt(GetNumInText(sOutline))

        ElseIf sOutline Like "Ｐ*号" _
            OrElse sOutline Like "*号 施工パッケージ 】" Then
            eUserCodeType = GEnumReport.eDaika3
            nUserCode = ThatsNullInt(GetNumInText(sOutline))
        End If
        If nUserCode = 0 Then
            eUserCodeType = GEnumReport.eNone
        End If
        Return nUserCode
    End Function
    ''' <summary>単価表</summary>
    Private Function XlsToMdbDaika(ByRef xlsBook As C1XLBook, ByVal sSheetName As String, lSheetNumber As Integer, ByVal eReport As GEnumReport) As Integer

        On Error Resume Next

        Dim sHeader(41) As String
        Dim xlsSheet As C1.C1Excel.XLSheet = xlsBook.Sheets(sSheetName)
        With xlsSheet

            Dim iTotalRowcount As Integer = .Rows.Count
            ' Continues from the highest ReportNo already stored for this kind, so tables from
            ' earlier sheets keep their numbers. The -1 rows from XlsToMdbInitType give MAX -1,
            ' which Math.Max turns into 0, so the first table becomes 1.
            Dim iReportNo As Integer = Math.Max(0, gclsDbWork.ExecuteScalarInteger("SELECT MAX(ReportNo) FROM PdfStreamHead WHERE ReportId=" & ThatsNullNum(eReport).ToString))
            ' Starts at the sheet index and goes up by one for every heading found, including
            ' continuation pages.
            Dim iReportNoHead As Integer = lSheetNumber
            Dim iInsertCount As Integer = 1
            Dim iRowCount As Integer = 1
            ' TEMP differs from the text of a number, so the first heading always opens a new
            ' table.
            Dim sUserCodeOld As String = "TEMP"
            Dim bBodyNow As Boolean
            Dim iUserCode As Integer
            Dim sPerUnit As String
            Dim eType As GEnumReport
            Do While iRowCount < iTotalRowcount
                If bBodyNow = False Then
                    If ATrim(.Item(iRowCount, 1).Text) = "名称・規格" Then
                        bBodyNow = True
                        ' The table code is read three rows above the column heading, 工事区分 two
                        ' rows above and 工種 one row above.
                        GetUserCode(ThatsNull(xlsSheet.Item(iRowCount - 3, 1).Text).Trim, iUserCode, eType)
                        If sUserCodeOld = ThatsNull(iUserCode) Then
                            iReportNoHead = iReportNoHead + 1
                        Else
                            iReportNoHead = iReportNoHead + 1
                            iReportNo = iReportNo + 1
                            iInsertCount = 1
                            Array.Clear(sHeader, 0, sHeader.Length)
                            sHeader(18) = "0"
                            sHeader(19) = "0"
                            sHeader(27) = "0"
                            sHeader(28) = "0"
                            sHeader(29) = "0"
                            sHeader(30) = "0"
                            sHeader(31) = "0"
                            sHeader(32) = "0"
                            sHeader(GColumn2単価表.工事区分) = ThatsNull(.Item(iRowCount - 2, 1).Text).Trim
                            sHeader(GColumn2単価表.工種) = ThatsNull(.Item(iRowCount - 1, 1).Text).Trim
                            ' A per-unit text such as 10m当り loses 当り. 単価 takes the number
                            ' GetNumInText finds, and 単位 takes the text after that many leading
                            ' characters, so a number text of 10 leaves m. Empty results fall back
                            ' to 1 and ？.
                            sPerUnit = ThatsNull(.Item(iRowCount - 2, 9).Text).Trim.Replace("当り", "")
                            If sPerUnit <> "" Then
                                sHeader(GColumn2単価表.単価) = ThatsNull(GetNumInText(sPerUnit))
                                sHeader(GColumn2単価表.単位) = sPerUnit.Substring(sHeader(GColumn2単価表.単価).Length)
                            End If

                            If sHeader(GColumn2単価表.単価) = "" Then
                                sHeader(GColumn2単価表.単価) = "1"
                            End If
                            If sHeader(GColumn2単価表.単位) = "" Then
                                sHeader(GColumn2単価表.単位) = "？"
                            End If
                            sHeader(GColumn2単価表.設計単価区分) = ThatsNull(CInt(eReport))
                            sHeader(GColumn2単価表.設計単価番号) = ThatsNull(iUserCode)
                            SaveDBLineData(eReport, iReportNo, 0, iReportNoHead, sHeader)
                            ' Kept so that the next heading with the same code is treated as a
                            ' continuation page.
                            sUserCodeOld = sHeader(GColumn2単価表.設計単価番号)
                        End If
                    ElseIf ATrim(.Item(iRowCount + 1, 1).Text) = "[条件]" Then
                        Dim sCondition As String = ""
                        Dim iLoopCount2 As Integer
                        ' A row holding two [name] = value pairs is split at [, so "[A] = 1 [B] =
                        ' 2" gives "", "A] = 1 " and "B] = 2" and becomes "[A] = 1" and "[B] = 2"
                        ' on separate lines. Single pairs are kept as they are, and other rows are
                        ' ignored.
                        For iLoopCount2 = iRowCount + 1 To iTotalRowcount
                            Dim sWork2 As String = ThatsNull(.Item(iLoopCount2, 1).Text).Trim

                            If sWork2 Like "[[]*[]] = *[[]*[]] = *" Then
                                Dim sList() As String = sWork2.Split("[")
                                If sList.Length = 3 Then
                                    sCondition = sCondition & vbCrLf & "[" & sList(1).Trim & vbCrLf & "[" & sList(2).Trim
                                End If
                            ElseIf sWork2 Like "[[]*[]] = *" Then
                                sCondition = sCondition & vbCrLf & sWork2
                            End If
                        Next iLoopCount2
                        If sCondition <> "" Then
                            ' Substring(2) drops the vbCrLf added before the first line, and
                            ' doubled spaces are reduced. The text goes to TEMP2 of the head
                            ' record, LineNo 0, of the current ReportNo, with single quotes
                            ' doubled for the SQL literal.
                            sCondition = sCondition.Substring(2).Replace("  ", " ")
                            gclsDbWork.Execute("UPDATE PdfStreamHead SET TEMP2='" & sCondition.Replace("'", "''") & "' " & "WHERE ReportId=" & ThatsNullNum(eReport).ToString & " AND LineNo=0 AND ReportNo=" & iReportNo.ToString)
                        End If
                        ' Moving the counter to the end, together with the increment below, ends
                        ' the sheet loop once the conditions are read.
                        iRowCount = iTotalRowcount
                    End If
                    ' During header search the reader moves one row at a time.
                    iRowCount = iRowCount + 1
                Else
                    Dim sFstName As String = ThatsNull(xlsSheet.Item(iRowCount, 1).Text)
                    ' A 計 or 単位当たり row ends the body without being saved, but the line counter and
                    ' the three-row step below still apply.
                    If ATrim(sFstName) = "計" OrElse ATrim(sFstName) = "単位当たり" Then
                        bBodyNow = False
                    Else
                        Array.Clear(sHeader, 0, sHeader.Length)
                        sHeader(18) = "0"
                        sHeader(19) = "0"
                        sHeader(27) = "0"
                        sHeader(28) = "0"
                        sHeader(29) = "0"
                        sHeader(30) = "0"
                        sHeader(31) = "0"
                        sHeader(32) = "0"
                        sHeader(GColumn2単価表.設計単価番号) = "0"
                        sHeader(GColumn2単価表.設計単価区分) = "0"
                        ' An empty name saves nothing but still uses a line number, so blank items
                        ' count toward the 12 lines of a page.
                        If sFstName <> "" Then
                            sHeader(GColumn2単価表.名称) = sFstName
                            ' The spec joins column 1 of the next two rows, and quantity, unit and
                            ' code come from the third row. 条件当たり joins column 8 of all three rows
                            ' with single spaces; the trims drop empty parts, so "a", "" and "c"
                            ' give "a c".
                            sHeader(GColumn2単価表.規格) = (ThatsNull(.Item(iRowCount + 1, 1).Text) & " " & ThatsNull(.Item(iRowCount + 2, 1).Text)).Trim
                            sHeader(GColumn2単価表.単位) = ThatsNull(xlsSheet.Item(iRowCount + 2, 3).Text).Trim
                            sHeader(GColumn2単価表.数量) = ThatsNullNum(.Item(iRowCount + 2, 2).Text)
                            GetUserCode(ThatsNull(xlsSheet.Item(iRowCount + 2, 6).Text), iUserCode, eType)
                            If iUserCode <> 0 Then
                                sHeader(GColumn2単価表.設計単価番号) = iUserCode
                                sHeader(GColumn2単価表.設計単価区分) = eType
                            End If
                            sHeader(GColumn2単価表.条件当たり) = ((ThatsNull(.Item(iRowCount + 0, 8).Text) & " " & ThatsNull(.Item(iRowCount + 1, 8).Text)).Trim() & " " & ThatsNull(.Item(iRowCount + 2, 8).Text)).Trim()
                            SaveDBLineData(eReport, iReportNo, iInsertCount, iReportNoHead, sHeader)
                        End If
                    End If
                    iInsertCount = iInsertCount + 1
                    iRowCount = iRowCount + 3
                    If (iInsertCount - 1) Mod 12 = 0 Then
                        bBodyNow = False
                    End If
                End If
            Loop
        End With

        XlsToMdbDaika = Err.Number

        If Err.Number <> 0 Then
            ShowError()
            Err.Clear()
        End If

    End Function
    ''' <summary>積算区分</summary>
    Private Function XlsToMdbDaikaPackage(ByRef xlsBook As C1XLBook, ByVal sSheetName As String, lSheetNumber As Integer, ByVal eReport As GEnumReport) As Integer

        ' Reads 施工パッケージ tables in the same way as XlsToMdbDaika, with these differences. The head
        ' record gets 出力区分 1 and takes its per-unit text from column 8. Body lines get unit ％ and
        ' 単価 0 and read no quantity, and only a 【端数調整】 row or the 12th line ends a body. After the
        ' condition block, header search goes on with the next row instead of ending the loop.
        On Error Resume Next

        Dim sHeader(41) As String
        Dim xlsSheet As C1.C1Excel.XLSheet = xlsBook.Sheets(sSheetName)
        With xlsSheet

            Dim iTotalRowcount As Integer = .Rows.Count
            Dim iReportNo As Integer = Math.Max(0, gclsDbWork.ExecuteScalarInteger("SELECT MAX(ReportNo) FROM PdfStreamHead WHERE ReportId=" & ThatsNullNum(eReport).ToString))
            Dim iReportNoHead As Integer = lSheetNumber
            Dim iInsertCount As Integer = 1
            Dim iRowCount As Integer = 1
            Dim sUserCodeOld As String = "TEMP"
            Dim bBodyNow As Boolean
            Dim iUserCode As Integer
            Dim sPerUnit As String
            Dim eType As GEnumReport
            Do While iRowCount < iTotalRowcount
                If bBodyNow = False Then
                    If ATrim(.Item(iRowCount, 1).Text) = "名称・規格" Then
                        bBodyNow = True
                        GetUserCode(ThatsNull(xlsSheet.Item(iRowCount - 3, 1).Text).Trim, iUserCode, eType)
                        If sUserCodeOld = ThatsNull(iUserCode) Then
                            iReportNoHead = iReportNoHead + 1
                        Else
                            iReportNoHead = iReportNoHead + 1
                            iReportNo = iReportNo + 1
                            iInsertCount = 1
                            Array.Clear(sHeader, 0, sHeader.Length)
                            sHeader(18) = "0"
                            sHeader(19) = "0"
                            sHeader(27) = "0"
                            sHeader(28) = "0"
                            sHeader(29) = "0"
                            sHeader(30) = "0"
                            sHeader(31) = "0"
                            sHeader(32) = "0"
                            sHeader(GColumn2積算.出力区分) = "1"
                            sHeader(GColumn2積算.工事区分) = ThatsNull(.Item(iRowCount - 2, 1).Text).Trim
                            sHeader(GColumn2積算.工種) = ThatsNull(.Item(iRowCount - 1, 1).Text).Trim
                            sPerUnit = ThatsNull(.Item(iRowCount - 2, 8).Text).Trim.Replace("当り", "")
                            If sPerUnit <> "" Then
                                sHeader(GColumn2積算.単価) = ThatsNull(GetNumInText(sPerUnit))
                                sHeader(GColumn2積算.単位) = sPerUnit.Substring(sHeader(GColumn2積算.単価).Length)
                            End If


                            If sHeader(GColumn2積算.単価) = "" Then
                                sHeader(GColumn2積算.単価) = "1"
                            End If
                            If sHeader(GColumn2積算.単位) = "" Then
                                sHeader(GColumn2積算.単位) = "？"
                            End If
                            sHeader(GColumn2積算.設計単価区分) = ThatsNull(CInt(eReport))
                            sHeader(GColumn2積算.設計単価番号) = ThatsNull(iUserCode)
                            SaveDBLineData(eReport, iReportNo, 0, iReportNoHead, sHeader)
                            sUserCodeOld = sHeader(GColumn2積算.設計単価番号)
                        End If
                    ElseIf ATrim(.Item(iRowCount + 1, 1).Text) = "[条件]" Then
                        Dim sCondition As String = ""
                        Dim iLoopCount2 As Integer
                        For iLoopCount2 = iRowCount + 1 To iTotalRowcount
                            ' Here doubled spaces are reduced on each row before the pattern test,
                            ' instead of on the joined text.
                            Dim sWork2 As String = ThatsNull(.Item(iLoopCount2, 1).Text).Trim.Replace("  ", " ")

                            If sWork2 Like "[[]*[]] = *[[]*[]] = *" Then
                                Dim sList() As String = sWork2.Split("[")
                                If sList.Length = 3 Then
                                    sCondition = sCondition & vbCrLf & "[" & sList(1).Trim & vbCrLf & "[" & sList(2).Trim
                                End If
                            ElseIf sWork2 Like "[[]*[]] = *" Then
                                sCondition = sCondition & vbCrLf & sWork2.Trim
                            End If
                        Next iLoopCount2
                        If sCondition <> "" Then
                            sCondition = sCondition.Substring(2)
                            gclsDbWork.Execute("UPDATE PdfStreamHead SET TEMP2='" & sCondition.Replace("'", "''") & "' " & "WHERE ReportId=" & ThatsNullNum(eReport).ToString & " AND LineNo=0 AND ReportNo=" & iReportNo.ToString)
                        End If
                    End If
                    iRowCount = iRowCount + 1
                Else
                    Dim sFstName As String = ThatsNull(xlsSheet.Item(iRowCount, 1).Text)
                    ' Only 【端数調整】 closes the body here, so a 計 row is read as an ordinary item.
                    If ATrim(sFstName) = "【端数調整】" Then
                        bBodyNow = False
                    Else
                        Array.Clear(sHeader, 0, sHeader.Length)
                        sHeader(18) = "0"
                        sHeader(19) = "0"
                        sHeader(27) = "0"
                        sHeader(28) = "0"
                        sHeader(29) = "0"
                        sHeader(30) = "0"
                        sHeader(31) = "0"
                        sHeader(32) = "0"
                        sHeader(GColumn2積算.設計単価番号) = "0"
                        sHeader(GColumn2積算.設計単価区分) = "0"
                        If sFstName <> "" Then
                            sHeader(GColumn2積算.名称) = sFstName
                            sHeader(GColumn2積算.規格) = (ThatsNull(.Item(iRowCount + 1, 1).Text) & " " & ThatsNull(.Item(iRowCount + 2, 1).Text)).Trim
                            ' The unit is fixed at ％ and 単価 at 0 for every line, and no quantity
                            ' cell is read.
                            sHeader(GColumn2積算.単位) = "％"
                            sHeader(GColumn2積算.単価) = "0"
                            GetUserCode(ThatsNull(.Item(iRowCount + 2, 6).Text), iUserCode, eType)
                            If iUserCode <> 0 Then
                                sHeader(GColumn2積算.設計単価番号) = iUserCode
                                sHeader(GColumn2積算.設計単価区分) = eType
                            End If
                            sHeader(GColumn2積算.条件当たり) = ((ThatsNull(.Item(iRowCount + 0, 8).Text) & " " & ThatsNull(.Item(iRowCount + 1, 8).Text)).Trim() & " " & ThatsNull(.Item(iRowCount + 2, 8).Text)).Trim()
                            SaveDBLineData(eReport, iReportNo, iInsertCount, iReportNoHead, sHeader)
                        End If
                    End If
                    iInsertCount = iInsertCount + 1
                    iRowCount = iRowCount + 3
                    ' The same 12-line page rule as in XlsToMdbDaika; a continuation page's lines
                    ' go on from 13.
                    If (iInsertCount - 1) Mod 12 = 0 Then
                        bBodyNow = False
                    End If
                End If
            Loop
        End With

        ' Returns 0 unless some step raised an error that was skipped.
        XlsToMdbDaikaPackage = Err.Number

        If Err.Number <> 0 Then
            ShowError()
            Err.Clear()
        End If

    End Function

End Class
