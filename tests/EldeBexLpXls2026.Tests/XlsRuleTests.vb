Imports Xunit

''' <summary>The rules the converters rest on, beyond what the job tests show.</summary>
Public Class XlsRuleTests

    ' Dispatch is by sheet name: with 設計書鏡 and both 単価表 sheets missing and an unknown sheet
    ' added, only the markers and the 内訳表 lines are written, and the conversion returns 0; a
    ' workbook of one unknown sheet gives the markers alone. (.xlsx, where the job test loads .xls.)
    <Fact> Public Sub MissingAndUnknownSheetsGiveNoRows()
        Dim sItems() As String = XlsJobTests.BookToMdbBook.SkipWhile(Function(s) s <> "内訳表").TakeWhile(Function(s) s <> "単価表（施工単価）").Concat({"メモ", "0|0|x"}).ToArray
        Dim rows As List(Of String) = Convert("XlsBookToMdbImporter", ".xlsx", sItems)
        Assert.Equal(9, rows.Count)
        Assert.All(rows.Take(4), Sub(r) Assert.Contains("UserCodeFormat", r))
        Assert.All(rows.Skip(4), Sub(r) Assert.StartsWith("4/1/", r))
        Assert.Equal(rows.Take(4), Convert("XlsBookToMdbImporter", ".xlsx", {"メモ", "0|0|x"}))
    End Sub

    ' With "Lv1".."Lv4" in G1 the levels come from the markers, not the indent; a row with a
    ' leading space is a detail that takes the Lv4 heading's unit and quantity unless the heading
    ' is 1 式 and the detail has its own; a plain row without a marker is skipped and clears them.
    <Fact> Public Sub LevelMarkersInEstimate()
        Assert.Equal({"4/1/1/1 0|道路改良|||||||0|0|0", "4/1/2/1 0||道路土工||||||0|0|0", "4/1/3/1 0|||掘削工|||||0|0|0",
            "4/1/4/1 0||||土工||||0|0|0", "4/1/5/1 0|||||掘削||m3|1200|0|0", "4/1/6/1 0|||||整地||式|1|0|0",
            "4/1/8/1 0|||||運搬|||0|0|0"}, Convert("XlsEstimateImporter", ".xlsx", {"工事費内訳書",
            "6|1|道路改良", "6|6|Lv1", "10|1|道路土工", "10|6|Lv2", "14|1|掘削工", "14|6|Lv3",
            "18|1|土工", "18|6|Lv4", "21|2|1", "21|3|式",
            "22|1| 掘削", "25|2|1200", "25|3|m3", "26|1| 整地",
            "30|1|小計", "34|1| 運搬", "44|0|-"}).Skip(5))
    End Sub

    ' Sheets of one kind (内訳書, 単価表, 施工パッケージ): a later sheet with a new code starts the next
    ' table (next ReportNo, its own header); one with the same code continues the table (lines go on, no second header).
    <Fact> Public Sub ContinuationSheets()
        Dim sItems As New List(Of String)
        For Each s As String In {"1", "2", "2"}
            sItems.AddRange({"内訳書" & sItems.Count, "5|4|掘削" & s, "6|2|内" & s & "号", "9|9|単位", "11|2|^項目" & s, "12|8|m3", "13|11|10", "14|2|^", "16|0|-"})
            sItems.AddRange({"単価表" & sItems.Count, "4|1|単-" & s, "16|2|^項目" & s, "18|0|-"})
            sItems.AddRange({"単価表" & sItems.Count, "2|9|施工パッケージ", "4|1|単-" & s, "16|2|^項目" & s, "18|0|-"})
        Next
        Assert.Equal({"6/1/0/1", "6/1/1/1", "7/1/0/2", "7/1/1/2", "8/1/0/3", "8/1/1/3", "6/2/0/4", "6/2/1/4", "7/2/0/5", "7/2/1/5", "8/2/0/6", "8/2/1/6",
            "6/2/3/6", "7/2/2/7", "8/2/2/8"}, Convert("XlsDbConverter", ".xlsx", sItems.ToArray).Skip(3).Select(Function(r) r.Split(" "c)(0)))
    End Sub

    ' A blank record slot below the detail indent is not saved; a 施工Ｐ単価表 sheet fills eDaika5,
    ' the type its "Ｐ N号" references carry; each further 単価表 sheet's table takes the next ReportNo.
    <Fact> Public Sub EstimateSlotsAndTableSheets()
        Assert.Equal({"4/1/1/1 0|||||掘削||m3|1|5|10", "4/1/3/1 0|||||盛土||m3|2|4|9",
            "10/1/0/1 0|||||掘削||m3|1|5|10", "10/1/1/1 0|||||機械||式|1|0|0",
            "9/1/0/1 0|||||盛土||m3|1|4|9", "9/1/1/1 0|||||運転||h|1|0|0",
            "9/2/0/1 0|||||整地||m2|1|6|9", "9/2/1/1 0|||||作業員||人|1|0|0"}, Convert("XlsEstimateImporter", ".xlsx", {"本工事費内訳書",
            "6|1|        掘削", "9|2|1", "9|3|m3", "8|6|Ｐ 5号", "14|1|        盛土", "17|2|2", "17|3|m3", "16|6|単 4号", "18|1|直接工事費計", "44|0|-",
            "施工Ｐ単価表", "2|1|Ｐ 5号|掘削P", "3|7|1 m3", "6|1|機械", "9|2|1", "9|3|式", "10|1|計", "40|0|-",
            "単価表(1)", "2|1|単 4号|盛土", "3|7|1 m3", "6|1|運転", "9|2|1", "9|3|h", "10|1|計", "40|0|-",
            "単価表(2)", "2|1|単 6号|整地", "3|7|1 m2", "6|1|作業員", "9|2|1", "9|3|人", "10|1|計", "40|0|-"}).Skip(5))
    End Sub

End Class
