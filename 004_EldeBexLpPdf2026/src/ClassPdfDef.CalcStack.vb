Partial Friend Class ClassPdfDef

    ''' <summary>
    ''' Evaluates the rule of (eRep, eSec, eCol): for each pair JOKEN/VALUE, JOKEN2/VALUE2,
    ''' JOKEN3/VALUE3 that the definition file gives, the first whose JOKEN holds (or is absent)
    ''' yields its VALUE, or True when it has no VALUE. Nothing when no pair holds. sInArea keeps
    ''' the area of the last JOKEN evaluated, whether or not it held; the other ByRef arguments are
    ''' CalcStackSub's.
    ''' </summary>
    Private Function CalcStack(ByRef tJokenValue(,,,) As Object, ByVal eRep As EnumReport, ByVal eSec As EnumSection, ByVal eCol As EnumCol,
            Optional ByRef sConText As String = "", Optional ByRef vConValue As Object = Nothing,
            Optional ByRef cXMin As Decimal = 0, Optional ByRef cYMin As Decimal = 0,
            Optional ByRef cX1S As Decimal = 0, Optional ByRef cY1S As Decimal = 0,
            Optional ByRef sText As String = "", Optional ByRef cX1 As Decimal = 0, Optional ByRef cY1 As Decimal = 0,
            Optional ByRef cTfs As Decimal = 0, Optional ByRef sInArea As String = "",
            Optional ByVal cRowHeight As Decimal = 0, Optional ByVal cBaseY1 As Decimal = 0,
            Optional ByRef sConTextLine As String = "", Optional ByRef cConTextLineY As Decimal = 0,
            Optional ByRef lCurrentPage As Integer = 0, Optional ByRef clsMatrix As ClassAnalyzeAsGrid = Nothing,
            Optional ByRef sConTextLineWithY As String = "") As Object
        Dim sScratch As String = ""
        For eStt As EnumStackType = EnumStackType.esttJoken To EnumStackType.esttJoken3 Step 2
            Dim vJoken As Object = tJokenValue(eRep, eSec, eCol, eStt)
            Dim vValue As Object = tJokenValue(eRep, eSec, eCol, eStt + 1)
            Dim bHasJoken As Boolean = vJoken IsNot Nothing AndAlso UBound(vJoken, 2) > 0
            Dim bHasValue As Boolean = vValue IsNot Nothing AndAlso UBound(vValue, 2) > 0
            If bHasJoken Then
                Dim bJoken As Boolean = False
                Try
                    bJoken = CBool(CalcStackSub(vJoken, sConText, vConValue, cXMin, cYMin, cX1S, cY1S, sText, cX1, cY1, cTfs, sInArea, cRowHeight, cBaseY1, sConTextLine, cConTextLineY, lCurrentPage, clsMatrix, sConTextLineWithY))
                Catch ex As InvalidCastException
                End Try
                If Not bJoken Then Continue For
            ElseIf Not bHasValue Then
                Continue For
            End If
            If Not bHasValue Then Return True
            Return CalcStackSub(vValue, sConText, vConValue, cXMin, cYMin, cX1S, cY1S, sText, cX1, cY1, cTfs, sScratch, cRowHeight, cBaseY1, sConTextLine, cConTextLineY, lCurrentPage, clsMatrix, sConTextLineWithY)
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The level of a definition-file line is its count of leading TABs (0 to 4); blank lines,
    ''' lines starting with ' (after the TABs) and deeper lines are comments (mlLEVELNONE).
    ''' </summary>
    Private Function GetLineLevel(ByVal sLine As String) As Integer
        Dim sWord As String = ThatsNull(sLine).TrimStart(ControlChars.Tab)
        If sWord.Length = 0 OrElse sWord.StartsWith("'") Then Return mlLEVELNONE
        GetLineLevel = Len(sLine) - sWord.Length
        If GetLineLevel >= mlLEVELEND Then GetLineLevel = mlLEVELNONE
    End Function

    Private Function ColIdToColName(ByVal eCol As EnumCol) As String
        Return ThatsNull(msColName(eCol))
    End Function

#Region "横線による行分割"

    ''' <summary>
    ''' Collects the horizontal ruled lines of the page that cross X = sRule (the ROWANALYZEHLINEX
    ''' value) and lie between cYFrom and cYTo (-999: open), moved by mcRowAnalyzeHLineHoseiY, in
    ''' ascending Y. Rows lie between neighbouring lines.
    ''' </summary>
    Private Sub InitRowFromHorizontalLine(ByVal sRule As String, ByVal cYFrom As Decimal, ByVal cYTo As Decimal, ByVal eRep As EnumReport, ByVal lPage As Integer, ByVal rowsSF() As DataRow)
        Dim lstY As New List(Of Decimal)
        mcRowFromHorizontalLineX = CDec(Val(sRule))
        For Each dr As DataRow In rowsSF
            Dim cX1 As Decimal = ThatsNullNum(dr("X1")), cX2 As Decimal = ThatsNullNum(dr("X2"))
            Dim cY As Decimal = ThatsNullNum(dr("Y1")) + mcRowAnalyzeHLineHoseiY
            If ThatsNullInt(dr("PageNo")) = lPage AndAlso Math.Abs(ThatsNullNum(dr("Y2")) - ThatsNullNum(dr("Y1"))) < 1 AndAlso
               Math.Min(cX1, cX2) <= mcRowFromHorizontalLineX AndAlso Math.Max(cX1, cX2) >= mcRowFromHorizontalLineX AndAlso
               GetInArea(mcRowFromHorizontalLineX, cY, -999, cYFrom, -999, cYTo) AndAlso Not lstY.Contains(cY) Then lstY.Add(cY)
        Next
        lstY.Sort()
        mcRowFromHorizontalLineY = lstY.ToArray
    End Sub

    ''' <summary>The 1-based row holding Y: the count of lines at or above it (0 above the first line).</summary>
    Private Function GetRowFromHorizontalLine(ByVal cY As Decimal) As Integer
        If mcRowFromHorizontalLineY Is Nothing Then Return 0
        Return mcRowFromHorizontalLineY.Count(Function(c) c <= cY)
    End Function

    ''' <summary>The top of the row holding Y (the line above it), relative to cBaseY when bRelative.</summary>
    Private Function GetRowPosYSFromHorizontalLine(ByVal cY As Decimal, ByVal cBaseY As Decimal, ByVal bRelative As Boolean) As Decimal
        Dim lRow As Integer = GetRowFromHorizontalLine(cY)
        Dim cTop As Decimal = If(lRow > 0, mcRowFromHorizontalLineY(lRow - 1), If(cBaseY = -999, 0, cBaseY))
        Return If(bRelative AndAlso cBaseY <> -999, cTop - cBaseY, cTop)
    End Function

    ''' <summary>The height of the row holding Y (0 below the last line).</summary>
    Private Function GetRowHeightFromHorizontalLine(ByVal cY As Decimal, ByVal cBaseY As Decimal) As Decimal
        Dim lRow As Integer = GetRowFromHorizontalLine(cY)
        If mcRowFromHorizontalLineY Is Nothing OrElse lRow > UBound(mcRowFromHorizontalLineY) Then Return 0
        Return mcRowFromHorizontalLineY(lRow) - GetRowPosYSFromHorizontalLine(cY, cBaseY, False)
    End Function

#End Region

End Class
