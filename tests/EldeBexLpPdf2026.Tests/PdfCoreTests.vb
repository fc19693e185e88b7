Imports System.IO
Imports EldeBex.LpPdf2026
Imports Xunit

' The PDF conversion: the whole job through ClassPdf, then the rules it rests on, run through
' ClassPdfDef's own steps on text items put into gdtTj. The sample PDF is left in the output folder.
Public Class PdfCoreTests
    Private Shared ReadOnly Dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "pdfcore-" & Guid.NewGuid().ToString("N"))).FullName
    Private Shared ReadOnly SampleDef As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Meisai.def")

    <Fact>
    Public Sub ConvertPdf_WritesHeadRowAndLinesOfEachPage()
        Dim sDb As String = Path.Combine(Dir, "work.mdb")
        Dim db As New ClassHandleDatabase
        db.CreateDatabase(sDb, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sql", "Work.sql"))
        db.CloseDatabase()
        Dim pdf As New ClassPdf(Nothing)
        Dim steps As New List(Of String)
        AddHandler pdf.Progress, Sub(m, s, p) If Not steps.Contains(s) Then steps.Add(s)
        Assert.True(pdf.ConvertPdf({SamplePdf.Build(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sample.pdf"))}, SampleDef, sDb))
        Assert.Equal({"1/4", "2/4", "3/4", "4/4"}, steps)
        db.OpenDatabase(sDb)
        Dim rows = From r As DataRow In db.DataTable("SELECT * FROM PdfStreamHead ORDER BY ReportNo, LineNo").Rows
                   Select String.Join("|", r("ReportId"), r("ReportNo"), r("LineNo"), r("PageNo"), r("hName"), r("hStand"), r("hUnit"), CDec(r("Quantity1")))
        db.CloseDatabase()
        ' Page 2's 小計 line (LineNo 2) carries MUSI ONTHIS and is dropped.
        Assert.Equal({"5|1|0|1|道路改良工事|||0", "5|1|1|1|掘削工|土砂|m3|120", "5|1|2|1|盛土工|路体|m3|80", "5|1|3|1|法面整形工|盛土部|m2|45.5",
                      "5|2|0|2|道路改良工事|||0", "5|2|1|2|側溝工|U型300|m|36", "5|2|3|2|舗装工|表層 t=5cm|m2|250"}, rows.ToArray)
    End Sub

    <Fact>
    Public Sub ConvertPdf_DefinitionNamingNoReport_GivesNoRows()
        Dim sDb As String = Path.Combine(Dir, "none.mdb")
        Dim db As New ClassHandleDatabase
        db.CreateDatabase(sDb, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sql", "Work.sql"))
        Assert.False(New ClassPdf(Nothing).ConvertPdf({SamplePdf.Build(Path.Combine(Dir, "none.pdf"))}, WriteDef("' no report", "NOREPORT", ">REPORT", ">>ISREPORT", ">>>VALUE", ">>>>BOOL_True"), sDb))
        Assert.Equal(0, db.ExecuteScalarInteger("SELECT COUNT(*) FROM PdfStreamHead"))
        db.CloseDatabase()
    End Sub

    ' A definition file that cannot be opened ends the reading (no endless loop): no report, False.
    <Fact>
    Public Sub ConvertPdf_MissingDefinition_GivesFalse()
        Dim sPdf As String = SamplePdf.Build(Path.Combine(Dir, "nodef.pdf"))
        Dim bConverted As Boolean = True
        Assert.True(Task.Run(Sub() bConverted = New ClassPdf(Nothing).ConvertPdf({sPdf}, Path.Combine(Dir, "missing.def"), Path.Combine(Dir, "nodef.mdb"))).Wait(60000))
        Assert.False(bConverted)
    End Sub

    ' A row that cannot be written (a USERCODEFORMAT longer than hName's 255 characters) fails the
    ' conversion: False, and the database keeps its rows.
    <Fact>
    Public Sub ConvertPdf_FailedRowWrite_GivesFalse()
        Dim sDb As String = Path.Combine(Dir, "failed.mdb")
        Dim db As New ClassHandleDatabase
        db.CreateDatabase(sDb, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sql", "Work.sql"))
        db.AddNew("PdfStreamHead") : db.AddData("hName", "old") : db.AddUpdate()
        Dim sDef As String = WriteDef(File.ReadAllLines(SampleDef).Concat({"MEISAI", ">REPORT", ">>USERCODEFORMAT", ">>>VALUE", ">>>>STR_'" & New String("x"c, 300) & "'"}).ToArray)
        Assert.False(New ClassPdf(Nothing).ConvertPdf({SamplePdf.Build(Path.Combine(Dir, "failed.pdf"))}, sDef, sDb))
        Assert.Equal("old", db.ExecuteScalarString("SELECT hName FROM PdfStreamHead"))
        db.CloseDatabase()
    End Sub

    ' ISANALYZEPAGE takes its own slot: pages before AnalyzePageBegin are no 明細書.
    <Fact>
    Public Sub SetMdbPdfStreamTjToReportId_AnalyzePageOperatorInAnExpression()
        Dim def As ClassPdfDef = Run(WriteDef("MEISAI", ">REPORT", ">>ISREPORT", ">>>VALUE", ">>>>PROC_ISANALYZEPAGE", ">>>>VALUE_TEXT", ">>>>STR_'明細書'", ">>>>PROC_=", ">>>>PROC_AND"),
                                     Tj(1, "明細書", 50, 40), Tj(2, "明細書", 50, 40))
        mdlPdf.glAnalyzePageBegin = 2 : mdlPdf.glAnalyzePageEnd = 9999
        Assert.True(def.SetMdbPdfStreamTjToReportId())
        Assert.Equal({0, 5}, From r As DataRow In ModuleDataBase.gdtTj.Select("", "PageNo") Select ThatsNullInt(r("ReportId")))
    End Sub

    ' After a block, the page's horizontal lines are looked up (GetLine) with the block's body
    ' start: there the row height from the lines is 0, so the rule gives X 60, not its fallback 450.
    <Fact>
    Public Sub SetMdbStreamTjToMdbStreamHead_LineRuleAfterABlockSeesItsBodyStart()
        Dim def As ClassPdfDef = Run(TableDef("NUM_-1", ">BODYINFO", ">>ROWANALYZEHLINEX", ">>>JOKEN", ">>>>VALUE_ROWHEIGHT", ">>>>NUM_0", ">>>>PROC_=", ">>>JOKEN2", ">>>>BOOL_True", ">>>VALUE2", ">>>>NUM_450"),
                                     Tj(1, "明細書", 50, 40), Tj(1, "名称", 50, 105), Tj(1, "a", 60, 110), Tj(1, "合計", 50, 200), HLine(110), HLine(140))
        mdlPdf.gbInitValueGetLine = True
        Try
            Assert.Equal("a1", Convert(def))
        Finally
            mdlPdf.gbInitValueGetLine = False
        End Try
        Assert.Equal(60D, GetType(ClassPdfDef).GetField("mcRowFromHorizontalLineX", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(def))
    End Sub

    ' One TAB per level; comments, blank and too deep lines are skipped; an unknown keyword keeps
    ' the context above it; a token splits at its first "_" only.
    <Fact>
    Public Sub LoadPdfDefFile_FillsRuleByLevels()
        Dim def As ClassPdfDef = Run(WriteDef("' comment", "MEISAI", ">BODYCOL", ">>HNAME", ">>>VALUE", ">>>>STR_'a_b'", "", ">>UNKNOWN", ">>>>VALUE_TEXT", ">>>>>NUM_1"))
        Dim v As Object = Nothing
        def.GetJokenValue(v)
        Dim tokens(,) As Object = v(5, 5, 24, 2)   'MEISAI, BODYCOL, HNAME, VALUE
        Assert.Equal(2, UBound(tokens, 2))
        Assert.Equal({"STR", "'a_b'", "VALUE", "TEXT"}, {tokens(0, 0), tokens(1, 0), tokens(0, 1), tokens(1, 1)})
    End Sub

    ' The evaluator, through the USERCODEFORMAT rule (its value is the hName of the report's marker
    ' row): the example's operators, the pairs JOKEN/VALUE then JOKEN2/VALUE2, no row when none holds.
    <Fact>
    Public Sub CalcStack_EvaluatesRulePairs()
        Dim def As ClassPdfDef = Run(WriteDef(
            "HYOUSI", ">REPORT", ">>USERCODEFORMAT", ">>>JOKEN", ">>>>STR_'第12号明細書'", ">>>>STR_'*明細書'", ">>>>PROC_LIKE",
            ">>>VALUE", ">>>>NUM_-999", ">>>>CONST_C_KANMA", ">>>>PROC_&", ">>>>NUM_100", ">>>>NUM_5", ">>>>PROC_-", ">>>>PROC_&",
            "KUTIWAKE", ">REPORT", ">>USERCODEFORMAT", ">>>JOKEN", ">>>>BOOL_False", ">>>VALUE", ">>>>STR_'x'",
            ">>>JOKEN2", ">>>>NUM_350", ">>>>NUM_300", ">>>>NUM_400", ">>>>PROC_BETWEEN", ">>>VALUE2", ">>>>STR_'第12号明細書'", ">>>>PROC_NUMINTEXT",
            "UTIWAKE", ">REPORT", ">>USERCODEFORMAT", ">>>JOKEN", ">>>>NUM_5", ">>>>NUM_8", ">>>>NUM_0,0,10,10", ">>>>PROC_INAREA",
            ">>>VALUE", ">>>>CONST_MUSI_ONTHIS", ">>>>NUM_1", ">>>>PROC_+",
            "MEISAI", ">REPORT", ">>USERCODEFORMAT", ">>>JOKEN", ">>>>NUM_1", ">>>>NUM_2", ">>>>PROC_>=", ">>>VALUE", ">>>>STR_'x'"))
        def.SetMdbStreamTjToMdbStreamHead()
        Assert.Equal({"2|-999,95", "3|12", "4|2"}, From r As DataRow In ModuleDataBase.gdtHead.Select("LineNo=-1", "ReportId") Select r("ReportId") & "|" & r("hName"))
    End Sub

    ' ISREPORT LIKE over the page's running text (split items join); ISREPORTNEXT keeps a page
    ' without its own heading in the previous page's report only.
    <Fact>
    Public Sub SetMdbPdfStreamTjToReportId_ClassifiesPages()
        Dim def As ClassPdfDef = Run(WriteDef("MEISAI", ">REPORT", ">>ISREPORT", ">>>VALUE", ">>>>VALUE_TEXTCON", ">>>>STR_'*明細書*'", ">>>>PROC_LIKE",
                                              ">>ISREPORTNEXT", ">>>VALUE", ">>>>VALUE_TEXT", ">>>>STR_'続き'", ">>>>PROC_="),
                                     Tj(1, "明細書", 50, 40), Tj(2, "続き", 50, 40), Tj(3, "その他", 50, 40), Tj(4, "続き", 50, 40), Tj(5, "明", 50, 40), Tj(5, "細書", 62, 40))
        Assert.True(def.SetMdbPdfStreamTjToReportId())
        Assert.Equal({5, 5, 0, 0, 5, 5}, From r As DataRow In ModuleDataBase.gdtTj.Select("", "PageNo,X1") Select ThatsNullInt(r("ReportId")))
    End Sub

    ' Rows of the body (from 110 down; no 合計, so the block is flushed at the report's end) by a
    ' fixed ROWHEIGHT of 20, or (-1) between the horizontal lines crossing X 60 (ROWANALYZEHLINEX);
    ' texts on the body's top edge share line 1.
    <Theory>
    <InlineData("NUM_20", "ax1|b2|c4")>
    <InlineData("NUM_-1", "ax1|b2|c3")>
    Public Sub SetMdbStreamTjToMdbStreamHead_CutsRows(ByVal sRowHeight As String, ByVal sExpected As String)
        Dim def As ClassPdfDef = Run(TableDef(sRowHeight), Tj(1, "明細書", 50, 40), Tj(1, "名称", 50, 105), Tj(1, "a", 60, 110), Tj(1, "x", 100, 110), Tj(1, "b", 60, 145), Tj(1, "c", 60, 170),
                                     HLine(110), HLine(140), HLine(150), HLine(190))
        Assert.Equal(sExpected, Convert(def))
    End Sub

    ' MUSI flags read from the column at X 450-500: 1 ONTHIS drops the line, 2 ONUNDER the lines
    ' below, 4 OFFTHIS keeps its line, 8 OFFUNDER ends ONUNDER after its line, 16 ONTHISFIRST drops it.
    <Fact>
    Public Sub SetMdbStreamTjToMdbStreamHead_AppliesMusiFlags()
        Dim items As New List(Of Object()) From {Tj(1, "明細書", 50, 40), Tj(1, "名称", 50, 105)}
        Dim flags As String() = {"", "1", "2", "", "4", "", "8", "", "16"}
        For i As Integer = 0 To flags.Length - 1
            items.Add(Tj(1, ChrW(AscW("a") + i), 60, 125 + 20 * i))
            If flags(i) <> "" Then items.Add(Tj(1, flags(i), 460, 125 + 20 * i))
        Next
        items.Add(Tj(1, "合計", 50, 310))
        Assert.Equal("a1|c3|e5|h8", Convert(Run(TableDef("NUM_20", ">>MUSI", ">>>JOKEN", ">>>>VALUE_XZ", ">>>>NUM_450", ">>>>NUM_500", ">>>>PROC_BETWEEN", ">>>VALUE", ">>>>VALUE_TEXT"), items.ToArray)))
    End Sub

    ' A 明細書 table: body from 5 below 名称 to 5 below 合計's line start, hName from the text left of X 200.
    Private Shared Function TableDef(ByVal sRowHeight As String, ParamArray sBodyCol As String()) As String
        Return WriteDef({"MEISAI", ">REPORT", ">>ISREPORT", ">>>VALUE", ">>>>VALUE_TEXTCON", ">>>>STR_'*明細書*'", ">>>>PROC_LIKE", ">>BASEPOINTCNTMAX", ">>>VALUE", ">>>>NUM_9",
                         ">BODYINFO", ">>ROWHEIGHT", ">>>VALUE", ">>>>" & sRowHeight, ">>ROWANALYZEHLINEX", ">>>VALUE", ">>>>NUM_60",
                         ">>BASEPOINTSTART", ">>>JOKEN", ">>>>VALUE_TEXT", ">>>>STR_'名称'", ">>>>PROC_=", ">>>VALUE", ">>>>STR_'-999,110'",
                         ">>BASEPOINTEND", ">>>JOKEN", ">>>>VALUE_TEXT", ">>>>STR_'合計'", ">>>>PROC_=", ">>>VALUE", ">>>>NUM_-999", ">>>>CONST_C_KANMA", ">>>>PROC_&", ">>>>VALUE_YZ", ">>>>NUM_5", ">>>>PROC_-", ">>>>PROC_&",
                         ">BODYCOL", ">>HNAME", ">>>JOKEN", ">>>>VALUE_XZ", ">>>>NUM_200", ">>>>PROC_<", ">>>VALUE", ">>>>VALUE_TEXTCON"}.Concat(sBodyCol).ToArray)
    End Function

    ' Each leading ">" is one TAB, so one level down.
    Private Shared Function WriteDef(ParamArray sLines As String()) As String
        Dim sFile As String = Path.Combine(Dir, Guid.NewGuid().ToString("N") & ".def")
        File.WriteAllLines(sFile, sLines.Select(Function(s) New String(ControlChars.Tab, s.Length - s.TrimStart(">"c).Length) & s.TrimStart(">"c)))
        Return sFile
    End Function

    Private Shared Function Tj(ByVal lPage As Integer, ByVal sText As String, ByVal cX As Decimal, ByVal cY As Decimal) As Object()
        Return {lPage, "Tj", sText, cX, cY, cX + 10, cY}
    End Function

    Private Shared Function HLine(ByVal cY As Decimal) As Object()
        Return {1, "S", "", 50D, cY, 500D, cY}
    End Function

    Private Shared Function Run(ByVal sDef As String, ParamArray items As Object()()) As ClassPdfDef
        mdlPdf.gclsPdf = New ClassPdf(Nothing)
        ModuleDataBase.InitDataTables()
        For i As Integer = 0 To items.Length - 1
            ModuleDataBase.gdtTj.Rows.Add(items(i)(0), DBNull.Value, i, items(i)(1), items(i)(2), items(i)(3), items(i)(4), items(i)(5), items(i)(6), 10)
        Next
        Dim def As New ClassPdfDef
        def.LoadPdfDefFile(sDef)
        Return def
    End Function

    ' Classifies and converts; gives "hName LineNo" of the lines.
    Private Shared Function Convert(ByVal def As ClassPdfDef) As String
        def.SetMdbPdfStreamTjToReportId()
        def.SetMdbStreamTjToMdbStreamHead()
        Return String.Join("|", From r As DataRow In ModuleDataBase.gdtHead.Select("LineNo>0", "LineNo") Select CStr(r("hName")) & CStr(r("LineNo")))
    End Function
End Class
