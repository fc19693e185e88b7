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
End Module
