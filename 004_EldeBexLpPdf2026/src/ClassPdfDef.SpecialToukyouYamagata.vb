' Reworks rows of the shared table ModuleDataBase.gdtHead after extraction, with one routine per
' report layout. Each routine selects the rows of one ReportId with DataTable.Select, usually
' ordered by ReportNo and LineNo, then rewrites columns in place, renumbers ReportNo and LineNo,
' or deletes rows. A row with LineNo 0 acts as the heading of its ReportNo group, and its UserCode
' and UserCodeType link it to rows of other reports. SetMdbStreamHeadSpecialToukyouKenttiku chains
' the Utiwake report and the Daika1 to Daika4 reports. Each level's pass matches on Level2 and
' Level3 values written by the previous level's pass, and the Daika4 pass blanks those columns, so
' the links only form when the passes run from Daika1 to Daika4. The other five routines are
' single passes that run under On Error Resume Next and clear Err before returning.
Partial Friend Class ClassPdfDef

    '''<summary>
    '''ＭＤＢ抽出後のストリームヘッダ設定(特殊)
    '''東京建築積算
    '''</summary>
    '''<param name="eTargetReport">対象帳票種別</param>
    '''<remarks></remarks>
    Private Sub SetMdbStreamHeadSpecialToukyouKenttiku(ByVal eTargetReport As EnumReport)

        ' For each level, the detail candidates are the line rows of the level below it (Utiwake
        ' for Daika1, Daika1 for Daika2, and so on), and a line whose names match a heading of
        ' this level receives that heading's UserCode and UserCodeType.
        Select Case eTargetReport
            Case EnumReport.erepDaika1
                ' Codes run 1, 2, 3 across all Daika1 headings in ReportNo order; they do not
                ' restart for each report.
                Dim iSeq As Integer = 1
                '種目に改番する
                Dim HeadRowsD1 As DataRow() = ModuleDataBase.gdtHead.Select("ReportId=" & EnumReport.erepDaika1 & " AND ReportNo > 0", "ReportNo,LineNo")
                ' Only Utiwake line rows (LineNo above 0) are candidates; if two Daika1 headings
                ' share an hName, the later heading's code overwrites the earlier one on the
                ' matching rows.
                Dim detailRowsD1 As DataRow() = ModuleDataBase.gdtHead.Select("ReportId=" & EnumReport.erepUtiwake & " AND ReportNo > 0 AND LineNo > 0", "ReportNo,LineNo")

                If Not HeadRowsD1 Is Nothing AndAlso HeadRowsD1.Length > 0 Then
                    Dim hName As String = ""
                    For i As Integer = 0 To HeadRowsD1.Length - 1
                        ' A LineNo of 0, or a value ThatsNullInt turns into its default 0, marks a
                        ' heading; the sort places it ahead of its report's lines with positive
                        ' LineNo.
                        If ModuleProc.ThatsNullInt(HeadRowsD1(i)("LineNo"), 0) = 0 Then
                            HeadRowsD1(i)("UserCode") = iSeq : iSeq += 1
                            hName = ThatsNull(HeadRowsD1(i)("hName"))
                            ' A heading with an empty hName still takes a number but links no
                            ' Utiwake rows.
                            If hName.Length > 0 Then
                                For j As Integer = 0 To detailRowsD1.Length - 1
                                    If hName = ThatsNull(detailRowsD1(j)("hName")) Then
                                        detailRowsD1(j)("UserCode") = HeadRowsD1(i)("UserCode")
                                        detailRowsD1(j)("UserCodeType") = HeadRowsD1(i)("UserCodeType")
                                    End If
                                Next
                            End If
                        Else
                            ' Lines inherit the most recent heading's name in Level3, which the
                            ' Daika2 case later compares against; lines sorted before any heading
                            ' get an empty string.
                            HeadRowsD1(i)("Level3") = hName
                        End If
                    Next
                End If

            Case EnumReport.erepDaika2
                Dim iSeq As Integer = 1
                '中項目
                Dim HeadRowsD2 As DataRow() = ModuleDataBase.gdtHead.Select("ReportId=" & EnumReport.erepDaika2 & " AND ReportNo > 0", "ReportNo,LineNo")
                ' Daika1 lines are found by the Level3 that the Daika1 case wrote, so this case
                ' depends on that pass having run first.
                Dim detailRowsD2 As DataRow() = ModuleDataBase.gdtHead.Select("ReportId=" & EnumReport.erepDaika1 & " AND ReportNo > 0 AND LineNo > 0", "ReportNo,LineNo")

                If Not HeadRowsD2 Is Nothing AndAlso HeadRowsD2.Length > 0 Then
                    Dim hName1 As String = ""
                    Dim hName2 As String = ""
                    For i As Integer = 0 To HeadRowsD2.Length - 1
                        If ModuleProc.ThatsNullInt(HeadRowsD2(i)("LineNo"), 0) = 0 Then
                            HeadRowsD2(i)("UserCode") = iSeq : iSeq += 1
                            hName1 = ThatsNull(HeadRowsD2(i)("Level3"))
                            hName2 = ThatsNull(HeadRowsD2(i)("hName"))
                            ' Both names must be non-empty. For example, a heading with Level3 "A"
                            ' and hName "B" links only Daika1 lines whose Level3 is "A" and whose
                            ' hName is "B".
                            If hName1.Length > 0 AndAlso hName2.Length > 0 Then
                                For j As Integer = 0 To detailRowsD2.Length - 1
                                    If hName1 = ThatsNull(detailRowsD2(j)("Level3")) AndAlso hName2 = ThatsNull(detailRowsD2(j)("hName")) Then
                                        detailRowsD2(j)("UserCode") = HeadRowsD2(i)("UserCode")
                                        detailRowsD2(j)("UserCodeType") = HeadRowsD2(i)("UserCodeType")
                                    End If
                                Next
                            End If
                        Else
                            ' Lines carry the two-name path down: Level2 gets the parent heading's
                            ' name and Level3 this heading's own name, which is the pair the
                            ' Daika3 case matches on.
                            HeadRowsD2(i)("Level2") = hName1
                            HeadRowsD2(i)("Level3") = hName2
                        End If
                    Next
                End If

            ' Here the original heading rows only supply names. They are marked with UserCode -1
            ' and deleted after the scan, and the first line after a heading or after a "計" row
            ' becomes a new heading with a fresh ReportNo counted from 1.
            Case EnumReport.erepDaika3
                Dim iSeq As Integer = 1
                Dim ReportNo As Integer = 0
                Dim HeadRowsD3 As DataRow() = ModuleDataBase.gdtHead.Select("ReportId=" & EnumReport.erepDaika3 & " AND ReportNo > 0", "ReportNo,LineNo")
                Dim detailRowsD3 As DataRow() = ModuleDataBase.gdtHead.Select("ReportId=" & EnumReport.erepDaika2 & " AND ReportNo > 0 AND LineNo > 0", "ReportNo,LineNo")

                If Not HeadRowsD3 Is Nothing AndAlso HeadRowsD3.Length > 0 Then
                    Dim hName1 As String = ""
                    Dim hName2 As String = ""
                    Dim hName3 As String = ""
                    ' True when the next line must open a new report; it is set by a heading row
                    ' and by a line whose hName is "計".
                    Dim bPuritu As Boolean = True
                    Dim iLineNo As Integer = 0  '同一品名カウンタ
                    ' Two-slot buffer of hName, hStand, hUnit and Quantity1; iPeer alternates
                    ' between 0 and 1, so after each toggle the slot it points to holds the
                    ' previously processed row's values.
                    Dim Peer(1, 4) As String
                    Dim iPeer As Integer = 0

                    For i As Integer = 0 To HeadRowsD3.Length - 1
                        If ModuleProc.ThatsNullInt(HeadRowsD3(i)("LineNo"), 0) = 0 Then
                            hName2 = ThatsNull(HeadRowsD3(i)("Level3"))
                            hName3 = ThatsNull(HeadRowsD3(i)("hName"))
                            ' Marked -1 so the reverse loop after the scan deletes it; its Level3
                            ' and hName live on in hName2 and hName3.
                            HeadRowsD3(i)("UserCode") = -1
                            bPuritu = True
                        ElseIf bPuritu Then
                            ' Promotes this first line to a heading. ReportNo is renumbered from 1
                            ' across the whole report, so two "計" sections under one original
                            ' heading become separate reports.
                            ReportNo += 1
                            iLineNo = 1
                            hName1 = ThatsNull(HeadRowsD3(i)("hName"))
                            '帳票単位に再行番
                            HeadRowsD3(i)("ReportNo") = ReportNo
                            HeadRowsD3(i)("LineNo") = 0
                            HeadRowsD3(i)("Level2") = hName2
                            HeadRowsD3(i)("Level3") = hName3
                            HeadRowsD3(i)("UserCode") = iSeq
                            HeadRowsD3(i)("UserCodeType") = EnumReport.erepDaika3
                            iSeq += 1
                            ' Links Daika2 lines whose Level2, Level3 and hName equal the original
                            ' heading's Level3, the original heading's hName and this row's hName.
                            If hName2.Length > 0 AndAlso hName3.Length > 0 AndAlso hName1.Length > 0 Then
                                '細別
                                For j As Integer = 0 To detailRowsD3.Length - 1
                                    If hName2 = ThatsNull(detailRowsD3(j)("Level2")) AndAlso
                                       hName3 = ThatsNull(detailRowsD3(j)("Level3")) AndAlso
                                       hName1 = ThatsNull(detailRowsD3(j)("hName")) Then
                                        detailRowsD3(j)("UserCode") = HeadRowsD3(i)("UserCode")
                                        detailRowsD3(j)("UserCodeType") = HeadRowsD3(i)("UserCodeType")
                                    End If
                                Next
                            End If
                            '次の合計行がある場合、ペアの片方は同一の品名
                            Peer(iPeer, 0) = ThatsNull(HeadRowsD3(i)("hName"))
                            Peer(iPeer, 1) = ThatsNull(HeadRowsD3(i)("hStand"))
                            Peer(iPeer, 2) = ThatsNull(HeadRowsD3(i)("hUnit"))
                            Peer(iPeer, 3) = ThatsNull(HeadRowsD3(i)("Quantity1"))
                            iPeer = (iPeer + 1) Mod 2
                            ' The new heading keeps its hName but shows no hStand; its original
                            ' hStand survives only in the buffer, for the next line.
                            HeadRowsD3(i)("hStand") = ""
                            bPuritu = False
                        Else
                            ' A "計" row still receives the shifted values below, and the line
                            ' after it then opens a new report.
                            If ThatsNull(HeadRowsD3(i)("hName")) = "計" Then
                                bPuritu = True
                            End If
                            Peer(iPeer, 0) = ThatsNull(HeadRowsD3(i)("hName"))
                            Peer(iPeer, 1) = ThatsNull(HeadRowsD3(i)("hStand"))
                            Peer(iPeer, 2) = ThatsNull(HeadRowsD3(i)("hUnit"))
                            Peer(iPeer, 3) = ThatsNull(HeadRowsD3(i)("Quantity1"))
                            iPeer = (iPeer + 1) Mod 2

                            HeadRowsD3(i)("ReportNo") = ReportNo
                            HeadRowsD3(i)("LineNo") = iLineNo

                            ' Each line is overwritten with the row above it. Example: heading X,
                            ' then lines Y and 計. X goes into one slot; Y goes into the other and
                            ' that row is overwritten with X; 計 replaces X in the first slot and
                            ' its row is overwritten with Y, so the "計" text itself is not written
                            ' to any row.
                            HeadRowsD3(i)("hName") = Peer(iPeer, 0)
                            HeadRowsD3(i)("hStand") = Peer(iPeer, 1)
                            HeadRowsD3(i)("hUnit") = Peer(iPeer, 2)
                            ' Quantity1 travels through the buffer as text and is converted back
                            ' with ThatsNullNum, default 0.
                            HeadRowsD3(i)("Quantity1") = ThatsNullNum(Peer(iPeer, 3), 0)

                            HeadRowsD3(i)("Level2") = hName2
                            HeadRowsD3(i)("Level3") = hName3
                            ' Lines are numbered 1, 2, ... within each new report, and the "計" row
                            ' is counted.
                            iLineNo += 1
                        End If
                    Next i

                    ' Deletion waits until after the scan, so the names of the original headings
                    ' stay available while the loop runs; during the scan rows are only marked.
                    For i As Integer = HeadRowsD3.Length - 1 To 0 Step -1
                        If ThatsNullInt(HeadRowsD3(i)("UserCode"), 0) = -1 Then
                            HeadRowsD3(i).Delete()
                        End If
                    Next

                End If

            ' Headings are renumbered into consecutive ReportNo values and linked to Daika3 lines;
            ' a heading whose key equals the previous kept heading's key is marked -1 and deleted.
            Case EnumReport.erepDaika4
                Dim ReportNo As Integer = 0
                Dim hName4 As String = ""
                Dim iSeq As Integer = 1
                Dim LineNo As Integer = 0
                '細項目
                Dim HeadRowsD4 As DataRow() = ModuleDataBase.gdtHead.Select("ReportId=" & EnumReport.erepDaika4 & " AND ReportNo > 0", "ReportNo,LineNo")
                '内訳
                Dim detailRowsD4 As DataRow() = ModuleDataBase.gdtHead.Select("ReportId=" & EnumReport.erepDaika3 & " AND ReportNo > 0 AND UserCode = 0", "ReportNo,LineNo")

                ' The candidates are Daika3 rows whose UserCode is exactly 0, which leaves out the
                ' headings the Daika3 case numbered and the rows it marked -1.
                If Not HeadRowsD4 Is Nothing AndAlso HeadRowsD4.Length > 0 Then
                    Dim hName As String = ""
                    For i As Integer = 0 To HeadRowsD4.Length - 1
                        If ModuleProc.ThatsNullInt(HeadRowsD4(i)("LineNo"), 0) = 0 Then
                            ' ReportNo is renumbered from 1, and LineNo restarts at 1 for the
                            ' lines after each heading, whether or not the heading is kept.
                            ReportNo += 1 : LineNo = 1
                            HeadRowsD4(i)("ReportNo") = ReportNo
                            HeadRowsD4(i)("LineNo") = 0
                            HeadRowsD4(i)("UserCode") = iSeq : iSeq += 1
                            ' The key is Level3 plus hName with no separator, compared with
                            ' Level2+Level3+hName+hStand of a Daika3 line. Example: Level3 "P" and
                            ' hName "QR" give "PQR", which matches a line with Level2 "P", Level3
                            ' "Q", hName "R" and an empty hStand.
                            hName = ThatsNull(HeadRowsD4(i)("Level3")) & ThatsNull(HeadRowsD4(i)("hName"))
                            If hName.Length > 0 Then
                                ' hName4 holds the key of the last heading that was kept. An equal
                                ' key marks this heading for deletion, and an empty key leaves the
                                ' heading numbered but unlinked.
                                If hName <> hName4 Then

                                    For j As Integer = 0 To detailRowsD4.Length - 1
                                        If hName = ThatsNull(detailRowsD4(j)("Level2")) & ThatsNull(detailRowsD4(j)("Level3")) & ThatsNull(detailRowsD4(j)("hName")) & ThatsNull(detailRowsD4(j)("hStand")) Then
                                            detailRowsD4(j)("UserCode") = HeadRowsD4(i)("UserCode")
                                            detailRowsD4(j)("UserCodeType") = HeadRowsD4(i)("UserCodeType")
                                            ' The heading takes hName and hStand from the matching
                                            ' line, so when several lines match, the last one in
                                            ' sort order wins.
                                            HeadRowsD4(i)("hName") = detailRowsD4(j)("hName")
                                            HeadRowsD4(i)("hStand") = detailRowsD4(j)("hStand")
                                        End If
                                    Next
                                    hName4 = hName
                                Else
                                    HeadRowsD4(i)("UserCode") = -1
                                End If
                            End If
                        Else
                            HeadRowsD4(i)("ReportNo") = ReportNo
                            HeadRowsD4(i)("LineNo") = LineNo
                            LineNo += 1
                            ' Line breaks are stripped from line rows only; headings are not
                            ' changed here.
                            If ThatsNull(HeadRowsD4(i)("hName")).IndexOf(vbCrLf) > -1 Then
                                HeadRowsD4(i)("hName") = ThatsNull(HeadRowsD4(i)("hName")).Replace(vbCrLf, "")
                            End If
                            If ThatsNull(HeadRowsD4(i)("hStand")).IndexOf(vbCrLf) > -1 Then
                                HeadRowsD4(i)("hStand") = ThatsNull(HeadRowsD4(i)("hStand")).Replace(vbCrLf, "")
                            End If
                        End If
                    Next
                    ' Marked headings are deleted after the loop; their lines stay and keep the
                    ' ReportNo assigned above.
                    For i As Integer = HeadRowsD4.Length - 1 To 0 Step -1
                        If ModuleProc.ThatsNullInt(HeadRowsD4(i)("UserCode"), 0) = -1 Then
                            HeadRowsD4(i).Delete()
                        End If
                    Next
                End If

                '中項目のカット
                HeadRowsD4 = ModuleDataBase.gdtHead.Select("ReportId>=" & EnumReport.erepDaika1 & " AND ReportId<=" & EnumReport.erepDaika4 & " AND ReportNo > 0", "ReportNo,LineNo")
                ' Runs after the Daika4 links are made. Level2 and Level3 served only as matching
                ' keys, so they are blanked on every row with ReportId from erepDaika1 to
                ' erepDaika4 (as a numeric range) and ReportNo above 0.
                For i As Integer = 0 To HeadRowsD4.Length - 1
                    HeadRowsD4(i)("Level2") = ""
                    HeadRowsD4(i)("Level3") = ""
                Next
        End Select

        If Err.Number <> 0 Then
            Err.Clear()
        End If

    End Sub

    '''<summary>
    '''ＭＤＢ抽出後のストリームヘッダ設定(特殊)
    '''摂津市展開単価(土木)
    '''</summary>
    '''<param name="eTargetReport">対象帳票種別</param>
    '''<remarks></remarks>
    Private Sub SetMdbStreamHeadSpecialUsikuValOutline(ByVal eTargetReport As EnumReport)
        On Error Resume Next

        ' Headings (LineNo 0) are included and rows with UserCodeType 0 are skipped; each row is
        ' handled on its own, so the descending LineNo order does not change the result.
        Dim ChgRows As DataRow() = ModuleDataBase.gdtHead.Select("ReportId=" & eTargetReport & " AND ReportNo > 0 AND LineNo >= 0 AND UserCodeType<>0", "ReportNo,LineNo DESC")
        If Not ChgRows Is Nothing AndAlso ChgRows.Length > 0 Then
            For i As Integer = 0 To ChgRows.Length - 1
                If ThatsNull(ChgRows(i)("Outline1")).Length > 0 Then
                    ' Example: hStand "A" and Outline1 "B" give "A B"; an empty hStand gives "B",
                    ' because Trim drops the leading space. Outline1 is then emptied, so the text
                    ' remains only in hStand.
                    ChgRows(i)("hStand") = Trim(ThatsNull(ChgRows(i)("hStand")) & " " & ThatsNull(ChgRows(i)("Outline1")))
                    ChgRows(i)("Outline1") = ""
                End If
            Next
        End If

        If Err.Number <> 0 Then
            Err.Clear()
        End If

    End Sub

    '''<summary>
    '''ＭＤＢ抽出後のストリームヘッダ設定(特殊)
    '''組山
    '''１単位当り合計欄と見出し欄（４１）が連結している物が存在…
    '''</summary>
    '''<param name="eTargetReport">対象帳票種別</param>
    '''<remarks></remarks>
    Private Sub SetMdbStreamHeadSpecialKumiyamaQuant(ByVal eTargetReport As EnumReport)
        On Error Resume Next

        ' Only line rows are examined, and each has Temp1 cleared at the end of its iteration,
        ' whether or not Quantity1 changed.
        Dim rows As DataRow() = ModuleDataBase.gdtHead.Select("ReportId=" & eTargetReport & " AND ReportNo>0 AND LineNo >0", "ReportNo,LineNo")
        If Not rows Is Nothing AndAlso rows.Length > 0 Then
            For I As Integer = 0 To rows.Length - 1
                If ThatsNull(rows(I)("Temp1")).Length > 0 Then
                    ' Rows whose Quantity1 already equals Temp1 as a number are left alone;
                    ' otherwise Temp1 is read as the tail of the heading's hStand followed by the
                    ' quantity.
                    If ThatsNullNum(rows(I)("Quantity1"), 0) <> ThatsNullNum(rows(I)("Temp1"), 0) Then
                        ' The heading is looked up by UserCode, UserCodeType and LineNo 0 across
                        ' the whole table, not only within this ReportId; if several rows match,
                        ' the first one returned is used.
                        Dim headRows As DataRow() = ModuleDataBase.gdtHead.Select("UserCode=" & ThatsNullInt(rows(I)("UserCode"), 0).ToString & " AND UserCodeType=" & ThatsNullInt(rows(I)("UserCodeType"), 0).ToString & " AND LineNo= 0")
                        If headRows.Length > 0 Then
                            Dim tempStr As String = ThatsNull(rows(I)("Temp1"))
                            Dim headStand As String = ThatsNull(headRows(0)("hStand"))

                            ' Each occurrence of Temp1's first character in hStand is a candidate
                            ' start of the tail. Example: hStand "W1.5m" and Temp1 "m12": the
                            ' candidate is index 4, subIndex 5 is already past the end, and
                            ' Quantity1 becomes 12.
                            Dim index As Integer = headStand.IndexOf(tempStr.Substring(0, 1))
                            While index > -1
                                Dim num As String = ""
                                ' hitCount counts the Temp1 characters matched so far, starting at
                                ' 1 for the first; subIndex is the next hStand position to match;
                                ' subCount counts mismatches since the last match.
                                Dim hitCount As Integer = 1
                                Dim subIndex As Integer = index + 1
                                Dim subCount As Integer = 0
                                Dim badNum As Boolean = True
                                For j As Integer = 1 To tempStr.Length - 1
                                    ' Temp1's first character was hStand's last, so the quantity
                                    ' starts right after it.
                                    If subIndex >= headStand.Length Then num = tempStr.Substring(hitCount) : badNum = False : Exit For
                                    Dim tmpSub As String = tempStr.Substring(j, 1)
                                    ' A match advances both strings. Example: hStand "ABC" and
                                    ' Temp1 "BC10": B sits at index 1, C matches index 2, subIndex
                                    ' reaches 3 with hitCount 2, so num becomes "10".
                                    If tmpSub = headStand.Substring(subIndex, 1) Then
                                        hitCount += 1
                                        subIndex += 1
                                        subCount = 0
                                        If subIndex >= headStand.Length AndAlso hitCount > 0 Then
                                            num = tempStr.Substring(hitCount)
                                            badNum = False
                                            Exit For
                                        Else
                                            Continue For
                                        End If
                                    Else
                                        ' A mismatch keeps subIndex, so the next Temp1 character
                                        ' is compared with the same hStand position; on success,
                                        ' num is replaced by Temp1 from position hitCount onward.
                                        num &= tmpSub
                                        subCount += 1
                                        ' More than five unmatched characters in a row, or Temp1
                                        ' ending before hStand does, reject this starting point, and
                                        ' the scan retries at the next occurrence of Temp1's first
                                        ' character. When none is left, Quantity1 keeps its value.
                                        If subCount > 5 Then
                                            badNum = True
                                            Exit For
                                        End If
                                    End If
                                Next
                                ' On rejection, the search resumes one position after the current
                                ' candidate; on success, index -1 ends the loop.
                                If badNum Then
                                    index = headStand.IndexOf(tempStr.Substring(0, 1), index + 1)
                                Else
                                    rows(I)("Quantity1") = ThatsNullNum(num, 0)
                                    index = -1
                                End If
                            End While
                        End If
                    End If
                End If
                rows(I)("Temp1") = ""
            Next
        End If

        If Err.Number <> 0 Then
            Err.Clear()
        End If

    End Sub

    '''<summary>
    '''18.山形
    '''00.はじめに
    '''・山形は、コード毎の内訳書出力なので、新たに内訳書データを作る必要がある
    '''  TITLE、UnitPriceName、U_PRICE、M_PRICE
    '''
    '''01.単価表（名称）なので、名称から次のとおり名称、規格に置き換える
    '''・A 　名称：　単価表（名称）　　　規格　：単価表　　Level1:科目　　Level2:規格　　Level3:単価コード　
    '''・B 　名称：　科目　　　規格　：単位当り　　Level1:　単位　　Level2:数量　　Temp2:
    ''' 　→　Bを増やす（直後に生成）
    '''　　名称：単位当り　規格　：登録単価 時間種別　　Level1:物　　Level2:単価 Temp1:単価(数量) Temp2:単位 Level3:単価コード
    '''02.内訳表（コード）、（名称）なので、名称から次のとおり名称、規格に置き換える
    '''　　[TEMP4]
    '''01 材料
    '''02 労務
    '''03 機械
    '''     となっている
    '''　　[TEMP3]（A,B,C,D)は内訳行
    '''　　[TEMP2]（ｲ,ｼ)は内訳書本体明細行（内訳コード＞１０以降）なので内訳書に出力する
    '''03.[TEMP4]で追撃対象[TEMP2]（内訳書明細）を弾く
    '''04.決定した明細を分離して内訳書テーブルを作り帳票定義書データ一関係させる
    '''05.生成された内訳書は山形単価表見出し直後に来るので、[TEMP3]と直後の数量金額（AからD)の関係で内訳書と数量内訳書のデータを分離
    '''　　[TEMP1]が金額　＊金額を計算させるために必要　使用済み単価１単価２合計価格
    '''06.山形は表示単位が１００００なので、単価表の時に[TEMP4]にある構成比率をUNITのＴＸＴ属性に書き込む（K,M,Z,S,R)
    '''07.テーブル
    '''　　名称、科目[TEMP1]数量（単位）規格　単価　単価２　構成比　（単価）加工費　金額合計の１２項目
    '''　　１　数量は枚数から取るので
    '''　　２　単価は構成比の空白位置から、数量の全角の数と一致するところで、同一で無いときは計算される
    '''</summary>
    '''<param name="eTargetReport">対象帳票種別</param>
    '''<remarks></remarks>
    Private Sub SetMdbStreamHeadSpecialYamagataVal(ByVal eTargetReport As EnumReport)
        On Error Resume Next

        Dim ReportNo As Integer = 0
        Dim LineNo As Integer
        Dim HeadUserCodeType As Integer
        Dim InBlock As Boolean

        ' Original heading rows are consumed and deleted, and each block opened by a row whose
        ' Level0 is "単価表" becomes a new report, numbered from 1.
        Dim rows As DataRow() = ModuleDataBase.gdtHead.Select("ReportId=" & eTargetReport & " AND ReportNo > 0", "ReportNo,LineNo")
        If Not rows Is Nothing AndAlso rows.Length > 0 Then
            For i As Integer = 0 To rows.Length - 1
                If ThatsNullNum(rows(i)("LineNo"), 0) = 0 Then
                    ' The heading's UserCodeType is kept for the blocks that follow it; because
                    ' the heading sorts first in its ReportNo group, those blocks belong to that
                    ' group.
                    HeadUserCodeType = ThatsNullInt(rows(i)("UserCodeType"), 0)
                    rows(i).Delete()
                Else
                    '単価表の先頭行
                    If ThatsNull(rows(i)("Level0")).Trim = "単価表" Then
                        ' The "単価表" test comes first, so an opening row is never treated as a
                        ' closing row.
                        ReportNo += 1
                        LineNo = 0
                        InBlock = True
                    ElseIf ThatsNull(rows(i)("hStand")).Trim = "＊＊合計＊＊" Then
                        ' The closing row itself is deleted, along with every row up to the next
                        ' "単価表" row. InBlock starts False, so rows before the first "単価表" are deleted
                        ' too.
                        InBlock = False
                    ElseIf ThatsNull(rows(i)("hStand")).Trim = "＊単位当り＊" Then
                        ' Rows from this one until the next "単価表" row fall outside any block and
                        ' are deleted.
                        InBlock = False
                    End If
                    If InBlock Then
                        ' Only the block's first row, the "単価表" row, becomes the heading; later
                        ' rows keep their own hName, hStand, hUnit and Quantity1.
                        If LineNo = 0 Then
                            rows(i)("hName") = ThatsNull(rows(i)("Level1"))
                            rows(i)("hStand") = ThatsNull(rows(i)("Level2"))
                            rows(i)("hUnit") = ThatsNull(rows(i)("Temp2"))
                            rows(i)("Quantity1") = ThatsNullNum(rows(i)("Temp1"), 0)
                            rows(i)("UserCode") = ThatsNullNum(rows(i)("Level3"), 0)
                            ' Uses the UserCodeType of the most recently deleted original heading.
                            rows(i)("UserCodeType") = HeadUserCodeType
                            rows(i)("Outline1") = ""
                        End If
                        rows(i)("ReportNo") = ReportNo
                        rows(i)("LineNo") = LineNo
                        ' Level0 to Level3 and Temp1 to Temp3 are emptied on every kept row after
                        ' their values have been used; Temp4 is not touched.
                        rows(i)("Level0") = ""
                        rows(i)("Level1") = ""
                        rows(i)("Level2") = ""
                        rows(i)("Level3") = ""
                        rows(i)("Temp1") = ""
                        rows(i)("Temp2") = ""
                        rows(i)("Temp3") = ""
                        LineNo += 1
                    Else
                        rows(i).Delete()
                    End If
                End If
            Next
        End If

        If Err.Number <> 0 Then
            Err.Clear()
        End If

    End Sub

    '''<summary>
    '''18.山形  内訳に品名が登録されている場合
    '''00.はじめに
    '''・山形は、コード毎の内訳書出力なので、新たに内訳書データを作る必要がある
    '''  TITLE、UnitPriceName、U_PRICE、M_PRICE
    '''
    '''01.単価表（名称）なので、名称から次のとおり名称、規格に置き換える
    '''・A 　名称：　単価表（名称）　　　規格　：単価表　　Level1:科目　　Level2:規格　　Level3:単価コード　
    '''・B 　名称：　科目　　　規格　：単位当り　　Level1:　単位　　Level2:数量　　Temp2:
    ''' 　→　Bを増やす（直後に生成）
    '''　　名称：単位当り　規格　：登録単価 時間種別　　Level1:物　　Level2:単価 Temp1:単価(数量) Temp2:単位 Level3:単価コード
    '''02.内訳表（コード）、（名称）なので、名称から次のとおり名称、規格に置き換える
    '''　　[TEMP4]
    '''01 材料
    '''02 労務
    '''03 機械
    '''     となっている
    '''　　[TEMP3]（A,B,C,D)は内訳行
    '''　　[TEMP2]（ｲ,ｼ)は内訳書本体明細行（内訳コード＞１０以降）なので内訳書に出力する
    '''03.[TEMP4]で追撃対象[TEMP2]（内訳書明細）を弾く
    '''04.決定した明細を分離して内訳書テーブルを作り帳票定義書データ一関係させる
    '''05.生成された内訳書は山形単価表見出し直後に来るので、[TEMP3]と直後の数量金額（AからD)の関係で内訳書と数量内訳書のデータを分離
    '''　　[TEMP1]が金額　＊金額を計算させるために必要　使用済み単価１単価２合計価格
    '''06.山形は表示単位が１００００なので、単価表の時に[TEMP4]にある構成比率をUNITのＴＸＴ属性に書き込む（K,M,Z,S,R)
    '''07.テーブル
    '''　　名称、科目[TEMP1]数量（単位）規格　単価　単価２　構成比　（単価）加工費　金額合計の１３項目
    '''　　１　数量は枚数から取るので
    '''　　２　単価は構成比の空白位置から、数量の全角の数と一致するところで、同一で無いときは計算される
    '''</summary>
    '''<param name="eTargetReport">対象帳票種別</param>
    '''<remarks></remarks>
    Private Sub SetMdbStreamHeadSpecialYamagataValPackage(ByVal eTargetReport As EnumReport)
        On Error Resume Next

        Dim ReportNo As Integer = 0
        Dim LineNo As Integer
        Dim HeadUserCodeType As Integer
        Dim InBlock As Boolean
        Dim iPrevRowIdx As Integer

        ' Uses the same block scan as SetMdbStreamHeadSpecialYamagataVal, with these differences:
        ' a block ends at a row whose hName is "積算単価", the heading keeps a condensed Outline1 and
        ' gets IsPackage 1, and the TEMP3 keys of deleted rows are collected into the block
        ' heading's TEMP2.
        Dim rows As DataRow() = ModuleDataBase.gdtHead.Select("ReportId=" & eTargetReport & " AND ReportNo > 0", "ReportNo,LineNo")
        If Not rows Is Nothing AndAlso rows.Length > 0 Then
            For i As Integer = 0 To rows.Length - 1
                If ThatsNullNum(rows(i)("LineNo"), 0) = 0 Then
                    HeadUserCodeType = ThatsNullInt(rows(i)("UserCodeType"), 0)
                    rows(i).Delete()
                Else
                    '単価表の先頭行
                    If ThatsNull(rows(i)("Level0")).Trim = "単価表" Then
                        ReportNo += 1
                        LineNo = 0
                        InBlock = True
                        ' Index of the current block's first row, which receives the keys
                        ' collected from rows deleted after the block.
                        iPrevRowIdx = i
                        Dim tempStr As String = ThatsNull(rows(i)("Outline1")).Replace("　", "").Replace(" ", "")
                        tempStr = tempStr.Replace("機械構成比：", "K:").Replace("労務構成比：", "R:").Replace("材料構成比：", "Z:").Replace("市場単価構成比：", "S:").Replace("%", ",")
                        If tempStr.IndexOf(",標準単価") > -1 Then
                            tempStr = tempStr.Substring(0, tempStr.IndexOf(",標準単価"))
                        End If
                        rows(i)("Outline1") = tempStr
                    ElseIf ThatsNull(rows(i)("hName")).Trim = "積算単価" Then
                        InBlock = False
                    ElseIf ThatsNull(rows(i)("hStand")).Trim = "＊単位当り＊" Then
                        InBlock = False
                    End If
                    If InBlock Then
                        If LineNo = 0 Then
                            rows(i)("hName") = ThatsNull(rows(i)("Level1"))
                            rows(i)("hStand") = ThatsNull(rows(i)("Level2"))
                            rows(i)("hUnit") = ThatsNull(rows(i)("Temp2"))
                            rows(i)("Quantity1") = ThatsNullNum(rows(i)("Temp1"), 0)
                            rows(i)("UserCode") = ThatsNullNum(rows(i)("Level3"), 0)
                            rows(i)("UserCodeType") = HeadUserCodeType
                            ' Unlike SetMdbStreamHeadSpecialYamagataVal, Outline1 is kept on the
                            ' heading here.
                            rows(i)("IsPackage") = 1
                        End If
                        rows(i)("ReportNo") = ReportNo
                        rows(i)("LineNo") = LineNo
                        rows(i)("Level0") = ""
                        rows(i)("Level1") = ""
                        rows(i)("Level2") = ""
                        rows(i)("Level3") = ""
                        rows(i)("Temp1") = ""
                        ' On the heading row, Temp2 is emptied here before any key is appended to
                        ' it, so it ends up holding only the collected keys.
                        rows(i)("Temp2") = ""
                        rows(i)("Temp3") = ""
                        LineNo += 1
                    Else
                        If iPrevRowIdx > -1 Then
                            Dim key As String = ThatsNull(rows(i)("TEMP3"))
                            ' A string starts with only one letter, so each deleted row adds at
                            ' most one key, and only uppercase ASCII A to Z count. Example:
                            ' deleted rows with TEMP3 "A1", "x" and "B2" leave "A1" and "B2" in
                            ' the heading's TEMP2, each followed by a line break.
                            For cc As Integer = Asc("A") To Asc("Z")
                                If key.StartsWith(Chr(cc)) Then
                                    rows(iPrevRowIdx)("TEMP2") = ThatsNull(rows(iPrevRowIdx)("TEMP2")) & key & vbCrLf
                                End If
                            Next
                        End If
                        rows(i).Delete()
                    End If
                End If
            Next
        End If

        If Err.Number <> 0 Then
            Err.Clear()
        End If

    End Sub

    '''<summary>
    '''ＭＤＢ抽出後のストリームヘッダ設定(特殊)
    '''高山内訳
    '''</summary>
    '''<param name="eTargetReport">対象帳票種別</param>
    '''<remarks></remarks>
    Private Sub SetMdbStreamHeadSpecialTakayamaUtiwake(ByVal eTargetReport As EnumReport)
        On Error Resume Next

        ' Rows with ReportNo 0 are selected, but the check below skips them; only rows with
        ' ReportNo above 0 are changed.
        Dim rows As DataRow() = ModuleDataBase.gdtHead.Select("ReportId=" & eTargetReport & " AND ReportNo>-1", "ReportNo,LineNo")
        If Not rows Is Nothing AndAlso rows.Length > 0 Then
            For i As Integer = 0 To rows.Length - 1
                If ThatsNullInt(rows(i)("ReportNo"), 0) > 0 Then
                    If ThatsNull(rows(i)("Temp1")) <> "" Then
                        If ThatsNull(rows(i)("hName")) = "" Then
                            ' A row with text in Temp1 but no hName takes its name from Level3,
                            ' and Level1 to Level3 are then emptied; rows with an empty Level3
                            ' stay as they are.
                            If ThatsNull(rows(i)("Level3")) <> "" Then
                                rows(i)("hName") = ThatsNull(rows(i)("Level3"))
                                rows(i)("Level1") = ""
                                rows(i)("Level2") = ""
                                rows(i)("Level3") = ""
                            End If
                        End If
                    End If
                End If
            Next
        End If

        If Err.Number <> 0 Then
            Err.Clear()
        End If

    End Sub


End Class
