Imports System.IO
Imports EldeBex.LpXls2026
Imports NPOI.SS.UserModel
Imports Xunit

''' <summary>
''' Test workbooks laid out as each converter expects, and one conversion through ClassXls.
''' A workbook is given as items: a text without "|" starts a sheet of that name; "r|c|v1|v2|..."
''' puts v1, v2, ... down column c from row r (0-based, as the converters index), skipping "";
''' a value starting with "^" gets a top border; numeric text is stored as a number.
''' </summary>
Friend Module XlsBooks

    Friend Sub MakeBook(ByVal sPath As String, ByVal ParamArray sItems() As String)
        Dim wb As IWorkbook = If(sPath.EndsWith(".xls"), New NPOI.HSSF.UserModel.HSSFWorkbook, CType(New NPOI.XSSF.UserModel.XSSFWorkbook, IWorkbook))
        Dim csTop As ICellStyle = wb.CreateCellStyle()
        csTop.BorderTop = BorderStyle.Thin
        Dim sh As ISheet = Nothing
        For Each sItem As String In sItems
            Dim p() As String = sItem.Split("|"c)
            If p.Length = 1 Then sh = wb.CreateSheet(sItem) : Continue For
            For i As Integer = 2 To p.Length - 1
                If p(i) = "" Then Continue For
                Dim nRow As Integer = CInt(p(0)) + i - 2
                Dim c As ICell = If(sh.GetRow(nRow), sh.CreateRow(nRow)).CreateCell(CInt(p(1)))
                If p(i).StartsWith("^") Then c.CellStyle = csTop : p(i) = p(i).Substring(1)
                Dim d As Double
                If Double.TryParse(p(i), d) Then c.SetCellValue(d) Else c.SetCellValue(p(i))
            Next
        Next
        Using fs As FileStream = File.Create(sPath)
            wb.Write(fs)
        End Using
    End Sub

    ''' <summary>
    ''' Converts the workbook with the named converter into a new work database and returns its
    ''' PdfStreamHead rows as "ReportId/ReportNo/LineNo/PageNo BodyDelimiter|Level0..3|hName|hStand|
    ''' hUnit|Quantity1|UserCode|UserCodeType|Outline1|Temp2|IsPackage" (trailing empties dropped, line
    ''' breaks as " / "). The workbook stays in the test output folder, named after the calling test.
    ''' With nRuns > 1 the same ClassXls converts it again after the table is emptied; the last run's rows return.
    ''' </summary>
    Friend Function Convert(ByVal sPackage As String, ByVal sExt As String, ByVal sItems() As String, Optional ByVal lstProgress As List(Of String) = Nothing, Optional ByVal nRuns As Integer = 1, <Runtime.CompilerServices.CallerMemberName> Optional ByVal sTest As String = "") As List(Of String)
        Dim sDir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString)
        Directory.CreateDirectory(sDir)
        Try
            Dim sBook As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, sTest & sExt), sMdb As String = Path.Combine(sDir, "work.mdb")
            MakeBook(sBook, sItems)
            gclsDbWork.CreateDatabase(sMdb, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sql", "Work.sql"))
            gclsDbWork.CloseDatabase()

            Dim clsXls As New ClassXls(Nothing, AppDomain.CurrentDomain.BaseDirectory, False, sMdb)
            AddHandler clsXls.Progress, Sub(sMsg, sStep, nPercent) lstProgress?.Add(nPercent & " " & sMsg)
            Assert.True(clsXls.SetConvertPackage(sPackage))
            For n As Integer = 1 To nRuns
                If n > 1 Then gclsDbWork.OpenDatabase(sMdb) : gclsDbWork.Execute("DELETE FROM PdfStreamHead") : gclsDbWork.CloseDatabase()
                Assert.Equal(0, clsXls.XlsToMdb(sBook))
            Next

            gclsDbWork.OpenDatabase(sMdb)
            Dim dt As DataTable = gclsDbWork.DataTable("SELECT ReportId,ReportNo,LineNo,PageNo,BodyDelimiter,Level0,Level1,Level2,Level3,hName,hStand,hUnit,Quantity1,UserCode,UserCodeType,Outline1,Temp2,IsPackage FROM PdfStreamHead")
            gclsDbWork.CloseDatabase()
            Return dt.Rows.Cast(Of DataRow).Select(Function(r) String.Join("/", r.ItemArray.Take(4)) & " " & String.Join("|", r.ItemArray.Skip(4)).TrimEnd("|"c).Replace(vbCrLf, " / ")).ToList
        Finally
            Directory.Delete(sDir, True)
        End Try
    End Function

End Module
