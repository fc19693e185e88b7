Imports UglyToad.PdfPig
Imports UglyToad.PdfPig.Content
Imports UglyToad.PdfPig.Core

''' <summary>
''' The PDF part's entry class for its host: converts PDF estimates, driven by a definition file
''' (書式ファイル), into the work database's PdfStreamHead rows, reporting progress through the
''' Progress event.
''' </summary>
Public Class ClassPdf

    Public Event Progress(ByVal sMessage As String, ByVal sStep As String, ByVal nPercent As Integer)

    ' Option flags the host hands in; copied into mdlPdf's globals when a conversion starts.
    Public StaffMode, CheckMultiDoc, GetLine, OutputLine, AnalyzeAsGrid, AnalyzeAsGridNotTrim,
           PreCheckRangeBody, NotDeleteCrAfterSpace, DebugMultiBookAutoSelect As Boolean
    Public AnalyzePageBegin As Integer = 1, AnalyzePageEnd As Integer = 9999

    Public Sub New(ByVal frmParent As Form)
        gfrmParent = frmParent
        gclsPdf = Me
    End Sub

    Friend Sub RaiseEventProgress(ByVal sMessage As String, ByVal sStep As String, ByVal nPercent As Integer)
        RaiseEvent Progress(sMessage, sStep, nPercent)
    End Sub

    ''' <summary>
    ''' Converts the PDF files (their pages numbered on from one file to the next) with the
    ''' definition file and writes the rows into PdfStreamHead of the work database. Returns False,
    ''' leaving the database as it was, when no page is recognised as a report, or when the
    ''' conversion met an error (left in Err).
    ''' </summary>
    Public Function ConvertPdf(ByVal sPdfFileNames() As String, ByVal sDefFileName As String, ByVal sWorkDbFileName As String) As Boolean
        gclsPdf = Me
        gsPdfFileNames = sPdfFileNames
        gsPdfFileNameOriginal = sPdfFileNames(0)
        gbStaffMode = StaffMode : gbInitValueCheckMultiDoc = CheckMultiDoc : gbInitValueGetLine = GetLine
        gbOutputLine = OutputLine : gbInitValueAnalyzeAsGrid = AnalyzeAsGrid : gbInitValueAnalyzeAsGridNotTrim = AnalyzeAsGridNotTrim
        gbInitValuePreCheckRangeBody = PreCheckRangeBody : gbInitValueNotDeleteCrAfterSpace = NotDeleteCrAfterSpace
        gbDebugMultiBookAutoSelect = DebugMultiBookAutoSelect
        glAnalyzePageBegin = AnalyzePageBegin : glAnalyzePageEnd = AnalyzePageEnd
        InitDataTables()

        Dim clsDef As New ClassPdfDef
        clsDef.LoadPdfDefFile(sDefFileName)
        ReadPdfToTj()
        If Not clsDef.SetMdbPdfStreamTjToReportId() Then Return False
        clsDef.SetMdbStreamTjToMdbStreamHead()
        If Err.Number <> 0 Then Return False
        SaveHeadToDatabase(sWorkDbFileName)
        Return True
    End Function

    ''' <summary>Step 2/4: one gdtTj row per text-showing operation and per path segment.</summary>
    Private Sub ReadPdfToTj()
        Dim lPageNo As Integer = 0
        RaiseEventProgress("PDFファイルを読込中...", "2/4", 0)
        For Each sFile As String In gsPdfFileNames
            Using doc As PdfDocument = PdfDocument.Open(sFile)
                For Each pg As Page In doc.GetPages()
                    lPageNo += 1
                    AddPageToTj(pg, lPageNo)
                    RaiseEventProgress("PDFファイルを読込中...", "2/4", CInt(pg.Number / doc.NumberOfPages * 100))
                Next
            End Using
        Next
    End Sub

    ''' <summary>
    ''' Coordinates are points from the page's top left (Y grows downward). A text item's X1,Y1 is
    ''' the start of its baseline and X2,Y2 its end; items whose baselines differ by less than a
    ''' quarter of the font size share the Y1 of the line's first item, so one visual line has one
    ''' Y1. Stroked paths give one "S" row per straight segment, filled paths one "F" row per
    ''' subpath's bounding box.
    ''' </summary>
    Private Sub AddPageToTj(ByVal pg As Page, ByVal lPageNo As Integer)
        Dim cH As Decimal = CDec(pg.Height)
        Dim cLineY As Decimal = -999
        Dim lOrder As Integer = 0
        For Each grp In pg.Letters.GroupBy(Function(l) l.TextSequence).OrderBy(Function(g) cH - CDec(g.First.StartBaseLine.Y))
            Dim lst As List(Of Letter) = grp.ToList
            Dim sText As String = String.Concat(lst.Select(Function(l) l.Value))
            Dim cTfs As Decimal = Math.Round(CDec(lst(0).PointSize), 2)
            Dim cX1 As Decimal = Math.Round(CDec(lst(0).StartBaseLine.X), 2)
            Dim cY As Decimal = Math.Round(cH - CDec(lst(0).StartBaseLine.Y), 2)
            If cLineY <> -999 AndAlso cY - cLineY < cTfs / 4 Then cY = cLineY Else cLineY = cY
            AddTjRow(lPageNo, grp.Key, "Tj", sText, cX1, cY, GetTextX2(sText, cX1, cTfs), cY, cTfs)
            lOrder = Math.Max(lOrder, grp.Key + 1)
        Next
        For Each path In pg.Paths
            If path.IsClipping OrElse Not (path.IsStroked OrElse path.IsFilled) Then Continue For
            For Each subPath As PdfSubpath In path
                If path.IsStroked Then
                    Dim ptStart, ptNow As PdfPoint
                    For Each cmd In subPath.Commands
                        If TypeOf cmd Is PdfSubpath.Move Then
                            ptStart = DirectCast(cmd, PdfSubpath.Move).Location : ptNow = ptStart
                        ElseIf TypeOf cmd Is PdfSubpath.Line Then
                            Dim ln As PdfSubpath.Line = DirectCast(cmd, PdfSubpath.Line)
                            AddTjRow(lPageNo, lOrder, "S", "", CDec(ln.From.X), cH - CDec(ln.From.Y), CDec(ln.To.X), cH - CDec(ln.To.Y), 0) : lOrder += 1
                            ptNow = ln.To
                        ElseIf TypeOf cmd Is PdfSubpath.Close AndAlso Not ptNow.Equals(ptStart) Then
                            AddTjRow(lPageNo, lOrder, "S", "", CDec(ptNow.X), cH - CDec(ptNow.Y), CDec(ptStart.X), cH - CDec(ptStart.Y), 0) : lOrder += 1
                            ptNow = ptStart
                        End If
                    Next
                Else
                    Dim rc As PdfRectangle? = subPath.GetBoundingRectangle()
                    If rc.HasValue Then AddTjRow(lPageNo, lOrder, "F", "", CDec(rc.Value.Left), cH - CDec(rc.Value.Top), CDec(rc.Value.Right), cH - CDec(rc.Value.Bottom), 0) : lOrder += 1
                End If
            Next
        Next
    End Sub

    Private mfrmFontSize As FormGetFontSize
    Private mcPointsPerPixel As Decimal

    ''' <summary>
    ''' The right end of a text item: X1 plus the text's width measured by FormGetFontSize at 30pt
    ''' (in pixels, turned into points by the screen's resolution), scaled to the item's font size.
    ''' </summary>
    Private Function GetTextX2(ByVal sText As String, ByVal cX1 As Decimal, ByVal cTfs As Decimal) As Decimal
        If mfrmFontSize Is Nothing Then
            mfrmFontSize = New FormGetFontSize
            Using g As System.Drawing.Graphics = mfrmFontSize.CreateGraphics() : mcPointsPerPixel = CDec(72 / g.DpiX) : End Using
        End If
        Return Math.Round(cX1 + mfrmFontSize(sText) * mcPointsPerPixel * cTfs / 30, 2)
    End Function

    Private Sub AddTjRow(ByVal lPageNo As Integer, ByVal lObjOrder As Integer, ByVal sOperator As String, ByVal sText As String,
                         ByVal cX1 As Decimal, ByVal cY1 As Decimal, ByVal cX2 As Decimal, ByVal cY2 As Decimal, ByVal cTfs As Decimal)
        gdtTj.Rows.Add(lPageNo, DBNull.Value, lObjOrder, sOperator, sText, Math.Round(cX1, 2), Math.Round(cY1, 2), Math.Round(cX2, 2), Math.Round(cY2, 2), cTfs)
    End Sub

End Class
