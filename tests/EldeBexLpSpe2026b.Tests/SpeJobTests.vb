Imports C1.Win.C1FlexGrid
Imports EldeBex.LpSpe2026b
Imports Xunit

''' <summary>One test per job of ClassSpecialB, on the sample databases.</summary>
Public Class SpeJobTests
    Implements IDisposable
    ''' <summary>
    ''' xUnit builds a new instance for each test and disposes it afterwards, so CloseSpe runs after
    ''' every test here: it closes the four databases OpenSpe opened and deletes its folder, and
    ''' each test starts on fresh sample databases.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        CloseSpe()
    End Sub

    <Fact> Public Sub ShowSpecialForm_HiddenMakesTheValueAndNoBaseRowIsACalcError()
        Dim spe As ClassSpecialB = OpenSpe()
        Dim nResult As Integer = -9
        Dim sCode As String = spe.ShowSpecialForm("90410", "", "", "", Nothing, False, False, "", "支柱あり", nResult)
        ' The returned code is BASE followed by 23 characters, 22 zeros and a last digit set by
        ' the option text: 2 for 支柱あり here, 4 for 客土 in the MakePlantValData test and 6 for 客土支柱あり
        ' in the visible test.
        Assert.Equal(BASE & New String("0"c, 22) & "2", sCode)
        Assert.Equal(0, nResult)
        Assert.Equal("高木植栽|支柱あり|0,3.00,0,0,0,0,0,0", ValRow(sCode))
        ' ValLines lists the saved lines in ID order, so this also pins the line order the save
        ' writes.
        Assert.Equal("8100000001 0.5,8100000002 0.2,1405000001 10,0000000004 1,0000000003 1,0000000001 0,0000000100 0", ValLines(sCode))
        Dim sCount As String = "SELECT (SELECT COUNT(*) FROM Val904)+(SELECT COUNT(*) FROM Val904s);"
        ' The count is kept as Object so the later Assert.Equal compares two values of the same
        ' boxed type from the same query.
        Dim nRows As Object = gclsDbVal.DataTable(sCount).Rows(0)(0)
        ' No value row to calculate the book condition from: 帳票印刷時の計算エラー, no code.
        Assert.Equal("", spe.ShowSpecialForm("90420", "", "", "", Nothing, False, False, "", "支柱あり", nResult))
        Assert.Equal(-2, nResult)
        ' An unchanged total of Val904 and Val904s rows shows that the failed call wrote neither a
        ' record nor any lines.
        Assert.Equal(nRows, gclsDbVal.DataTable(sCount).Rows(0)(0))
        spe.CloseSpeForm()
    End Sub

    <Fact> Public Sub ShowSpecialForm_VisibleShowsThePricesAndOkReturnsTheValue()
        Dim spe As ClassSpecialB = OpenSpe()
        Dim sGrid As String = ""
        ' OnForm is set up before the modal ShowSpecialForm call, so its timer finds the form
        ' while the call is blocked. The callback reads rows 1 to 3, taking columns 2 and 7 for
        ' the first two rows and columns 3 and 7 for the third, then presses OK.
        OnForm("FormSpe", Sub(f)
                              Dim g As C1FlexGrid = f.Controls.OfType(Of C1FlexGrid).Single
                              sGrid = g(1, 2) & " " & g(1, 7) & "," & g(2, 2) & " " & g(2, 7) & "," & g(3, 3) & " " & g(3, 7)
                              f.AcceptButton.PerformClick()
                          End Sub)
        Assert.Equal(BASE & New String("0"c, 22) & "6", spe.ShowSpecialForm("90410", "", "", "", Nothing, True, False, "", "客土支柱あり"))
        ' The third row shows a plant name in column 3 where the first two rows show a code in
        ' column 2.
        Assert.Equal("8100000001 20000,1405000001 16000,クスノキ 9000", sGrid)
        spe.CloseSpeForm()
        Dim nResult As Integer
        ' Cancel makes ShowSpecialForm return "" with a non-zero nResult. Only that nResult is not
        ' 0 is checked, not its value.
        OnForm("FormSpe", Sub(f) f.CancelButton.PerformClick())
        Assert.Equal("", spe.ShowSpecialForm("90410", "", "", "", Nothing, True, False, "", "", nResult))
        Assert.NotEqual(0, nResult)
        spe.CloseSpeForm()
    End Sub

    <Fact> Public Sub UserOptionBox_ItemsAddedWithoutClearCanBeChosenOnce()
        ' The ClassSpecialB is not used here. OpenSpe is still needed so that Dispose has
        ' databases and a folder to close.
        OpenSpe()
        Using f As New Form, box As New userOptionBox
            Dim nClicks As Integer
            AddHandler box.ButtonClick, Sub(s, e) nClicks += 1
            f.Controls.Add(box)
            box.AddItem("なし")
            box.AddItem("客土")
            f.Show()
            Dim opt As RadioButton = box.Controls.OfType(Of RadioButton).Single(Function(o) o.Text = "客土")
            opt.PerformClick()
            ' ListIndex is zero-based, so the second item added, 客土, gives 1, and the single
            ' ButtonClick shows that one click raises one event.
            Assert.Equal("True 1 1", opt.Enabled & " " & nClicks & " " & box.ListIndex)
        End Using
    End Sub

    <Fact> Public Sub GetSpeCodeValCode_FillsFromHistoryOrDatabase()
        Dim spe As ClassSpecialB = OpenSpe()
        Dim sSpe As String = "", sVal As String = "", sHistory As String = "000000000000904100000000000000000000010000000000000000"
        ' Both codes are empty, so both are taken from the history string. The expected pair shows
        ' which parts of it are copied.
        spe.GetSpeCodeValCode(sSpe, sVal, sHistory)
        Assert.Equal("904100000000|10000000000000000", sSpe & "|" & sVal)
        ' A value code of 29 characters or more holds the special code at 18 to 29.
        sSpe = "" : sVal = "10000000000000000904100000000" : sHistory = ""
        spe.GetSpeCodeValCode(sSpe, sVal, sHistory)
        Assert.Equal("904100000000", sSpe)
        ' Given only the special code, the value code comes from the database, and for 90410 that
        ' is BASE.
        sSpe = "90410" : sVal = "" : sHistory = ""
        spe.GetSpeCodeValCode(sSpe, sVal, sHistory)
        Assert.Equal(BASE, sVal)
        ' The special's own group table (Val910) is missing: the other VAL### tables are searched.
        gclsDbVal.Execute("UPDATE Val904 SET Special='91011';")
        sSpe = "91011" : sVal = ""
        ' After the UPDATE, the lookup for 91011 still reaches the Val904 record and returns BASE.
        spe.GetSpeCodeValCode(sSpe, sVal, sHistory)
        Assert.Equal(BASE, sVal)
    End Sub

    <Fact> Public Sub MakePlantValData_SavesTheRuleResult()
        Dim spe As ClassSpecialB = OpenSpe()
        Dim sCode As String = spe.MakePlantValData(BASE, "90410", "客土")
        Assert.Equal(BASE & New String("0"c, 22) & "4", sCode)
        Assert.Equal("高木植栽|客土|0,3.00,0,0,0,0,0,0", ValRow(sCode))
        ' A value code with no record in the database gives "-1" and no new code.
        Assert.Equal("-1", spe.MakePlantValData("904009999999", "90410", ""))
        ' The lines cannot be written: "-1", and the record saved before stays.
        gclsDbVal.Execute("DROP TABLE Val904s;")
        Assert.Equal("-1", spe.MakePlantValData(BASE, "90410", "客土"))
        ' The record saved by the first call is read back unchanged after the failed save.
        Assert.Equal("高木植栽|客土|0,3.00,0,0,0,0,0,0", ValRow(sCode))
    End Sub

    <Fact> Public Sub GetCriPrice_ComparesTheTwoBooks()
        Dim spe As ClassSpecialB = OpenSpe()
        Dim c1, c2, cS, cK As Decimal
        Dim sKind As String = ""
        ' Both books give a price, 15000 and 17000, and kind 平均 takes their mean: (15000 + 17000)
        ' / 2 = 16000 for both outputs.
        spe.GetCriPrice(CriDatabase.DataTable("SELECT * FROM Cri WHERE Code='1405000001';").Rows(0), c1, c2, True, sKind, cS, cK)
        Assert.Equal("16000 16000 平均 15000 17000", c1 & " " & c2 & " " & sKind & " " & cS & " " & cK)
        Assert.Equal("14000;16000", spe.GetCriCityLite("1405000001"))
    End Sub

    <Fact> Public Sub AddUsedCri_KeepsOneRowPerCode()
        Dim spe As ClassSpecialB = OpenSpe()
        spe.AddUsedCri("1405000001", "ケヤキ", "H3.0m", "本", "16000")
        ' The second call for the same code replaces UsedPrice1 with 16500 instead of adding a
        ' row, which Single proves.
        spe.AddUsedCri("1405000001", "ケヤキ", "H3.0m", "本", "16500")
        Dim dr As DataRow = gdtUsedCri.Rows.Cast(Of DataRow).Single
        ' EntPrice1 and City hold the same values GetCriPrice and GetCriCityLite give for this
        ' code.
        Assert.Equal("16500 15000 14000;16000", dr("UsedPrice1") & " " & dr("EntPrice1") & " " & dr("City"))
    End Sub

    <Fact> Public Sub ShowBeforeVal_ListsTheSavedLines()
        Dim spe As ClassSpecialB = OpenSpe()
        Dim sGrid As String = ""
        Dim read As Action(Of Form) = Sub(f)
                                          Dim g As C1FlexGrid = f.Controls.OfType(Of C1FlexGrid).Single
                                          ' The range starts at 1 and takes Rows.Count - 1 rows,
                                          ' so the header row 0 is skipped. Columns 1, 3 and 4
                                          ' hold the name, unit and quantity.
                                          sGrid = String.Join(",", Enumerable.Range(1, g.Rows.Count - 1).Select(Function(r) g(r, 1) & " " & g(r, 3) & " " & g(r, 4)))
                                          f.CancelButton.PerformClick()
                                      End Sub
        OnForm("FormBeforeVal", read)
        spe.ShowBeforeVal(BASE)
        Assert.Equal("普通作業員 人 0.5,ケヤキ 本 10,クスノキ 本 5", sGrid)
    End Sub

    <Fact> Public Sub Settings_KeepDatabaseMemoryAndXmlValues()
        Dim spe As ClassSpecialB = OpenSpe()
        Assert.Equal(2.5D, gcPlantZappiKenchikuOther)
        ' The final False is passed both here and in the first two reads of the next assert. Read
        ' with it, the value saved by the two-argument call is not found, so the default "none"
        ' comes back.
        spe.SaveDBSetting(1, "Kept", "abc", 12.5D, False)
        spe.SaveDBSetting(2, "Temp", "mem")
        Assert.Equal("abc 12.5 mem none", spe.GetDBSettingStrValue(1, "Kept", False) & " " & spe.GetDBSettingNumValue(1, "Kept", False) & " " &
                     spe.GetDBSettingStrValue(2, "Temp") & " " & spe.GetDBSettingStrValue(2, "Temp", False, "none"))
        Dim sXml As String = IO.Path.GetTempFileName()
        ' The temporary file is seeded with an empty root element so that PutXmlSetting has a
        ' document to add its section to.
        IO.File.WriteAllText(sXml, "<Root/>")
        spe.PutXmlSetting(sXml, "MultiBook", "AutoStart", "1;2")
        Assert.Equal("1;2", spe.GetXmlSettingStr(sXml, "MultiBook", "AutoStart"))
        IO.File.Delete(sXml)
    End Sub

    <Fact> Public Sub ShowSpeError_ReportsThePendingError()
        Dim spe As ClassSpecialB = OpenSpe()
        Dim sIni As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "LpSpeErr.ini")
        ' The old log is deleted first, so the Contains checks see only the text written by this
        ' call.
        IO.File.Delete(sIni)
        OnForm("MessageBoxForm", Sub(f) f.Close())
        Try
            Throw New ArgumentException("bad call")
        Catch ex As ArgumentException
            ' ShowSpeError is called inside the Catch, where Err holds the exception. Err maps an
            ' ArgumentException to error number 5.
            spe.ShowSpeError()
        End Try
        Dim sText As String = IO.File.ReadAllText(sIni, Text.Encoding.GetEncoding("shift_jis"))
        Assert.Contains("エラー内容 : bad call", sText)
        Assert.Contains("エラー番号 : 5", sText)
    End Sub

    <Fact> Public Sub HarborLevelAndSourceDate_ComeFromWorkAndVal()
        Dim spe As ClassSpecialB = OpenSpe()
        Dim nEvents As Integer
        AddHandler spe.Progress, Sub(sCode, sStep) nEvents += 1
        Assert.Equal(2, spe.GetHarborLevel())
        ' The second call raises no Progress event, so the level read by the first call is kept.
        Assert.Equal(2, spe.GetHarborLevel())
        Assert.Equal(1, nEvents)
        Assert.Equal("250401", spe.GetSourceDate())
    End Sub
End Class
