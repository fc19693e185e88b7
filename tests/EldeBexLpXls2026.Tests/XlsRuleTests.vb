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

End Class
