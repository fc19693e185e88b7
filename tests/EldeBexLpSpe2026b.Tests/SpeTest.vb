Imports EldeBex.LpSpe2026b

''' <summary>
''' Fresh Val, Cri, Set and Work databases made from the shipped schemas (sql\) and the sample rows
''' (data\), and the ClassSpecialB opened on them.
''' </summary>
Friend Module SpeTest
    ''' <summary>The value code of the sample special 90410.</summary>
    Friend Const BASE As String = "904001000150"
    Private ReadOnly msDir As String = AppDomain.CurrentDomain.BaseDirectory
    Private msTmp As String

    Friend Function OpenSpe() As ClassSpecialB
        Dim sTmp As String = IO.Path.Combine(IO.Path.GetTempPath(), "spetest" & Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(sTmp)
        msTmp = sTmp
        Dim sPaths As New List(Of String)
        For Each sDb As String In {"Val", "Cri", "Set", "Work"}
            Dim sPath As String = IO.Path.Combine(sTmp, sDb & ".mdb")
            Dim db As New ClassHandleDatabase
            db.CreateDatabase(sPath, IO.Path.Combine(msDir, "sql", sDb & ".sql"))
            For Each sLine As String In IO.File.ReadAllLines(IO.Path.Combine(msDir, "data", sDb & ".sql"))
                If sLine.StartsWith("INSERT") Then db.Execute(sLine)
            Next
            db.CloseDatabase()
            sPaths.Add(sPath)
        Next
        Return New ClassSpecialB(Nothing, 0, 2026, 1, sPaths(0), sPaths(1), sPaths(2), sPaths(3))
    End Function

    ''' <summary>Closes the databases of the last OpenSpe and removes its folder.</summary>
    Friend Sub CloseSpe()
        For Each db As ClassHandleDatabase In {gclsDbVal, CriDatabase, gclsDbSet, gclsDbWork}
            db.CloseDatabase()
        Next
        IO.Directory.Delete(msTmp, True)
    End Sub

    ''' <summary>Runs act on the form of type sForm once it shows (from a timer, so a modal form returns).</summary>
    Friend Sub OnForm(ByVal sForm As String, ByVal act As Action(Of Form))
        Dim tm As New Timer With {.Interval = 100}
        AddHandler tm.Tick, Sub()
                                For Each f As Form In Application.OpenForms
                                    If f.GetType.Name = sForm AndAlso f.Visible Then
                                        tm.Stop()
                                        f.BeginInvoke(act, f)
                                        Exit Sub
                                    End If
                                Next
                            End Sub
        tm.Start()
    End Sub

    ''' <summary>The saved lines of a value as "code quantity" items.</summary>
    Friend Function ValLines(ByVal sValCode As String) As String
        Return String.Join(",", gclsDbVal.DataTable("SELECT Code,Quantity FROM Val904s WHERE ValCode=@p0 ORDER BY ID;", sValCode).Rows.Cast(Of DataRow).Select(Function(r) r(0) & " " & r(1)))
    End Function

    Friend Function ValRow(ByVal sValCode As String) As String
        Return String.Join("|", gclsDbVal.DataTable("SELECT vName,vStand2,Zappi FROM Val904 WHERE Code=@p0;", sValCode).Rows(0).ItemArray)
    End Function
End Module
