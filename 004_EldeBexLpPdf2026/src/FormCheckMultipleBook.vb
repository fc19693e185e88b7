' Builds and runs a selection dialog for the books found in a PDF's header rows. CheckMultipleBook
' walks gdtHead in page order, splits it into books, and fills GridLower with one level-0 row per
' book followed by level-1 rows for the sub-documents that book uses. It then moves the
' report-id-4 book rows into GridHead. Checkbox edits in GridLower propagate between parent and
' children, and CheckGridError marks checked sub-documents whose type-code key is also checked in
' another row. After OK hides the modal form, CheckMultipleBook encodes every unchecked head book
' and sub-document row into the string it returns.
Option Strict Off
Option Explicit On
Imports System.IO

Friend Class FormCheckMultipleBook
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Copy of the name table passed to CheckMultipleBook, kept so CheckGridError can build its
    ''' duplicate messages later. It must be assigned before CheckGridError runs.
    ''' </summary>
    Dim msDocumentName(,) As String
    ''' <summary>
    ''' Row 0 of sDocumentName maps a report id to its display name, and row 1 maps a UserCodeType
    ''' to a "prefix,suffix" pair. Returns "" when fewer than two head books exist; otherwise
    ''' returns the comma-separated collapse keys chosen in the dialog.
    ''' </summary>
    Friend Function CheckMultipleBook(ByRef sDocumentName(,) As String) As String
        ' Any failing statement is skipped and execution continues, so a bad row or index leaves
        ' the grids partly filled rather than raising.
        On Error Resume Next

        Dim i As Integer

        Dim sPrevUserCode As String = ""
        Dim iCurrentBook As Integer
        Dim iEndBook As Integer
        Dim iNextChkRow As Integer
        Dim iCont As Integer
        Dim sReportName() As String
        Dim r As Integer
        Dim iBookCount() As Integer
        Dim iEndPageNo As Integer

        Dim sKey As String
        Dim bDouble As Boolean
        Dim bBreakNext As Boolean
        ' Start pages of rows marking a book start (delimiter 1 or 3), in page order. Pages above
        ' 1000 are later matched against this list in sequence.
        Dim iLastPage(1000) As Integer
        Dim iTarget As Integer
        Dim iChk As Integer
        Dim sCollapseKeys As String = ""
        Dim iPrevPageNo As Integer
        Dim iPrevHistLineNo As Integer
        Dim hRange As C1.Win.C1FlexGrid.CellRange

        '■_初期化
        CheckMultipleBook = ""
        ' Both captions use the name of report id 4, since only books of that id end up in the
        ' upper grid.
        Me._lbl_0.Text = "取り込む" & sDocumentName(0, 4) & "の選択："
        Me._lbl_1.Text = "上表で選択した" & sDocumentName(0, 4) & "で使用している下位書類の選択： (赤字がなければ、すべて選択しても正常に取り込めます。)"

        Call InitGrid()

        With GridLower

            .BeginUpdate()

            'msDocumentNameに内訳書名を設定する
            msDocumentName = sDocumentName

            '■_書類数 = 書類ID
            ReDim iBookCount(UBound(sDocumentName, 2))
            ' Sorting by page, then report and line, lets a single forward pass detect book
            ' boundaries by comparing each row with the state left by the previous one.
            Dim drHead() As DataRow = gdtHead.Select("PageNo>=0", "PageNo,ReportId,ReportNo,LineNo")
            If (Not drHead Is Nothing) AndAlso drHead.Length > 0 Then
                iCurrentBook = -1
                iTarget = 0
                ' iEndBook is the row index where the current book's header will be inserted once
                ' the book ends.
                iEndBook = .Rows.Fixed
                iNextChkRow = -1
                bBreakNext = False
                Dim iLastPageIdx As Integer = 0
                Dim iAttachPageIdx As Integer = 0
                For i = 0 To drHead.Length - 1
                    Dim pg As Integer = ThatsNullInt(drHead(i)("PageNo"), 0)
                    ' A delimiter-2 row sets bBreakNext, so the boundary falls on the row after it
                    ' rather than on the row itself.
                    bDouble = bBreakNext
                    bBreakNext = False
                    ' So does the first row on a page after the page of a BodyDelimiter 4 row.
                    If iEndPageNo > 0 AndAlso (iEndPageNo <> pg) Then
                        bDouble = True
                        iEndPageNo = 0
                    End If
                    ' A change of report id always starts a new book, including the first row
                    ' unless its id is 0.
                    If ThatsNullInt(drHead(i)("ReportId"), 0) <> iTarget Then
                        bDouble = True
                    End If
                    Select Case ThatsNullNum(drHead(i)("BodyDelimiter"), 0)
                        Case 1, 3 ' 内訳書開始、内訳書行開始
                            bDouble = True
                            '添付資料や別途フォルダの内訳書を区切る
                            If iLastPage(0) = 0 Then
                                iLastPage(0) = pg
                            Else
                                iLastPageIdx += 1
                                iLastPage(iLastPageIdx) = pg
                            End If

                        Case 2 ' 内訳書行クリア
                            bBreakNext = True

                        Case 4 ' 内訳書終了
                            iEndPageNo = ThatsNullInt(drHead(i)("PageNo"), 0)

                    End Select
                    ' A line-0 row whose UserCode is lower than the last detail row's code means
                    ' numbering restarted, so it begins a new book. iNextChkRow is -1 until a
                    ' detail row is seen, which disables this test.
                    If ThatsNullInt(drHead(i)("LineNo"), 0) = 0 AndAlso ThatsNullNum(drHead(i)("UserCode"), 0) < iNextChkRow Then
                        bDouble = True
                    End If
                    '要件としては添付資料リストにページがあるか
                    If pg > 1000 AndAlso (pg - 1000) = iLastPage(iAttachPageIdx) Then
                        bDouble = True
                        iAttachPageIdx += 1
                    End If
                    If bDouble Then
                        ' The book that just ended is written out only if it began on a page above
                        ' 0. The initial -1 prevents a header before any book has started.
                        If iCurrentBook > 0 Then
                            iBookCount(iTarget) += 1
                            ' Inserting at iEndBook places the header above the detail rows that
                            ' were appended while the book was open.
                            .AddItem("", iEndBook)
                            '配下の帳票は複数ページに渡ることもあるので。
                            If iCurrentBook < 1000 Then
                                ' Shows the page range from the book's first page to the previous
                                ' row's page. For example, start 3 and last 5 gives "P.3 ～ P.5",
                                ' and start 1003 and last 1004 gives "P.3 ～ P.4".
                                .Item(iEndBook, 1) = "P." & iCurrentBook & ThatsNull(IIf(iCurrentBook = iPrevPageNo, "", " ～ P." & iPrevPageNo))
                            Else
                                .Item(iEndBook, 1) = "P." & iCurrentBook - 1000 & ThatsNull(IIf(iCurrentBook = iPrevPageNo, "", " ～ P." & iPrevPageNo - 1000))
                            End If
                            ' Column 2 numbers books per report id, for example the second book of
                            ' that id reads "name - 2つ目". Column 4 gets the codes collected from
                            ' non-zero lines, and columns 8 and 9 hold the start page and line
                            ' used later to build collapse keys.
                            .Item(iEndBook, 2) = sDocumentName(0, iTarget) & " - " & iBookCount(iTarget) & "つ目" : .Item(iEndBook, 3) = "" : .Item(iEndBook, 4) = sPrevUserCode : .Item(iEndBook, 6) = iTarget : .Item(iEndBook, 7) = "" : .Item(iEndBook, 8) = iCurrentBook : .Item(iEndBook, 9) = iPrevHistLineNo
                            sPrevUserCode = ""

                            ' The report id stored as UserData lets the report-4 headers be found
                            ' and moved to GridHead afterwards.
                            .Rows(iEndBook).UserData = ThatsNull(iTarget)
                            Call SetGridBackColorOLE(GridLower, iEndBook, 0, iEndBook, 3, &HFED1D3)

                            .Rows(iEndBook).IsNode = True : .Rows(iEndBook).Node.Level = 0
                        End If
                        ' Opens a new book: its page, report id and first line number are
                        ' remembered, and its header slot is the current end of the grid.
                        iCurrentBook = ThatsNullInt(drHead(i)("PageNo"), 0)
                        iTarget = ThatsNullInt(drHead(i)("ReportId"), 0) '帳票ID
                        iPrevHistLineNo = ThatsNullInt(drHead(i)("LineNo"), 0)
                        iEndBook = .Rows.Count
                        iNextChkRow = -1

                    End If
                    '書類名単位にグリッドにて明細表示
                    If ThatsNullNum(drHead(i)("UserCodeType"), 0) > 0 Then
                        If ThatsNullInt(drHead(i)("LineNo"), 0) = 0 Then
                            .Rows.Count += 1
                            ' ReDim Preserve guarantees two elements, so a name without a comma
                            ' still yields a prefix and an empty suffix.
                            sReportName = Split(sDocumentName(1, ThatsNullInt(drHead(i)("UserCodeType"), 0)), ",")
                            ReDim Preserve sReportName(1)

                            ' For example, prefix "A", UserCode 15 and an empty suffix give "A15".
                            sKey = sReportName(0) & ThatsNullInt(drHead(i)("UserCode"), 0).ToString & sReportName(1)
                            If pg < 1000 Then
                                .Item(.Rows.Count - 1, 1) = "P." & pg & "　" & sKey & "　" & ThatsNull(drHead(i)("hName")) & "　" & ThatsNull(drHead(i)("hStand"))
                            Else
                                .Item(.Rows.Count - 1, 1) = "P." & pg - 1000 & "　" & sKey & "　" & ThatsNull(drHead(i)("hName")) & "　" & ThatsNull(drHead(i)("hStand"))
                            End If
                            ' The same text in columns 1 to 3 lets the free merging set in
                            ' InitGrid show it as one wide cell.
                            .Item(.Rows.Count - 1, 2) = .Item(.Rows.Count - 1, 1)
                            .Item(.Rows.Count - 1, 3) = .Item(.Rows.Count - 1, 1)
                            .Item(.Rows.Count - 1, 6) = ThatsNullInt(drHead(i)("ReportId"), 0)
                            .Item(.Rows.Count - 1, 7) = ThatsNullInt(drHead(i)("UserCode"), 0)
                            .Item(.Rows.Count - 1, 8) = pg
                            .Rows(.Rows.Count - 1).AllowMerging = True
                            .Rows(.Rows.Count - 1).IsNode = True : .Rows(.Rows.Count - 1).Node.Level = 1


                            ' Key "|type-code|" such as "|2-15|". CheckGridError searches UserData
                            ' with it to find the same sub-document checked elsewhere.
                            .Rows(.Rows.Count - 1).UserData = "|" & ThatsNullInt(drHead(i)("UserCodeType"), 0).ToString & "-" & ThatsNullInt(drHead(i)("UserCode"), 0).ToString & "|"
                            iNextChkRow = ThatsNullInt(drHead(i)("UserCode"), 0)
                        Else
                            ' Rows on non-zero lines only record their type-code references: in
                            ' the book's list and, when the last grid row is a detail row, in that
                            ' row's column 4.
                            sPrevUserCode = sPrevUserCode & ThatsNullInt(drHead(i)("UserCodeType"), 0).ToString & "-" & ThatsNullInt(drHead(i)("UserCode"), 0).ToString & "|"

                            If .Rows(.Rows.Count - 1).IsNode = True AndAlso .Rows(.Rows.Count - 1).Node.Level = 1 Then
                                .Item(.Rows.Count - 1, 4) = ThatsNull(.Item(.Rows.Count - 1, 4)) & ThatsNullInt(drHead(i)("UserCodeType"), 0).ToString & "-" & ThatsNullInt(drHead(i)("UserCode"), 0).ToString & "|"
                            End If
                        End If

                    End If
                    iPrevPageNo = pg

                Next
                ' The loop only writes a book when the next one starts, so the last open book is
                ' written here with the same column layout.
                If iCurrentBook > 0 Then
                    .AddItem("", iEndBook)
                    iBookCount(iTarget) += 1
                    '配下の帳票は複数ページに渡ることもあるので。
                    If iCurrentBook < 1000 Then
                        .Item(iEndBook, 1) = "P." & iCurrentBook & ThatsNull(IIf(iCurrentBook = iPrevPageNo, "", " ～ P." & iPrevPageNo))
                    Else
                        .Item(iEndBook, 1) = "P." & iCurrentBook - 1000 & ThatsNull(IIf(iCurrentBook = iPrevPageNo, "", " ～ P." & iPrevPageNo - 1000))
                    End If
                    .Item(iEndBook, 2) = sDocumentName(0, iTarget) & " - " & iBookCount(iTarget) & "つ目" : .Item(iEndBook, 3) = "" : .Item(iEndBook, 4) = sPrevUserCode : .Item(iEndBook, 6) = iTarget : .Item(iEndBook, 7) = "" : .Item(iEndBook, 8) = iCurrentBook : .Item(iEndBook, 9) = iPrevHistLineNo
                    sPrevUserCode = ""

                    .Rows(iEndBook).UserData = ThatsNull(iTarget)
                    Call SetGridBackColorOLE(GridLower, iEndBook, 0, iEndBook, 3, &HFED1D3)

                    .Rows(iEndBook).IsNode = True : .Rows(iEndBook).Node.Level = 0
                End If
            End If
            ' These widths replace the ones set in InitGrid, and GridHead is given the same widths
            ' so both grids line up.
            .Cols(0).Width = 40 : .Cols(1).Width = 120 : .Cols(2).Width = 120

            For iCont = 0 To .Cols.Count - 1
                GridHead.Cols(iCont).Width = .Cols(iCont).Width
            Next

            ' Each level-0 row carrying report id 4 in UserData is copied cell by cell into
            ' GridHead and removed from GridLower. The search restarts from the top until none is
            ' left.
            r = FindRowUserData(GridLower, "4", 0, True, True, False)
            Do While r > -1
                GridHead.Rows.Count += 1
                For iCont = 0 To .Cols.Count - 1
                    GridHead(GridHead.Rows.Count - 1, iCont) = .Item(r, iCont)
                Next
                .RemoveItem(r)

                r = FindRowUserData(GridLower, "4", 0, True, True, False)
            Loop
            ' Checkboxes are only created when there are at least two data rows. All sub-documents
            ' start checked and every book collapsed.
            If .Rows.Count - 1 > .Rows.Fixed Then
                hRange = .GetCellRange(.Rows.Fixed, 0, .Rows.Count - 1, 0)
                hRange.Checkbox = C1.Win.C1FlexGrid.CheckEnum.Checked
                hRange = .GetCellRange(.Rows.Fixed, 0, .Rows.Count - 1, 0)
                hRange.StyleNew.ImageAlign = C1.Win.C1FlexGrid.ImageAlignEnum.CenterCenter
                ' Walking upward keeps row indexes valid while nodes collapse.
                For iCont = .Rows.Count - 1 To .Rows.Fixed Step -1
                    If .Rows(iCont).Node.Level = 0 Then
                        .Rows(iCont).Node.Collapsed = True
                    End If
                Next
            End If

            ' Head books start unchecked, so the user must pick at least one, which cmdOK_Click
            ' enforces.
            If GridHead.Rows.Count - 1 > GridHead.Rows.Fixed Then
                hRange = GridHead.GetCellRange(GridHead.Rows.Fixed, 0, GridHead.Rows.Count - 1, 0)
                hRange.Checkbox = C1.Win.C1FlexGrid.CheckEnum.Unchecked
                hRange = GridHead.GetCellRange(GridHead.Rows.Fixed, 0, GridHead.Rows.Count - 1, 0)
                hRange.StyleNew.ImageAlign = C1.Win.C1FlexGrid.ImageAlignEnum.CenterCenter
            End If

            Call CheckGridError()

            .EndUpdate()
        End With

        ' The dialog is shown, and keys are built, only when GridHead has at least two books.
        If GridHead.Rows.Count - 1 > GridHead.Rows.Fixed Then

            'デバッグ用起動設定がされていたら、選択する
            Dim bReadDebugStart As Boolean
            If mdlPdf.gbDebugMultiBookAutoSelect Then
                bReadDebugStart = Me.DebugMultiBookAutoSelect()
            Else
                bReadDebugStart = False
            End If
            ' When the debug XML sets AutoStart, the selections it applied stand without showing
            ' the form.
            If bReadDebugStart = False Then
                Me.ShowDialog(mdlPdf.gfrmParent)
            End If
            With GridHead
                ' Each unchecked head book is encoded together with the point where the next head
                ' book starts.
                For i = .Rows.Fixed To .Rows.Count - 1
                    If .GetCellCheck(i, 0) = C1.Win.C1FlexGrid.CheckEnum.Unchecked Then
                        iTarget = ThatsNullInt(.Item(i, 8), 0)
                        iChk = ThatsNullInt(.Item(i, 9), 0)
                        If i + 1 <= .Rows.Count - 1 Then
                            If ThatsNullNum(.Item(i + 1, 9), 0) - 1 < 1 Then
                                iEndBook = ThatsNullInt(.Item(i + 1, 8), 0) - 1
                                iNextChkRow = 10000
                            Else
                                iEndBook = ThatsNullInt(.Item(i + 1, 8), 0)
                                iNextChkRow = ThatsNullInt(.Item(i + 1, 9), 0) - 1
                            End If
                        Else
                            iEndBook = 9999
                            iNextChkRow = 10000
                        End If
                        sCollapseKeys = sCollapseKeys & "," & "4;" & iTarget & "." & iChk & ";" & iEndBook & "." & iNextChkRow
                    End If
                Next

            End With
            With GridLower
                For i = .Rows.Fixed To .Rows.Count - 1
                    ' Only detail rows have a UserCode above 0 in column 7. Unchecked ones add
                    ' "reportId;userCode;page".
                    If ThatsNullNum(.Item(i, 7), 0) > 0 Then '帳票であれば
                        If .GetCellCheck(i, 0) = C1.Win.C1FlexGrid.CheckEnum.Unchecked Then
                            sCollapseKeys = sCollapseKeys & "," & ThatsNull(.Item(i, 6)) & ";" & ThatsNull(.Item(i, 7)) & ";" & ThatsNull(.Item(i, 8))
                        End If
                    End If
                Next
            End With
            ' Drops the leading comma that every appended key brings.
            If Len(sCollapseKeys) > 0 Then
                sCollapseKeys = Mid$(sCollapseKeys, 2)
            End If
            CheckMultipleBook = sCollapseKeys
        End If
        Err.Clear()

    End Function

    ''' <summary>
    ''' Closes the dialog only when at least one head book is checked, after confirming any
    ''' duplicate warning in the lower grid.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
        On Error Resume Next

        Dim i As Integer

        '■_初期チェック(OK)
        With GridHead
            For i = .Rows.Fixed To .Rows.Count - 1
                '１つでもOKが選択されていればよし
                If .GetCellCheck(i, 0) = C1.Win.C1FlexGrid.CheckEnum.Checked Then Exit For
            Next
            ' Without an early exit the loop leaves i at Rows.Count, which means nothing was
            ' checked.
            If i > .Rows.Count - 1 Then
                MsgBox("取り込む内訳書を上表から選択してください", MsgBoxStyle.OkOnly, "確認メッセージ")
                Exit Sub
            End If
        End With

        With GridLower
            For i = .Rows.Fixed To .Rows.Count - 1
                If .GetCellCheck(i, 0) = C1.Win.C1FlexGrid.CheckEnum.Checked Then
                    ' Only level-0 rows carry a red column 3, set by CheckGridError's duplicate
                    ' message, so this asks about a checked book that has duplicates.
                    If .GetCellRange(i, 3).Style.ForeColor = Color.Red Then
                        Select Case MsgBox("取り込む書類の書類番号が重複しています。" & vbCrLf & "片方の情報しか取り込むことができませんが、処理を続けてよろしいですか？", MsgBoxStyle.YesNo, "確認メッセージ")
                            Case vbYes
                                '処理を継続
                            Case vbNo
                                Exit Sub
                        End Select
                        ' One confirmation covers every duplicate.
                        Exit For
                    End If
                End If
            Next

        End With

        ' Hiding the modal form ends ShowDialog in CheckMultipleBook, which then reads the
        ' checkboxes.
        Call Hide()
        Err.Clear()

    End Sub


    ''' <summary>
    ''' Opens the first PDF with the shell's "Open" verb when the file exists. Failures are reported
    ''' with the error number and description.
    ''' </summary>
    Private Sub cmdOpenPDFViewer_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOpenPDFViewer.Click

        If File.Exists(mdlPdf.gsPdfFileNames(0)) Then
            Using cmp As New System.Diagnostics.Process()
                Try
                    cmp.StartInfo.FileName = mdlPdf.gsPdfFileNames(0)

                    cmp.StartInfo.Verb = "Open"
                    cmp.StartInfo.WindowStyle = ProcessWindowStyle.Normal
                    If Environment.OSVersion.Platform = PlatformID.Unix Then
                        ' Mono's shell execute fails for a document even where an opener exists, so
                        ' the desktop's opener is started with the file.
                        cmp.StartInfo.FileName = "xdg-open"
                        cmp.StartInfo.Arguments = """" & mdlPdf.gsPdfFileNames(0) & """"
                    End If
                    cmp.Start()
                Catch
                    MsgBox("PDF文書の表示に失敗しました。" & vbCrLf & vbCrLf & "エラー№" & Err.Number & vbCrLf & "エラー№" & Err.Description, MsgBoxStyle.OkOnly, "確認メッセージ")
                    Err.Clear()
                End Try
            End Using
        End If

    End Sub

    ''' <summary>
    ''' Every checkbox edit in GridLower keeps parents and children consistent.
    ''' </summary>
    Private Sub GridLower_AfterEdit(ByVal eventSender As System.Object, ByVal eventArgs As C1.Win.C1FlexGrid.RowColEventArgs) Handles GridLower.AfterEdit
        On Error Resume Next

        Call CheckGridLowerCheck(eventArgs.Row)
        Err.Clear()

    End Sub
    ''' <summary>
    ''' A level-0 row pushes its check state to all its children. A child edit recomputes its parent
    ''' from all siblings. Duplicate marking and editability are then refreshed.
    ''' </summary>
    Private Sub CheckGridLowerCheck(ByVal nCheckRow As Integer)

        Dim top As Integer
        On Error Resume Next

        Dim i As Integer
        Dim nChk As Integer
        Dim r As C1.Win.C1FlexGrid.CellRange

        With GridLower
            ' Children are the level-1 rows up to the next level-0 row.
            If .Rows(nCheckRow).Node.Level = 0 Then
                nChk = .GetCellCheck(nCheckRow, 0)
                For i = nCheckRow + 1 To .Rows.Count - 1
                    Select Case .Rows(i).Node.Level
                        Case 0
                            Exit For
                        Case 1
                            r = .GetCellRange(i, 0)
                            r.Checkbox = nChk
                    End Select
                Next
            Else
                ' Finds the parent book row by scanning upward. top stays 0 if no level-0 row lies
                ' above.
                For i = nCheckRow - 1 To .Rows.Fixed Step -1
                    If .Rows(i).Node.Level = 0 Then
                        top = i
                        Exit For
                    End If
                Next

                ' -1 means no child seen yet. The first child sets the state, and a child that
                ' differs from it switches the parent to 6 and stops the scan.
                nChk = -1

                For i = top + 1 To .Rows.Count - 1
                    Select Case .Rows(i).Node.Level
                        Case 0
                            Exit For
                        Case 1
                            Select Case nChk
                                Case -1
                                    nChk = .GetCellCheck(i, 0)
                                Case 2
                                    If .GetCellCheck(i, 0) = C1.Win.C1FlexGrid.CheckEnum.Checked Then
                                        nChk = 6
                                        Exit For
                                    End If
                                Case 1
                                    If .GetCellCheck(i, 0) = C1.Win.C1FlexGrid.CheckEnum.Unchecked Then
                                        nChk = 6
                                        Exit For
                                    End If
                            End Select
                    End Select
                Next

                ' All children checked gives the parent Checked, all unchecked gives Unchecked,
                ' and mixed gives 6.
                r = .GetCellRange(top, 0)
                r.Checkbox = nChk
            End If
        End With

        Call CheckGridError()
        Call CheckGridLowerAllowEditing()
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Only the checkbox column can be edited, so the text columns stay read-only whatever cell is
    ''' current.
    ''' </summary>
    Private Sub CheckGridLowerAllowEditing()
        GridLower.AllowEditing = (GridLower.Col = 0)
    End Sub

    Private Sub GridLower_Enter(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles GridLower.Enter
        On Error Resume Next

        Call CheckGridLowerAllowEditing()
        Err.Clear()
    End Sub

    Private Sub GridLower_RowColChange(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles GridLower.RowColChange
        On Error Resume Next
        Call CheckGridLowerAllowEditing()
        Err.Clear()
    End Sub
    ''' <summary>
    ''' GridHead only limits editing to column 0. Its books have no children, so there is nothing to
    ''' propagate.
    ''' </summary>
    Private Sub CheckGridHeadAllowEditing()
        GridHead.AllowEditing = (GridHead.Col = 0)
    End Sub

    Private Sub GridHead_AfterEdit(ByVal eventSender As System.Object, ByVal eventArgs As C1.Win.C1FlexGrid.RowColEventArgs) Handles GridHead.AfterEdit
        On Error Resume Next
        Call CheckGridHeadAllowEditing()
        Err.Clear()
    End Sub

    Private Sub GridHead_Enter(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles GridHead.Enter
        On Error Resume Next
        Call CheckGridHeadAllowEditing()
        Err.Clear()
    End Sub

    Private Sub GridHead_RowColChange(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles GridHead.RowColChange
        On Error Resume Next
        Call CheckGridHeadAllowEditing()
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Recolours GridLower and rebuilds column 5 and the column-3 message on each book row, listing
    ''' checked sub-documents whose key is also checked in another row.
    ''' </summary>
    Private Sub CheckGridError()
        Dim i As Integer
        Dim iStart As Integer
        Dim sUserData As String
        Dim iNextRow As Integer
        Dim sErrorStrs() As String

        Dim sCurReportKey() As String, sCurReportIDs() As String

        With GridLower

            ' Runs only with at least two data rows, matching when checkboxes were created.
            If .Rows.Count - 1 > .Rows.Fixed Then

                'ForeColorの復元
                Call SetGridForeColor(GridLower, .Rows.Fixed, 1, .Rows.Count - 1, 3, .ForeColor)

                ' Column 5 collects ", |type-code|" entries per book and must start empty on every
                ' call.
                For i = .Rows.Fixed To .Rows.Count - 1
                    .Item(i, 5) = ""
                Next

                ' iStart tracks the current book row so duplicates are reported on their parent.
                For i = .Rows.Fixed To .Rows.Count - 1
                    If .Rows(i).Node.Level = 0 Then
                        .Item(i, 3) = ""
                        iStart = i
                    Else
                        If .GetCellCheck(i, 0) = C1.Win.C1FlexGrid.CheckEnum.Checked Then

                            sUserData = ThatsNull(.Rows(i).UserData)
                            iNextRow = 0
                            ' Searches from row 0 for rows with the same UserData, stepping past
                            ' itself and unchecked matches. It stops at -1 or at another checked
                            ' match.
                            Do
                                iNextRow = FindRowUserData(GridLower, sUserData, iNextRow, True, True, False)
                                If iNextRow = -1 Then
                                    Exit Do
                                Else
                                    If iNextRow <> i AndAlso .GetCellCheck(iNextRow, 0) = C1.Win.C1FlexGrid.CheckEnum.Checked Then
                                        Exit Do
                                    End If
                                End If
                                iNextRow = iNextRow + 1
                            Loop
                            ' A result at or past the fixed rows means another checked copy
                            ' exists. -1 never passes this test.
                            If iNextRow >= .Rows.Fixed Then
                                Call SetGridForeColor(GridLower, i, 1, Color.Red)
                                .Item(iStart, 5) = ThatsNull(.Item(iStart, 5)) & ", " & sUserData
                            End If
                        End If
                    End If
                Next

                ' For example, column 5 ", |2-15|, |2-16|" splits into "", " |2-15|" and "
                ' |2-16|". The first key gives type 2 and code 15, and UBound 2 is the duplicate
                ' count, so the message reads prefix & "15" & suffix & "など、2個の" & type name &
                ' "が重複しています。".
                For i = .Rows.Fixed To .Rows.Count - 1
                    If Len(.Item(i, 5)) > 0 Then
                        sErrorStrs = Split(ThatsNull(.Item(i, 5)), ",")
                        sCurReportKey = Split(Replace(sErrorStrs(1), "|", ""), "-")
                        ReDim Preserve sCurReportKey(1)
                        sCurReportIDs = Split(Me.msDocumentName(1, CInt(sCurReportKey(0))), ",")
                        ReDim Preserve sCurReportIDs(1)
                        .Item(i, 3) = sCurReportIDs(0) & sCurReportKey(1) & sCurReportIDs(1) & "など、" & UBound(sErrorStrs, 1) & "個の" & msDocumentName(0, CInt(sCurReportKey(0))) & "が重複しています。"
                        Call SetGridForeColor(GridLower, i, 3, Color.Red)

                    End If

                Next
            End If
        End With

    End Sub

    ''' <summary>
    ''' Resets both grids to ten columns. Columns 4 to 9 are hidden data: used codes, error list,
    ''' report id, user code, page and line. The tree is drawn in column 1.
    ''' </summary>
    Private Sub InitGrid()
        On Error Resume Next
        Dim i As Integer
        Dim g As C1.Win.C1FlexGrid.C1FlexGrid

        For i = 0 To 1
            If i = 0 Then g = GridLower Else g = GridHead

            With g
                .Rows.Count = .Rows.Fixed

                .Cols.Count = 10
                .Item(0, 0) = "選択"
                .Item(0, 1) = "ページ番号"
                .Item(0, 2) = "書類名"
                .Item(0, 3) = "摘要"
                .Item(0, 4) = "使用しているデータ"
                .Item(0, 5) = "エラー値"
                .Item(0, 6) = "ReportID"
                .Item(0, 7) = "UserCode"
                .Item(0, 8) = "PageNo"
                .Item(0, 9) = "LineNo"

                .Cols(0).Width = 500
                .Cols(1).Width = 1500
                .Cols(2).Width = 1500
                .Cols(4).Width = 0
                .Cols(5).Width = 0
                .Cols(6).Width = 0
                .Cols(7).Width = 0
                .Cols(8).Width = 0
                .Cols(9).Width = 0

                .Cols(4).Visible = False
                .Cols(5).Visible = False
                .Cols(6).Visible = False
                .Cols(7).Visible = False
                .Cols(8).Visible = False
                .Cols(9).Visible = False
                Call SetGridAllColTextAlignFixed(.Cols, C1.Win.C1FlexGrid.TextAlignEnum.CenterCenter)
                .AllowMerging = C1.Win.C1FlexGrid.AllowMergingEnum.Free
                .Tree.Style = C1.Win.C1FlexGrid.TreeStyleFlags.SimpleLeaf
                .Tree.Column = 1
            End With

        Next
        Err.Clear()
    End Sub
    ''' <summary>
    ''' デバッグ用起動パラメータが指定されていたら、該当の処理を行う
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function DebugMultiBookAutoSelect() As Boolean
        On Error Resume Next

        ' The settings file sits beside the original PDF, with its last four characters replaced,
        ' so "a.pdf" becomes "a.xml".
        Dim sFilePath As String = gsPdfFileNameOriginal.Substring(0, gsPdfFileNameOriginal.Length - 4) & ".xml"

        ' The return value depends only on AutoStart. The Checked and Unchecked lists below are
        ' applied either way.
        DebugMultiBookAutoSelect = (UCase(GetXmlSettingStr(sFilePath, "MultiBook", "AutoStart")) = "TRUE")

        ' Entries separated by ";" are matched in full, case-sensitively, against column 2 text,
        ' which is the book name for headers or the sub-document text for details.
        Dim sEntries = Split(GetXmlSettingStr(sFilePath, "MultiBook", "Checked"), ";")
        For i As Integer = 0 To UBound(sEntries)
            If Len(sEntries(i)) > 0 Then
                Dim r As Integer
                Dim hRange As C1.Win.C1FlexGrid.CellRange
                r = GridHead.FindRow(sEntries(i), 0, 2, True, True, False)
                ' 選択するユニークキーを探す
                If r > -1 Then
                    hRange = GridHead.GetCellRange(r, 0)
                    hRange.Checkbox = C1.Win.C1FlexGrid.CheckEnum.Checked
                    ' The AfterEdit handlers are called directly because setting Checkbox in code
                    ' does not raise them, so children still follow their book.
                    GridHead_AfterEdit(GridHead, New C1.Win.C1FlexGrid.RowColEventArgs(r, 0))
                End If
                '配下書類もチェックする
                r = GridLower.FindRow(sEntries(i), 0, 2, True, True, False)
                If r > -1 Then
                    hRange = GridLower.GetCellRange(r, 0)
                    hRange.Checkbox = C1.Win.C1FlexGrid.CheckEnum.Checked
                    GridLower_AfterEdit(GridLower, New C1.Win.C1FlexGrid.RowColEventArgs(r, 0))
                End If
            End If
        Next

        ' Unchecked entries are applied after Checked ones, so an entry in both lists ends up
        ' unchecked.
        sEntries = Split(GetXmlSettingStr(sFilePath, "MultiBook", "Unchecked"), ";")
        For i As Integer = 0 To UBound(sEntries)
            If Len(sEntries(i)) > 0 Then
                Dim r As Integer
                Dim hRange As C1.Win.C1FlexGrid.CellRange
                ' 非選択するユニークキーを探す
                r = GridHead.FindRow(sEntries(i), 0, 2, True, True, False)
                If r > -1 Then
                    hRange = GridHead.GetCellRange(r, 0)
                    hRange.Checkbox = C1.Win.C1FlexGrid.CheckEnum.Unchecked
                    GridHead_AfterEdit(GridHead, New C1.Win.C1FlexGrid.RowColEventArgs(r, 0))
                End If
                '配下書類もチェックする
                r = GridLower.FindRow(sEntries(i), 0, 2, True, True, False)
                If r > -1 Then
                    hRange = GridLower.GetCellRange(r, 0)
                    hRange.Checkbox = C1.Win.C1FlexGrid.CheckEnum.Unchecked
                    GridLower_AfterEdit(GridLower, New C1.Win.C1FlexGrid.RowColEventArgs(r, 0))
                End If
            End If
        Next

        Err.Clear()
    End Function

    ''' <summary>
    ''' Double-clicking the checkbox column's header row unchecks every row if all are checked, and
    ''' checks them all otherwise.
    ''' </summary>
    Private Sub GridLower_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles GridLower.DoubleClick
        On Error Resume Next
        Dim hRange As C1.Win.C1FlexGrid.CellRange
        Dim i As Integer
        Dim r As Integer

        With GridLower
            r = .MouseRow
            ' Moving the current column to 0 triggers RowColChange, which re-enables editing for
            ' the checkbox column.
            If .MouseCol = 0 Then
                .Col = .MouseCol
                If .Rows.Count > .Rows.Fixed AndAlso r < .Rows.Fixed Then
                    Dim allchk As Boolean = True
                    For i = .Rows.Fixed To .Rows.Count - 1
                        If .GetCellCheck(i, 0) <> C1.Win.C1FlexGrid.CheckEnum.Checked Then
                            allchk = False
                            Exit For
                        End If
                    Next
                    If allchk Then
                        hRange = GridLower.GetCellRange(.Rows.Fixed, 0, .Rows.Count - 1, 0)
                        hRange.Checkbox = C1.Win.C1FlexGrid.CheckEnum.Unchecked
                    Else
                        hRange = GridLower.GetCellRange(.Rows.Fixed, 0, .Rows.Count - 1, 0)
                        hRange.Checkbox = C1.Win.C1FlexGrid.CheckEnum.Checked
                    End If
                End If
            End If
        End With
        ' Parents and children all get the same state here, so only duplicate marking needs
        ' refreshing.
        Call CheckGridError()
        Err.Clear()
    End Sub
End Class
