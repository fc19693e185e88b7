' Part 004 (PDF) job:
'   pdf <def file> <work.mdb> <file.pdf> [more.pdf]
'       converts the PDFs with the definition file (書式ファイル) into the work database, made from
'       the shipped schema sql/Work.sql when it is missing, then prints its PdfStreamHead rows
Module ExamplePdf
    Private ReadOnly PrintCols As String() = {"ReportId", "ReportNo", "LineNo", "PageNo", "Musi", "Level0", "hName", "hStand", "hUnit", "Quantity1", "UserCode", "UserCodeType"}

    Public Function RunPdf(ByVal job As String, ByVal args As String()) As Integer
        If args.Length < 3 Then
            Console.WriteLine("usage: Example.exe pdf <def file> <work.mdb> <file.pdf> [more.pdf]")
            Return 2
        End If
        MakeWorkDb(args(1))
        Dim clsPdf As New EldeBex.LpPdf2026.ClassPdf(gfrmHost)
        AddHandler clsPdf.Progress, Sub(sMessage, sStep, nPercent) Console.WriteLine("progress " & sStep & " " & nPercent & "% " & sMessage)
        ' A PDF with two or more 内訳書 books shows the book dialog; an XML beside the first PDF
        ' (a.pdf -> a.xml, Root/MultiBook/AutoStart|Checked|Unchecked) picks the books instead.
        clsPdf.DebugMultiBookAutoSelect = True
        Dim bConverted As Boolean = clsPdf.ConvertPdf(args.Skip(2).ToArray, args(0), args(1))
        Console.WriteLine("converted " & bConverted)
        PrintRows(args(1), PrintCols, "SELECT * FROM PdfStreamHead ORDER BY ReportId, ReportNo, LineNo")
        Return If(bConverted, 0, 1)
    End Function
End Module
