Imports EldeBex.LpSpe2026b
Imports Xunit

''' <summary>The rules MakePlantValData and GetCriPriceCalc rest on.</summary>
Public Class SpeRuleTests
    Implements IDisposable
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Runs after each test and closes and removes that test's sample databases.
        CloseSpe()
    End Sub

    <Fact> Public Sub MakePlantValData_AppliesEachPlanttableOperation()
        Dim spe As ClassSpecialB = OpenSpe()
        ' A replace, B insert, C delete, D add, E multiply (then labour quantities rounded to 2 places)
        Dim sCode As String = spe.MakePlantValData(BASE, "90499", "ABCDE")
        Assert.Equal(BASE & New String("0"c, 21) & "62", sCode)
        Assert.Equal("|A B C D E|0,0,0,0,0,0,0,0", ValRow(sCode).Substring(4))
        Assert.Equal("8100000003 0.5,8100000001 1.33,1405000002 5.5,0000000003 1,0000000001 0,0000000100 0", ValLines(sCode))
        sCode = spe.MakePlantValData(BASE, "90499", "")
        Assert.Equal(BASE & New String("0"c, 23), sCode)
        Assert.Equal("8100000001 1,8100000002 2,1405000001 3,0000000003 1,0000000001 0,0000000100 0", ValLines(sCode))
    End Sub

    <Fact> Public Sub MakePlantValData_KeepsEachLinesQuantity2()
        Dim spe As ClassSpecialB = OpenSpe()
        Dim sCode As String = spe.MakePlantValData(BASE, "90410", "支柱あり")
        ' The saved record has no line 2 (its IDs have a gap) and 机積 quantities on the others.
        gclsDbVal.Execute("DELETE FROM Val904s WHERE ID=2 AND length(ValCode)=35;")
        gclsDbVal.Execute("UPDATE Val904s SET Quantity2=ID WHERE length(ValCode)=35;")
        spe.MakePlantValData(BASE, "90410", "支柱あり")
        Assert.Equal("1,0,3,4,5,6,7", String.Join(",", gclsDbVal.DataTable("SELECT Quantity2 FROM Val904s WHERE ValCode=@p0 ORDER BY ID;", sCode).Rows.Cast(Of DataRow).Select(Function(r) r(0))))
    End Sub

    <Fact> Public Sub GetCriPriceCalc_FollowsCompareKindAndRounding()
        Dim spe As ClassSpecialB = OpenSpe()
        Dim sKinds As New List(Of String)
        Dim calc = Function(eKind As genumCriUseHikaku, cS As Decimal, cK As Decimal) As String
                       gUseCriNo(genumUseCriKindIndex.eSizai, 0).CompareKind = eKind
                       Dim sKind As String = ""
                       Return spe.GetCriPriceCalc("1405000001", cS, cK, genumUseCriKindIndex.eSizai, 0, sKind) & sKind
                   End Function
        ' Average with one price 0 takes the other price and that book's kind, as the last two
        ' results show.
        Assert.Equal("100安値,120高値,100資料,120物価,100資料,120物価",
                     String.Join(",", calc(genumCriUseHikaku.eLower, 100, 120), calc(genumCriUseHikaku.eHigher, 100, 120), calc(genumCriUseHikaku.eSekisan, 100, 120),
                                 calc(genumCriUseHikaku.eKensetu, 100, 120), calc(genumCriUseHikaku.eAverage, 100, 0), calc(genumCriUseHikaku.eAverage, 0, 120)))
        ' The average is rounded by the row for its size (1000-9999: row 2) ...
        With gUseCriNo(genumUseCriKindIndex.eSizai, 0)
            .nCriRound(2).nPos = -1
            Dim sRound As String = ""
            For Each eMethod As genumCriRoundMethod In {genumCriRoundMethod.eRoundDown, genumCriRoundMethod.eRound, genumCriRoundMethod.eRoundUp}
                .nCriRound(2).nMethod = eMethod
                ' (1234 + 1237) / 2 = 1235.5. With position -1 for the 1000 to 9999 row, rounding
                ' down gives 1230, while plain rounding and rounding up give 1240.
                sRound &= calc(genumCriUseHikaku.eAverage, 1234, 1237) & " "
            Next
            Assert.Equal("1230平均 1240平均 1240平均 ", sRound)
            ' ... and bExpandDigit keeps the digits of the more detailed price (12.5: one decimal).
            .nCriRound(4).nPos = 0
            ' (12.5 + 13) / 2 = 12.75. Row 4 with position 0 gives 12. With bExpandDigit set it
            ' keeps the one decimal of 12.5 and gives 12.7.
            Assert.Equal("12平均", calc(genumCriUseHikaku.eAverage, 12.5D, 13))
            .bExpandDigit = True
            Assert.Equal("12.7平均", calc(genumCriUseHikaku.eAverage, 12.5D, 13))
        End With
        gbCriExistKensetu = False
        ' With no 建設 book the 物価 choice falls back to the 資料 price, 100, and the kind stays empty.
        Assert.Equal("100", calc(genumCriUseHikaku.eKensetu, 100, 120))
    End Sub

    <Fact> Public Sub Fract_EffectCountsTheDigitsOfANegativeAmount()
        OpenSpe()
        ' EFFECT2 keeps two significant digits, so 12345 gives 12000, and the minus sign is not
        ' counted as a digit.
        Assert.Equal("12000 -12000", Fract(12345, "EFFECT2") & " " & Fract(-12345, "EFFECT2"))
    End Sub
End Class
