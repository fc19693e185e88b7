Imports UglyToad.PdfPig.Content
Imports UglyToad.PdfPig.Core
Imports UglyToad.PdfPig.Writer

''' <summary>
''' Writes the sample estimate the PDF tests convert (and the README's example command uses): two
''' A4 pages, each headed 明細書 with a 工事名 line, a ruled table (名称 規格 単位 数量, rows 20 pt
''' high, its top rule 20 pt above the header baseline) and a 合計 line below it. Y below is from the
''' page top.
''' </summary>
Friend Module SamplePdf
    Friend ReadOnly PageRows As String()()() = {
        ({({"掘削工", "土砂", "m3", "120"}), ({"盛土工", "路体", "m3", "80"}), ({"法面整形工", "盛土部", "m2", "45.5"})}),
        ({({"側溝工", "U型300", "m", "36"}), ({"小計", "", "", "36"}), ({"舗装工", "表層 t=5cm", "m2", "250"})})}
    Private ReadOnly ColX As Double() = {55, 160, 310, 390}

    Friend Function Build(ByVal sPath As String) As String
        Using b As New PdfDocumentBuilder
            Dim font = b.AddTrueTypeFont(IO.File.ReadAllBytes("/usr/share/fonts/opentype/ipafont-gothic/ipag.ttf"))
            For Each rows In PageRows
                Dim pg As PdfPageBuilder = b.AddPage(PageSize.A4)
                Dim put = Sub(s As String, x As Double, y As Double, size As Double) If s <> "" Then pg.AddText(s, size, New PdfPoint(x, pg.PageSize.Height - y), font)
                put("明細書", 270, 40, 16)
                put("工事名", 50, 70, 10) : put("道路改良工事", 110, 70, 10)
                For c As Integer = 0 To 3
                    put({"名称", "規格", "単位", "数量"}(c), ColX(c), 105, 10)
                Next
                For r As Integer = 0 To rows.Length - 1
                    For c As Integer = 0 To 3
                        put(rows(r)(c), ColX(c), 125 + 20 * r, 10)
                    Next
                Next
                For k As Integer = 0 To rows.Length + 1
                    pg.DrawLine(New PdfPoint(50, pg.PageSize.Height - 90 - 20 * k), New PdfPoint(500, pg.PageSize.Height - 90 - 20 * k), 0.5)
                Next
                put("合計", ColX(0), 125 + 20 * rows.Length, 10)
            Next
            IO.File.WriteAllBytes(sPath, b.Build())
        End Using
        Return sPath
    End Function
End Module
