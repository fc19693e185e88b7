Imports System.IO
Imports EldeBex.LpPdf2026
Imports Xunit

' Two 内訳書 books with their 明細書 in gdtHead; the debug auto-select XML beside the PDF ticks
' book 1, unticks book 2 and the second 明細書 book, so no dialog opens.
Public Class MultipleBookTests
    Private Shared ReadOnly Rows As Object(,) = {
        {1, 4, 1, 0, 0, 0, 0, "本工事費"}, {1, 4, 1, 1, 0, 1, 5, "掘削"}, {2, 4, 1, 2, 0, 2, 5, "盛土"},
        {3, 5, 1, 0, 0, 1, 5, "掘削"}, {3, 5, 1, 1, 0, 0, 0, "土砂"}, {4, 5, 2, 0, 0, 2, 5, "盛土"},
        {5, 4, 2, 0, 0, 0, 0, "本工事費"}, {5, 4, 2, 1, 0, 1, 5, "掘削"},
        {7, 5, 3, 0, 0, 1, 5, "掘削"}, {7, 5, 3, 1, 0, 0, 0, "土砂"}}

    Private Shared Sub SetUp()
        ModuleDataBase.gdtHead = New DataTable() With {.CaseSensitive = False}
        For Each c In {"PageNo", "ReportId", "ReportNo", "LineNo", "BodyDelimiter", "UserCode", "UserCodeType"}
            ModuleDataBase.gdtHead.Columns.Add(c, GetType(Integer))
        Next
        ModuleDataBase.gdtHead.Columns.Add("hName", GetType(String))
        ModuleDataBase.gdtHead.Columns.Add("hStand", GetType(String))
        For r = 0 To Rows.GetUpperBound(0)
            ModuleDataBase.gdtHead.Rows.Add(Rows(r, 0), Rows(r, 1), Rows(r, 2), Rows(r, 3), Rows(r, 4), Rows(r, 5), Rows(r, 6), Rows(r, 7), "")
        Next
        Dim dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "multibook-" & Guid.NewGuid().ToString("N"))).FullName
        mdlPdf.gsPdfFileNameOriginal = Path.Combine(dir, "two.pdf")
        mdlPdf.gsPdfFileNames = {mdlPdf.gsPdfFileNameOriginal}
        mdlPdf.gbDebugMultiBookAutoSelect = True
        File.WriteAllText(Path.Combine(dir, "two.xml"), "<Root><MultiBook><AutoStart>true</AutoStart><Checked>内訳書 - 1つ目</Checked>" &
                          "<Unchecked>内訳書 - 2つ目;明細書 - 2つ目</Unchecked></MultiBook></Root>")
    End Sub

    <Fact>
    Public Sub CheckMultipleBook_SplitsBooksAndReturnsExclusionKeys()
        SetUp()
        Dim names(1, 15) As String
        names(0, 4) = "内訳書" : names(0, 5) = "明細書" : names(1, 5) = "第,号明細書"
        Using frm As New FormCheckMultipleBook
            Assert.Equal("4;5.0;9999.10000,5;1;7", frm.CheckMultipleBook(names))
            Assert.Equal("P.1 ～ P.2|内訳書 - 1つ目|P.5|内訳書 - 2つ目", String.Join("|", From r In {1, 2} From c In {1, 2} Select CStr(frm.GridHead(r, c))))
            ' The first 明細書 book holds two sub-documents; 第1号 appears in both books.
            Assert.Equal("明細書 - 1つ目|P.3　第1号明細書　掘削　|P.4　第2号明細書　盛土　|明細書 - 2つ目|P.7　第1号明細書　掘削　",
                         String.Join("|", From r In Enumerable.Range(1, 5) Select CStr(frm.GridLower(r, 2))))
        End Using
    End Sub

    <Fact>
    Public Sub SetMdbStreamHeadCheckMultipleBook_DeletesExcludedRows()
        SetUp()
        GetType(ClassPdfDef).GetMethod("SetMdbStreamHeadCheckMultipleBook", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(New ClassPdfDef(), Nothing)
        Assert.Equal("1,4,1,0|1,4,1,1|2,4,1,2|3,5,1,0|3,5,1,1|4,5,2,0",
                     String.Join("|", From r In ModuleDataBase.gdtHead.Select("", "PageNo,LineNo") Select $"{r("PageNo")},{r("ReportId")},{r("ReportNo")},{r("LineNo")}"))
    End Sub
End Class
