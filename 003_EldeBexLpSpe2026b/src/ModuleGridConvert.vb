Option Strict Off
Option Explicit On

Imports C1.Win.C1FlexGrid

''' <summary>
''' Grid helpers shared by parts 003 and 004 (this file is linked into 004): cell colours, lookup of a
''' row by its UserData, header alignment. Every cell gets a style of its own, so a colour set on one
''' cell never shows on another.
''' </summary>
Friend Module ModuleGridConvert

    ''' <summary>
    ''' 範囲の文字色を設定する (rows r1..r2, cols c1..c2)
    ''' </summary>
    Friend Sub SetGridForeColor(ByVal grid As C1FlexGrid, ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer, ByVal color As Color)
        Dim r As Integer, c As Integer
        For r = r1 To r2
            For c = c1 To c2
                grid.GetCellRange(r, c).StyleNew.ForeColor = color
            Next
        Next
    End Sub

    ''' <summary>
    ''' セルの文字色を設定する
    ''' </summary>
    Friend Sub SetGridForeColor(ByVal grid As C1FlexGrid, ByVal row As Integer, ByVal col As Integer, ByVal color As Color)
        SetGridForeColor(grid, row, col, row, col, color)
    End Sub

    ''' <summary>
    ''' 範囲の文字色をOLEカラー値で設定する
    ''' </summary>
    Friend Sub SetGridForeColorOLE(ByVal grid As C1FlexGrid, ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer, ByVal oleColor As Integer)
        SetGridForeColor(grid, r1, c1, r2, c2, ColorTranslator.FromOle(oleColor))
    End Sub

    ''' <summary>
    ''' 範囲の背景色をOLEカラー値で設定する
    ''' </summary>
    Friend Sub SetGridBackColorOLE(ByVal grid As C1FlexGrid, ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer, ByVal oleColor As Integer)
        Dim r As Integer, c As Integer
        For r = r1 To r2
            For c = c1 To c2
                grid.GetCellRange(r, c).StyleNew.BackColor = ColorTranslator.FromOle(oleColor)
            Next
        Next
    End Sub

    ''' <summary>
    ''' UserDataが一致する行を探す (FindRowと同じ引数で、列の代わりに行のUserDataを比べる)。
    ''' fullMatch=False は前方一致、wrap=True は末尾から先頭に戻って探す。見つからなければ -1
    ''' </summary>
    Friend Function FindRowUserData(ByVal grid As C1FlexGrid, ByVal sFind As String, ByVal nRowStart As Integer, ByVal bCaseSensitive As Boolean, ByVal bFullMatch As Boolean, ByVal bWrap As Boolean) As Integer
        Dim cmp As StringComparison = If(bCaseSensitive, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
        Dim r As Integer = nRowStart
        Dim k As Integer
        For k = 1 To grid.Rows.Count
            If r >= grid.Rows.Count Then
                If Not bWrap Then Exit For
                r = 0
            End If
            If r >= 0 Then
                Dim s As String = Convert.ToString(grid.Rows(r).UserData)
                If If(bFullMatch, String.Equals(s, sFind, cmp), s.StartsWith(sFind, cmp)) Then Return r
            End If
            r += 1
        Next
        Return -1
    End Function

    ''' <summary>
    ''' 全列の固定行の文字配置を設定する
    ''' </summary>
    Friend Sub SetGridAllColTextAlignFixed(ByVal cols As ColumnCollection, ByVal align As TextAlignEnum)
        Dim i As Integer
        For i = 0 To cols.Count - 1
            cols(i).TextAlignFixed = align
        Next
    End Sub

End Module
