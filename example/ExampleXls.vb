' Part 002 (Xls) jobs:
'   xls <converter> <book.xlsx|book.xls> <work.mdb>
'       converts the workbook with the named converter (XlsBookToMdbImporter, XlsDbConverter,
'       XlsEstimateImporter or XlsToMdbExporter) into the work database, made from the shipped
'       schema sql/Work.sql when it is missing, then prints its PdfStreamHead rows
'   xls-list
'       prints the supported-format list (LandSetting.xml beside Example.exe; 9990001 in
'       Root/XlsDefOption/XlsEtcLoad adds the その他 row)
Module ExampleXls
    Private ReadOnly PrintCols As String() = {"ReportId", "ReportNo", "LineNo", "PageNo", "BodyDelimiter", "Level0", "Level1", "Level2", "Level3", "hName", "hStand", "hUnit", "Quantity1", "UserCode", "UserCodeType", "Outline1", "Temp2", "IsPackage"}

    Public Function RunXls(ByVal job As String, ByVal args As String()) As Integer
        Dim clsXls As New EldeBex.LpXls2026.ClassXls(gfrmHost, AppDomain.CurrentDomain.BaseDirectory, False, If(args.Length > 2, args(2), ""))
        If job = "xls-list" Then
            Dim sList(,) As String = clsXls.GetDefList()
            For i As Integer = 0 To sList.GetUpperBound(0)
                Console.WriteLine(String.Join(";", Enumerable.Range(1, sList.GetUpperBound(1)).Select(Function(j) sList(i, j))))
            Next
            Return 0
        End If
        If args.Length < 3 OrElse Not clsXls.SetConvertPackage(args(0)) Then
            Console.WriteLine("usage: Example.exe xls XlsBookToMdbImporter|XlsDbConverter|XlsEstimateImporter|XlsToMdbExporter <book.xlsx> <work.mdb>")
            Return 2
        End If
        MakeWorkDb(args(2))

        Dim sDocumentNames(1, 15) As String, sPackage As String = "", sSpecial As String = ""
        clsXls.GetDocumentNames(sDocumentNames)
        clsXls.GetConvertPackageName(sPackage, sSpecial)
        Console.WriteLine("documents " & String.Join(" ", Enumerable.Range(0, 16).Where(Function(i) sDocumentNames(0, i) <> "").Select(Function(i) i & ":" & sDocumentNames(0, i) & "[" & sDocumentNames(1, i) & "]")))
        Console.WriteLine("package " & sPackage & " / " & sSpecial)

        AddHandler clsXls.Progress, Sub(sMessage, sStep, nPercent) Console.WriteLine("progress " & sStep & " " & nPercent & "% " & sMessage)
        Dim nErr As Integer = clsXls.XlsToMdb(args(1))
        Console.WriteLine("error number " & nErr)

        PrintRows(args(2), PrintCols, "SELECT * FROM PdfStreamHead")
        Return If(nErr = 0, 0, 1)
    End Function
End Module
