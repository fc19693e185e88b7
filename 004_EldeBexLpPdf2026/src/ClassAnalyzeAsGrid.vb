''' <summary>
''' Reads one page as a grid: the horizontal and vertical ruled lines (the page's S/F rows) cut it
''' into rows and columns, and each cell holds the text items whose start point lies in it. Used
''' for ROWHEIGHT -2 (rows from the grid) and the MATRIXCOL / MATRIXCOLRANGE values.
''' </summary>
Friend Class ClassAnalyzeAsGrid
    Friend PageNo As Integer
    Friend NotTrim As Boolean   'セルの文字列をトリムしない

    Private mcY As New List(Of Decimal)
    Private mcX As New List(Of Decimal)
    Private msCell(,) As String
    Private mlRow As Integer = -1

    Friend Sub Analyze(ByVal textRows() As DataRow, ByVal lineRows() As DataRow)
        mcY.Clear() : mcX.Clear() : mlRow = -1
        For Each dr As DataRow In lineRows.Where(Function(r) ThatsNullInt(r("PageNo")) = PageNo)
            Dim cX1 As Decimal = ThatsNullNum(dr("X1")), cY1 As Decimal = ThatsNullNum(dr("Y1"))
            Dim cX2 As Decimal = ThatsNullNum(dr("X2")), cY2 As Decimal = ThatsNullNum(dr("Y2"))
            If Math.Abs(cY2 - cY1) < 1 Then AddLine(mcY, (cY1 + cY2) / 2)
            If Math.Abs(cX2 - cX1) < 1 Then AddLine(mcX, (cX1 + cX2) / 2)
        Next
        mcY.Sort() : mcX.Sort()
        ReDim msCell(Math.Max(mcY.Count - 2, 0), Math.Max(mcX.Count - 2, 0))
        For Each dr As DataRow In textRows.Where(Function(r) ThatsNullInt(r("PageNo")) = PageNo)
            Dim lRow As Integer = GetIndex(mcY, ThatsNullNum(dr("Y1"))), lCol As Integer = GetIndex(mcX, ThatsNullNum(dr("X1")))
            If lRow >= 0 AndAlso lCol >= 0 Then msCell(lRow, lCol) &= ThatsNull(dr("Text"))
        Next
    End Sub

    Private Sub AddLine(ByVal lst As List(Of Decimal), ByVal c As Decimal)
        If Not lst.Any(Function(v) Math.Abs(v - c) < 1) Then lst.Add(c)
    End Sub

    ' Index of the band between two neighbouring lines that holds c; -1 outside all lines.
    Private Function GetIndex(ByVal lst As List(Of Decimal), ByVal c As Decimal) As Integer
        For i As Integer = 0 To lst.Count - 2
            If c >= lst(i) AndAlso c < lst(i + 1) Then Return i
        Next
        Return -1
    End Function

    ''' <summary>The 0-based grid row holding Y (-1 for none); with bSet it becomes the current row.</summary>
    Friend Function SetYtoRow(ByVal cY As Decimal, ByVal bSet As Boolean) As Integer
        Dim lRow As Integer = GetIndex(mcY, cY)
        If bSet Then mlRow = lRow
        Return lRow
    End Function

    ''' <summary>The text of column n (1 = leftmost) in the current row.</summary>
    Friend Function GetColData(ByVal n As Integer) As Object
        If mlRow < 0 OrElse n < 1 OrElse n > msCell.GetLength(1) Then Return ""
        Dim s As String = ThatsNull(msCell(mlRow, n - 1))
        Return If(NotTrim, s, Trim(s))
    End Function

    ''' <summary>The texts of the columns sRange names, one digit each ("1234": columns 1 to 4), in the current row, joined.</summary>
    Friend Function GetColDataRange(ByVal sRange As String) As Object
        Return String.Concat(sRange.Select(Function(c) GetColData(CInt(Val(c)))))
    End Function
End Class
