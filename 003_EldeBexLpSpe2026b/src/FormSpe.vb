Imports C1.Win.C1FlexGrid

''' <summary>
''' 特殊代価 input form: the value record and its breakdown lines with their prices, the
''' conditions of the special code's Planttable rules, and OK that makes the new value.
''' </summary>
Friend Class FormSpe
    Inherits Form

    ''' <summary>
    ''' This is set by ShowSpecial and passed to MakePlantValData when OK is clicked.
    ''' </summary>
    Friend gsSpeCode As String = ""
    ''' <summary>
    ''' This stays "" until OK, and ClassSpecialB.ShowSpecialForm returns it to the host.
    ''' </summary>
    Friend gsNewValCode As String = ""
    ''' <summary>0 after OK; -1 until then (Cancel).</summary>
    Friend gnResult As Integer = -1
    Friend gbMakeVals As Boolean

    Private msValCode As String = ""
    Private mvArgv As Object
    Private ReadOnly LabelVal As New Label
    Private ReadOnly GridVal As New C1FlexGrid
    Private WithEvents OptCondition As New userOptionBox
    Private WithEvents ButtonBefore As New Button
    Private WithEvents ButtonOK As New Button
    Private ReadOnly ButtonCancel As New Button

    Public Sub New()
        Text = gsTITLE
        ClientSize = New Size(760, 480)
        StartPosition = FormStartPosition.CenterParent
        LabelVal.SetBounds(8, 8, 744, 44)
        GridVal.SetBounds(8, 56, 560, 380)
        ' The grid is display-only; nothing on this form edits the breakdown lines.
        GridVal.AllowEditing = False
        OptCondition.SetBounds(576, 56, 176, 0)
        ButtonBefore.SetBounds(8, 444, 120, 28)
        ButtonBefore.Text = "前回の内訳"
        ButtonOK.SetBounds(584, 444, 80, 28)
        ButtonOK.Text = "OK"
        ButtonCancel.SetBounds(672, 444, 80, 28)
        ButtonCancel.Text = "キャンセル"
        ' Cancel closes a modal form through DialogResult alone, leaving gnResult at -1 and
        ' gsNewValCode at "".
        ButtonCancel.DialogResult = DialogResult.Cancel
        ' Enter fires ButtonOK_Click, the same as clicking OK.
        AcceptButton = ButtonOK
        CancelButton = ButtonCancel
        Controls.AddRange(New Control() {LabelVal, GridVal, OptCondition, ButtonBefore, ButtonOK, ButtonCancel})
    End Sub

    ''' <summary>Loads the value sValCode of the special code sSpeCode into the form.</summary>
    Friend Sub ShowSpecial(ByVal sSpeCode As String, ByVal sValCode As String, ByVal sParentCode As String, ByVal sHistory As String,
                           ByVal vArgv As Object, ByVal bMakeVals As Boolean, ByVal sBookCondition As String, ByVal sBookAutoCalcCondition As String)
        gsProcName = "formSpe.ShowSpecial"
        gsSpeCode = sSpeCode
        ' gsSpeCodeOya is a shared global, so opening this form also changes it for other code.
        gsSpeCodeOya = sSpeCode
        msValCode = sValCode
        gbMakeVals = bMakeVals
        RefreshArgv(vArgv)
        ' The caches must be loaded for this code before the label and grid below read them.
        ClassSpecialB.LoadValData(sValCode)

        '代価表 (a book calculation with no value record to calculate from is 帳票印刷時の計算エラー)
        Dim drVal() As DataRow = gdtValCode.Select("Code='" & Replace(sValCode, "'", "''") & "'")
        ' The flag is only ever set here, never cleared.
        If sBookAutoCalcCondition <> "" AndAlso drVal.Length = 0 Then gbBookAutoCalcError = True
        ' LoadValData adds at most one record per code, so this loop normally runs once; if more
        ' rows matched, the last one would set the label.
        For Each dr As DataRow In drVal
            LabelVal.Text = sValCode & "  " & ThatsNull(dr("vName")) & "  " & ThatsNull(dr("vStand")) & " " & ThatsNull(dr("vStand2")) & vbCrLf &
                            ThatsNull(dr("vQuite")) & " " & ThatsNull(dr("vUnit")) & " 当り"
        Next

        '内訳 (col 0 flags, 1 ID, 2 code, 3 name, 4 stand, 5 unit, 6 quantity, 7 price)
        Dim drLines() As DataRow = gdtValSave.Select("ValCode='" & Replace(sValCode, "'", "''") & "'")
        GridVal.Cols.Count = 8
        ' The data rows follow the fixed rows, and the headers are written to row 0.
        GridVal.Rows.Count = GridVal.Rows.Fixed + drLines.Length
        Dim sHead() As String = {"", "No", "コード", "名称", "規格", "単位", "数量", "単価"}
        Dim nWidth() As Integer = {12, 32, 90, 110, 90, 40, 60, 70}
        For c As Integer = 0 To 7
            GridVal(0, c) = sHead(c)
            GridVal.Cols(c).Width = nWidth(c)
        Next
        For r As Integer = 0 To drLines.Length - 1
            Dim nRow As Integer = GridVal.Rows.Fixed + r
            Dim sCode As String = ThatsNull(drLines(r)("Code"))
            GridVal(nRow, 1) = ThatsNull(drLines(r)("ID"))
            GridVal(nRow, 2) = sCode
            GridVal(nRow, 6) = ThatsNull(drLines(r)("Quantity1"))
            ' Name, unit and price come from gdtUsedCri by code. With no match the cells stay
            ' empty; with several matches, the last row wins.
            For Each drCri As DataRow In gdtUsedCri.Select("Code='" & Replace(sCode, "'", "''") & "'")
                GridVal(nRow, 3) = ThatsNull(drCri("cName"))
                GridVal(nRow, 4) = ThatsNull(drCri("cStand"))
                GridVal(nRow, 5) = ThatsNull(drCri("cUnit"))
                GridVal(nRow, 7) = ThatsNull(drCri("UsedPrice1"))
            Next
        Next
        SetGridEnabledColor(GridVal, True)

        '条件 (the condition tags of the Planttable rules)
        OptCondition.Clear()
        OptCondition.AddItem("なし")
        ' The rules are keyed by the last four characters of the special code, so "SP0012" reads
        ' Kind "0012", limited to HC = 0 and ordered by Col.
        Using dt As DataTable = gclsDbVal.DataTable("SELECT Code FROM Planttable WHERE Kind=@p0 AND HC=0 ORDER BY Col;", Strings.Right(sSpeCode, 4))
            For Each dr As DataRow In dt.Rows
                OptCondition.AddItem(ThatsNull(dr("Code")))
            Next
        End Using
        Dim nIndex As Integer = 0
        ' The search starts at 1 to skip "なし" and selects the first item whose ChooseData(..., 1)
        ' part occurs in the book condition. With no match, or an empty condition, "なし" stays
        ' selected.
        For i As Integer = 1 To OptCondition.ListCount - 1
            If sBookAutoCalcCondition <> "" AndAlso InStr(sBookAutoCalcCondition, ChooseData(OptCondition.ItemText(i), 1)) > 0 Then nIndex = i : Exit For
        Next
        OptCondition.ListIndex = nIndex
        ' Both globals start equal to the book condition; clicking an option later replaces only
        ' gsAutoCalcCondition.
        gsBookAutoCalcCondition = sBookAutoCalcCondition
        gsAutoCalcCondition = sBookAutoCalcCondition
    End Sub

    ''' <summary>Takes the price code and parameters (line 1 the code, then the parameters).</summary>
    Friend Sub RefreshArgv(ByVal vArgv As Object)
        mvArgv = vArgv
    End Sub

    Private Sub OptCondition_ButtonClick(ByVal Sender As Object, ByVal e As EventArgs) Handles OptCondition.ButtonClick
        ' Index 0 ("なし") gives "". Other choices store the full item text, not the ChooseData part
        ' used for matching.
        gsAutoCalcCondition = If(OptCondition.ListIndex > 0, OptCondition.ItemText(OptCondition.ListIndex), "")
    End Sub

    Private Sub ButtonBefore_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonBefore.Click
        ' No reload happens here; this relies on the rows that ShowSpecial already loaded for
        ' msValCode.
        gsBeforeValCode = msValCode
        ShowBeforeVal()
    End Sub

    ''' <summary>Makes the value for the chosen condition; its code goes to gsNewValCode.</summary>
    Friend Sub ButtonOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonOK.Click
        ' The code from MakePlantValData is stored before gnResult becomes 0. Setting DialogResult
        ' then closes the modal form.
        gsNewValCode = MakePlantValData(msValCode, gsSpeCode, gsAutoCalcCondition)
        gnResult = 0
        DialogResult = DialogResult.OK
    End Sub

End Class
