' Post-processes the header rows held in gdtHead and supplies helpers for reading PDF text runs
' from gdtTj. Each SetMdbStreamHeadSpecial routine works on one target report. It selects that
' report's rows ordered by ReportNo and LineNo, moves text parked in the Temp columns into visible
' columns, and blanks those Temp columns so a second run appends nothing. GetAreaText keeps its
' results in areaTexts for as long as the instance lives. New runs InitializeClass, which fills
' the name lookup tables that later code reads, and FinalizeClass empties them again.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Partial Friend Class ClassPdfDef

    ''' <summary>
    ''' Cache for GetAreaText, keyed by page and area bounds and holding the joined text. It is
    ''' never cleared in this class, so later changes to gdtTj are not seen for a key already read.
    ''' </summary>
    Private areaTexts As New Hashtable
    ''' <summary>
    ''' Lookup tables from upper-case names to enum values: slot 0 holds reports, slot 1 sections
    ''' and slot 2 columns. Each Collection item is the enum value and its key is the name.
    ''' </summary>
    Private mcoToId(5) As Collection
    ''' <summary>
    ''' Column names by numeric position. Indices 1, 16, 17, 54 and 55 are never assigned by
    ''' InitializeClass and stay Nothing.
    ''' </summary>
    Private msColName(55) As String
    ''' <summary>
    ''' Values indexed by report, section, column and stack type, with each dimension sized by its
    ''' enum's End member. FinalizeClass hands it to EraseJokenValue.
    ''' </summary>
    Private mtJokenValue(EnumReport.erepEnd, EnumSection.esecEnd, EnumCol.eColEnd, EnumStackType.esttEnd) As Object
    Private Const mlMUSI_ON_THIS_JYOKEN As Integer = 32
    Private mnValNumberTemp As Integer = 1

    ''' <summary>
    ''' 内訳工事で鬼軍曹の総括表1に算出済項目として出てきてほしい項目があるため
    ''' </summary>
    Private Sub SetMdbStreamHeadSpecialTakayamaUtiwake2(ByVal eTargetReport As EnumReport)
        ' With Resume Next, a failing statement is skipped and the loop goes on with the next one,
        ' so one bad row does not stop the rest. The Err.Clear at the end keeps the caller from
        ' seeing a leftover error.
        On Error Resume Next
        Dim lCou1 As Integer
        Dim daRows() As DataRow
        ' The filter admits ReportNo 0, but the check below skips those rows, so only ReportNo 1
        ' and up are changed.
        daRows = gdtHead.Select("ReportId=" & eTargetReport & " AND ReportNo>-1", "ReportNo,LineNo")
        If daRows Is Nothing = False Then
            If daRows.Length > 0 Then
                For lCou1 = 0 To daRows.Length - 1
                    If ThatsNullInt(daRows(lCou1).Item("ReportNo"), 0) > 0 Then
                        If ThatsNull(daRows(lCou1).Item("Temp1")) <> "" Then
                            ' When UserCodeType reads as 0, Temp1 is appended to Outline1;
                            ' otherwise Temp2 is appended, and only if it is non-empty. For
                            ' example, Outline1 "A" and Temp1 "B" with type 0 give "A B".
                            If ThatsNullNum(daRows(lCou1).Item("UserCodeType"), 0) = 0 Then
                                daRows(lCou1).Item("Outline1") = ThatsNull(daRows(lCou1).Item("Outline1")) & " " & ThatsNull(daRows(lCou1).Item("Temp1"))
                            ElseIf ThatsNull(daRows(lCou1).Item("Temp2")) <> "" Then
                                daRows(lCou1).Item("Outline1") = ThatsNull(daRows(lCou1).Item("Outline1")) & " " & ThatsNull(daRows(lCou1).Item("Temp2"))
                            End If
                            ' Trimming drops the leading space left when Outline1 was empty, so ""
                            ' plus "B" becomes "B".
                            daRows(lCou1).Item("Outline1") = ThatsNull(daRows(lCou1).Item("Outline1")).Trim
                            ' Both temps are cleared even when Temp2 was not used, so a second
                            ' call finds Temp1 empty and leaves the row alone. Rows with an empty
                            ' Temp1 keep their Temp2 untouched.
                            daRows(lCou1).Item("Temp1") = ""
                            daRows(lCou1).Item("Temp2") = ""
                        End If
                    End If
                Next
            End If
        End If
        If Err.Number Then Err.Clear()
    End Sub

    ''' <summary>
    ''' ホリデーの下にある備考の行をここでは見つけにくかった。最初は　Temp2　に格納される
    ''' </summary>
    Private Sub SetMdbStreamHeadSpecialTakayamaHolidayText(ByVal eTargetReport As EnumReport)
        On Error Resume Next
        Dim lCou1 As Integer
        Dim daRows() As DataRow
        daRows = gdtHead.Select("ReportId=" & eTargetReport & " AND ReportNo>-1", "ReportNo,LineNo")
        If daRows Is Nothing = False Then
            If daRows.Length > 0 Then
                For lCou1 = 0 To daRows.Length - 1
                    If ThatsNullInt(daRows(lCou1).Item("ReportNo"), 0) > 0 Then
                        ' Only the LineNo 0 row of each ReportNo, the report's first line, takes
                        ' the Temp2 text into hStand.
                        If ThatsNullInt(daRows(lCou1).Item("LineNo"), 0) = 0 Then
                            If ThatsNull(daRows(lCou1).Item("Temp2")) <> "" Then
                                daRows(lCou1).Item("hStand") = ThatsNull(daRows(lCou1).Item("hStand")) & " " & ThatsNull(daRows(lCou1).Item("Temp2"))
                                daRows(lCou1).Item("hStand") = ThatsNull(daRows(lCou1).Item("hStand")).Trim
                                daRows(lCou1).Item("Temp2") = ""
                            End If
                        End If
                    End If
                Next
            End If
        End If
        If Err.Number Then Err.Clear()
    End Sub

    ''' <summary>
    ''' 内訳書で頭に請負工事費などと付いているので先頭からチェックして内訳書対象を選別
    ''' </summary>
    Private Sub SetMdbStreamHeadSpecialTochigiHead(ByVal eTargetReport As EnumReport)
        On Error Resume Next
        ' Numbering for named rows starts at 1 and runs across every report number of the target
        ' report.
        Dim nUserCode As Integer = 1
        Dim nUserCodeMaxOfDaika6 As Integer
        Dim lCou1 As Integer
        Dim daRows() As DataRow
        daRows = gdtHead.Select("ReportId=" & eTargetReport, "ReportNo,LineNo")
        If daRows Is Nothing = False Then
            If daRows.Length > 0 Then
                Dim bFound As Boolean
                Dim lLineNo0ofEigyouTani As Integer
                For lCou1 = 0 To daRows.Length - 1
                    If ThatsNullInt(daRows(lCou1).Item("ReportNo"), 0) > 0 Then
                        If ThatsNull(daRows(lCou1).Item("hName")) <> "" Then
                            ' Every row with a non-empty hName gets the next sequential UserCode
                            ' and is typed as erepDaika1. The second pass reads these values back
                            ' to find the highest code.
                            daRows(lCou1).Item("UserCode") = nUserCode
                            daRows(lCou1).Item("UserCodeType") = EnumReport.erepDaika1
                            nUserCode += 1
                        End If
                        ' The full-width "１式" unit with no quantity is turned into quantity 1 with
                        ' unit "式".
                        If ThatsNull(daRows(lCou1).Item("hUnit")) = "１式" AndAlso ThatsNullNum(daRows(lCou1).Item("Quantity1"), 0) = 0 Then
                            daRows(lCou1).Item("Quantity1") = 1
                            daRows(lCou1).Item("hUnit") = "式"
                        End If
                        If ThatsNull(daRows(lCou1).Item("Temp1")) <> "" Then
                            ' Temp1 joins hStand with a space and Temp2 with a line break. The
                            ' outer Trim removes the separator when hStand was empty.
                            daRows(lCou1).Item("hStand") = (ThatsNull(daRows(lCou1).Item("hStand")).Trim & " " & ThatsNull(daRows(lCou1).Item("Temp1"))).Trim
                            daRows(lCou1).Item("Temp1") = ""
                        End If
                        If ThatsNull(daRows(lCou1).Item("Temp2")) <> "" Then
                            daRows(lCou1).Item("hStand") = (ThatsNull(daRows(lCou1).Item("hStand")).Trim & vbCrLf & ThatsNull(daRows(lCou1).Item("Temp2"))).Trim
                            daRows(lCou1).Item("Temp2") = ""
                        End If
                    End If
                Next
                ' This pass walks backward. Rows after the "＊＊請負工事費＊＊" marker row are left alone
                ' here. The marker row is deleted and its index is kept. Each row before it is
                ' either deleted, when all Level columns and hName are empty, or has its Temp3
                ' cleared.
                For lCou1 = daRows.Length - 1 To 0 Step -1
                    If bFound = False Then
                        If ThatsNull(daRows(lCou1).Item("Temp3")) = "＊＊請負工事費＊＊" Then
                            daRows(lCou1).Delete()
                            bFound = True
                            lLineNo0ofEigyouTani = lCou1
                        End If
                    Else
                        ' Rows with no level text and no name count as blank and are removed.
                        If ThatsNull(daRows(lCou1).Item("Level0")) & ThatsNull(daRows(lCou1).Item("Level1")) _
                                            & ThatsNull(daRows(lCou1).Item("Level2")) & ThatsNull(daRows(lCou1).Item("Level3")) _
                                            & ThatsNull(daRows(lCou1).Item("hName")) = "" Then
                            daRows(lCou1).Delete()
                            ' Each blank row deleted before the marker shifts the marker index
                            ' down by one. Deleted rows drop out of the next Select, so the index
                            ' then points at the first row that followed the marker. For example,
                            ' a marker at 10 with two blank rows deleted gives 8, and the
                            ' re-selected array has 8 rows ahead of that point.
                            lLineNo0ofEigyouTani = lLineNo0ofEigyouTani - 1
                        Else
                            daRows(lCou1).Item("Temp3") = ""
                            If ThatsNullInt(daRows(lCou1).Item("UserCodeType"), 0) = EnumReport.erepDaika1 _
                                        AndAlso nUserCodeMaxOfDaika6 < ThatsNullInt(daRows(lCou1).Item("UserCode"), 0) Then
                                ' This tracks the largest erepDaika1 UserCode among the kept rows
                                ' before the marker, so that codes handed out later continue after
                                ' it.
                                nUserCodeMaxOfDaika6 = CInt(daRows(lCou1).Item("UserCode"))
                            End If
                        End If
                    End If
                Next
                ' A marker found at index 0, or no marker at all, leaves the value at 0 and skips
                ' the regrouping.
                If lLineNo0ofEigyouTani > 0 Then
                    ' The rows are re-selected so that deleted rows are gone and the adjusted
                    ' index lines up with the new array.
                    daRows = gdtHead.Select("ReportId=" & eTargetReport, "ReportNo,LineNo")
                    Const nREPORT_ID_DAIKA6_UTIWAKE As Integer = EnumReport.erepDaika1
                    Dim lPageNoOfDaika6 As Integer
                    Dim lReportNoOfDaika6 As Integer
                    Dim lLineNoOfDaika6 As Integer
                    Const lLineNo0OfDaika6 As Integer = 0
                    Dim lReportIdOfDaika6 As Integer = nREPORT_ID_DAIKA6_UTIWAKE
                    Dim sOutlineOfDaika6 As String = ""
                    Dim lPageNoOfDaika6TotalRow As Integer
                    For lCou1 = lLineNo0ofEigyouTani To daRows.Length - 1
                        ' Each change of PageNo starts a new report number, counted from 1. That
                        ' page's first row becomes its LineNo 0 header row and takes its name from
                        ' Temp3.
                        If lPageNoOfDaika6 <> ThatsNullInt(daRows(lCou1).Item("PageNo"), 0) Then
                            lPageNoOfDaika6 = ThatsNullInt(daRows(lCou1).Item("PageNo"), 0)
                            lReportIdOfDaika6 = nREPORT_ID_DAIKA6_UTIWAKE
                            lReportNoOfDaika6 += 1
                            lLineNoOfDaika6 = 1
                            lPageNoOfDaika6TotalRow = lCou1
                            daRows(lCou1).Item("ReportId") = lReportIdOfDaika6
                            daRows(lCou1).Item("ReportNo") = lReportNoOfDaika6
                            daRows(lCou1).Item("LineNo") = lLineNo0OfDaika6
                            daRows(lCou1).Item("hName") = ThatsNull(daRows(lCou1).Item("Temp3"))
                            daRows(lCou1).Item("UserCode") = 0
                            daRows(lCou1).Item("UserCodeType") = lReportIdOfDaika6
                            daRows(lCou1).Item("Temp3") = ""
                            sOutlineOfDaika6 = ThatsNull(daRows(lCou1).Item("Outline1"))
                            ' The header looks for a row before the marker with the same Outline1
                            ' and borrows its UserCode. When several rows match, the last one
                            ' wins.
                            For lCou2 As Integer = 0 To lLineNo0ofEigyouTani - 1
                                If ThatsNull(daRows(lCou2).Item("Outline1")) = sOutlineOfDaika6 Then
                                    daRows(lCou1).Item("UserCode") = daRows(lCou2).Item("UserCode")
                                End If
                            Next
                            ' With no match, the header and the rest of the rows on that page get
                            ' ReportId -1, and UserCode falls back to the report number. The next
                            ' page resets the ReportId.
                            If daRows(lCou1).Item("UserCode") = 0 Then
                                lReportIdOfDaika6 = -1
                                daRows(lCou1).Item("ReportId") = lReportIdOfDaika6
                                daRows(lCou1).Item("UserCode") = lReportNoOfDaika6
                                daRows(lCou1).Item("UserCodeType") = lReportIdOfDaika6
                            End If
                        Else
                            ' Non-header rows are sorted by their trimmed Temp3 text. Subtotal and
                            ' total rows only feed the page header and are then deleted. Rows with
                            ' an empty Temp3 are deleted. Every other row becomes a detail line.
                            Select Case ThatsNull(daRows(lCou1).Item("Temp3")).Trim
                                Case "小計"
                                    ' A "小計" row always overwrites the header's unit and quantity.
                                    daRows(lPageNoOfDaika6TotalRow).Item("hUnit") = ThatsNull(daRows(lCou1).Item("hUnit"))
                                    daRows(lPageNoOfDaika6TotalRow).Item("Quantity1") = ThatsNullNum(daRows(lCou1).Item("Quantity1"), 0)
                                    daRows(lCou1).Delete()
                                Case "計"
                                    ' A "計" row sets the unit, with quantity 1, only when no "小計"
                                    ' has already filled it.
                                    If ThatsNull(daRows(lPageNoOfDaika6TotalRow).Item("hUnit")) = "" Then
                                        daRows(lPageNoOfDaika6TotalRow).Item("hUnit") = ThatsNull(daRows(lCou1).Item("hUnit"))
                                        daRows(lPageNoOfDaika6TotalRow).Item("Quantity1") = 1
                                    End If
                                    daRows(lCou1).Delete()
                                Case ""
                                    daRows(lCou1).Delete()
                                Case Else
                                    daRows(lCou1).Item("ReportId") = lReportIdOfDaika6
                                    daRows(lCou1).Item("ReportNo") = lReportNoOfDaika6
                                    daRows(lCou1).Item("LineNo") = lLineNoOfDaika6
                                    daRows(lCou1).Item("Level0") = ""
                                    daRows(lCou1).Item("hName") = ThatsNull(daRows(lCou1).Item("Temp3")).Trim
                                    ' Only detail rows whose Outline1 starts with "S" get a new
                                    ' code. Codes continue from the highest found before the
                                    ' marker: a maximum of 4 gives 5, 6 and so on.
                                    If ThatsNull(daRows(lCou1).Item("Outline1")).StartsWith("S") Then
                                        nUserCodeMaxOfDaika6 += 1
                                        daRows(lCou1).Item("UserCode") = nUserCodeMaxOfDaika6
                                        daRows(lCou1).Item("UserCodeType") = EnumReport.erepDaika1
                                    End If
                                    ' Line numbers run from 1 within each page. Deleted rows do
                                    ' not use up a number.
                                    lLineNoOfDaika6 += 1
                            End Select
                        End If
                    Next
                End If
            End If
        End If
        If Err.Number Then Err.Clear()
    End Sub

    ''' <summary>
    ''' この種の複合文書を単にPDFにしたもの（パッケージ）を作りたい場合、対象帳票に付け替える
    ''' </summary>
    Private Sub SetMdbStreamHeadSpecialOhtawaraPackage(ByVal eTargetReport As EnumReport)
        On Error Resume Next
        Dim lCou1 As Integer
        Dim daRows() As DataRow
        ' Only the LineNo 0 header rows of the target report drive the retagging, one scan of the
        ' whole table per header.
        daRows = gdtHead.Select("ReportId=" & eTargetReport & " AND LineNo=0", "ReportNo")
        If daRows Is Nothing = False Then
            If daRows.Length > 0 Then
                For lCou1 = 0 To daRows.Length - 1
                    Dim nUserCodeOfItem As Integer = ThatsNullInt(daRows(lCou1).Item("UserCode"), 0)
                    Dim i As Integer
                    For i = 0 To gdtHead.Rows.Count - 1
                        ' Detail rows of other reports that are typed erepDaika2 and share the
                        ' header's UserCode are moved to the target report's type. A header whose
                        ' UserCode reads as 0 matches detail rows whose code also reads as 0.
                        If ThatsNullInt(gdtHead.Rows(i).Item("ReportId"), 0) <> eTargetReport _
                            AndAlso ThatsNullInt(gdtHead.Rows(i).Item("LineNo"), 0) > 0 _
                            AndAlso ThatsNullInt(gdtHead.Rows(i).Item("UserCodeType"), 0) = EnumReport.erepDaika2 _
                            AndAlso ThatsNullInt(gdtHead.Rows(i).Item("UserCode"), 0) = nUserCodeOfItem Then
                            gdtHead.Rows(i).Item("UserCodeType") = eTargetReport
                        End If
                    Next
                Next
            End If
        End If
        If Err.Number Then Err.Clear()
    End Sub


#Region "ユーティリティ"

    ''' <summary>
    ''' Returns the text of all Tj runs on a page whose start point lies inside the given bounds.
    ''' Edges count as inside.
    ''' </summary>
    Private Function GetAreaText(ByVal lCurrentPage As Integer, ByVal cAreaX1 As Decimal, ByVal cAreaY1 As Decimal, ByVal cAreaX2 As Decimal, ByVal cAreaY2 As Decimal) As String
        On Error Resume Next
        Dim sRet As String = ""

        Dim sKey As String
        ' The cache key is the page and area bounds joined by tabs. The same page and bounds read
        ' from the cache from then on, and an empty result is cached too.
        sKey = String.Concat(lCurrentPage.ToString, vbTab, cAreaX1.ToString, vbTab, cAreaY1.ToString, vbTab, cAreaX2.ToString, vbTab, cAreaY2.ToString)
        If areaTexts.ContainsKey(sKey) Then
            sRet = ThatsNull(areaTexts(sKey))
        Else
            Dim daRows() As DataRow
            ' The query limits only X1 and Y1, the starting point of each run. A run that starts
            ' inside but extends past the area is still taken whole.
            daRows = gdtTj.Select("PageNo=" & lCurrentPage.ToString & " AND Operator='Tj'" _
                    & " AND X1>=" & cAreaX1.ToString _
                    & " AND Y1>=" & cAreaY1.ToString _
                    & " AND X1<=" & cAreaX2.ToString _
                    & " AND Y1<=" & cAreaY2.ToString, "Y1,X1")
            If daRows Is Nothing = False Then
                If daRows.Length > 0 Then
                    For lCou1 As Integer = 0 To daRows.Length - 1
                        ' Runs are joined with no separator, in Y1 then X1 order. For example,
                        ' runs "CD" at (120,55) and "AB" at (150,55) give "CDAB".
                        sRet &= ThatsNull(daRows(lCou1).Item("text"))
                    Next
                End If
            End If
            ' Recording the result, even when empty, means the table is queried only once for each
            ' page and bounds.
            areaTexts.Add(sKey, sRet)
        End If

        If Err.Number Then Err.Clear()
        Return sRet
    End Function

    ''' <summary>
    ''' Tests a point against a box in which -999 on any bound means that side has no limit. With
    ''' all four bounds at -999 the result is always True. For example, x=5 against X1=-999 and
    ''' X2=10 passes on x.
    ''' </summary>
    Private Function GetInArea(ByVal cX1 As Decimal, ByVal cY1 As Decimal, ByVal cAreaX1 As Decimal, ByVal cAreaY1 As Decimal, ByVal cAreaX2 As Decimal, ByVal cAreaY2 As Decimal) As Boolean
        Dim bRet As Boolean
        bRet = True
        ' Edges are inclusive: a point exactly on a bound is inside.
        If cAreaX1 <> -999 AndAlso cX1 < cAreaX1 Then bRet = False
        If cAreaX2 <> -999 AndAlso cX1 > cAreaX2 Then bRet = False
        If cAreaY1 <> -999 AndAlso cY1 < cAreaY1 Then bRet = False
        If cAreaY2 <> -999 AndAlso cY1 > cAreaY2 Then bRet = False
        Return bRet
    End Function

    Private Function GetMinNum(ByVal cOldMin As Decimal, ByVal cNew As Decimal) As Decimal
        On Error Resume Next
        Dim cRet As Decimal
        ' -999 marks that no minimum is known yet, so the first value is taken as is.
        ' GetMinNum(-999,7) gives 7, and GetMinNum(7,3) then gives 3.
        If cOldMin = -999 Then
            cRet = cNew
        ElseIf cOldMin < cNew Then
            cRet = cOldMin
        Else
            cRet = cNew
        End If

        If Err.Number <> 0 Then Err.Clear()
        Return cRet
    End Function

    Private Sub GetMdbPdfStreamTjToPageNoMax(ByRef lPageNoMin As Integer, ByRef lPageNoMax As Integer)
        ' Both bounds start at 1. The minimum therefore never rises above 1 and the maximum never
        ' falls below 1. An empty table gives 1 and 1, and pages 3 and 5 give 1 and 5. A PageNo
        ' that reads as 0 pulls the minimum to 0.
        lPageNoMin = 1
        lPageNoMax = 1
        Dim lCou As Integer
        For lCou = 0 To gdtTj.Rows.Count - 1
            If lPageNoMin > ThatsNullInt(gdtTj.Rows(lCou).Item("PageNo"), 0) Then lPageNoMin = ThatsNullInt(gdtTj.Rows(lCou).Item("PageNo"), 0)
            If lPageNoMax < ThatsNullInt(gdtTj.Rows(lCou).Item("PageNo"), 0) Then lPageNoMax = ThatsNullInt(gdtTj.Rows(lCou).Item("PageNo"), 0)
        Next
    End Sub

    ''' <summary>
    ''' Fills the lookup tables used to turn names into enum values. Collection keys are
    ''' case-insensitive, and adding a duplicate key raises an error, so each name may appear only
    ''' once per table.
    ''' </summary>
    Private Sub InitializeClass()
        mcoToId(0) = New Collection
        With mcoToId(0)
            .Add(EnumReport.erepNone, "")
            .Add(EnumReport.erepCover, "HYOUSI")
            .Add(EnumReport.erepKutiwake, "KUTIWAKE")
            .Add(EnumReport.erepUtiwake, "UTIWAKE")
            .Add(EnumReport.erepMeisai, "MEISAI")
            .Add(EnumReport.erepDaika1, "DAIKA1")
            .Add(EnumReport.erepDaika2, "DAIKA2")
            .Add(EnumReport.erepDaika3, "DAIKA3")
            .Add(EnumReport.erepDaika4, "DAIKA4")
            .Add(EnumReport.erepDaika5, "DAIKA5")
            .Add(EnumReport.erepDaika6, "DAIKA6")
            .Add(EnumReport.erepDaika7, "DAIKA7")
            .Add(EnumReport.erepDaika8, "DAIKA8")
            .Add(EnumReport.erepDaika9, "DAIKA9")
            .Add(EnumReport.erepOther, "OTHER")
        End With

        mcoToId(1) = New Collection
        With mcoToId(1)
            .Add(EnumSection.esecNone, "")

            .Add(EnumSection.esecReport, "REPORT")
            .Add(EnumSection.esecHeadInfo, "HEADINFO")
            .Add(EnumSection.esecHeadCol, "HEADCOL")
            .Add(EnumSection.esecBodyInfo, "BODYINFO")
            .Add(EnumSection.esecBodyCol, "BODYCOL")
        End With

        mcoToId(2) = New Collection
        With mcoToId(2)
            .Add(EnumCol.ecolNone, "")

            .Add(EnumCol.ecolDocumentName, "DOCUMENTNAME")
            .Add(EnumCol.ecolIsReport, "ISREPORT")
            .Add(EnumCol.ecolIsReportNext, "ISREPORTNEXT")
            .Add(EnumCol.ecolBasePointCntMax, "BASEPOINTCNTMAX")
            .Add(EnumCol.ecolBasePointStart, "BASEPOINTSTART")
            .Add(EnumCol.ecolBasePointEnd, "BASEPOINTEND")
            .Add(EnumCol.ecolBasePageCon, "BASEPAGECON")
            .Add(EnumCol.ecolRowHeight, "ROWHEIGHT")
            .Add(EnumCol.ecolRowAnalyzeHLineX, "ROWANALYZEHLINEX")
            .Add(EnumCol.ecolRowAnalyzeHLineHoseiY, "ROWANALYZEHLINEHOSEIY")
            .Add(EnumCol.ecolUserCodeFormat, "USERCODEFORMAT")
            .Add(EnumCol.ecolUpperStand, "UPPERSTAND")
            .Add(EnumCol.ecolSpecial, "SPECIAL")

            .Add(EnumCol.ecolBodyDelimiter, "BODYDELIMITER")
            .Add(EnumCol.ecolMusi, "MUSI")
            .Add(EnumCol.ecolLevel0, "LEVEL0")
            .Add(EnumCol.ecolLevel1, "LEVEL1")
            .Add(EnumCol.ecolLevel2, "LEVEL2")
            .Add(EnumCol.ecolLevel3, "LEVEL3")
            .Add(EnumCol.ecolName, "HNAME")
            .Add(EnumCol.ecolStand, "HSTAND")
            .Add(EnumCol.ecolUnit, "HUNIT")
            .Add(EnumCol.ecolQuant1, "QUANTITY1")
            .Add(EnumCol.ecolQuant2, "QUANTITY2")
            .Add(EnumCol.ecolPrice1, "PRICE1")
            .Add(EnumCol.ecolPrice2, "PRICE2")
            .Add(EnumCol.ecolTotal1, "TOTAL1")
            .Add(EnumCol.ecolTotal2, "TOTAL2")
            .Add(EnumCol.ecolUserCode, "USERCODE")
            .Add(EnumCol.ecolUserCodeType, "USERCODETYPE")
            .Add(EnumCol.ecolOutline1, "OUTLINE1")
            .Add(EnumCol.ecolKanriCode, "KANRICODE")
            .Add(EnumCol.ecolTemp1, "TEMP1")
            .Add(EnumCol.ecolTemp2, "TEMP2")
            .Add(EnumCol.ecolTemp3, "TEMP3")
            .Add(EnumCol.ecolTemp4, "TEMP4")
            .Add(EnumCol.ecolTemp5, "TEMP5")
            .Add(EnumCol.ecolTemp6, "TEMP6")
            .Add(EnumCol.ecolTemp7, "TEMP7")
            .Add(EnumCol.ecolTemp8, "TEMP8")
            .Add(EnumCol.ecolTemp9, "TEMP9")
            .Add(EnumCol.ecolTemp10, "TEMP10")
            .Add(EnumCol.ecolTemp11, "TEMP11")
            .Add(EnumCol.ecolTemp12, "TEMP12")
            .Add(EnumCol.ecolTemp13, "TEMP13")
            .Add(EnumCol.ecolTemp14, "TEMP14")
            .Add(EnumCol.ecolTemp15, "TEMP15")
            .Add(EnumCol.ecolTemp16, "TEMP16")
            .Add(EnumCol.ecolIsPackage, "ISPACKAGE")
        End With

        ' Positions here do not match the enum order of mcoToId(2). For example, AREAS sits at 5
        ' with no counterpart in that table, and ISPACKAGE sits at 40, between TEMP3 and TEMP4.
        msColName(0) = ""

        msColName(2) = "DOCUMENTNAME"
        msColName(3) = "ISREPORT"
        msColName(4) = "ISREPORTNEXT"
        msColName(5) = "AREAS"
        msColName(6) = "BASEPOINTCNTMAX"
        msColName(7) = "BASEPOINTSTART"
        msColName(8) = "BASEPOINTEND"
        msColName(9) = "BASEPAGECON"
        msColName(10) = "ROWHEIGHT"
        msColName(11) = "ROWANALYZEHLINEX"
        msColName(12) = "ROWANALYZEHLINEHOSEIY"
        msColName(13) = "USERCODEFORMAT"
        msColName(14) = "UPPERSTAND"
        msColName(15) = "SPECIAL"

        ' MUSI is at 18 and BODYDELIMITER at 19. The assignment order does not matter because
        ' every slot is set by index.
        msColName(19) = "BODYDELIMITER"
        msColName(18) = "MUSI"
        msColName(20) = "LEVEL0"
        msColName(21) = "LEVEL1"
        msColName(22) = "LEVEL2"
        msColName(23) = "LEVEL3"
        msColName(24) = "HNAME"
        msColName(25) = "HSTAND"
        msColName(26) = "HUNIT"
        msColName(27) = "QUANTITY1"
        msColName(28) = "QUANTITY2"
        msColName(29) = "PRICE1"
        msColName(30) = "PRICE2"
        msColName(31) = "TOTAL1"
        msColName(32) = "TOTAL2"
        msColName(33) = "USERCODE"
        msColName(34) = "USERCODETYPE"
        msColName(35) = "OUTLINE1"
        msColName(36) = "KANRICODE"
        msColName(37) = "TEMP1"
        msColName(38) = "TEMP2"
        msColName(39) = "TEMP3"
        msColName(41) = "TEMP4"
        msColName(42) = "TEMP5"
        msColName(43) = "TEMP6"
        msColName(44) = "TEMP7"
        msColName(45) = "TEMP8"
        msColName(46) = "TEMP9"
        msColName(47) = "TEMP10"
        msColName(48) = "TEMP11"
        msColName(49) = "TEMP12"
        msColName(50) = "TEMP13"
        msColName(51) = "TEMP14"
        msColName(52) = "TEMP15"
        msColName(53) = "TEMP16"
        msColName(40) = "ISPACKAGE"
    End Sub

    Friend Sub New()
        ' The lookup tables must exist before any name lookup, so construction fills them.
        InitializeClass()
    End Sub

    ''' <summary>
    ''' Releases the lookup tables and the stored values. It sets the two horizontal-line row fields
    ''' to Nothing and passes mtJokenValue to EraseJokenValue.
    ''' </summary>
    Private Sub FinalizeClass()
        mcRowFromHorizontalLineX = Nothing
        mcRowFromHorizontalLineY = Nothing
        EraseJokenValue(mtJokenValue)

        For lCou1 As Integer = 0 To 4
            If mcoToId(lCou1) Is Nothing = False Then
                ' Items are removed by the 1-based index of the last one, so the collection
                ' shrinks from the end until it is empty. The loop covers slots 0 to 4.
                Do While mcoToId(lCou1).Count > 0
                    mcoToId(lCou1).Remove(mcoToId(lCou1).Count)
                Loop
                mcoToId(lCou1) = Nothing
            End If
        Next
    End Sub

#End Region


End Class
