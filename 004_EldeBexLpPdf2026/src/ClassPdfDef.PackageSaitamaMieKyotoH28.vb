' Post-processes rows of the shared gdtHead table for one report id, where each routine selects
' that report's rows sorted by ReportNo then LineNo and rewrites them in place. The Saitama and
' Kyoto routines treat a LineNo 0 row with a positive ReportNo as a header and fold coded K/R/Z/S
' quantities and note text from the following detail rows into it, tracking the header by its
' index in lTargetNo. The Mie routine instead turns detail rows into package rows and strips their
' Level3 name from rows of other reports. Each routine runs under On Error Resume Next and clears
' any error at the end, so a failing step is skipped rather than raised.
Option Strict Off
Option Explicit On

Imports C1.Win.C1FlexGrid
Imports System.Data.OleDb
Imports C1.C1Zip
Partial Friend Class ClassPdfDef

    Private Sub SetMdbStreamHeadSpecialPackageSaitamaH28(ByVal eTargetReport As EnumReport)
        On Error Resume Next

        ' Sorting by ReportNo then LineNo puts each header row (LineNo 0) before its detail rows,
        ' which lTargetNo depends on.
        Dim drWkX() As DataRow = gdtHead.Select("ReportId=" & eTargetReport, "ReportNo,LineNo")
        Dim lTargetNo As Integer
        Dim sOutline1 As String
        If drWkX Is Nothing = False AndAlso drWkX.Length > 0 Then
            lTargetNo = -1
            sOutline1 = ""
            For lngCnt As Integer = 0 To drWkX.Length - 1
                If ThatsNullInt(drWkX(lngCnt)("ReportNo"), 0) > 0 Then
                    If ThatsNullInt(drWkX(lngCnt)("LineNo"), 0) = 0 Then
                        lTargetNo = lngCnt
                        sOutline1 = ThatsNull(drWkX(lngCnt)("Outline1"))
                        ' A header starting with 施工P is shortened to code form, e.g.
                        ' "施工P(機10％,労20％)" becomes "K:10,R:20,"; any other header resets lTargetNo
                        ' to -1 and empties Outline1, so the detail rows under it are left alone.
                        If sOutline1.StartsWith("施工P") Then
                            sOutline1 = sOutline1.Replace("施工P(機", "K:").Replace("％,労", ",R:").Replace("％,材", ",Z:").Replace("％,市", ",S:").Replace("％)", ",")
                        Else
                            lTargetNo = -1
                            sOutline1 = ""
                        End If
                        drWkX(lngCnt)("Outline1") = sOutline1
                    Else
                        If lTargetNo > -1 Then
                            Select Case ThatsNull(drWkX(lngCnt)("Outline1"))
                                Case "K1", "K2", "K3", "K4", "R1", "R2", "R3", "R4", "Z1", "Z2", "Z3", "Z4", "S1", "S2", "S3", "S4"
                                    ' Each coded detail row appends "code:Quantity1," to the
                                    ' header, e.g. K1 with quantity 5 adds "K1:5,".
                                    drWkX(lTargetNo)("Outline1") = ThatsNull(drWkX(lTargetNo)("Outline1")) & ThatsNull(drWkX(lngCnt)("Outline1")) & ":" & ThatsNull(drWkX(lngCnt)("Quantity1")) & ","
                            End Select
                            If ThatsNullInt(drWkX(lngCnt)("Musi"), 0) = mlMUSI_ON_THIS_JYOKEN AndAlso lTargetNo > -1 Then
                                '無視の行
                                Dim sBarSplit() As String = Split(vbCrLf & ThatsNull(drWkX(lngCnt)("TEMP1")), vbCrLf)
                                ' The leading break added to TEMP1 shifts its lines up by one
                                ' index, and the loop starts at 1, so TEMP1's first line pairs
                                ' with the second lines of TEMP2 and TEMP3.
                                Dim sTotalSplit() As String = Split(ThatsNull(drWkX(lngCnt)("TEMP2")), vbCrLf)
                                Dim sTotal2Split() As String = Split(ThatsNull(drWkX(lngCnt)("TEMP3")), vbCrLf)
                                If sBarSplit.Length > 1 Then
                                    Dim sWk As String = ""
                                    For lngLoop As Integer = 1 To sTotalSplit.Length - 1
                                        sWk = sWk & vbCrLf & sBarSplit(lngLoop) & ":" & sTotalSplit(lngLoop) & " = " & sTotal2Split(lngLoop)
                                    Next
                                    ' Substring(2) drops the break added before the first pair,
                                    ' e.g. two pairs give "a:1 = 2" and "b:3 = 4" on separate
                                    ' lines.
                                    If sWk.Length > 0 Then
                                        sWk = sWk.Substring(2)
                                    End If
                                    drWkX(lTargetNo)("TEMP2") = sWk
                                End If
                            End If
                            ' Detail rows under an active header have their TEMP columns emptied
                            ' after use, so the text remains only on the header row.
                            drWkX(lngCnt)("TEMP1") = ""
                            drWkX(lngCnt)("TEMP2") = ""
                            drWkX(lngCnt)("TEMP3") = ""
                        End If
                    End If
                End If
            Next
        End If
        If Err.Number <> 0 Then Err.Clear()
    End Sub

    Private Sub SetMdbStreamHeadSpecialPackageMieH28(ByVal eTargetReport As EnumReport)
        On Error Resume Next

        Dim drWkX() As DataRow = gdtHead.Select("ReportId=" & eTargetReport, "ReportNo,LineNo")
        If drWkX Is Nothing = False AndAlso drWkX.Length > 0 Then
            For lngCnt As Integer = 0 To drWkX.Length - 1
                ' Every detail row is turned into a package row with LineNo 0 and IsPackage 1.
                If ThatsNullInt(drWkX(lngCnt)("LineNo"), 0) > 0 Then
                    drWkX(lngCnt)("LineNo") = 0
                    drWkX(lngCnt)("IsPackage") = 1
                    Dim sWorkName As String = ThatsNull(drWkX(lngCnt)("Level3"))
                    ' An empty Level3 is skipped because IndexOf of an empty string matches every
                    ' Outline1.
                    If sWorkName.Length > 0 Then
                        '工種名を除去
                        For lngGetCnt As Integer = 0 To gdtHead.Rows.Count - 1
                            ' The whole table is rescanned for each detail row; rows of other
                            ' reports containing the name lose it and are tagged with this row's
                            ' UserCode and the report id in UserCodeType.
                            If ThatsNullNum(gdtHead.Rows(lngGetCnt)("ReportId"), 0) <> eTargetReport Then
                                If ThatsNull(gdtHead.Rows(lngGetCnt)("Outline1")).IndexOf(sWorkName) > -1 Then
                                    gdtHead.Rows(lngGetCnt)("Outline1") = Replace(ThatsNull(gdtHead.Rows(lngGetCnt)("Outline1")), sWorkName, "")
                                    gdtHead.Rows(lngGetCnt)("UserCode") = ThatsNullNum(drWkX(lngCnt)("UserCode"), 0)
                                    gdtHead.Rows(lngGetCnt)("UserCodeType") = eTargetReport
                                End If
                            End If
                        Next
                    End If
                End If
            Next
        End If
        If Err.Number <> 0 Then Err.Clear()
    End Sub

    Private Sub SetMdbStreamHeadSpecialPackageKyotoH28(ByVal eTargetReport As EnumReport)
        On Error Resume Next

        Dim drWkX() As DataRow = gdtHead.Select("ReportId=" & eTargetReport, "ReportNo,LineNo")
        Dim lTargetNo As Integer
        If drWkX Is Nothing = False AndAlso drWkX.Length > 0 Then
            lTargetNo = -1
            For lngCnt As Integer = 0 To drWkX.Length - 1
                If ThatsNullInt(drWkX(lngCnt)("ReportNo"), 0) > 0 Then
                    If ThatsNullInt(drWkX(lngCnt)("LineNo"), 0) = 0 Then
                        lTargetNo = lngCnt
                        Dim sHeadNotes As String = ThatsNull(drWkX(lngCnt)("Temp1"))
                        ' Notes starting with （1） are split at markers （1） to （9）: each marker
                        ' gets a leading break, Substring(2) drops the first, a trailing break is
                        ' added and doubled breaks collapse, e.g. "（1）a（2）b" becomes "（1）a" and
                        ' "（2）b" on separate lines, moved from Temp1 to Temp2.
                        If sHeadNotes.StartsWith("（1）") Then
                            For lngLoop As Integer = 1 To 9
                                sHeadNotes = Replace(sHeadNotes, "（" & lngLoop.ToString & "）", vbCrLf & "（" & lngLoop.ToString & "）")
                            Next
                            sHeadNotes = sHeadNotes.Substring(2) & vbCrLf
                            sHeadNotes = Replace(sHeadNotes, vbCrLf & vbCrLf, vbCrLf)
                            drWkX(lTargetNo)("Temp2") = sHeadNotes
                            drWkX(lTargetNo)("Temp1") = ""
                        End If
                    Else
                        If lTargetNo > -1 Then
                            ' StrConv Narrow turns full-width codes such as "Ｋ１" into "K1" before
                            ' matching, and the narrowed code is what gets appended; bare K, R, Z
                            ' and S also match here.
                            Select Case StrConv(ThatsNull(drWkX(lngCnt)("Outline1")), VbStrConv.Narrow)
                                Case "K", "R", "Z", "S", "K1", "K2", "K3", "K4", "R1", "R2", "R3", "R4", "Z1", "Z2", "Z3", "Z4", "S1", "S2", "S3", "S4"
                                    drWkX(lTargetNo)("Outline1") = ThatsNull(drWkX(lTargetNo)("Outline1")) & StrConv(ThatsNull(drWkX(lngCnt)("Outline1")), VbStrConv.Narrow) & ":" & ThatsNull(drWkX(lngCnt)("Quantity1")) & ","
                                Case Else
                                    Dim sRowNotes As String = ThatsNull(drWkX(lngCnt)("Temp2"))
                                    ' Other detail rows add their Temp2 notes only when these
                                    ' start with （1）, （4） or （7）, formatted like the header notes
                                    ' and appended to the header's Temp2.
                                    If sRowNotes.StartsWith("（1）") OrElse sRowNotes.StartsWith("（4）") OrElse sRowNotes.StartsWith("（7）") Then
                                        For lngLoop As Integer = 1 To 9
                                            sRowNotes = Replace(sRowNotes, "（" & lngLoop.ToString & "）", vbCrLf & "（" & lngLoop.ToString & "）")
                                        Next
                                        sRowNotes = sRowNotes.Substring(2) & vbCrLf
                                        sRowNotes = Replace(sRowNotes, vbCrLf & vbCrLf, vbCrLf)
                                        drWkX(lTargetNo)("Temp2") = ThatsNull(drWkX(lTargetNo)("Temp2")) & sRowNotes
                                    End If
                            End Select
                            drWkX(lngCnt)("TEMP2") = ""
                        End If
                        ' Rows with an empty hName are deleted even when no header is active;
                        ' drWkX is the array returned by Select, so the loop keeps walking the
                        ' same set of rows.
                        If ThatsNull(drWkX(lngCnt)("hName")).Length = 0 Then
                            drWkX(lngCnt).Delete()
                        End If
                    End If
                End If
            Next
        End If
        If Err.Number <> 0 Then Err.Clear()
    End Sub

End Class
