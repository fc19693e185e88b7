Imports EldeBex.LpXls2026
Imports Xunit

Public Class ModuleXlsTests

    ''' <summary>
    ''' Each call adds one PdfStreamHead row with ReportNo 1. Passing Nothing leaves hName, hStand
    ''' and hUnit without a value.
    ''' </summary>
    Private Shared Sub AddRow(eReport As GEnumReport, lLineNo As Integer, lUserCode As Integer, eUserCodeType As GEnumReport, sName As String, sStand As String, sUnit As String)
        gclsDbWork.AddNew("PdfStreamHead")
        gclsDbWork.AddData("ReportId", eReport)
        gclsDbWork.AddData("ReportNo", 1)
        gclsDbWork.AddData("LineNo", lLineNo)
        gclsDbWork.AddData("UserCode", lUserCode)
        gclsDbWork.AddData("UserCodeType", eUserCodeType)
        gclsDbWork.AddData("hName", sName)
        gclsDbWork.AddData("hStand", sStand)
        gclsDbWork.AddData("hUnit", sUnit)
        gclsDbWork.AddUpdate()
    End Sub

    ' A start row (LineNo 0) of the target report takes hName/hStand/hUnit from a line that
    ' references it (same UserCode and UserCodeType); lines without a name are passed over and
    ' the lowest report with a match wins.
    <Fact> Public Sub UpperStandFillsStartRowFromReferencingLine()
        Dim sPath As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid.ToString & ".mdb")
        ' CreateDatabase leaves the new work database open for AddRow. The Finally block closes
        ' and deletes it even when an assert fails.
        gclsDbWork.CreateDatabase(sPath, IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sql", "Work.sql"))
        Try
            AddRow(GEnumReport.eDaika2, 0, 3, GEnumReport.eDaika2, Nothing, Nothing, Nothing)
            AddRow(GEnumReport.eDaika2, 0, 5, GEnumReport.eDaika2, Nothing, Nothing, Nothing)
            ' This line references code 3 but has no name, so it is passed over.
            AddRow(GEnumReport.eCover, 1, 3, GEnumReport.eDaika2, Nothing, "S2", "u2")
            AddRow(GEnumReport.eUtiwake, 2, 3, GEnumReport.eDaika2, "舗装工", "t=5cm", "m2")
            ' This line also references code 3 and has a name, but the expected row shows the
            ' eUtiwake line's values are the ones taken.
            AddRow(GEnumReport.eDaika1, 1, 3, GEnumReport.eDaika2, "other", "S6", "u6")

            SetMdbStreamHeadUpperStand(GEnumReport.eDaika2)

            Dim dt As DataTable = gclsDbWork.DataTable("SELECT UserCode, hName, hStand, hUnit FROM PdfStreamHead WHERE LineNo=0 ORDER BY UserCode")
            Assert.Equal({3, "舗装工", "t=5cm", "m2"}, dt.Rows(0).ItemArray)
            ' Code 5 has no referencing line, so its start row keeps all three fields null.
            Assert.Equal({5, DBNull.Value, DBNull.Value, DBNull.Value}, dt.Rows(1).ItemArray)
        Finally
            gclsDbWork.CloseDatabase()
            IO.File.Delete(sPath)
        End Try
    End Sub

End Class
