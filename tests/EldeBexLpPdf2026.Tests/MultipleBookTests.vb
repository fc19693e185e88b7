Imports System.IO
Imports EldeBex.LpPdf2026
Imports UglyToad.PdfPig.Content
Imports UglyToad.PdfPig.Core
Imports UglyToad.PdfPig.Writer
Imports Xunit

' The choice of books in a PDF holding several 内訳書 books, made here by the debug auto-select XML
' beside the PDF, so no dialog opens. The two-book sample PDF is left in the output folder.
Public Class MultipleBookTests
    Private Shared ReadOnly Dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "multibook-" & Guid.NewGuid().ToString("N"))).FullName

    ' Per page: title, head ("第n号明細書|name") and lines ("name|quantity|referenced 明細書").
    Private Shared ReadOnly Pages As String()() = {
        ({"内訳書", "", "掘削工|1|第1号明細書", "盛土工|1|第2号明細書"}), ({"明細書", "第1号明細書|掘削工", "バックホウ掘削|120", "床掘り|30"}),
        ({"明細書", "第2号明細書|盛土工", "路体盛土|80"}), ({"内訳書", "", "舗装工|1|第1号明細書"}), ({"明細書", "第1号明細書|舗装工", "表層|250"})}

    ''' <summary>
    ''' Two books, each a 内訳書 page followed by its 明細書 pages (both books have a 第1号明細書). Each
    ''' page: title at Y 40, 名称/数量 at Y 100, lines every 20 pt from Y 125, 合計 at Y 300.
    ''' </summary>
    Friend Shared Function BuildTwoBooks(ByVal sPath As String) As String
        Using b As New PdfDocumentBuilder
            Dim font = b.AddTrueTypeFont(File.ReadAllBytes("/usr/share/fonts/opentype/ipafont-gothic/ipag.ttf"))
            For Each texts In Pages
                Dim pg As PdfPageBuilder = b.AddPage(PageSize.A4)
                Dim put = Sub(s As String, xs As Double(), y As Double)
                              Dim parts As String() = s.Split("|"c)
                              For c As Integer = 0 To parts.Length - 1
                                  If parts(c) <> "" Then pg.AddText(parts(c), 10, New PdfPoint(xs(c), pg.PageSize.Height - y), font)
                              Next
                          End Sub
                put(texts(0), {250}, 40) : put(texts(1), {50, 200}, 70) : put("名称|数量", {50, 350}, 100) : put("合計", {50}, 300)
                For r As Integer = 2 To texts.Length - 1
                    put(texts(r), {60, 350, 450}, 125 + 20 * (r - 2))
                Next
            Next
            File.WriteAllBytes(sPath, b.Build())
        End Using
        Return sPath
    End Function

    Private Shared Sub WriteAutoSelect(ByVal sPdf As String, ByVal sChecked As String, ByVal sUnchecked As String)
        File.WriteAllText(Path.ChangeExtension(sPdf, ".xml"), "<Root><MultiBook><AutoStart>true</AutoStart><Checked>" & sChecked &
                          "</Checked><Unchecked>" & sUnchecked & "</Unchecked></MultiBook></Root>")
    End Sub

    <Fact>
    Public Sub ConvertPdf_DropsTheRowsOfTheBooksLeftUnticked()
        Dim sPdf As String = Path.Combine(Dir, "two-books.pdf")
        File.Copy(BuildTwoBooks(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "two-books.pdf")), sPdf)
        WriteAutoSelect(sPdf, "内訳書 - 1つ目", "内訳書 - 2つ目;明細書 - 2つ目")
        Dim sDb As String = Path.Combine(Dir, "work.mdb")
        Dim db As New ClassHandleDatabase
        db.CreateDatabase(sDb, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sql", "Work.sql"))
        db.CloseDatabase()
        Assert.True(New ClassPdf(Nothing) With {.DebugMultiBookAutoSelect = True}.ConvertPdf({sPdf}, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "UtiwakeMeisai.def"), sDb))
        db.OpenDatabase(sDb)
        Dim rows = From r As DataRow In db.DataTable("SELECT * FROM PdfStreamHead ORDER BY PageNo, LineNo").Rows
                   Select String.Join("|", r("PageNo"), r("ReportId"), r("LineNo"), r("hName"), r("UserCode"), r("UserCodeType"))
        db.CloseDatabase()
        Assert.Equal({"1|4|1|掘削工|1|5", "1|4|2|盛土工|2|5", "2|5|0|掘削工|1|5", "2|5|1|バックホウ掘削|0|0", "2|5|2|床掘り|0|0",
                      "3|5|0|盛土工|2|5", "3|5|1|路体盛土|0|0"}, rows.ToArray)
    End Sub

    ' A 内訳書 whose last row is BodyDelimiter 4 (内訳書終了) on page 1 ends its book: the next row,
    ' on page 2, starts a second book with no other signal.
    <Fact>
    Public Sub CheckMultipleBook_SplitsAfterTheEndPage()
        ModuleDataBase.InitDataTables()
        Dim v As Object(,) = {{1, 1, 0, "掘削"}, {1, 2, 4, "合計"}, {2, 1, 0, "盛土"}}
        For r As Integer = 0 To 2
            Dim dr As DataRow = ModuleDataBase.gdtHead.NewRow()
            dr("PageNo") = v(r, 0) : dr("ReportId") = 4 : dr("ReportNo") = v(r, 0) : dr("LineNo") = v(r, 1) : dr("BodyDelimiter") = v(r, 2) : dr("hName") = v(r, 3)
            ModuleDataBase.gdtHead.Rows.Add(dr)
        Next
        mdlPdf.gsPdfFileNameOriginal = Path.Combine(Dir, "endpage.pdf")
        mdlPdf.gbDebugMultiBookAutoSelect = True
        WriteAutoSelect(mdlPdf.gsPdfFileNameOriginal, "内訳書 - 1つ目", "内訳書 - 2つ目")
        Dim names(1, 15) As String
        names(0, 4) = "内訳書"
        Using frm As New FormCheckMultipleBook
            Assert.Equal("4;2.1;9999.10000", frm.CheckMultipleBook(names))
            Assert.Equal("P.1|内訳書 - 1つ目|P.2|内訳書 - 2つ目", String.Join("|", From r In {1, 2} From c In {1, 2} Select CStr(frm.GridHead(r, c))))
        End Using
    End Sub

    ' Books split at a report change, at BodyDelimiter 1 (a 内訳書 starting on page 2) and where
    ' sub-document numbers restart (page 5); 第1号明細書 in both 明細書 books is a duplicate.
    ' Unticking one sub-document greys its book.
    <Fact>
    Public Sub CheckMultipleBook_SplitsBooksAndReturnsExclusionKeys()
        Dim data As Object(,) = {{1, 4, 1, 0, 0, 0, 0, "本工事費"}, {1, 4, 1, 1, 0, 1, 5, "掘削"}, {2, 4, 2, 0, 1, 0, 0, "本工事費"}, {2, 4, 2, 1, 0, 2, 5, "盛土"},
                                 {3, 5, 1, 0, 0, 1, 5, "掘削"}, {4, 5, 2, 0, 0, 2, 5, "盛土"}, {5, 5, 3, 0, 0, 1, 5, "掘削"}}
        ModuleDataBase.InitDataTables()
        For r As Integer = 0 To data.GetUpperBound(0)
            Dim dr As DataRow = ModuleDataBase.gdtHead.NewRow()
            For c As Integer = 0 To 7
                dr({"PageNo", "ReportId", "ReportNo", "LineNo", "BodyDelimiter", "UserCode", "UserCodeType", "hName"}(c)) = data(r, c)
            Next
            ModuleDataBase.gdtHead.Rows.Add(dr)
        Next
        mdlPdf.gsPdfFileNameOriginal = Path.Combine(Dir, "split.pdf")
        mdlPdf.gbDebugMultiBookAutoSelect = True
        WriteAutoSelect(mdlPdf.gsPdfFileNameOriginal, "内訳書 - 2つ目", "内訳書 - 1つ目;P.4　第2号明細書　盛土　")
        Dim names(1, 15) As String
        names(0, 4) = "内訳書" : names(0, 5) = "明細書" : names(1, 5) = "第,号明細書"
        Using frm As New FormCheckMultipleBook
            Assert.Equal("4;1.0;1.10000,5;2;4", frm.CheckMultipleBook(names))
            Assert.Equal("P.1|内訳書 - 1つ目|P.2|内訳書 - 2つ目", String.Join("|", From r In {1, 2} From c In {1, 2} Select CStr(frm.GridHead(r, c))))
            Assert.Equal("明細書 - 1つ目|P.3　第1号明細書　掘削　|P.4　第2号明細書　盛土　|明細書 - 2つ目|P.5　第1号明細書　掘削　",
                         String.Join("|", From r In Enumerable.Range(1, 5) Select CStr(frm.GridLower(r, 2))))
            Assert.Equal(C1.Win.C1FlexGrid.CheckEnum.Grayed, frm.GridLower.GetCellCheck(1, 0))
            Assert.Equal("第1号明細書など、1個の明細書が重複しています。", frm.GridLower(1, 3))
        End Using
    End Sub
End Class
