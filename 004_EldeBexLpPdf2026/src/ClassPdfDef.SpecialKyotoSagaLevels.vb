' These routines post-process the shared header table gdtHead for one report after it has been
' loaded, rewriting the hierarchy columns Level0 to Level3, hName, hStand, hUnit and related
' columns to suit particular layouts. Each routine uses gdtHead.Select to pick rows by ReportId,
' usually also by ReportNo and LineNo, and edits the returned DataRow objects in place, so every
' change lands in gdtHead. Rows are removed with DataRow.Delete, and a later Select no longer
' returns them. Several routines carry a value from one row to the next (a remembered name, or a
' buffered stand and unit), so their result depends on the "ReportNo,LineNo" sort and on the
' direction of the loop. Every routine except SetMdbStreamHeadSpecialSageken2 runs under On Error
' Resume Next, skips a failing statement and clears Err at the end;
' SetMdbStreamHeadSpecialSageken2 calls two of the others in a fixed order.
Option Strict Off
Option Explicit On

Imports System.Text.RegularExpressions

Partial Friend Class ClassPdfDef

    '****************************************************************************************************
    '　　機能：ヘッダーテーブルデータ設定(個別)
    '　引数：(I) eTargetReport：読込対象帳票制御コード
    ' 
    '　備考：
    '****************************************************************************************************
    Private Sub SetMdbStreamHeadSpecialKyotofuUtiwake(ByVal eTargetReport As EnumReport)
        On Error Resume Next

        Dim dr() As DataRow
        Dim i As Integer

        Dim buName As String

        buName = ""

        ' The filter also returns ReportNo 0 rows, but the loop edits only ReportNo > 0 rows. The
        ' sort puts rows in page and line order so that buName carries a name downwards; it is not
        ' reset when ReportNo changes, so a name can carry onto the next page.
        dr = gdtHead.Select("ReportId=" & eTargetReport & " AND ReportNo>-1", "ReportNo,LineNo")
        If dr Is Nothing = False Then
            If dr.Length > 0 Then
                For i = 0 To dr.Length - 1
                    If ThatsNullInt(dr(i)("ReportNo"), 0) > 0 Then
                        ' A row with a unit is an item row, and an empty hName on it is filled
                        ' from the remembered name; a named item row replaces the remembered name
                        ' instead. A row without a unit only updates the remembered name from
                        ' Level3. Example: (no unit, Level3 "Pipe") followed by (unit "m", hName
                        ' "") gives the second row hName "Pipe".
                        If ThatsNull(dr(i)("hUnit")).Trim.Length > 0 Then
                            If ThatsNull(dr(i)("hName")).Trim.Length > 0 Then
                                buName = ThatsNull(dr(i)("hName"))
                            Else
                                dr(i)("hName") = buName
                            End If
                        Else
                            If ThatsNull(dr(i)("Level3")).Trim.Length > 0 Then
                                buName = ThatsNull(dr(i)("Level3"))
                            End If
                        End If
                    End If
                Next
            End If
        End If

        If Err.Number <> 0 Then
            Err.Clear()
        End If

    End Sub

    '****************************************************************************************************
    '　　機能：ヘッダーテーブルデータ設定(個別)
    '　引数：(I) eTargetReport：読込対象帳票制御コード
    ' 
    '　備考：
    '****************************************************************************************************
    Private Sub SetMdbStreamHeadSpecialKyotofuUtiwake2(ByVal eTargetReport As EnumReport)
        On Error Resume Next

        Dim dr() As DataRow
        Dim i As Integer

        Dim strName As String

        strName = ""

        dr = gdtHead.Select("ReportId=" & eTargetReport & " AND ReportNo>-1", "ReportNo,LineNo")
        If dr Is Nothing = False Then
            If dr.Length > 0 Then
                For i = 0 To dr.Length - 1
                    If ThatsNullInt(dr(i)("ReportNo"), 0) > 0 Then
                        ' Folds the row into its highest non-empty level: that column receives
                        ' itself plus every lower column down to hName, and the lower columns are
                        ' emptied. Example: Level1 "A", Level2 "", Level3 "B", hName "C" becomes
                        ' Level1 "ABC" with Level2, Level3 and hName empty. A row whose four
                        ' levels are all empty is left unchanged, hName included.
                        If ThatsNull(dr(i)("Level0")) <> "" Then
                            strName = ThatsNull(dr(i)("Level0"))
                            strName = strName + ThatsNull(dr(i)("Level1"))
                            strName = strName + ThatsNull(dr(i)("Level2"))
                            strName = strName + ThatsNull(dr(i)("Level3"))
                            strName = strName + ThatsNull(dr(i)("hName"))

                            dr(i)("Level0") = strName
                            dr(i)("Level1") = ""
                            dr(i)("Level2") = ""
                            dr(i)("Level3") = ""
                            dr(i)("hName") = ""
                        ElseIf ThatsNull(dr(i)("Level1")) <> "" Then
                            strName = ThatsNull(dr(i)("Level1"))
                            strName = strName + ThatsNull(dr(i)("Level2"))
                            strName = strName + ThatsNull(dr(i)("Level3"))
                            strName = strName + ThatsNull(dr(i)("hName"))

                            dr(i)("Level1") = strName
                            dr(i)("Level2") = ""
                            dr(i)("Level3") = ""
                            dr(i)("hName") = ""
                        ElseIf ThatsNull(dr(i)("Level2")) <> "" Then
                            strName = ThatsNull(dr(i)("Level2"))
                            strName = strName + ThatsNull(dr(i)("Level3"))
                            strName = strName + ThatsNull(dr(i)("hName"))

                            dr(i)("Level2") = strName
                            dr(i)("Level3") = ""
                            dr(i)("hName") = ""
                        ElseIf ThatsNull(dr(i)("Level3")) <> "" Then
                            strName = ThatsNull(dr(i)("Level3"))
                            strName = strName + ThatsNull(dr(i)("hName"))

                            dr(i)("Level3") = strName
                            dr(i)("hName") = ""
                        End If
                    End If
                Next
            End If
        End If

        If Err.Number <> 0 Then
            Err.Clear()
        End If

    End Sub

    '****************************************************************************************************
    '　　機能：ヘッダーテーブルデータ設定(個別)
    '　引数：(I) eTargetReport：読込対象帳票制御コード
    ' 
    '　備考：
    '****************************************************************************************************
    Private Sub SetMdbStreamHeadSpecialKyotofuUtiwake3(ByVal eTargetReport As EnumReport)
        On Error Resume Next

        Dim dr() As DataRow
        Dim i As Integer

        Dim buName As String

        ' Buffer filled from a row deleted in the backward pass below and applied to the nearest
        ' row before it (in sort order) that has only a name.
        Dim strStand As String
        Dim strUnit As String
        Dim decQuantity As Decimal
        Dim strOutline As String

        buName = ""
        strStand = ""
        strUnit = ""
        decQuantity = 0
        strOutline = ""

        dr = gdtHead.Select("ReportId=" & eTargetReport & " AND ReportNo>-1", "ReportNo,LineNo")
        If dr Is Nothing = False Then
            If dr.Length > 0 Then
                For i = 0 To dr.Length - 1
                    If ThatsNullInt(dr(i)("ReportNo"), 0) > 0 Then
                        ' The first pass touches only rows whose Level0, Level1, Level2 and hUnit
                        ' are empty. Here Level3 or hName sets the remembered name, and a row with
                        ' neither receives it. The test uses Length without Trim, so whitespace
                        ' counts as text. Example: (Level3 "Pipe"), (hName ""), (hName "") gives
                        ' both later rows hName "Pipe".
                        If ThatsNull(dr(i)("Level0")).Length = 0 AndAlso ThatsNull(dr(i)("Level1")).Length = 0 AndAlso ThatsNull(dr(i)("Level2")).Length = 0 AndAlso ThatsNull(dr(i)("hUnit")).Length = 0 Then
                            If ThatsNull(dr(i)("Level3")).Length > 0 Then
                                buName = ThatsNull(dr(i)("Level3"))
                            Else
                                If ThatsNull(dr(i)("hName")).Length > 0 Then
                                    buName = ThatsNull(dr(i)("hName"))
                                Else
                                    dr(i)("hName") = buName
                                End If
                            End If
                        End If
                    End If
                Next i

                ' Runs from last to first, so values buffered from a deleted row are applied to a
                ' row that sorts before it. Deleting leaves the array untouched, and a deleted row
                ' is never read again because i only moves down.
                For i = dr.Length - 1 To 0 Step -1
                    ' 一旦捨てる
                    If ThatsNullInt(dr(i)("ReportNo"), 0) > 0 Then
                        ' When the row has a name, Temp1 is appended to hName and stripped from
                        ' the start of hStand. Example: hName "Valve", Temp1 "50A", hStand "50A
                        ' PN10" gives hName "Valve50A" and hStand " PN10". Temp1 is cleared even
                        ' when hName is empty, so the text is then dropped.
                        If ThatsNull(dr(i)("Temp1")).Length > 0 Then
                            If ThatsNull(dr(i)("hName")).Length > 0 Then
                                dr(i)("hName") = ThatsNull(dr(i)("hName")) & ThatsNull(dr(i)("Temp1"))
                                If ThatsNull(dr(i)("hStand")).StartsWith(ThatsNull(dr(i)("Temp1"))) = True Then
                                    If ThatsNull(dr(i)("hStand")) = ThatsNull(dr(i)("Temp1")) Then
                                        dr(i)("hStand") = ""
                                    Else
                                        dr(i)("hStand") = ThatsNull(dr(i)("hStand")).Substring(ThatsNull(dr(i)("Temp1")).Length)
                                    End If
                                End If
                            End If
                            dr(i)("Temp1") = ""
                        End If

                        ' Same fold as in SetMdbStreamHeadSpecialKyotofuUtiwake2. buName is reused
                        ' here as scratch space, overwriting whatever the first pass left in it.
                        If ThatsNull(dr(i)("Level0")).Length > 0 Then
                            buName = ThatsNull(dr(i)("Level0"))
                            buName = buName + ThatsNull(dr(i)("Level1"))
                            buName = buName + ThatsNull(dr(i)("Level2"))
                            buName = buName + ThatsNull(dr(i)("Level3"))
                            buName = buName + ThatsNull(dr(i)("hName"))

                            dr(i)("Level0") = buName
                            dr(i)("Level1") = ""
                            dr(i)("Level2") = ""
                            dr(i)("Level3") = ""
                            dr(i)("hName") = ""
                        ElseIf ThatsNull(dr(i)("Level1")).Length > 0 Then
                            buName = ThatsNull(dr(i)("Level1"))
                            buName = buName + ThatsNull(dr(i)("Level2"))
                            buName = buName + ThatsNull(dr(i)("Level3"))
                            buName = buName + ThatsNull(dr(i)("hName"))

                            dr(i)("Level1") = buName
                            dr(i)("Level2") = ""
                            dr(i)("Level3") = ""
                            dr(i)("hName") = ""
                        ElseIf ThatsNull(dr(i)("Level2")).Length > 0 Then
                            buName = ThatsNull(dr(i)("Level2"))
                            buName = buName + ThatsNull(dr(i)("Level3"))
                            buName = buName + ThatsNull(dr(i)("hName"))

                            dr(i)("Level2") = buName
                            dr(i)("Level3") = ""
                            dr(i)("hName") = ""
                        ElseIf ThatsNull(dr(i)("Level3")).Length > 0 Then
                            buName = ThatsNull(dr(i)("Level3"))
                            buName = buName + ThatsNull(dr(i)("hName"))

                            dr(i)("Level3") = buName
                            dr(i)("hName") = ""

                        ElseIf ThatsNull(dr(i)("hName")).Length > 0 Then

                            ' strUnit acts as the flag. The buffer is applied only if the deleted
                            ' row had a unit: its stand and outline are appended, while hUnit and
                            ' Quantity1 are replaced.
                            If strUnit.Length > 0 Then
                                dr(i)("hStand") = ThatsNull(dr(i)("hStand")) & strStand
                                dr(i)("hUnit") = strUnit
                                dr(i)("Quantity1") = decQuantity
                                dr(i)("Outline1") = ThatsNull(dr(i)("Outline1")) & strOutline

                                strStand = ""
                                strUnit = ""
                                decQuantity = 0
                            End If

                            ' hStand goes through DeleteCrLf whether or not the buffer was
                            ' applied.
                            dr(i)("hStand") = DeleteCrLf(ThatsNull(dr(i)("hStand")))
                        ElseIf ThatsNullInt(dr(i)("UserCodeType"), 0) = 0 Then
                            ' バッファに保存
                            strStand = ThatsNull(dr(i)("hStand"))
                            ' A row with no levels, no name and UserCodeType 0 is treated as the
                            ' continuation of the item before it. Its values are buffered and the
                            ' row is deleted. If several such rows come in a row, the one nearest
                            ' the named row overwrites the buffer last.
                            strUnit = ThatsNull(dr(i)("hUnit"))
                            decQuantity = ThatsNullNum(dr(i)("Quantity1"), 0)
                            strOutline = ThatsNull(dr(i)("Outline1"))

                            dr(i).Delete()
                        End If
                    End If
                Next i

            End If
        End If

        ' This Select has no ReportNo condition, so it covers every row of the report. Rows
        ' deleted above are not returned.
        dr = gdtHead.Select("ReportId=" & eTargetReport, "ReportNo,LineNo")
        If dr Is Nothing = False Then
            If dr.Length > 0 Then
                Dim lineNo As Integer
                lineNo = 1
                For i = 0 To dr.Length - 1
                    ' A row with LineNo 0 or below keeps its number and restarts the counter, and
                    ' the rows after it are numbered 1, 2, 3 and so on. Example: LineNo 0, 3, 5,
                    ' 0, 2 become 0, 1, 2, 0, 1.
                    If ThatsNullInt(dr(i)("LineNo"), 0) <= 0 Then
                        lineNo = 1
                    Else
                        dr(i)("LineNo") = lineNo
                        lineNo = lineNo + 1
                    End If

                    ' The Replace calls remove CrLf and "_|_" before DeleteCrLfAuto runs. For
                    ' hStand, double spaces are collapsed in a single pass, so four spaces become
                    ' two rather than one.
                    dr(i)("Level0") = DeleteCrLfAuto(ThatsNull(dr(i)("Level0")).Replace(vbCrLf, "").Replace("_|_", ""))
                    dr(i)("Level1") = DeleteCrLfAuto(ThatsNull(dr(i)("Level1")).Replace(vbCrLf, "").Replace("_|_", ""))
                    dr(i)("Level2") = DeleteCrLfAuto(ThatsNull(dr(i)("Level2")).Replace(vbCrLf, "").Replace("_|_", ""))
                    dr(i)("Level3") = DeleteCrLfAuto(ThatsNull(dr(i)("Level3")).Replace(vbCrLf, "").Replace("_|_", ""))
                    dr(i)("hName") = DeleteCrLfAuto(ThatsNull(dr(i)("hName")).Replace(vbCrLf, "").Replace("_|_", ""))
                    dr(i)("hStand") = DeleteCrLfAuto(ThatsNull(dr(i)("hStand")).Replace(vbCrLf, "").Replace("_|_", "")).Replace("  ", " ")

                    ' Runs after the cleanup above, so labels that were split by CrLf or "_|_"
                    ' still match exactly. A row is deleted when Level1, Level2, Level3 or hName
                    ' equals one of these labels, and its line number goes to the next line.
                    ' Level0 is not checked.
                    Dim arrLevel() As String = {"Level1", "Level2", "Level3", "hName"}
                    Dim arr項目コード() As String = {"工事費計", "消費税相当額", "工事価格", "一般管理費対象額", "一般管理費", "一般管理費等", "工事費（施工箇所点在工事）", "工事原価（合計）"}
                    Dim iLevel As Integer
                    For iLevel = 0 To arrLevel.Length - 1
                        Dim j As Integer
                        For j = 0 To arr項目コード.Length - 1
                            If ThatsNull(dr(i)(arrLevel(iLevel))) = arr項目コード(j) Then
                                If ThatsNullInt(dr(i)("LineNo"), 0) > 0 Then lineNo = lineNo - 1
                                dr(i).Delete()
                                Exit For
                            End If
                        Next
                        ' j reaches the array length only when no label matched. After a match,
                        ' Exit For leaves j smaller, so the outer loop also stops and does not
                        ' read fields of the row it has just deleted.
                        If j <= arr項目コード.Length - 1 Then Exit For
                    Next
                Next
            End If
        End If

        If Err.Number <> 0 Then
            Err.Clear()
        End If

    End Sub

    '****************************************************************************************************
    '　　機能：ヘッダーテーブルデータ設定(個別)
    '　引数：(I) eTargetReport：読込対象帳票制御コード
    ' 
    '　備考：
    '****************************************************************************************************
    Private Sub SetMdbStreamHeadSpecialKyotofuUtiwake4(ByVal eTargetReport As EnumReport)
        On Error Resume Next

        Dim dr() As DataRow
        Dim i As Integer

        dr = gdtHead.Select("ReportId=" & eTargetReport & " AND ReportNo>-1", "ReportNo,LineNo")
        ' iReportNoBack starts at 0, so ReportNo 0 rows never open a section and isConditionTarget
        ' stays False for them; they are never changed here.
        Dim iReportNoBack As Integer
        Dim isConditionTarget As Boolean
        If dr Is Nothing = False Then
            If dr.Length > 0 Then
                For i = 0 To dr.Length - 1
                    ' 条件項目設定セクションの[条件]欄に埋め込む
                    ' ※同時に、[条件]欄を作業専用に使用する課題を解消
                    If iReportNoBack <> ThatsNullInt(dr(i)("ReportNo"), 0) Then
                        iReportNoBack = ThatsNullInt(dr(i)("ReportNo"), 0)
                        isConditionTarget = True
                    ElseIf ThatsNull(dr(i)("hStand")).StartsWith("[条件]") Then
                        isConditionTarget = False
                    End If

                    If isConditionTarget = True Then
                        ' For a target row with an empty name, the first line of hStand becomes
                        ' hName and the rest stays in hStand. Example: hStand "A" CrLf "B" CrLf
                        ' "C" gives hName "A" and hStand "B" CrLf "C". Without a CrLf, all of
                        ' hStand moves to hName and hStand becomes empty.
                        If Len(ThatsNull(dr(i)("hName"))) = 0 AndAlso Len(ThatsNull(dr(i)("hStand"))) > 0 Then
                            Dim strConditon As String
                            Dim strConditonRemainder As String
                            strConditon = ThatsNull(dr(i)("hStand"))
                            strConditonRemainder = ""
                            Dim iSep As Integer
                            iSep = strConditon.IndexOf(vbCrLf)
                            If 0 <= iSep Then
                                strConditonRemainder = strConditon.Substring(iSep + 2)
                                strConditon = strConditon.Substring(0, iSep)
                            End If

                            dr(i)("hName") = strConditon
                            dr(i)("hStand") = strConditonRemainder
                        End If
                    End If
                Next
            End If
        End If

        ' The second pass reads TEMP3 from the LineNo 0 rows of each page.
        dr = gdtHead.Select("ReportId=" & eTargetReport & " AND ReportNo>-1 AND LineNo=0", "ReportNo")
        If dr Is Nothing = False Then
            If dr.Length > 0 Then
                For i = 0 To dr.Length - 1
                    Dim strTemp3 As String
                    strTemp3 = ThatsNull(dr(i)("TEMP3"))
                    If strTemp3 = "" Then
                        Continue For
                    End If
                    If strTemp3.StartsWith(",") Then
                        strTemp3 = strTemp3.Substring(1)
                    End If
                    If strTemp3.EndsWith(")") Then
                        strTemp3 = strTemp3.Substring(0, strTemp3.Length - 1)
                    End If
                    If strTemp3 <> "" Then
                        Dim sPattern As String = "^\d{2}:\d{2}-\d{2}:\d{2}$"
                        ' Only a value of the exact form two digits, colon, two digits, hyphen,
                        ' two digits, colon, two digits is used. Example: TEMP3 ",08:30-17:00)" is
                        ' trimmed to "08:30-17:00", and a matching row's hStand "Work" becomes
                        ' "Work 08:30-17:00".
                        If Regex.IsMatch(strTemp3, sPattern) Then
                            Dim drT() As DataRow
                            ' The lookup matches on UserCode and UserCodeType with LineNo > 0 and
                            ' has no ReportId condition, so matching rows of any report receive
                            ' the text.
                            drT = gdtHead.Select("LineNo>0 AND UserCode=" + ThatsNullInt(dr(i)("UserCode"), 0).ToString + " AND UserCodeType=" + ThatsNullInt(dr(i)("UserCodeType"), 0).ToString, "")
                            For j As Integer = 0 To drT.Length - 1
                                drT(j)("hStand") = (ThatsNull(drT(j)("hStand")) + " " + strTemp3.Trim()).Trim()
                            Next
                        End If
                    End If
                    ' TEMP3 is cleared whether or not it matched, so a second call finds nothing
                    ' to append.
                    dr(i)("TEMP3") = ""
                Next
            End If
        End If

        If Err.Number <> 0 Then
            Err.Clear()
        End If

    End Sub

    '****************************************************************************************************
    '　　機能：ヘッダーテーブルデータ設定(京都市内訳書)
    '　引数：(I) eTargetReport：読込対象帳票制御コード
    ' 
    '　備考：単位のある行で名称が空ならば、最も下位のレベル名称を名称にする
    '****************************************************************************************************
    Private Sub SetMdbStreamHeadSpecialKyotosi(ByVal eTargetReport As EnumReport)
        On Error Resume Next

        Dim dr() As DataRow = gdtHead.Select("ReportId=" & eTargetReport & " AND ReportNo>0 AND LineNo>0", "ReportNo,LineNo")
        For i As Integer = 0 To dr.Length - 1
            ' A unit row with no name takes the deepest non-empty level, searched from Level3 up
            ' to Level0 and trimmed, and then all four levels are cleared. Example: Level1 "Earth"
            ' with Level2 and Level3 blank gives hName "Earth". If every level is blank the row is
            ' unchanged. Trim makes whitespace-only values count as empty.
            If ThatsNull(dr(i)("hUnit")).Trim.Length > 0 AndAlso ThatsNull(dr(i)("hName")).Trim.Length = 0 Then
                For j As Integer = 3 To 0 Step -1
                    If ThatsNull(dr(i)("Level" & j)).Trim.Length > 0 Then
                        dr(i)("hName") = ThatsNull(dr(i)("Level" & j)).Trim
                        For k As Integer = 0 To 3
                            dr(i)("Level" & k) = ""
                        Next
                        Exit For
                    End If
                Next
            End If
        Next

        If Err.Number <> 0 Then
            Err.Clear()
        End If

    End Sub

    '****************************************************************************************************
    '　　機能：ヘッダーテーブルデータ設定(佐賀県内訳書)
    '　引数：(I) eTargetReport：読込対象帳票制御コード
    ' 
    '　備考：名称欄に改行して書かれた2行目以降は規格とする
    '****************************************************************************************************
    Private Sub SetMdbStreamHeadSpecialSageken(ByVal eTargetReport As EnumReport)
        On Error Resume Next

        Dim dr() As DataRow = gdtHead.Select("ReportId=" & eTargetReport & " AND ReportNo>0", "ReportNo,LineNo")
        For i As Integer = 0 To dr.Length - 1
            Dim strName As String = ThatsNull(dr(i)("hName"))
            Dim iSep As Integer = strName.IndexOf(vbCrLf)
            ' The test is iSep > 0, so a name that starts with CrLf is left as it is. Unlike
            ' SetMdbStreamHeadSpecialSageken3, this routine does not filter on LineNo.
            If iSep > 0 Then
                ' Example: hName "A" CrLf "B" CrLf "C" and hStand "D" give hName "A" and hStand "B C D".
                dr(i)("hName") = strName.Substring(0, iSep)
                dr(i)("hStand") = (strName.Substring(iSep + 2).Replace(vbCrLf, " ") & " " & ThatsNull(dr(i)("hStand"))).Trim
            End If
        Next

        If Err.Number <> 0 Then
            Err.Clear()
        End If

    End Sub

    '****************************************************************************************************
    '　　機能：ヘッダーテーブルデータ設定(佐賀県内訳書H22)
    '　引数：(I) eTargetReport：読込対象帳票制御コード
    ' 
    '　備考：H22様式は規格が名称の下の行に出るので、規格だけの行を上の行の規格に連結して削除する
    '****************************************************************************************************
    Private Sub SetMdbStreamHeadSpecialSageken3(ByVal eTargetReport As EnumReport)
        On Error Resume Next

        Dim dr() As DataRow = gdtHead.Select("ReportId=" & eTargetReport & " AND ReportNo>0 AND LineNo>0", "ReportNo,LineNo")
        ' The loop runs backwards and stops at index 1, so a run of stand-only rows collapses into
        ' the row above it. Example: N (hStand "a"), S1 ("b"), S2 ("c"). At i = 2, S1 becomes "b
        ' c" and S2 is deleted; at i = 1, N becomes "a b c" and S1 is deleted. A stand-only row
        ' that opens a page is kept because the ReportNo test fails, and so is a row with a
        ' non-zero Quantity1.
        For i As Integer = dr.Length - 1 To 1 Step -1
            If (ThatsNull(dr(i)("Level0")) & ThatsNull(dr(i)("Level1")) & ThatsNull(dr(i)("Level2")) & ThatsNull(dr(i)("Level3")) & ThatsNull(dr(i)("hName")) & ThatsNull(dr(i)("hUnit"))).Length = 0 _
                AndAlso ThatsNull(dr(i)("hStand")).Length > 0 AndAlso ThatsNullNum(dr(i)("Quantity1"), 0) = 0 _
                AndAlso ThatsNullInt(dr(i)("ReportNo"), 0) = ThatsNullInt(dr(i - 1)("ReportNo"), 0) Then
                dr(i - 1)("hStand") = (ThatsNull(dr(i - 1)("hStand")) & " " & ThatsNull(dr(i)("hStand"))).Trim
                dr(i).Delete()
            End If
        Next

        If Err.Number <> 0 Then
            Err.Clear()
        End If

    End Sub

    '****************************************************************************************************
    '　　機能：ヘッダーテーブルデータ設定(佐賀県内訳書H22_2)
    '　引数：(I) eTargetReport：読込対象帳票制御コード
    ' 
    '　備考：H22様式で、規格が名称欄の2行目と下の行の両方に出る場合
    '****************************************************************************************************
    Private Sub SetMdbStreamHeadSpecialSageken2(ByVal eTargetReport As EnumReport)
        ' The order matters. The name split must come first, so that rows merged afterwards are
        ' appended after the name's second line. Example: hName "A" CrLf "B", followed by a row
        ' with only hStand "C", gives hName "A" and hStand "B C".
        SetMdbStreamHeadSpecialSageken(eTargetReport)
        SetMdbStreamHeadSpecialSageken3(eTargetReport)
    End Sub

    '****************************************************************************************************
    '　　機能：ヘッダーテーブルデータ設定(個別)
    '　引数：(I) eTargetReport：読込対象帳票制御コード
    ' 
    '　備考：
    '****************************************************************************************************
    Private Sub SetMdbStreamHeadSpecialSizuokakenUtiwake(ByVal eTargetReport As EnumReport)
        On Error Resume Next

        Dim dr() As DataRow
        Dim i As Integer

        Dim buName As String

        dr = gdtHead.Select("ReportId=" & eTargetReport & " AND ReportNo>-1", "ReportNo,LineNo")
        If dr Is Nothing = False Then
            If dr.Length > 0 Then
                For i = 0 To dr.Length - 1
                    If ThatsNullInt(dr(i)("ReportNo"), 0) > 0 Then
                        ' Only rows with a Level2 are handled. When the Level1 text reappears in
                        ' hName, Level3 or Level2 (tested in that order), only that copy is kept
                        ' and the other columns among Level1, Level2, Level3 and hName are
                        ' cleared; Level0 is never touched. Example: Level1 "Road", Level2 "Sub",
                        ' Level3 "Road", hName "x" keeps only Level3 "Road". If Level1 and hName
                        ' are both empty, the first test matches and Level2 and Level3 are
                        ' cleared.
                        If Len(ThatsNull(dr(i)("Level2"))) > 0 Then
                            buName = ThatsNull(dr(i)("Level1"))
                            If buName = ThatsNull(dr(i)("hName")) Then
                                dr(i)("Level1") = ""
                                dr(i)("Level2") = ""
                                dr(i)("Level3") = ""
                            ElseIf buName = ThatsNull(dr(i)("Level3")) Then
                                dr(i)("Level1") = ""
                                dr(i)("Level2") = ""
                                dr(i)("hName") = ""
                            ElseIf buName = ThatsNull(dr(i)("Level2")) Then
                                dr(i)("Level1") = ""
                                dr(i)("Level3") = ""
                                dr(i)("hName") = ""
                            End If
                        End If
                    End If
                Next
            End If
        End If

        If Err.Number <> 0 Then
            Err.Clear()
        End If

    End Sub
    '****************************************************************************************************
    '　　機能：ヘッダーテーブルデータ設定(個別)
    '　引数：(I) eTargetReport：読込対象帳票制御コード
    ' 
    '　備考：
    '****************************************************************************************************
    Private Sub SetMdbStreamHeadSpecialLevelToUsercode(ByVal eTargetReport As EnumReport)
        On Error Resume Next

        Dim dr() As DataRow

        Dim i As Integer
        Dim j As Integer
        Dim buName As String

        buName = ""

        Dim bSet As Boolean

        ' No sort is given, which is harmless because nothing carries between rows. Only rows with
        ' a positive UserCode and UserCodeType are handled.
        dr = gdtHead.Select("ReportId=" & eTargetReport & " AND ReportNo>-1 AND UserCode>0 AND UserCodeType>0")	'10/27 追加
        If dr Is Nothing = False Then
            If dr.Length > 0 Then
                For i = 0 To dr.Length - 1
                    bSet = False
                    ' Takes the highest non-empty level, Level0 first. If one is found it replaces
                    ' hName, even a filled one, and all four levels are cleared. Example: Level1
                    ' "Concrete", Level2 "X" gives hName "Concrete" and empty levels. A row with
                    ' no level keeps its hName.
                    For j = 0 To 3
                        buName = ThatsNull(dr(i)("Level" & CStr(j)))

                        If Len(buName) > 0 Then
                            bSet = True
                            Exit For
                        End If
                    Next
                    If bSet = True Then
                        For j = 0 To 3
                            dr(i)("Level" & CStr(j)) = ""
                            dr(i)("hName") = buName
                        Next
                    End If
                Next
            End If
        End If

        ' Unlike the other routines, this one passes a pending error to ShowError before clearing
        ' it.
        If Err.Number <> 0 Then
            ShowError()
        End If
        If Err.Number <> 0 Then
            Err.Clear()
        End If

    End Sub
    '****************************************************************************************************
    '　　機能：ヘッダーテーブルデータ設定(個別)
    '　引数：(I) eTargetReport：読込対象帳票制御コード
    ' 
    '　備考：
    '****************************************************************************************************
    Private Sub SetMdbStreamHeadSpecialLevelToName(ByVal eTargetReport As EnumReport)
        On Error Resume Next

        Dim dr() As DataRow
        Dim i As Integer

        dr = gdtHead.Select("ReportId=" & eTargetReport & " AND ReportNo>-1", "ReportNo,LineNo")
        If dr Is Nothing = False Then
            If dr.Length > 0 Then
                For i = 0 To dr.Length - 1
                    If ThatsNullInt(dr(i)("ReportNo"), 0) > 0 AndAlso ThatsNullInt(dr(i)("LineNo"), 0) > 0 Then
                        If ThatsNullInt(dr(i)("UserCodeType"), 0) > 0 Then
                            ' Only rows with an empty hName are changed: the highest non-empty
                            ' level becomes the name, then all levels are cleared. A row that
                            ' already has a name keeps its levels. Example: Level0 "", Level1 "",
                            ' Level2 "Beam" gives hName "Beam".
                            If Len(ThatsNull(dr(i)("hName"))) = 0 Then
                                If Len(ThatsNull(dr(i)("Level0"))) > 0 Then
                                    dr(i)("hName") = ThatsNull(dr(i)("Level0"))
                                ElseIf Len(ThatsNull(dr(i)("Level1"))) > 0 Then
                                    dr(i)("hName") = ThatsNull(dr(i)("Level1"))
                                ElseIf Len(ThatsNull(dr(i)("Level2"))) > 0 Then
                                    dr(i)("hName") = ThatsNull(dr(i)("Level2"))
                                ElseIf Len(ThatsNull(dr(i)("Level3"))) > 0 Then
                                    dr(i)("hName") = ThatsNull(dr(i)("Level3"))
                                End If
                                dr(i)("Level0") = ""
                                dr(i)("Level1") = ""
                                dr(i)("Level2") = ""
                                dr(i)("Level3") = ""
                            End If
                        End If
                    End If
                Next
            End If
        End If

        If Err.Number <> 0 Then
            Err.Clear()
        End If

    End Sub
End Class
