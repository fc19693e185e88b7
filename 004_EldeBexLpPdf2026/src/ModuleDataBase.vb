''' <summary>
''' The in-memory tables of the conversion: gdtTj holds the PDF's text items and paths, gdtHead the
''' rows of the work database's PdfStreamHead table. Captions are the column names, which
''' ClassPdfDef matches without regard to case.
''' </summary>
Module ModuleDataBase
    Friend gdtHead As DataTable
    Friend gdtTj As DataTable

    Friend Sub InitDataTables()
        gdtTj = NewTable("PdfStreamTj", "PageNo,ReportId,ObjOrder", "Operator,Text", "X1,Y1,X2,Y2,Tfs")
        gdtHead = NewTable("PdfStreamHead", "ReportId,ReportNo,LineNo,PageNo,Musi,BodyDelimiter,UserCode,UserCodeType,IsPackage",
                           "Level0,Level1,Level2,Level3,hName,hStand,hUnit,Outline1,KanriCode,Temp1,Temp2,Temp3,Temp4,Temp5,Temp6,Temp7,Temp8,Temp9,Temp10,Temp11,Temp12,Temp13,Temp14,Temp15,Temp16",
                           "Quantity1,Quantity2,Price1,Price2,Total1,Total2")
        ' As in Work.sql: the text columns hold 255 characters, Temp1-16 are memos.
        For Each col As DataColumn In gdtHead.Columns
            If col.DataType Is GetType(String) AndAlso Not col.ColumnName.StartsWith("Temp") Then col.MaxLength = 255
        Next
    End Sub

    Private Function NewTable(ByVal sName As String, ByVal sIntCols As String, ByVal sStrCols As String, ByVal sDecCols As String) As DataTable
        Dim dt As New DataTable(sName) With {.CaseSensitive = False}
        For Each sCol As String In sIntCols.Split(","c) : dt.Columns.Add(sCol, GetType(Integer)) : Next
        For Each sCol As String In sStrCols.Split(","c) : dt.Columns.Add(sCol, GetType(String)) : Next
        For Each sCol As String In sDecCols.Split(","c) : dt.Columns.Add(sCol, GetType(Decimal)) : Next
        Return dt
    End Function

    ''' <summary>
    ''' Replaces the rows of PdfStreamHead in the work database with those of gdtHead. Columns the
    ''' database table lacks and NULL values are left out of each insert.
    ''' </summary>
    Friend Sub SaveHeadToDatabase(ByVal sDbFileName As String)
        Dim db As New ClassHandleDatabase
        db.OpenDatabase(sDbFileName)
        Dim dtDb As DataTable = db.DataTable("SELECT * FROM PdfStreamHead WHERE 1=0")
        db.BeginTrans()
        db.Execute("DELETE FROM PdfStreamHead")
        For Each dr As DataRow In gdtHead.Select()
            db.AddNew("PdfStreamHead")
            For Each col As DataColumn In gdtHead.Columns
                If dtDb.Columns.Contains(col.ColumnName) AndAlso Not IsDBNull(dr(col)) Then db.AddData(col.ColumnName, dr(col))
            Next
            db.AddUpdate()
        Next
        db.CommitTrans()
        db.CloseDatabase()
    End Sub
End Module
