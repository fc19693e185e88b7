' Loads a layered definition file into mtJokenValue, a four-dimensional table indexed by report,
' section, column and stack type. Each cell holds a growing two-row array of left/right string
' pairs. LoadPdfDefFile first resets every cell through InitJokenValue, then reads the file line
' by line. Lines of level 0 to 3 set the current indices, and each level 4 line is split by
' SplitStackValue and appended to the cell those indices select. GetJokenValue hands the filled
' table to callers, so it gives the file's data only after loading.
Partial Friend Class ClassPdfDef

    '条件値

    Private Sub EraseJokenValue(ByRef tJokenValue(,,,) As Object)
        Dim iEnumReport As EnumReport
        Dim iEnumSection As EnumSection
        Dim iEnumCol As EnumCol
        Dim iEnumStackType As EnumStackType
        For iEnumReport = EnumReport.erepInfo To EnumReport.erepOther
            For iEnumSection = EnumSection.esecReport To EnumSection.esecBodyCol
                For iEnumCol = EnumCol.ecolReportColNone To EnumCol.ecolTemp16
                    For iEnumStackType = EnumStackType.esttJoken To EnumStackType.esttValue3
                        tJokenValue(iEnumReport, iEnumSection, iEnumCol, iEnumStackType) = Nothing
                    Next
                Next
            Next
        Next
        ' Besides the passed array, the field mtJokenValue is cleared as well, so both end with
        ' every cell Nothing.
        Call Array.Clear(mtJokenValue, 0, mtJokenValue.Length)
    End Sub
    Private Sub InitJokenValue(ByRef tJokenValue(,,,) As Object)
        Dim iEnumReport As EnumReport
        Dim iEnumSection As EnumSection
        Dim iEnumCol As EnumCol
        Dim iEnumStackType As EnumStackType
        ' Bounds (1, 0): row 0 takes the left part of a pair and row 1 the right, and the single
        ' column is the empty slot the first pair will fill.
        Dim tJokenValueStack(1, 0) As Object

        For iEnumReport = EnumReport.erepInfo To EnumReport.erepOther
            For iEnumSection = EnumSection.esecReport To EnumSection.esecBodyCol
                For iEnumCol = EnumCol.ecolReportColNone To EnumCol.ecolTemp16
                    For iEnumStackType = EnumStackType.esttJoken To EnumStackType.esttValue3
                        ' Every cell is assigned this same array object, so no cell is Nothing
                        ' when reading starts.
                        tJokenValue(iEnumReport, iEnumSection, iEnumCol, iEnumStackType) = tJokenValueStack
                    Next
                Next
            Next
        Next
    End Sub

    '条件値取得
    Friend Sub GetJokenValue(ByRef v As Object)

        ' Hands out the field array itself through the ByRef argument; the pairs stored in a cell
        ' are columns 0 to UBound(cell, 2) - 1.
        v = mtJokenValue

    End Sub

    Friend Sub LoadPdfDefFile(sDefFileName As String)
        ' Any failing line, such as a word missing from the lookup collection, is skipped and
        ' reading goes on, so the index for that level keeps its previous value. The error is
        ' cleared at the end. A file that cannot be opened ends the reading at once, its error
        ' left in Err.
        On Error Resume Next

        Dim iEnumReport As EnumReport
        Dim iEnumSection As EnumSection
        Dim iEnumCol As EnumCol
        Dim iEnumStackType As EnumStackType
        Dim iFF As Integer
        Dim iLevel%
        Dim sLine As String
        Dim sWord As String
        Dim vStackValue
        Dim iCount As Integer
        Dim sLeft As String
        Dim sRight As String
        sLeft = ""
        sRight = ""

        mdlPdf.gclsPdf.RaiseEventProgress("書式ファイルを読込中...", "1/4", 0)

        Call InitJokenValue(mtJokenValue)

        iFF = FreeFile()
        Err.Clear()
        FileOpen(iFF, sDefFileName, OpenMode.Input)
        If Err.Number <> 0 Then Exit Sub

        While Not EOF(iFF)

            sLine = LineInput(iFF)
            iLevel = GetLineLevel(sLine)
            ' The level is the number of leading characters to drop; for example, level 2 on a
            ' 7-character line leaves the last 5 characters as the word. A negative level leaves
            ' sWord as it was on the previous line.
            If iLevel >= 0 Then sWord = Microsoft.VisualBasic.Right$(sLine, Len(sLine) - iLevel)

            Select Case iLevel
                Case 0
                    ' Levels 0 to 2 map words to ids through the lookup collection for that level,
                    ' and each chosen index stays in force for all deeper lines that follow until
                    ' another line of the same level changes it.
                    iEnumReport = mcoToId(iLevel)(sWord)
                Case 1
                    iEnumSection = mcoToId(iLevel)(sWord)
                Case 2
                    iEnumCol = mcoToId(iLevel)(sWord)
                Case 3
                    ' An unrecognised word at this level leaves the previous stack type in place.
                    Select Case sWord
                        Case "JOKEN"
                            iEnumStackType = EnumStackType.esttJoken
                        Case "JOKEN2"
                            iEnumStackType = EnumStackType.esttJoken2
                        Case "JOKEN3"
                            iEnumStackType = EnumStackType.esttJoken3

                        Case "VALUE"
                            iEnumStackType = EnumStackType.esttValue
                        Case "VALUE2"
                            iEnumStackType = EnumStackType.esttValue2
                        Case "VALUE3"
                            iEnumStackType = EnumStackType.esttValue3
                    End Select

                Case 4
                    Call SplitStackValue(sWord, sLeft, sRight)

                    vStackValue = mtJokenValue(iEnumReport, iEnumSection, iEnumCol, iEnumStackType)
                    ' The last column is always the free slot: with UBound 0 the first pair goes
                    ' into column 0, then the ReDim grows the bound to 1, leaving column 1 empty
                    ' for the next pair.
                    iCount = UBound(vStackValue, 2)
                    vStackValue(0, iCount) = sLeft
                    vStackValue(1, iCount) = sRight
                    ReDim Preserve vStackValue(1, iCount + 1)
                    mtJokenValue(iEnumReport, iEnumSection, iEnumCol, iEnumStackType) = Nothing
                    mtJokenValue(iEnumReport, iEnumSection, iEnumCol, iEnumStackType) = vStackValue
                Case -1
                    'コメント
            End Select

        End While

        FileClose(iFF)

        ' Reports completion of step 1 of 4 even when some lines were skipped.
        mdlPdf.gclsPdf.RaiseEventProgress("書式ファイルを読込中...", "1/4", 100)
        If Err.Number Then
            Err.Clear()
        End If

    End Sub

    Private Sub SplitStackValue(vStackValue As String, ByRef sLeft As String, ByRef sRight As String)
        'スタックされた値をスタック内の１要素にするため、"_"のセパレータ文字で分割する。
        Dim sString(1) As String
        Dim iPos As Integer
        Dim i As Integer

        iPos = 0
        With vStackValue
            ' Only the first underscore switches to the right part and is itself dropped; later
            ' ones are kept, so "A_B_C" gives left "A" and right "B_C". With no underscore, the
            ' whole text becomes the left part and the right part stays unset.
            For i = 1 To Len(vStackValue)
                Select Case Mid(vStackValue, i, 1)
                    Case "_"
                        If iPos = 0 Then
                            iPos = iPos + 1
                            GoTo Continue_
                        End If
                End Select
                sString(iPos) = sString(iPos) + Mid(vStackValue, i, 1)
Continue_:
            Next
        End With
        sLeft = sString(0)
        sRight = sString(1)
    End Sub

End Class
