' The host example: makes a parent form, creates a part's entry class and runs the job
' named on the command line (see README.md).
Module Program
    Public gfrmHost As Form

    Public Function Main(ByVal args As String()) As Integer
        gfrmHost = New Form With {.Text = "Example host", .Bounds = Screen.PrimaryScreen.WorkingArea}
        Dim rest As String() = args.Skip(1).ToArray()
        Select Case If(args.Length > 0, args(0), "")
            Case "xls", "xls-list" : Return RunXls(args(0), rest)
            Case "spe", "spe-form", "spe-vals", "spe-before" : Return RunSpe(args(0), rest)
            Case "pdf" : Return RunPdf(args(0), rest)
        End Select
        Console.WriteLine("usage: Example.exe xls|xls-list|spe|spe-form|spe-vals|spe-before|pdf ...")
        Return 2
    End Function

    ' Makes the work database from the shipped schema sql/Work.sql when it is missing.
    Public Sub MakeWorkDb(ByVal sPath As String)
        If IO.File.Exists(sPath) Then Return
        Dim db As New ClassHandleDatabase
        db.CreateDatabase(sPath, IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sql", "Work.sql"))
        db.CloseDatabase()
    End Sub

    ' Prints the header and the rows that the query (values @p0, @p1, ...) gives, in the columns
    ' named, or in all when sCols is Nothing.
    Public Sub PrintRows(ByVal sDbPath As String, ByVal sCols As String(), ByVal sSql As String, ByVal ParamArray vParams As Object())
        Dim db As New ClassHandleDatabase
        db.OpenDatabase(sDbPath)
        Dim dt As DataTable = db.DataTable(sSql, vParams)
        db.CloseDatabase()
        If sCols Is Nothing Then sCols = dt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray
        Console.WriteLine(String.Join(vbTab, sCols))
        For Each dr As DataRow In dt.Rows
            Console.WriteLine(String.Join(vbTab, sCols.Select(Function(c) dr(c).ToString.Replace(vbCrLf, " / "))))
        Next
    End Sub
End Module
