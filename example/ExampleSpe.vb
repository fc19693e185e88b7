' Part 003 (特殊代価) jobs, on the Val, Cri, Set and Work databases named on the command line:
'   spe        <valdb> <cridb> <setdb> <workdb> <speCode> [condition]  hidden form: prints the value code made
'   spe-form   ...                                                     the same with the form shown (OK returns it)
'   spe-vals   ...                                                     hidden, then prints the Val rows written
'   spe-before <valdb> <cridb> <setdb> <workdb> <valCode>              shows the saved breakdown of a value
Module ExampleSpe
    Public Function RunSpe(ByVal job As String, ByVal args As String()) As Integer
        If args.Length < 5 Then
            Console.WriteLine("usage: Example.exe spe|spe-form|spe-vals <valdb> <cridb> <setdb> <workdb> <speCode> [condition]" & vbLf &
                              "       Example.exe spe-before <valdb> <cridb> <setdb> <workdb> <valCode>")
            Return 2
        End If
        Dim clsSpe As New EldeBex.LpSpe2026b.ClassSpecialB(gfrmHost, 0, 2026, 1, args(0), args(1), args(2), args(3))
        AddHandler clsSpe.Progress, Sub(sCode, sStep) Console.WriteLine("progress " & sCode & " " & sStep)
        If job = "spe-before" Then
            clsSpe.ShowBeforeVal(args(4))
            Return 0
        End If
        Dim nResult As Integer
        Dim sValCode As String = clsSpe.ShowSpecialForm(args(4), "", "", "", Nothing, job = "spe-form", False, "", If(args.Length > 5, args(5), ""), nResult)
        Console.WriteLine("result " & nResult & " code " & sValCode)
        clsSpe.CloseSpeForm()
        If job = "spe-vals" AndAlso sValCode.Length > 3 Then
            PrintRows(args(0), Nothing, "SELECT * FROM Val" & Left(sValCode, 3) & " WHERE Code=@p0;", sValCode)
            PrintRows(args(0), Nothing, "SELECT * FROM Val" & Left(sValCode, 3) & "s WHERE ValCode=@p0 ORDER BY ID;", sValCode)
        End If
        Return 0
    End Function
End Module
