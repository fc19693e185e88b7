Imports System.IO
Imports EldeBex.LpPdf2026
Imports Xunit

' SPECIAL keywords run through ClassPdfDef.SetMdbStreamHeadSpecial on gdtHead rows; the keywords
' come from a definition file read by LoadPdfDefFile. One test per kind of rewrite.
Public Class SpecialTests

    ' Adds a row of report rep: ReportNo no, LineNo line, numbers 0, then the given column/value pairs.
    Private Shared Sub Row(rep As Integer, no As Integer, line As Integer, ParamArray cols() As Object)
        Dim dr As DataRow = ModuleDataBase.gdtHead.NewRow()
        For Each c As DataColumn In ModuleDataBase.gdtHead.Columns
            If c.DataType IsNot GetType(String) Then dr(c) = 0
        Next
        dr("ReportId") = rep : dr("ReportNo") = no : dr("LineNo") = line
        For i = 0 To cols.Length - 1 Step 2
            dr(CStr(cols(i))) = cols(i + 1)
        Next
        ModuleDataBase.gdtHead.Rows.Add(dr)
    End Sub

    ' reportsAndKeywords: report keyword, then its SPECIAL keywords separated by "|", and so on.
    Private Shared Sub RunSpecial(ParamArray reportsAndKeywords() As String)
        Dim def As New Text.StringBuilder
        Dim L = Sub(level As Integer, s As String) def.Append(New String(CChar(vbTab), level) & s & vbLf)
        For r = 0 To reportsAndKeywords.Length - 1 Step 2
            L(0, reportsAndKeywords(r)) : L(1, "REPORT") : L(2, "SPECIAL") : L(3, "VALUE")
            Dim kw = reportsAndKeywords(r + 1).Split("|"c)
            For k = 0 To kw.Length - 1
                If k > 0 Then L(4, "CONST_C_TAB") : L(4, "PROC_&")
                L(4, "CONST_SPECIAL_" & kw(k))
                If k > 0 Then L(4, "PROC_&")
            Next
        Next
        Dim sDef = Path.Combine(Path.GetTempPath(), "special-" & Guid.NewGuid().ToString("N") & ".def")
        File.WriteAllText(sDef, def.ToString())
        Dim cls As New ClassPdfDef()
        cls.LoadPdfDefFile(sDef)
        File.Delete(sDef)
        GetType(ClassPdfDef).GetMethod("SetMdbStreamHeadSpecial", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(cls, Nothing)
    End Sub

    ' "ReportNo.LineNo:col|col..." for the current rows of report rep, in ReportNo, LineNo order.
    Private Shared Function Dump(rep As Integer, cols As String) As String
        Return String.Join(" / ", From r In ModuleDataBase.gdtHead.Select("ReportId=" & rep, "ReportNo,LineNo")
                                  Select $"{r("ReportNo")}.{r("LineNo")}:" & String.Join("|", From c In cols.Split(","c) Select If(IsDBNull(r(c)), "", CStr(r(c)).Replace(vbCrLf, "\n"))))
    End Function

    Public Sub New()
        ModuleDataBase.InitDataTables()
    End Sub

    <Fact>
    Public Sub LevelAndNameMerges()
        Row(4, 1, 1, "Level1", "道路改良", "Level2", "土工", "hStand", "A区間")
        Row(4, 1, 2, "Level3", "掘削", "hUnit", "m3", "Quantity1", 10D)
        Row(4, 1, 3, "hName", "盛土" & vbCrLf & "流用土", "hStand", "購入土除く", "hUnit", "m3")
        Row(4, 1, 4, "Level1", "舗装", "UserCode", 3, "hStand", "B")
        RunSpecial("UTIWAKE", "MERGEKOUSYUSTAND|MERGEKOUSYUTOPLEVEL|京都市内訳書用|佐賀県内訳書用")
        Assert.Equal("1.1:|道路改良 A区間 土工|||| / 1.2:||||掘削| / 1.3:||||盛土|流用土 購入土除く / 1.4:|舗装||||B",
                     Dump(4, "Level0,Level1,Level2,Level3,hName,hStand"))
    End Sub

    <Fact>
    Public Sub RowsFoldedIntoTheRowAbove()
        Row(4, 1, 1, "hName", "側溝")
        Row(4, 1, 2, "hUnit", "m", "Quantity1", 25D)
        Row(4, 1, 3, "hName", "集水桝", "hUnit", "箇所", "Quantity1", 2D)
        Row(4, 1, 4, "hStand", "600×600")
        Row(4, 1, 5)
        RunSpecial("UTIWAKE", "UPPERONLYUNIT|佐賀県内訳書用H22|DELETENULLLINE")
        Assert.Equal("1.1:側溝||m|25 / 1.3:集水桝|600×600|箇所|2", Dump(4, "hName,hStand,hUnit,Quantity1"))
    End Sub

    <Fact>
    Public Sub TempTextMovedToOutlineAndStand()
        Row(4, 1, 0, "hStand", "舗装工", "Temp2", "週休2日")
        Row(4, 1, 1, "Outline1", "A", "Temp1", "単価契約")
        Row(4, 1, 2, "Temp1", "x", "Temp2", "材料持込", "UserCodeType", 6)
        Row(5, 1, 1, "Outline1", "B", "Temp2", "再生材")
        RunSpecial("UTIWAKE", "高山市週休２日|高山市内訳表2", "MEISAI", "MERGETEMP2OUTLINE")
        Assert.Equal("1.0:舗装工 週休2日||| / 1.1:|A 単価契約|| / 1.2:|材料持込||", Dump(4, "hStand,Outline1,Temp1,Temp2"))
        Assert.Equal("1.1:B 再生材|", Dump(5, "Outline1,Temp2"))
    End Sub

    <Fact>
    Public Sub UnitAndExpenseRowsOfTheBreakdown()
        Row(4, 1, 1, "hName", "仮設工", "hUnit", "１式")
        Row(4, 1, 2, "hName", "安全費", "hUnit", "一式", "Quantity1", 2D)
        Row(4, 1, 3, "Level2", "現場管理費")
        Row(4, 1, 4, "hName", "一般管理費 等")
        RunSpecial("UTIWAKE", "秋田県一式内訳用|農政水産部内訳書用")
        Assert.Equal("1.1:仮設工|式|1 / 1.2:安全費|式|2", Dump(4, "hName,hUnit,Quantity1"))
    End Sub

    ' With no UserCodeType row, the heading field is taken from the first 式 row, not a line.
    <Fact>
    Public Sub HeadingFieldFromTheLumpSumRow()
        Row(4, 1, 1, "Level1", "土工", "hUnit", "式")
        Row(4, 1, 2, "hName", "掘削", "hUnit", "m3", "Temp1", "土砂")
        RunSpecial("UTIWAKE", "宮崎市内訳書工種名")
        Assert.Equal("1.1:土工| / 1.2:掘削|土砂", Dump(4, "hName,Level3"))
    End Sub

    ' The quantity follows the linked heading's hStand end in Temp1; Temp1 without it keeps Quantity1.
    <Fact>
    Public Sub QuantityReadAfterTheHeadingStand()
        Row(6, 1, 0, "hStand", "10m当り", "UserCode", 1, "UserCodeType", 6)
        Row(6, 2, 0, "hStand", "式", "UserCode", 2, "UserCodeType", 6)
        Row(4, 1, 1, "Quantity1", 7D, "Temp1", "12.5", "UserCode", 1, "UserCodeType", 6)
        Row(4, 1, 2, "Quantity1", 7D, "Temp1", "式25", "UserCode", 2, "UserCodeType", 6)
        Row(4, 1, 3, "Quantity1", 7D, "Temp1", "当り25.5", "UserCode", 1, "UserCodeType", 6)
        RunSpecial("UTIWAKE", "久御山町数量補正")
        Assert.Equal("1.1:7| / 1.2:25| / 1.3:25.5|", Dump(4, "Quantity1,Temp1"))
    End Sub

    ' A package head of quantity 0 scales nothing; one of 2.5 scales its linked lines by 2.5.
    <Fact>
    Public Sub PackageHeadQuantityZeroOrFractional()
        Row(8, 1, 0, "hName", "A", "hUnit", "m", "Quantity1", 0D, "UserCode", 1, "UserCodeType", 8)
        Row(8, 2, 0, "hName", "B", "hUnit", "m", "Quantity1", 2.5D, "UserCode", 2, "UserCodeType", 8)
        Row(5, 1, 1, "hUnit", "m", "Quantity1", 3D, "UserCode", 1, "UserCodeType", 8)
        Row(5, 1, 2, "hUnit", "m", "Quantity1", 3D, "UserCode", 2, "UserCodeType", 8)
        RunSpecial("DAIKA3", "Package熊本市2025")
        Assert.Equal("1.1:m|3 / 1.2:m|7.5", Dump(5, "hUnit,Quantity1"))
    End Sub

    ' A condition row's Level0 line without its Level1 line is gathered too.
    <Fact>
    Public Sub PackageConditionLineWithoutItsPair()
        Row(8, 1, 0, "hName", "P")
        Row(8, 1, 1, "hName", "積算単価")
        Row(8, 1, 2, "Level0", "A=厚さ" & vbCrLf & "B=幅", "Level1", "5cm")
        RunSpecial("DAIKA3", "Package富山2021")
        Assert.Equal("1.0:A=厚さ 5cm\nB=幅 ", Dump(8, "Temp2").Split({" / "}, StringSplitOptions.None)(0))
    End Sub

    ' A package head without hStand takes no other item's text as its name.
    <Fact>
    Public Sub PackageHeadsNamedFromTheirOwnItem()
        Row(8, 1, 0, "hName", "A", "UserCode", 1)
        Row(8, 1, 1, "hName", "a1", "Temp2", "x")
        Row(8, 2, 0, "hName", "B", "hStand", "B規格", "UserCode", 2)
        RunSpecial("DAIKA3", "Package三重2021")
        Assert.Equal("1.0:|A=\na1=x / 2.0:B規格\nB=|B=", Dump(8, "hName,Temp2"))
    End Sub

    ' A Temp2 condition line with a leading space keeps its last digit as a fragment of the level text.
    <Fact>
    Public Sub ConditionLineWithASpace()
        Row(8, 1, 0, "hName", "P")
        Row(8, 1, 1, "hName", "計")
        Row(8, 1, 2, "Level0", "車線 12本", "Temp2", " 12")
        RunSpecial("DAIKA3", "Condition京都2021")
        Assert.Equal("1.0:車線 12 本", Dump(8, "Temp2"))
    End Sub

    ' Rows renumbered from 代価2 are not merged with a 代価3 report that had their new number.
    <Fact>
    Public Sub ReportsRenumberedWithoutMerging()
        Row(7, 1, 0, "hName", "A", "UserCode", 1)
        Row(7, 1, 1, "hName", "a1")
        Row(8, 1, 0, "hName", "B", "UserCode", 2)
        Row(8, 1, 1, "hName", "b1")
        RunSpecial("DAIKA3", "福井県工事設計書")
        Assert.Equal("1.0:A / 1.1:a1 / 2.0:B / 2.1:b1", Dump(8, "hName"))
    End Sub

    ' Handlers with no error trap of their own, run by themselves: through a keyword their
    ' exception ends in SetMdbStreamHeadSpecial's error box. A 合計 line "2.5m" gives the head its
    ' quantity; the Nara handlers pass a report with no rows.
    <Fact>
    Public Sub HandlersWithoutErrorTrap()
        Row(7, 1, 0, "hUnit", "m")
        Row(7, 1, 1, "hStand", "合計", "Outline1", "算出数量2.5m")
        RunHandler("SetMdbStreamHeadSpecialMiyazakikenNouValUnit", 7)
        RunHandler("SetMdbStreamHeadSpecialPackageNara2025", 8)
        RunHandler("SetMdbStreamHeadSpecialConditionNara2025", 8)
        Assert.Equal("1.0:0|2.5 / 1.1:1|0", Dump(7, "Musi,Quantity1"))
    End Sub

    Private Shared Sub RunHandler(sName As String, rep As Integer)
        Dim f = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        GetType(ClassPdfDef).GetMethod(sName, f).Invoke(New ClassPdfDef(), {[Enum].ToObject(GetType(ClassPdfDef).GetNestedType("EnumReport", Reflection.BindingFlags.NonPublic), rep)})
    End Sub

    <Fact>
    Public Sub CodesLinkedToBlocks()
        Row(4, 1, 1, "hName", "掘削", "hUnit", "１式", "Temp1", "土砂")
        Row(4, 1, 2, "hName", "運搬", "hStand", "DID", "Temp2", "10km")
        Row(8, 1, 0, "hName", "舗装P", "UserCode", 5)
        Row(5, 1, 1, "UserCode", 5, "UserCodeType", 7)
        Row(5, 1, 2, "UserCode", 6, "UserCodeType", 7)
        RunSpecial("UTIWAKE", "栃木県数量総括表", "DAIKA3", "大田原市施工パッケージ")
        Assert.Equal("1.1:1|6|式|1|土砂 / 1.2:2|6||0|DID\n10km", Dump(4, "UserCode,UserCodeType,hUnit,Quantity1,hStand"))
        Assert.Equal("1.1:8 / 1.2:7", Dump(5, "UserCodeType"))
    End Sub

    ' An item's own lines become a block it links to: KOKUDOKOUSTUUSYOU from Temp1-3 (report Head),
    ' 岡山市内訳書用 from the "[内訳]" text of Temp1 (a new 代価2 block above the existing ones).
    <Fact>
    Public Sub ItemLinesBuiltIntoBlocks()
        Row(3, 1, 1, "hName", "区画線", "hUnit", "式", "Quantity1", 1D, "Temp1", "実線" & vbCrLf & "破線", "Temp2", "m" & vbCrLf & "m", "Temp3", "100" & vbCrLf & "50")
        Row(7, 1, 0, "hName", "既存", "UserCode", 3)
        Row(4, 1, 1, "hName", "標示工", "hUnit", "式", "Quantity1", 1D, "PageNo", 1, "Temp1", "[内訳]1式当り" & vbCrLf & "矢印 一式" & vbCrLf & "文字 100 m")
        RunSpecial("KUTIWAKE", "KOKUDOKOUSTUUSYOU", "UTIWAKE", "岡山市内訳書用")
        Assert.Equal("1.1:1|6|", Dump(3, "UserCode,UserCodeType,Temp1"))
        Assert.Equal("1.0:区画線|式|1|1 / 1.1:実線|m|100|2 / 1.2:破線|m|50|3 / 2.0:実線|m|1|2 / 3.0:破線|m|1|3",
                     Dump(6, "hName,hUnit,Quantity1,UserCode"))
        Assert.Equal("1.1:4|7|", Dump(4, "UserCode,UserCodeType,Temp1"))
        Assert.Equal("1.0:既存||0|3 / 2.0:標示工|式|1|4 / 2.1:矢印|式|1|4 / 2.2:文字|m|100|4", Dump(7, "hName,hUnit,Quantity1,UserCode"))
    End Sub

    ' Continuation rows join their own item: the tagged part (after ;sep;) of the lower row is kept
    ' when the upper one has none (report 3); a row with text only in Temp2 goes to the item right
    ' above it, not to an earlier one (report 4).
    <Fact>
    Public Sub KokudoContinuationRowsJoinTheirItem()
        Row(3, 1, 1, "Level1", "工種")
        Row(3, 1, 2, "Temp1", "a")
        Row(3, 1, 3, "Temp1", "b;sep;1,2" & vbCrLf)
        Row(4, 1, 1, "Level1", "A")
        Row(4, 1, 2, "Temp1", "a2")
        Row(4, 1, 3, "Level1", "B")
        Row(4, 1, 4, "Temp2", "本")
        RunSpecial("KUTIWAKE", "KOKUDOKOUSTUUSYOU", "UTIWAKE", "KOKUDOKOUSTUUSYOU")
        Assert.Equal("1.1:a\nb;sep;1,92", Dump(3, "Temp1"))
        Assert.Equal("1.1:a2| / 1.3:|本", Dump(4, "Temp1,Temp2"))
    End Sub

    ' LEVEL3TONAME leaves ReportNo 0; NAMETOSTANDNOUNIT empties the row whose text it folded up,
    ' not the quantity row between; CONVERTSAMENUMBERBEFORE keeps the code of a same-named head.
    <Fact>
    Public Sub NamesAndCodesRewrittenOnlyWhereMeant()
        Row(5, 0, 1, "hName", "総括")
        Row(5, 1, 1, "Level3", "掘削")
        Row(4, 1, 1, "Level1", "土工", "hUnit", "式")
        Row(4, 1, 2, "hName", "掘削", "Quantity1", 10D)
        Row(4, 1, 3, "hName", "B", "hStand", "C")
        Row(6, 1, 0, "hName", "A", "UserCode", 1, "UserCodeType", 6)
        Row(6, 2, 0, "hName", "B", "UserCode", 2, "UserCodeType", 6)
        Row(6, 3, 0, "hName", "A", "UserCode", 1, "UserCodeType", 6)
        Row(6, 4, 0, "hName", "C", "UserCode", 3, "UserCodeType", 6)
        RunSpecial("MEISAI", "LEVEL3TONAME", "UTIWAKE", "NAMETOSTANDNOUNIT", "DAIKA1", "CONVERTSAMENUMBERBEFORE")
        Assert.Equal("0.1:総括 / 1.1:掘削", Dump(5, "hName"))
        Assert.Equal("1.1:|BC / 1.2:掘削| / 1.3:|", Dump(4, "hName,hStand"))
        Assert.Equal("1.0:1 / 2.0:2 / 3.0:1 / 4.0:3", Dump(6, "UserCode"))
    End Sub

    ' Package宮崎市2025: a head of 2.5 scales its lines by 2.5, a head with no quantity leaves them;
    ' after 【端数調整】 a [条件] row whose text is all in Temp2 still reaches the head's Temp2.
    <Fact>
    Public Sub PackageMiyazakisiScalesLinesAndGathersConditions()
        Row(8, 1, 0, "hName", "舗装P", "hUnit", "m2", "Quantity1", 2.5D, "UserCode", 1, "UserCodeType", 8)
        Row(8, 1, 1, "hName", "【端数調整】")
        Row(8, 1, 2, "Temp1", "[条件]", "Temp2", "厚さ 5cm")
        Row(8, 2, 0, "hName", "区画線P", "hUnit", "m", "UserCode", 2, "UserCodeType", 8)
        Row(5, 1, 1, "Quantity1", 3D, "UserCode", 1, "UserCodeType", 8)
        Row(5, 1, 2, "Quantity1", 4D, "UserCode", 2, "UserCodeType", 8)
        RunSpecial("DAIKA3", "Package宮崎市2025")
        Assert.Equal("1.1:7.5 / 1.2:4", Dump(5, "Quantity1"))
        Assert.Equal("1.0:厚さ 5cm / 1.1: / 1.2: / 2.0:", Dump(8, "Temp2"))
    End Sub

    ' Package熊本H28 records a full-width line code such as Ｋ１ half-width in the head's Outline1.
    <Fact>
    Public Sub PackageKumamotoH28RecordsCodesHalfWidth()
        Row(8, 1, 0, "Outline1", "［構成比］機械：10%労務：90%")
        Row(8, 1, 1, "Outline1", "Ｋ１", "Quantity1", 5D)
        RunSpecial("DAIKA3", "Package熊本H28")
        Assert.EndsWith("K1:5,", CStr(ModuleDataBase.gdtHead.Select("ReportId=8 AND LineNo=0")(0)("Outline1")))
    End Sub

    ' A package head for 10 units scales its linked lines (by UserCode/UserCodeType) and keeps its unit.
    <Fact>
    Public Sub PackageHeadScalesLinkedLines()
        Row(8, 1, 0, "hName", "区画線P", "hUnit", "m", "Quantity1", 10D, "UserCode", 1, "UserCodeType", 8)
        Row(8, 1, 1, "hName", "【機械】", "Quantity1", 40D)
        Row(5, 1, 1, "hName", "区画線P", "Quantity1", 3D, "UserCode", 1, "UserCodeType", 8)
        RunSpecial("DAIKA3", "Package京都2019")
        Assert.Equal("1.0:m|10|K:40,", Dump(8, "hUnit,Quantity1,Outline1").Split({" / "}, StringSplitOptions.None)(0))
        Assert.Equal("1.1:m|30", Dump(5, "hUnit,Quantity1"))
    End Sub

    ' Rows after 積算単価 up to a ＊＊＊＊＊ row are condition text for the package head's Temp2; a head
    ' with none gets 条件なし. The first head of the report takes part too.
    <Fact>
    Public Sub PackageConditionsGatheredIntoHeadTemp2()
        Row(8, 1, 0, "hName", "舗装P")
        Row(8, 1, 1, "hName", "表層", "Temp2", "材料")
        Row(8, 1, 2, "Temp2", "積算単価")
        Row(8, 1, 3, "Temp2", "厚さ  5cm")
        Row(8, 1, 4, "Temp2", "＊＊＊＊＊")
        Row(8, 2, 0, "hName", "区画線P")
        RunSpecial("DAIKA3", "Package山梨2022")
        Assert.Equal("1.0:厚さ 5cm / 1.1: / 2.0:条件なし", Dump(8, "Temp2"))
    End Sub

    ' Package and condition text of a block: a head's quantity scales its linked lines, condition
    ' lines fold into the head's Temp2, same-code heads with other names get new codes.

    ' 2.5 scales the linked lines by 2.5; a head with quantity 0 leaves its lines as they are.
    <Fact>
    Public Sub PackageHeadScalesByFractionAndNotByZero()
        Row(8, 1, 0, "hName", "区画線P", "hUnit", "m", "Quantity1", 2.5D, "UserCode", 1, "UserCodeType", 8)
        Row(8, 2, 0, "hName", "舗装P", "hUnit", "m2", "Quantity1", 0D, "UserCode", 2, "UserCodeType", 8)
        Row(5, 1, 1, "Quantity1", 4D, "UserCode", 1, "UserCodeType", 8)
        Row(5, 1, 2, "Quantity1", 3D, "UserCode", 2, "UserCodeType", 8)
        RunSpecial("DAIKA3", "Package京都2019")
        Assert.Equal("1.1:m|10.0 / 1.2:|3", Dump(5, "hUnit,Quantity1"))
    End Sub

    ' A condition line whose first Temp2 line holds Level1 and Level3 but not Level0 keeps its text.
    <Fact>
    Public Sub PackageConditionFirstLineWithoutLevel0()
        Row(8, 1, 0, "Outline1", "施工P(機10%,労30%,材50%,市10%)")
        Row(8, 1, 1, "Musi", 32, "Level0", "基礎", "Level1", "型枠", "Level3", "A", "Temp2", "型枠 A" & vbCrLf & "基礎")
        RunSpecial("DAIKA3", "Package茨城2021")
        Assert.Equal("1.0:型枠A\n基礎 / 1.1:", Dump(8, "Temp2"))
    End Sub

    ' A value read with a trailing space loses its unit as one without: "10m " as "10m".
    <Fact>
    Public Sub ConditionValueWithTrailingSpace()
        Row(8, 1, 0, "hName", "舗装P")
        Row(8, 1, 1, "hName", "計")
        Row(8, 1, 2, "Level0", "延長10m", "Temp1", "延長", "Temp2", "10m ")
        RunSpecial("DAIKA3", "Condition熊本市2025")
        Assert.Equal("1.0:延長 10 m", Dump(8, "Temp2"))
    End Sub

    ' Code 5 has two names: 舗装A's rows (not named as the first head) get a new code; a linked
    ' row with no name keeps 5.
    <Fact>
    Public Sub SameCodeOtherNameGetsNewCode()
        Row(6, 1, 0, "hName", "区画線", "UserCode", 6, "UserCodeType", 6)
        Row(6, 2, 0, "hName", "舗装A", "UserCode", 5, "UserCodeType", 6)
        Row(6, 3, 0, "hName", "舗装B", "UserCode", 5, "UserCodeType", 6)
        Row(6, 4, 0, "hName", "側溝", "UserCode", 7, "UserCodeType", 6)
        Row(4, 1, 1, "hName", "舗装A", "UserCode", 5, "UserCodeType", 6)
        Row(4, 1, 2, "UserCode", 5, "UserCodeType", 6)
        RunSpecial("DAIKA1", "CONVERTSAMENUMBERBEFORE")
        Assert.Equal("1.0:6 / 2.0:8 / 3.0:5 / 4.0:7", Dump(6, "UserCode"))
        Assert.Equal("1.1:8 / 1.2:5", Dump(4, "UserCode"))
    End Sub
End Class
