Imports System.Data.Common

''' <summary>
''' One database (.mdb) opened by path, through the Access engine (AccessEngine.Jet).
''' AddNew / AddData / AddUpdate build one row and insert it; the other members run SQL as given.
''' </summary>
Friend Class ClassHandleDatabase

    ''' <summary>
    ''' mcnDb is Nothing while closed; OpenDatabase and CloseDatabase are the only members that
    ''' change it.
    ''' </summary>
    Private mcnDb As DbConnection
    ''' <summary>
    ''' Every command from GetCommand takes this transaction. After BeginTrans, Execute, DataTable,
    ''' the scalar reads and AddUpdate all run inside it until CommitTrans or RollbackTrans clears
    ''' it.
    ''' </summary>
    Private mtrDb As DbTransaction
    Private msAddTable As String
    Private ReadOnly mlstAddData As New List(Of KeyValuePair(Of String, Object))

    ''' <summary>データベースを開く（開いていれば閉じてから）</summary>
    Public Sub OpenDatabase(ByVal sPath As String)
        ' Closing first means reopening on another path never leaves the earlier connection open.
        CloseDatabase()
        mcnDb = AccessEngine.Jet.OpenDatabase(sPath)
    End Sub

    ''' <summary>データベースを閉じる</summary>
    Public Sub CloseDatabase()
        If mcnDb Is Nothing Then Return
        ' mtrDb is dropped here without a Commit call, so work still pending in a transaction is
        ' not committed by this method.
        mcnDb.Dispose()
        mcnDb = Nothing
        mtrDb = Nothing
    End Sub

    ''' <summary>新しいデータベースを作り、スキーマ（;区切りのSQLファイル）を流して開く</summary>
    Public Sub CreateDatabase(ByVal sPath As String, ByVal sSqlFile As String)
        AccessEngine.Jet.CreateDatabase(sPath)
        OpenDatabase(sPath)
        ' The file is split at every semicolon, so a statement cannot contain one inside a
        ' literal. Blank pieces, such as the one after a trailing semicolon, are skipped.
        For Each sSql As String In IO.File.ReadAllText(sSqlFile).Split(";"c)
            If sSql.Trim <> "" Then Execute(sSql)
        Next
    End Sub

    Private Shared Function AddParams(ByVal cmd As DbCommand, ByVal vParams() As Object) As DbCommand
        For i As Integer = 0 To vParams.Length - 1
            Dim p As DbParameter = cmd.CreateParameter()
            ' Parameters are added in array order with names @p0, @p1 and so on, so placeholder
            ' @pN receives vParams(N).
            p.ParameterName = "@p" & i
            ' Nothing becomes DBNull.Value, which is how a missing value reaches the database as
            ' NULL.
            p.Value = If(vParams(i), DBNull.Value)
            cmd.Parameters.Add(p)
        Next
        Return cmd
    End Function

    Private Function GetCommand(ByVal sSql As String) As DbCommand
        Dim cmd As DbCommand = AccessEngine.Jet.CreateCommand(mcnDb, sSql)
        cmd.Transaction = mtrDb
        Return cmd
    End Function

    Public Sub Execute(ByVal sSql As String)
        Using cmd As DbCommand = GetCommand(sSql)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Function ExecuteScalar(ByVal sSql As String) As Object
        ' A statement the database refuses (a missing table, say) answers as no row.
        Try
            Using cmd As DbCommand = GetCommand(sSql)
                Return cmd.ExecuteScalar()
            End Using
        Catch ex As DbException
            Return Nothing
        End Try
    End Function

    ''' <summary>先頭行の先頭列（行がない・NULL・拒まれた文なら ""）</summary>
    Public Function ExecuteScalarString(ByVal sSql As String) As String
        Dim v As Object = ExecuteScalar(sSql)
        ' Nothing here means either no row or a refused statement, so neither case can be told
        ' apart from a NULL value.
        If v Is Nothing OrElse IsDBNull(v) Then Return ""
        Return CStr(v)
    End Function

    ''' <summary>先頭行の先頭列（行がない・NULL・拒まれた文なら 0）</summary>
    Public Function ExecuteScalarInteger(ByVal sSql As String) As Integer
        Dim v As Object = ExecuteScalar(sSql)
        If v Is Nothing OrElse IsDBNull(v) Then Return 0
        ' CInt also converts numeric text, so a text column holding "12" gives 12.
        Return CInt(v)
    End Function

    ''' <summary>行を読む（vParams は @p0, @p1, ... の値）</summary>
    Public Function DataTable(ByVal sSql As String, ByVal ParamArray vParams() As Object) As System.Data.DataTable
        Dim dt As New System.Data.DataTable
        ' A statement the database refuses (a missing table, say) gives Nothing; callers test for it.
        Try
            Using cmd As DbCommand = GetCommand(sSql), dr As DbDataReader = AddParams(cmd, vParams).ExecuteReader()
                dt.Load(dr)
            End Using
        Catch ex As DbException
            Return Nothing
        End Try
        Return dt
    End Function

    Public Function GetDbTableNames() As String()
        ' Only schema rows whose type reads TABLE in any letter case are kept, so views and other
        ' object types are excluded.
        Return (From r As DataRow In mcnDb.GetSchema("Tables").Rows
                Where UCase(r("TABLE_TYPE").ToString) = "TABLE"
                Select CStr(r("TABLE_NAME"))).ToArray
    End Function

    Public Function IsExistTable(ByVal sName As String) As Boolean
        ' The match ignores case, so "cri_kb" finds "Cri_KB". The schema is read again on each
        ' call.
        Return GetDbTableNames.Any(Function(s) String.Compare(s, sName, True) = 0)
    End Function

    Public Sub BeginTrans()
        mtrDb = mcnDb.BeginTransaction()
    End Sub

    Public Sub CommitTrans()
        mtrDb.Commit()
        mtrDb = Nothing
    End Sub

    Public Sub RollbackTrans()
        mtrDb.Rollback()
        mtrDb = Nothing
    End Sub

    ''' <summary>追加する行を始める</summary>
    Public Sub AddNew(ByVal sTable As String)
        msAddTable = sTable
        mlstAddData.Clear()
    End Sub

    ''' <summary>追加する行に値を置く（Nothing は NULL）</summary>
    Public Sub AddData(ByVal sColumn As String, ByVal vValue As Object)
        mlstAddData.Add(New KeyValuePair(Of String, Object)(sColumn, vValue))
    End Sub

    ''' <summary>組み立てた行を INSERT する（値はパラメータで渡す）</summary>
    Public Sub AddUpdate()
        ' An enum goes in as its number.
        Dim vValues() As Object = mlstAddData.Select(Function(kv) If(TypeOf kv.Value Is [Enum], Convert.ChangeType(kv.Value, [Enum].GetUnderlyingType(kv.Value.GetType)), kv.Value)).ToArray
        ' For example, AddNew("T"), AddData("A", 1), AddData("B", Nothing) builds INSERT INTO [T]
        ' ([A],[B]) VALUES (@p0,@p1), binding 1 and DBNull.
        Using cmd As DbCommand = AddParams(GetCommand("INSERT INTO [" & msAddTable & "] ([" &
                String.Join("],[", mlstAddData.Select(Function(kv) kv.Key)) & "]) VALUES (" &
                String.Join(",", mlstAddData.Select(Function(kv, i) "@p" & i)) & ")"), vValues)
            cmd.ExecuteNonQuery()
        End Using
        ' The list is cleared only after the INSERT succeeds; if it throws, the values stay until
        ' the next AddNew.
        mlstAddData.Clear()
    End Sub

End Class
