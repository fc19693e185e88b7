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
        If Not IO.File.Exists(args(1)) Then
            AccessEngine.Jet.CreateDatabase(args(1))
            Using cn = AccessEngine.Jet.OpenDatabase(args(1))
                For Each sSql As String In IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sql", "Work.sql")).Split(";"c)
                    If sSql.Trim <> "" Then AccessEngine.Jet.CreateCommand(cn, sSql).ExecuteNonQuery()
                Next
            End Using
        End If
        Dim clsPdf As New EldeBex.LpPdf2026.ClassPdf(gfrmHost)
        AddHandler clsPdf.Progress, Sub(sMessage, sStep, nPercent) Console.WriteLine("progress " & sStep & " " & nPercent & "% " & sMessage)
        Dim bConverted As Boolean = clsPdf.ConvertPdf(args.Skip(2).ToArray, args(0), args(1))
        Console.WriteLine("converted " & bConverted)
        Using cn = AccessEngine.Jet.OpenDatabase(args(1)), cmd = AccessEngine.Jet.CreateCommand(cn, "SELECT * FROM PdfStreamHead ORDER BY ReportId, ReportNo, LineNo")
            Dim dt As New DataTable
            dt.Load(cmd.ExecuteReader())
            Console.WriteLine(String.Join(vbTab, PrintCols))
            For Each dr As DataRow In dt.Rows
                Console.WriteLine(String.Join(vbTab, PrintCols.Select(Function(c) dr(c))))
            Next
        End Using
        Return If(bConverted, 0, 1)
    End Function
End Module
