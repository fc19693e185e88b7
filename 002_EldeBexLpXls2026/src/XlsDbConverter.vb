' Reads the sheets of one spreadsheet workbook into rows of a work database, one call per sheet
' name. XlsToMdbInitType must run first in each conversion run: it inserts three per-report format
' rows into PdfStreamHead and resets the class fields. XlsToMdb is then called once for each
' sheet. It picks a reader from the sheet name's prefix and, for the 単価表 sheets, from a heading
' cell. Each reader fills a 42-slot string array and hands it to SaveDBLineData. The class fields
' carry line numbers, the previous sheet's code and collected condition text from one sheet to the
' next, so a report spread over several consecutive sheets continues instead of starting again.
' Errors inside a method are absorbed by On Error Resume Next and, in the readers, reported once
' through ShowError.
Option Strict Off
Option Explicit On

Imports System.Text.RegularExpressions
Imports C1.C1Excel

Public Class XlsDbConverter
    ''' <summary>
    ''' Set once the cover row has been saved, so later 設計内訳書 sheets never write a second cover.
    ''' </summary>
    Dim mbCoverMaked As Boolean
    ''' <summary>
    ''' Text read from the 鏡(金抜き指定) sheet. It reaches the cover only if that sheet is processed
    ''' before the first 設計内訳書 sheet.
    ''' </summary>
    Dim msCoverAddress As String = ""
	
    ''' <summary>
    ''' Next line number for the 設計内訳書 reader. It carries over between sheets so numbering continues
    ''' across them.
    ''' </summary>
    Dim mnUtiwakeLineNo As Integer = 1
    ''' <summary>
    ''' Cleared once a 直接工事費 row has been met. After that, XlsToMdb skips every later 設計内訳書 sheet
    ''' entirely.
    ''' </summary>
    Dim mbUtiwakeGetLine As Boolean = True
    
    ''' <summary>
    ''' Line number, last header code and reading flag for the 内訳書 reader. When the next sheet shows
    ''' the same code, its items continue the same report.
    ''' </summary>
    Dim mnUtiwake2LineNo As Integer
    Dim mnUtiwake2BeforeUserCode As Integer
    Dim mbUtiwake2GetLine As Boolean = True
    
    ''' <summary>
    ''' State for the plain 単価表 reader. msDaikaStatus collects the J-numbered condition lines until
    ''' they are written to the report's header row.
    ''' </summary>
    Dim mnDaikaLineNo As Integer
    Dim mnDaikaBeforeUserCode As Integer
    Dim mbDaikaGetLine As Boolean = True
    Dim msDaikaStatus As String = ""
    
    ''' <summary>
    ''' Same role as the Daika fields, but for 単価表 sheets whose heading names 施工パッケージ.
    ''' </summary>
    Dim mnPackageLineNo As Integer
    Dim mnPackageBeforeUserCode As Integer
    Dim mbPackageGetLine As Boolean = True
    Dim msPackageStatus As String = ""
		
    ''' <summary>
    ''' Reports a single empty file name. The caller's array is always replaced by a one-element
    ''' array.
    ''' </summary>
    Public Sub GetFileNames(ByRef sFileNames() As String)
        On Error Resume Next
        ReDim sFileNames(0)
        sFileNames(0) = ""
        If Err.Number <> 0 Then Call Err.Clear()
    End Sub
	
	''' <summary>
	''' Reports a single "*" entry, which the caller receives in place of a list of specific sheet
	''' names.
	''' </summary>
	Public Sub GetSheetNames(ByRef sSheetNames() As String)
        On Error Resume Next
        ReDim sSheetNames(0)
        sSheetNames(0) = "*"
        If Err.Number <> 0 Then Call Err.Clear()
	End Sub
	
	''' <summary>
	''' Fills titles into an array the caller has already sized. Row 0 gets the document title and
	''' row 1 a short comma text for the three eDaika reports. eDaika2 and eDaika3 share the same
	''' row 1 text, and these texts match the hName values that XlsToMdbInitType stores.
	''' </summary>
	Public Sub GetDocumentNames(ByRef sDocumentNames(,) As String)
        On Error Resume Next
        sDocumentNames(0, GEnumReport.eUtiwake) = "設計内訳書"
        sDocumentNames(0, GEnumReport.eDaika1) = "内訳書"
        sDocumentNames(1, GEnumReport.eDaika1) = "内,号"
        sDocumentNames(0, GEnumReport.eDaika2) = "単価表"
        sDocumentNames(1, GEnumReport.eDaika2) = "単,号"
        sDocumentNames(0, GEnumReport.eDaika3) = "単価表（施工パッケージ）"
        sDocumentNames(1, GEnumReport.eDaika3) = "単,号"
        If Err.Number <> 0 Then Call Err.Clear()
	End Sub

    ''' <summary>
    ''' Returns the same fixed text through both ByRef arguments.
    ''' </summary>
    Public Sub GetConvertPackageName(ByRef sConvertPackageName As String, ByRef sConvertSpecialName As String)
        On Error Resume Next
        sConvertPackageName = "Ishikawa2025"
        sConvertSpecialName = "Ishikawa2025"
        If Err.Number <> 0 Then Call Err.Clear()
    End Sub
	
	''' <summary>
	''' Inserts one PdfStreamHead row per eDaika report, each with ReportNo, LineNo and PageNo set
	''' to -1. Because ReportNo is -1, the readers' MAX(ReportNo) query returns -1 at the start of a
	''' run; Math.Max turns that into 0, so the first report read gets number 1. The function never
	''' assigns its result, so it returns 0.
	''' </summary>
	Public Function XlsToMdbInitType() As Integer
        On Error Resume Next
        gclsDbWork.AddNew("PdfStreamHead")
		gclsDbWork.AddData("ReportId", GEnumReport.eDaika1)
		gclsDbWork.AddData("ReportNo", -1)
		gclsDbWork.AddData("LineNo", -1)
		gclsDbWork.AddData("PageNo", -1)
		gclsDbWork.AddData("Level3", "UserCodeFormat")
		gclsDbWork.AddData("hName", "内,号")
		gclsDbWork.AddUpdate()
		
		gclsDbWork.AddNew("PdfStreamHead")
		gclsDbWork.AddData("ReportId", GEnumReport.eDaika2)
		gclsDbWork.AddData("ReportNo", -1)
		gclsDbWork.AddData("LineNo", -1)
		gclsDbWork.AddData("PageNo", -1)
		gclsDbWork.AddData("Level3", "UserCodeFormat")
		gclsDbWork.AddData("hName", "単,号")
		gclsDbWork.AddUpdate()
		
		gclsDbWork.AddNew("PdfStreamHead")
		gclsDbWork.AddData("ReportId", GEnumReport.eDaika3)
		gclsDbWork.AddData("ReportNo", -1)
		gclsDbWork.AddData("LineNo", -1)
		gclsDbWork.AddData("PageNo", -1)
		gclsDbWork.AddData("Level3", "UserCodeFormat")
		gclsDbWork.AddData("hName", "単,号")
		gclsDbWork.AddUpdate()
		
		' A new conversion run: design breakdown reading is re-enabled, and the cover, line numbers,
		' previous user codes and condition texts of an earlier run are cleared.
		mbUtiwakeGetLine = True
		mbCoverMaked = False : msCoverAddress = "" : mnUtiwakeLineNo = 1
		mnUtiwake2LineNo = 0 : mnUtiwake2BeforeUserCode = 0 : mbUtiwake2GetLine = True
		mnDaikaLineNo = 0 : mnDaikaBeforeUserCode = 0 : mbDaikaGetLine = True : msDaikaStatus = ""
		mnPackageLineNo = 0 : mnPackageBeforeUserCode = 0 : mbPackageGetLine = True : msPackageStatus = ""
		
		If Err.Number <> 0 Then Call Err.Clear()
	End Function
	
	''' <summary>
	''' Finds the index of the named sheet to show progress, then dispatches by name. The 鏡 sheet
	''' only stores an address, 設計内訳書 also builds the cover once, 内訳書 goes to XlsToMdbUtiwake2, and
	''' 単価表 is split on cell (2,9). A name matching no rule returns 0, because iRet is never set.
	''' </summary>
	Public Function XlsToMdb(ByRef xlsBook As C1XLBook, ByRef sSheetName As String) As Integer
        On Error Resume Next
        Dim iRet, iSheetNumber As Integer
        Dim lSheetCount As Integer = xlsBook.Sheets.Count - 1
		' If no sheet matches, the For loop leaves iSheetNumber at lSheetCount + 1, and that index
		' is still reported and passed on.
		For iSheetNumber = 0 To lSheetCount
			If xlsBook.Sheets(iSheetNumber).Name = sSheetName Then Exit For
		Next iSheetNumber
		' Progress runs from 10 to 90. For example, with 5 sheets (lSheetCount = 4) and sheet
		' index 2, the value is 10 + Int(2 / 4 * 80) = 50. Math.Max avoids dividing by zero for a
		' one-sheet book.
		gclsXls.RaiseEventProgress(iSheetNumber.ToString & "シート目を読込中...", "", CInt(10 + Int(iSheetNumber / Math.Max(lSheetCount, 1) * 80)))
        If sSheetName = "鏡(金抜き指定)" Then
            msCoverAddress = ThatsNull(xlsBook.Sheets(sSheetName)(11, 2).Text)
        ElseIf sSheetName.StartsWith("設計内訳書") Then
            ' Once a 直接工事費 row has been seen, neither the cover nor any later 設計内訳書 sheet is read.
            If mbUtiwakeGetLine Then
                If mbCoverMaked = False Then
                    iRet = XlsToMdbHyousi(xlsBook, sSheetName)
                End If
                iRet = XlsToMdbUtiwake(xlsBook, sSheetName, iSheetNumber)
            End If
        ElseIf sSheetName.StartsWith("内訳書") Then
            iRet = XlsToMdbUtiwake2(xlsBook, sSheetName, iSheetNumber, GEnumReport.eDaika1)
        ElseIf sSheetName.StartsWith("単価表") Then
            ' A 単価表 sheet whose heading cell contains 施工パッケージ is read as a package table under
            ' eDaika3. Otherwise it is read under eDaika2.
            If ThatsNull(xlsBook.Sheets(sSheetName)(2, 9).Text).IndexOf("施工パッケージ") = -1 Then
                iRet = XlsToMdbDaika(xlsBook, sSheetName, iSheetNumber, GEnumReport.eDaika2)
            Else
                iRet = XlsToMdbDaikaPackage(xlsBook, sSheetName, iSheetNumber, GEnumReport.eDaika3)
            End If
        End If
		
		XlsToMdb = iRet
		If Err.Number <> 0 Then
			Call ShowError()
			Call Err.Clear()
		End If
	End Function
	
    ''' <summary>
    ''' Builds the single cover row. Its name joins cells (5,4) and (7,4) of the first 設計内訳書 sheet,
    ''' its address comes from the 鏡 sheet, and its quantity is fixed at 1. The mbCoverMaked guard
    ''' is checked again here, so a repeated call writes nothing. Slots 18–19 and 27–34 start as
    ''' "0", the same numeric defaults every reader in this class uses.
    ''' </summary>
    Private Function XlsToMdbHyousi(ByRef xlsBook As C1XLBook, ByVal sSheetName As String) As Integer
        On Error Resume Next
        If mbCoverMaked Then Exit Function
        mbCoverMaked = True
        Dim vDoc(41) As String
        Dim xlsSheet As XLSheet = xlsBook.Sheets(sSheetName)
        With xlsSheet
            Array.Clear(vDoc, 0, vDoc.Length)
            vDoc(18) = "0"
            vDoc(19) = "0"
            vDoc(27) = "0"
            vDoc(28) = "0"
            vDoc(29) = "0"
            vDoc(30) = "0"
            vDoc(31) = "0"
            vDoc(32) = "0"
            vDoc(33) = "0"
            vDoc(34) = "0"
            vDoc(24) = ThatsNull(.Item(5, 4).Text) & ThatsNull(.Item(7, 4).Text)
            vDoc(25) = msCoverAddress
            vDoc(27) = "1"
            vDoc(35) = "式"
            SaveDBLineData(GEnumReport.eCover, 1, 0, 0, vDoc)
        End With
        xlsSheet = Nothing
        XlsToMdbHyousi = Err.Number
        If Err.Number <> 0 Then
            Call ShowError()
            Call Err.Clear()
        End If
    End Function

    ''' <summary>
    ''' Reads fixed four-row blocks starting at row 11 of a 設計内訳書 sheet, column 2. The number of
    ''' leading full-width spaces gives the level: three spaces means 4, two means 3, one means 2,
    ''' and none means 1. Levels 1–3 keep only the name, stored in slot 21, 22 or 23 by level. Level
    ''' 4 rows also carry a spec, unit, quantity, remarks and an optional reference code.
    ''' </summary>
    Private Function XlsToMdbUtiwake(ByRef xlsBook As C1XLBook, ByVal sSheetName As String, ByVal lSheetNumber As Integer) As Integer
        On Error Resume Next
        Dim vDoc(41) As String
        Dim xlsSheet As XLSheet = xlsBook.Sheets(sSheetName)
        With xlsSheet
            Dim lRows As Integer = .Rows.Count
            Dim lSheetNumberDb As Integer = lSheetNumber
            Dim lLineNo As Integer = mnUtiwakeLineNo
            Dim lRow As Integer = 11
            Dim bGetLine As Boolean = True
            Dim bGetNext As Boolean
            While lRow < lRows
                ' A 本工事費 row is itself skipped, but reading resumes with the following block.
                If bGetNext Then
                    bGetNext = False
                    bGetLine = True
                End If
                Dim sBuff As String = ThatsNull(.Item(lRow, 2).Text)
                ' 直接工事費 ends reading for the rest of this sheet. It also clears the class flag, so
                ' later 設計内訳書 sheets are skipped in XlsToMdb.
                If sBuff.IndexOf("直接工事費") > -1 Then
                    bGetLine = False
                    mbUtiwakeGetLine = False
                ElseIf sBuff.IndexOf("本工事費") > -1 Then
                    bGetNext = True
                    bGetLine = False
                End If
                Dim lLevel As Integer = -1
                If bGetLine Then
                    Array.Clear(vDoc, 0, vDoc.Length)
                    vDoc(18) = "0"
                    vDoc(19) = "0"
                    vDoc(27) = "0"
                    vDoc(28) = "0"
                    vDoc(29) = "0"
                    vDoc(30) = "0"
                    vDoc(31) = "0"
                    vDoc(32) = "0"
                    vDoc(33) = "0"
                    vDoc(34) = "0"
                    ' A blank block leaves lLevel at -1, so nothing is saved. Its line number is
                    ' still used up.
                    If sBuff <> "" Then
                        If sBuff.StartsWith("　　　") Then
                            lLevel = 4
                            vDoc(24) = sBuff.Trim
                            ' The spec is the concatenation of column 6 over the block's three
                            ' rows.
                            vDoc(25) = ThatsNull(.Item(lRow, 6).Text) & ThatsNull(.Item(lRow + 1, 6).Text) & ThatsNull(.Item(lRow + 2, 6).Text)
                            vDoc(26) = ThatsNull(.Item(lRow + 1, 9).Text)
                            vDoc(27) = ThatsNullNum(.Item(lRow + 2, 14).Text)
                            vDoc(35) = (ThatsNull(.Item(lRow + 2, 37).Text) & " " & (ThatsNull(.Item(lRow + 2, 38).Text) & " " & ThatsNull(.Item(lRow + 2, 39).Text)).Trim()).Trim()
                            ' The reference cell has "-" removed before its number is extracted.
                            ' When a non-zero number is found, it goes to slot 33 and slot 34
                            ' records the target report: eDaika1 if the cell starts with 内,
                            ' eDaika2 otherwise.
                            Dim lBuff As Integer = ModuleProc.GetNumInTextInt(ThatsNull(.Item(lRow + 1, 37).Text).Replace("-", ""))
                            If lBuff <> 0 Then
                                vDoc(33) = lBuff
                                If ThatsNull(.Item(lRow + 1, 37).Text).StartsWith("内") Then
                                    vDoc(34) = GEnumReport.eDaika1
                                Else
                                    vDoc(34) = GEnumReport.eDaika2
                                End If
                            End If
                        ElseIf sBuff.StartsWith("　　") Then
                            lLevel = 3
                            vDoc(23) = sBuff.Trim & ThatsNull(.Item(lRow + 1, 4).Text).Trim
                        ElseIf sBuff.StartsWith("　") Then
                            lLevel = 2
                            vDoc(22) = sBuff.Trim & ThatsNull(.Item(lRow + 1, 4).Text).Trim
                        Else
                            lLevel = 1
                            vDoc(21) = sBuff.Trim & ThatsNull(.Item(lRow + 1, 4).Text).Trim
                        End If
                    End If
                    If lLevel >= 0 AndAlso lLevel <= 4 Then
                        SaveDBLineData(GEnumReport.eUtiwake, 1, lLineNo, lSheetNumberDb, vDoc)
                    End If
                End If
                ' Line numbers advance for every block, saved or not, so a line number follows the
                ' block's position on the sheet.
                lLineNo += 1
                lRow += 4
                ' Only blocks starting at rows 11, 15, …, 55 are read, which is at most twelve per
                ' sheet, whatever Rows.Count is.
                If lRow >= 58 Then Exit While
            End While
            ' The next sheet starts one past the last number counted here, so consecutive sheets
            ' leave a gap of one in the numbering.
            mnUtiwakeLineNo = lLineNo + 1
        End With
        xlsSheet = Nothing
        XlsToMdbUtiwake = Err.Number
        If Err.Number <> 0 Then
            Call ShowError()
            Call Err.Clear()
        End If
    End Function

    Private Function XlsToMdbUtiwake2(ByRef xlsBook As C1XLBook, ByVal sSheetName As String, ByVal lSheetNumber As Integer, ByVal eReport As GEnumReport) As Integer
        On Error Resume Next
        Dim vDoc(41) As String
        Dim xlsSheet As XLSheet = xlsBook.Sheets(sSheetName)
        With xlsSheet
            Dim lRows As Integer = .Rows.Count
            ' The InitType row makes the first MAX -1, so the first new report becomes 1. A
            ' continuation sheet keeps the current maximum.
            Dim lReportNo As Integer = Math.Max(0, gclsDbWork.ExecuteScalarInteger("SELECT MAX(ReportNo) FROM PdfStreamHead WHERE ReportId=" & ModuleProc.ThatsNullNum(GEnumReport.eDaika1).ToString))
            Dim lSheetNumberDb As Integer = lSheetNumber
            Dim lLineNo As Integer = 1
            Dim lRow As Integer = 11
            
            Array.Clear(vDoc, 0, vDoc.Length)
            vDoc(18) = "0"
            vDoc(19) = "0"
            vDoc(27) = "0"
            vDoc(28) = "0"
            vDoc(29) = "0"
            vDoc(30) = "0"
            vDoc(31) = "0"
            vDoc(32) = "0"
            vDoc(33) = "0"
            vDoc(24) = ModuleProc.ThatsNull(.Item(5, 4).Text).Trim() & ModuleProc.ThatsNull(.Item(6, 4).Text).Trim()
            vDoc(25) = ModuleProc.ThatsNull(.Item(7, 4).Text).Trim()
            vDoc(26) = "式"
            vDoc(27) = "1"
            vDoc(34) = GEnumReport.eDaika1
            vDoc(33) = ModuleProc.GetNumInTextStr(ModuleProc.ThatsNull(.Item(6, 2).Text))
            ' If the code matches the previous 内訳書 sheet, this sheet continues that report from
            ' the saved line number and writes no new header. Otherwise a new report number is
            ' taken, line numbering restarts at 1, reading is re-enabled and the header is saved.
            ' Note that for a new report, lSheetNumberDb is the sheet index plus 1.
            If mnUtiwake2BeforeUserCode = ModuleProc.ThatsNullInt(vDoc(33)) Then
                lLineNo = mnUtiwake2LineNo
            Else
                mnUtiwake2LineNo = 1
                mbUtiwake2GetLine = True
                lSheetNumberDb += 1
                lReportNo += 1
                lLineNo = mnUtiwake2LineNo
                SaveDBLineData(GEnumReport.eDaika1, lReportNo, 0, lSheetNumberDb, vDoc)
                mnUtiwake2BeforeUserCode = ModuleProc.ThatsNullInt(vDoc(33))
            End If

            ' Locates the 単位 heading in row 9 among columns 8–13, then steps one column left. For
            ' example, a heading in column 9 gives lColTani = 0, so the unit is read from column
            ' 8, the quantity from column 11 and the remarks from column 28. If no heading is
            ' found, the loop ends at 6, which gives 5.
            Dim lColTani As Integer
            For lColTani = 0 To 5
                If ModuleProc.ThatsNull(.Item(9, 8 + lColTani).Text).Trim() = "単位" Then
                    Exit For
                End If
            Next
            lColTani -= 1
            ' The first block's name is the text of its first two rows in column 2.
            Dim sGiketsu As String = ModuleProc.ThatsNull(.Item(lRow, 2).Value) & ModuleProc.ThatsNull(.Item(lRow + 1, 2).Value)
            sGiketsu = sGiketsu.Trim()
            ' Each outer pass handles one block from lRow to nRow - 1. The inner loop appends
            ' column 2 of every further row to the name until it meets a bordered row. It
            ' pre-reads that row and the row below it as the next block's name. A block is
            ' therefore always at least two rows high.
            While lRow < lRows
                Dim nRow As Integer = lRow + 2
                Dim sNextGiketsu As String = ""
                While nRow < lRows
                    If .Item(nRow, 2).Style Is Nothing = False Then
                        If .Item(nRow, 2).Style.BorderTop <> XLLineStyleEnum.None Then
                            sNextGiketsu = ModuleProc.ThatsNull(.Item(nRow, 2).Value) & ModuleProc.ThatsNull(.Item(nRow + 1, 2).Value)
                            sNextGiketsu = sNextGiketsu.Trim()
                            Exit While
                        End If
                    End If
                    sGiketsu &= ModuleProc.ThatsNull(.Item(nRow, 2).Value).Trim()
                    nRow += 1
                    If nRow >= lRows Then Exit While
                End While
                ' A 合計 row, with or without the full-width space, stops item reading. The stop
                ' lasts until a sheet with a different code starts a new report.
                If sGiketsu = "合　計" OrElse sGiketsu = "合計" Then
                    mbUtiwake2GetLine = False
                End If
                ' Blocks whose name starts with 上段から 既契約数量 are skipped, but they still use up a
                ' line number.
                If mbUtiwake2GetLine AndAlso sGiketsu <> "" AndAlso sGiketsu.StartsWith("上段から 既契約数量") = False Then
                    Array.Clear(vDoc, 0, vDoc.Length)
                    vDoc(18) = "0"
                    vDoc(19) = "0"
                    vDoc(27) = "0"
                    vDoc(28) = "0"
                    vDoc(29) = "0"
                    vDoc(30) = "0"
                    vDoc(31) = "0"
                    vDoc(32) = "0"
                    vDoc(33) = "0"
                    vDoc(34) = "0"
                    Dim sWork As String = ""
                    For i As Integer = lRow To nRow - 1
                        sWork &= ModuleProc.ThatsNull(.Item(i, 6).Value)
                    Next
                    vDoc(24) = sGiketsu
                    vDoc(25) = sWork
                    vDoc(26) = ModuleProc.ThatsNull(.Item(lRow + 1, 8 + lColTani).Text)
                    ' The quantity comes from the block's last row, converted to a number and back
                    ' to text.
                    vDoc(27) = ModuleProc.ThatsNull(ModuleProc.ThatsNullNum(.Item(nRow - 1, 11 + lColTani).Text))
                    ' A 単-prefixed remarks cell in the block's third row links the item to an
                    ' eDaika2 table by the number in it.
                    If ModuleProc.ThatsNull(.Item(lRow + 2, 28 + lColTani).Text).StartsWith("単") Then
                        vDoc(33) = ModuleProc.GetNumInTextInt(ModuleProc.ThatsNull(.Item(lRow + 2, 28 + lColTani).Text).Replace("-", ""))
                        vDoc(34) = GEnumReport.eDaika2
                    End If
                    vDoc(35) = (ModuleProc.ThatsNull(.Item(lRow, 28 + lColTani).Text) & " " & ModuleProc.ThatsNull(.Item(lRow + 1, 28 + lColTani).Text)).Trim()
                    SaveDBLineData(GEnumReport.eDaika1, lReportNo, lLineNo, lSheetNumberDb, vDoc)
                End If
                lLineNo += 1
                lRow = nRow
                sGiketsu = sNextGiketsu
            End While
            ' Saved so that a following sheet with the same code continues numbering from here.
            mnUtiwake2LineNo = lLineNo
        End With
        xlsSheet = Nothing
        XlsToMdbUtiwake2 = Err.Number
        If Err.Number <> 0 Then
            Call ShowError()
            Call Err.Clear()
        End If
    End Function
	
	''' <summary>
	''' Reads a plain 単価表 sheet. Its header row takes the name from rows 9–10, the spec from rows
	''' 12–13, the first non-empty unit among columns 18–20 of row 9, and the first non-zero
	''' quantity among columns 23–25 of row 12 (falling back to column 25). Items are then read in
	''' bordered blocks from row 16 until a 計 or 単価 row, or a J-numbered condition list, ends
	''' reading.
	''' </summary>
	Private Function XlsToMdbDaika(ByRef xlsBook As C1XLBook, ByVal sSheetName As String, ByVal lSheetNumber As Integer, ByVal eReport As GEnumReport) As Integer
        On Error Resume Next
        Dim vDoc(41) As String
        Dim xlsSheet As XLSheet = xlsBook.Sheets(sSheetName)
        With xlsSheet
            Dim lRows As Integer = .Rows.Count
            Dim lReportNo As Integer = Math.Max(0, gclsDbWork.ExecuteScalarInteger("SELECT MAX(ReportNo) FROM PdfStreamHead WHERE ReportId=" & ModuleProc.ThatsNullNum(GEnumReport.eDaika2).ToString))
            Dim lSheetNumberDb As Integer = lSheetNumber
            Dim lLineNo As Integer = 1
            Dim lRow As Integer = 16
            ' The pattern is unanchored and case-insensitive, so it matches any text containing J,
            ' two digits and a space.
            Dim re As Regex = New Regex("J\d\d .*", RegexOptions.IgnoreCase)
            
            Array.Clear(vDoc, 0, vDoc.Length)
            vDoc(18) = "0"
            vDoc(19) = "0"
            vDoc(27) = "0"
            vDoc(28) = "0"
            vDoc(29) = "0"
            vDoc(30) = "0"
            vDoc(31) = "0"
            vDoc(32) = "0"
            vDoc(33) = "0"
            vDoc(24) = ModuleProc.ThatsNull(.Item(9, 4).Text).Trim() & ModuleProc.ThatsNull(.Item(10, 4).Text).Trim()
            vDoc(25) = ModuleProc.ThatsNull(.Item(12, 4).Text).Trim() & ModuleProc.ThatsNull(.Item(13, 4).Text).Trim()
            If ModuleProc.ThatsNull(.Item(9, 18).Text).Trim() <> "" Then
                vDoc(26) = ModuleProc.ThatsNull(.Item(9, 18).Text).Trim()
            ElseIf ModuleProc.ThatsNull(.Item(9, 19).Text).Trim() <> "" Then
                vDoc(26) = ModuleProc.ThatsNull(.Item(9, 19).Text).Trim()
            Else
                vDoc(26) = ModuleProc.ThatsNull(.Item(9, 20).Text).Trim()
            End If
            If ModuleProc.ThatsNullNum(.Item(12, 23).Text) <> 0 Then
                vDoc(27) = ModuleProc.ThatsNull(.Item(12, 23).Text).Trim()
            ElseIf ModuleProc.ThatsNullNum(.Item(12, 24).Text) <> 0 Then
                vDoc(27) = ModuleProc.ThatsNull(.Item(12, 24).Text).Trim()
            Else
                vDoc(27) = ModuleProc.ThatsNull(.Item(12, 25).Text).Trim()
            End If
            vDoc(34) = GEnumReport.eDaika2
            ' The code is taken from cell (4,1) after removing "-". Sheets with an equal code are
            ' treated as one report.
            vDoc(33) = ModuleProc.GetNumInTextStr(ModuleProc.ThatsNull(.Item(4, 1).Text).Replace("-", ""))
            If mnDaikaBeforeUserCode = ModuleProc.ThatsNullInt(vDoc(33)) Then
                lLineNo = mnDaikaLineNo
            Else
                mnDaikaLineNo = 1
                mbDaikaGetLine = True
                lSheetNumberDb += 1
                lReportNo += 1
                lLineNo = mnDaikaLineNo
                SaveDBLineData(GEnumReport.eDaika2, lReportNo, 0, lSheetNumberDb, vDoc)
                If msDaikaStatus <> "" Then
                    gclsDbWork.Execute("UPDATE PdfStreamHead SET TEMP2='" & ModuleProc.DeleteDoubleSpace(msDaikaStatus).Replace("'", "''") & "' WHERE ReportId=" & ModuleProc.ThatsNullNum(GEnumReport.eDaika2).ToString & " AND LineNo=0 AND UserCode=" & mnDaikaBeforeUserCode)
                End If
                msDaikaStatus = ""
                mnDaikaBeforeUserCode = ModuleProc.ThatsNullInt(vDoc(33))
            End If

            ' Same heading search as in the 内訳書 reader, but in row 15 starting at column 10. Unit,
            ' quantity and remarks columns shift together with it.
            Dim lColTani As Integer
            For lColTani = 0 To 5
                If ModuleProc.ThatsNull(.Item(15, 10 + lColTani).Text).Trim() = "単位" Then
                    Exit For
                End If
            Next
            lColTani -= 1
            ' Finds 摘要 in row 15 among columns 33–38 and reads the remarks two columns to its
            ' left. For example, a heading in column 35 means remarks are read from column 33.
            ' With no heading found, the result is 37.
            Dim lColTekiyo As Integer
            For lColTekiyo = 33 To 38
                If ModuleProc.ThatsNull(.Item(15, lColTekiyo).Text).Trim() = "摘要" Then
                    Exit For
                End If
            Next
            lColTekiyo -= 2
            Dim sGiketsu As String = ModuleProc.ThatsNull(.Item(lRow, 2).Value) & ModuleProc.ThatsNull(.Item(lRow + 1, 2).Value)
            sGiketsu = sGiketsu.Trim()
            While lRow < lRows
                Dim nRow As Integer = lRow + 2
                Dim sNextGiketsu As String = ""
                While nRow < lRows
                    If .Item(nRow, 2).Style Is Nothing = False Then
                        If .Item(nRow, 2).Style.BorderTop <> XLLineStyleEnum.None Then
                            sNextGiketsu = ModuleProc.ThatsNull(.Item(nRow, 2).Value) & ModuleProc.ThatsNull(.Item(nRow + 1, 2).Value)
                            sNextGiketsu = sNextGiketsu.Trim()
                            Exit While
                        End If
                    End If
                    sGiketsu &= ModuleProc.ThatsNull(.Item(nRow, 2).Value).Trim()
                    nRow += 1
                    If nRow >= lRows Then Exit While
                End While
                ' 計 and 単価 end item reading for the rest of this report, including any
                ' continuation sheets.
                If sGiketsu = "計" OrElse sGiketsu = "単価" Then
                    mbDaikaGetLine = False
                Else
                    Dim m As Match = re.Match(sGiketsu)
                    ' A J-numbered block starts the condition list. That row and each directly
                    ' following matching row in column 2 are added as "name = column 8 value"
                    ' lines, stopping at the first non-matching row. Item reading then stops, and
                    ' setting nRow to lRows also ends this sheet's outer loop.
                    If m.Success Then
                        If msDaikaStatus <> "" Then
                            msDaikaStatus &= vbCrLf
                        End If
                        msDaikaStatus &= ModuleProc.ThatsNull(.Item(lRow, 2).Value) & " = " & ModuleProc.ThatsNull(.Item(lRow, 8).Value)
                        For i As Integer = lRow + 1 To lRows - 1
                            sGiketsu = ModuleProc.ThatsNull(.Item(i, 2).Value)
                            m = re.Match(sGiketsu)
                            If m.Success Then
                                msDaikaStatus &= vbCrLf & sGiketsu & " = " & ModuleProc.ThatsNull(.Item(i, 8).Value)
                            Else
                                Exit For
                            End If
                        Next
                        mbDaikaGetLine = False
                        nRow = lRows
                    End If
                End If
                If mbDaikaGetLine Then
                    Array.Clear(vDoc, 0, vDoc.Length)
                    vDoc(18) = "0"
                    vDoc(19) = "0"
                    vDoc(27) = "0"
                    vDoc(28) = "0"
                    vDoc(29) = "0"
                    vDoc(30) = "0"
                    vDoc(31) = "0"
                    vDoc(32) = "0"
                    vDoc(33) = "0"
                    vDoc(34) = "0"
                    Dim sWork As String = ""
                    For i As Integer = lRow To nRow - 1
                        sWork &= ModuleProc.ThatsNull(.Item(i, 8).Value)
                    Next
                    vDoc(24) = sGiketsu
                    vDoc(25) = sWork
                    vDoc(26) = ModuleProc.ThatsNull(.Item(lRow + 1, 10 + lColTani).Text).Trim()
                    vDoc(35) = (ModuleProc.ThatsNull(.Item(lRow, lColTekiyo).Text) & " " & ModuleProc.ThatsNull(.Item(lRow + 1, lColTekiyo).Text)).Trim()
                    ' Only blocks of three or more rows carry a quantity and a possible 単
                    ' reference in their third row. Two-row blocks keep the default quantity "0".
                    If nRow - lRow > 2 Then
                        vDoc(27) = ModuleProc.ThatsNullNum(.Item(lRow + 2, 13 + lColTani).Text)
                        If ModuleProc.ThatsNull(.Item(lRow + 2, lColTekiyo).Text).StartsWith("単") Then
                            vDoc(33) = ModuleProc.GetNumInTextInt(ModuleProc.ThatsNull(.Item(lRow + 2, lColTekiyo).Text).Replace("-", ""))
                            vDoc(34) = GEnumReport.eDaika2
                        End If
                    End If
                    SaveDBLineData(GEnumReport.eDaika2, lReportNo, lLineNo, lSheetNumberDb, vDoc)
                End If
                lLineNo += 1
                lRow = nRow
                sGiketsu = sNextGiketsu
            End While
            ' The accumulated conditions are rewritten at the end of every sheet, so a
            ' continuation sheet's additions replace the stored text with the longer version.
            If msDaikaStatus <> "" AndAlso mnDaikaBeforeUserCode <> 0 Then
                gclsDbWork.Execute("UPDATE PdfStreamHead SET TEMP2='" & ModuleProc.DeleteDoubleSpace(msDaikaStatus).Replace("'", "''") & "' WHERE ReportId=" & ModuleProc.ThatsNullNum(GEnumReport.eDaika2).ToString & " AND LineNo=0 AND UserCode=" & mnDaikaBeforeUserCode)
            End If
            mnDaikaLineNo = lLineNo
        End With
        xlsSheet = Nothing
        XlsToMdbDaika = Err.Number
        If Err.Number <> 0 Then
            Call ShowError()
            Call Err.Clear()
        End If
    End Function
	
	''' <summary>
	''' Same layout and flow as XlsToMdbDaika, but for 施工パッケージ tables stored under eDaika3. Slot 40
	''' of the header is set to "1". Items take a percentage from column 49, and 標準単価 blocks are
	''' skipped without stopping reading. There is no unit-column search, and no heading text ends
	''' reading.
	''' </summary>
	Private Function XlsToMdbDaikaPackage(ByRef xlsBook As C1XLBook, ByVal sSheetName As String, ByVal lSheetNumber As Integer, ByVal eReport As GEnumReport) As Integer
        On Error Resume Next
        Dim vDoc(41) As String
        Dim xlsSheet As XLSheet = xlsBook.Sheets(sSheetName)
        With xlsSheet
            Dim lRows As Integer = .Rows.Count
            Dim lReportNo As Integer = Math.Max(0, gclsDbWork.ExecuteScalarInteger("SELECT MAX(ReportNo) FROM PdfStreamHead WHERE ReportId=" & ModuleProc.ThatsNullNum(GEnumReport.eDaika3).ToString))
            Dim lSheetNumberDb As Integer = lSheetNumber
            Dim lLineNo As Integer = 1
            Dim lRow As Integer = 16
            Dim re As Regex = New Regex("J\d\d .*", RegexOptions.IgnoreCase)
            
            Array.Clear(vDoc, 0, vDoc.Length)
            vDoc(18) = "0"
            vDoc(19) = "0"
            vDoc(27) = "0"
            vDoc(28) = "0"
            vDoc(29) = "0"
            vDoc(30) = "0"
            vDoc(31) = "0"
            vDoc(32) = "0"
            vDoc(33) = "0"
            vDoc(24) = ModuleProc.ThatsNull(.Item(9, 4).Text).Trim() & ModuleProc.ThatsNull(.Item(10, 4).Text).Trim()
            vDoc(25) = ModuleProc.ThatsNull(.Item(12, 4).Text).Trim() & ModuleProc.ThatsNull(.Item(13, 4).Text).Trim()
            If ModuleProc.ThatsNull(.Item(9, 18).Text).Trim() <> "" Then
                vDoc(26) = ModuleProc.ThatsNull(.Item(9, 18).Text).Trim()
            ElseIf ModuleProc.ThatsNull(.Item(9, 19).Text).Trim() <> "" Then
                vDoc(26) = ModuleProc.ThatsNull(.Item(9, 19).Text).Trim()
            Else
                vDoc(26) = ModuleProc.ThatsNull(.Item(9, 20).Text).Trim()
            End If
            If ModuleProc.ThatsNullNum(.Item(12, 23).Text) <> 0 Then
                vDoc(27) = ModuleProc.ThatsNull(.Item(12, 23).Text).Trim()
            ElseIf ModuleProc.ThatsNullNum(.Item(12, 24).Text) <> 0 Then
                vDoc(27) = ModuleProc.ThatsNull(.Item(12, 24).Text).Trim()
            Else
                vDoc(27) = ModuleProc.ThatsNull(.Item(12, 25).Text).Trim()
            End If
            vDoc(34) = GEnumReport.eDaika3
            vDoc(33) = ModuleProc.GetNumInTextStr(ModuleProc.ThatsNull(.Item(4, 1).Text).Replace("-", ""))
            vDoc(40) = "1"
            If mnPackageBeforeUserCode = ModuleProc.ThatsNullInt(vDoc(33)) Then
                lLineNo = mnPackageLineNo
            Else
                mnPackageLineNo = 1
                mbPackageGetLine = True
                lSheetNumberDb += 1
                lReportNo += 1
                lLineNo = mnPackageLineNo
                SaveDBLineData(GEnumReport.eDaika3, lReportNo, 0, lSheetNumberDb, vDoc)
                ' When a new package code starts, rows already saved with LineNo above 0,
                ' UserCodeType eDaika2 and this code are retagged as eDaika3. References written
                ' earlier by the other readers then point at the package table.
                gclsDbWork.Execute("UPDATE PdfStreamHead SET UserCodeType=" & ModuleProc.ThatsNullNum(GEnumReport.eDaika3).ToString & " WHERE LineNo>0 AND UserCodeType=" & ModuleProc.ThatsNullNum(GEnumReport.eDaika2).ToString & " AND UserCode=" & vDoc(33))
                If msPackageStatus <> "" Then
                    gclsDbWork.Execute("UPDATE PdfStreamHead SET TEMP2='" & ModuleProc.DeleteDoubleSpace(msPackageStatus).Replace("'", "''") & "' WHERE ReportId=" & ModuleProc.ThatsNullNum(GEnumReport.eDaika3).ToString & " AND LineNo=0 AND UserCode=" & mnPackageBeforeUserCode)
                End If
                msPackageStatus = ""
                mnPackageBeforeUserCode = ModuleProc.ThatsNullInt(vDoc(33))
            End If

            Dim lColTekiyo As Integer
            For lColTekiyo = 33 To 38
                If ModuleProc.ThatsNull(.Item(15, lColTekiyo).Text).Trim() = "摘要" Then
                    Exit For
                End If
            Next
            lColTekiyo -= 2
            Dim sGiketsu As String = ModuleProc.ThatsNull(.Item(lRow, 2).Value) & ModuleProc.ThatsNull(.Item(lRow + 1, 2).Value)
            sGiketsu = sGiketsu.Trim()
            While lRow < lRows
                Dim nRow As Integer = lRow + 2
                Dim sNextGiketsu As String = ""
                While nRow < lRows
                    If .Item(nRow, 2).Style Is Nothing = False Then
                        If .Item(nRow, 2).Style.BorderTop <> XLLineStyleEnum.None Then
                            sNextGiketsu = ModuleProc.ThatsNull(.Item(nRow, 2).Value) & ModuleProc.ThatsNull(.Item(nRow + 1, 2).Value)
                            sNextGiketsu = sNextGiketsu.Trim()
                            Exit While
                        End If
                    End If
                    sGiketsu &= ModuleProc.ThatsNull(.Item(nRow, 2).Value).Trim()
                    nRow += 1
                    If nRow >= lRows Then Exit While
                End While
                ' A 標準単価 block is never treated as a condition start and is not saved as an item.
                ' It still uses up a line number.
                If sGiketsu <> "標準単価" Then
                    Dim m As Match = re.Match(sGiketsu)
                    If m.Success Then
                        If msPackageStatus <> "" Then
                            msPackageStatus &= vbCrLf
                        End If
                        msPackageStatus &= ModuleProc.ThatsNull(.Item(lRow, 2).Value) & " = " & ModuleProc.ThatsNull(.Item(lRow, 8).Value)
                        For i As Integer = lRow + 1 To lRows - 1
                            sGiketsu = ModuleProc.ThatsNull(.Item(i, 2).Value)
                            m = re.Match(sGiketsu)
                            If m.Success Then
                                msPackageStatus &= vbCrLf & sGiketsu & " = " & ModuleProc.ThatsNull(.Item(i, 8).Value)
                            Else
                                Exit For
                            End If
                        Next
                        mbPackageGetLine = False
                        nRow = lRows
                    End If
                End If
                If mbPackageGetLine AndAlso sGiketsu <> "標準単価" Then
                    Array.Clear(vDoc, 0, vDoc.Length)
                    vDoc(18) = "0"
                    vDoc(19) = "0"
                    vDoc(27) = "0"
                    vDoc(28) = "0"
                    vDoc(29) = "0"
                    vDoc(30) = "0"
                    vDoc(31) = "0"
                    vDoc(32) = "0"
                    vDoc(33) = "0"
                    vDoc(34) = "0"
                    Dim sWork As String = ""
                    For i As Integer = lRow To nRow - 1
                        sWork &= ModuleProc.ThatsNull(.Item(i, 8).Value)
                    Next
                    vDoc(24) = sGiketsu
                    vDoc(25) = sWork
                    vDoc(26) = "％"
                    ' The unit is fixed as ％. The value is column 49 of the block's second row
                    ' with any "%" removed, converted to a number and back to text.
                    vDoc(27) = ModuleProc.ThatsNull(ModuleProc.ThatsNullNum(ModuleProc.ThatsNull(.Item(lRow + 1, 49).Text).Trim().Replace("%", "")))
                    vDoc(35) = (ModuleProc.ThatsNull(.Item(lRow, lColTekiyo).Text) & " " & ModuleProc.ThatsNull(.Item(lRow + 1, lColTekiyo).Text)).Trim()
                    SaveDBLineData(GEnumReport.eDaika3, lReportNo, lLineNo, lSheetNumberDb, vDoc)
                End If
                lLineNo += 1
                lRow = nRow
                sGiketsu = sNextGiketsu
            End While
            ' As in the plain reader, the package's condition text is rewritten to its header row
            ' after every sheet of the report.
            If msPackageStatus <> "" AndAlso mnPackageBeforeUserCode <> 0 Then
                gclsDbWork.Execute("UPDATE PdfStreamHead SET TEMP2='" & ModuleProc.DeleteDoubleSpace(msPackageStatus).Replace("'", "''") & "' WHERE ReportId=" & ModuleProc.ThatsNullNum(GEnumReport.eDaika3).ToString & " AND LineNo=0 AND UserCode=" & mnPackageBeforeUserCode)
            End If
            mnPackageLineNo = lLineNo
        End With
        xlsSheet = Nothing
        XlsToMdbDaikaPackage = Err.Number
        If Err.Number <> 0 Then
            Call ShowError()
            Call Err.Clear()
        End If
    End Function
End Class
