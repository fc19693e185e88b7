' Rewrites the in-memory header table gdtHead in place for special report layouts, selecting rows
' by ReportId and usually walking them in ReportNo, LineNo order. The steps pass data through
' scratch columns. SetMdbStreamHeadSpecialOkayamasiStand moves page-top Temp2 text into the
' previous row's Temp1. SetMdbStreamHeadSpecialOkayamasiMakeVal then parses any Temp1 holding
' "[内訳]" into new erepDaika2 rows, so Stand must run first. Each of these two, and
' SetMdbStreamHeadSpecialLinkUserCode with Temp3, blanks its scratch column on every row when
' done. The routines run under On Error Resume Next: a failing statement is skipped, and most of
' them report any leftover error through ShowError before clearing it.
Option Explicit On
Option Strict Off

Imports System.Data

Partial Friend Class ClassPdfDef

#Region "中間テーブル変更"

#Region "変更設定"

    ''' <summary>
    ''' Deletes breakdown rows whose label is one of the cost-summary names below, because those
    ''' lines are not breakdown items. Only rows with ReportNo&gt;0 and LineNo&gt;0 are considered.
    ''' The match is exact after spaces are removed, so a label with extra text stays. A row with no
    ''' text in any of the five columns yields "" and is kept.
    ''' </summary>
    Private Sub SetMdbStreamHeadSpecialNousuiKeihi()
        On Error Resume Next

        '経費（率計算）の行は内訳の項目でないので削除する（帳票4）
        Dim arrKeihi() As String = {"純工事費", "共通仮設費計", "間接工事費", "現場管理費", "工事原価", "一般管理費等", "工事価格", "消費税相当額", "工事費計"}
        Dim MyRows() As DataRow = gdtHead.Select("ReportId=" & EnumReport.erepUtiwake & " AND ReportNo>0 AND LineNo>0", "ReportNo,LineNo")
        For I As Integer = 0 To MyRows.Length - 1
            ' The first text of Level0 to Level3 and hName is the row's label; spaces are ignored.
            Dim sLabel As String = ""
            For Each sCol As String In {"Level0", "Level1", "Level2", "Level3", "hName"}
                sLabel = ThatsNull(MyRows(I).Item(sCol)).Replace(" ", "").Replace("　", "")
                If sLabel <> "" Then Exit For
            Next
            If Array.IndexOf(arrKeihi, sLabel) > -1 Then MyRows(I).Delete()
        Next I

        ' Any statement skipped by Resume Next leaves Err set; it is reported once here and then
        ' cleared.
        If Err.Number Then ShowError()
        If Err.Number Then Err.Clear()

    End Sub

    ''' <summary>
    ''' Flags a row as a body delimiter when its page number jumps by more than one from the
    ''' previous breakdown row. For example, pages 3, 4, 6 flag only the row on page 6, since 6 - 4
    ''' = 2. Fewer than two rows means nothing to compare. A null PageNo counts as 0.
    ''' </summary>
    Private Sub SetMdbStreamHeadSpecialNousuiDivideHead()
        On Error Resume Next

        '改ページを区切り行にする（帳票5→帳票8）

        Dim MyRows() As DataRow = gdtHead.Select("ReportId=" & EnumReport.erepUtiwake, "ReportNo,LineNo")
        If MyRows IsNot Nothing AndAlso MyRows.Length >= 2 Then
            Dim bakPageNo As Integer = ThatsNullInt(MyRows(0).Item("PageNo"), 0)
            For I As Integer = 1 To MyRows.Length - 1
                ' Equal or consecutive page numbers give a difference of 0 or 1 and leave
                ' BodyDelimiter unchanged; a backward jump is negative and is not flagged either.
                If ThatsNullInt(MyRows(I).Item("PageNo"), 0) - bakPageNo > 1 Then
                    MyRows(I).Item("BodyDelimiter") = 1
                End If
                bakPageNo = ThatsNullInt(MyRows(I).Item("PageNo"), 0)
            Next I
        End If

        If Err.Number Then ShowError()
        If Err.Number Then Err.Clear()

    End Sub

    ''' <summary>
    ''' Only rows with text in some Level0 to Level3 column are touched. For a row with
    ''' UserCode&gt;0 or "単Ａ" in Outline1, the level text is removed so the row reads as a plain
    ''' item name. Every other such row keeps its level text and loses hName.
    ''' </summary>
    Private Sub SetMdbStreamHeadSpecialNousuiCheckLevelName()
        On Error Resume Next

        '納水で行の先頭にレベル名称があればhNameにコピーする（２行空を無視でチェックする）
        Dim MyRows() As DataRow = gdtHead.Select("ReportId=" & EnumReport.erepUtiwake, "ReportNo,LineNo")
        For I As Integer = 0 To MyRows.Length - 1

            '名称がある場合だけチェック
            If ThatsNull(MyRows(I).Item("Level0")) <> "" OrElse ThatsNull(MyRows(I).Item("Level1")) <> "" OrElse ThatsNull(MyRows(I).Item("Level2")) <> "" OrElse ThatsNull(MyRows(I).Item("Level3")) <> "" Then

                '名称項目を除く条件
                If ThatsNullInt(MyRows(I).Item("UserCode"), 0) > 0 OrElse ThatsNull(MyRows(I).Item("Outline1")).IndexOf("単Ａ") > -1 Then
                    ' Level3 wins over an existing hName and is moved into it. If Level3 is empty
                    ' and hName is also empty, nothing changes and the levels stay.
                    If ThatsNull(MyRows(I).Item("Level3")) <> "" Then
                        MyRows(I).Item("hName") = ThatsNull(MyRows(I).Item("Level3"))
                        MyRows(I).Item("Level0") = ""
                        MyRows(I).Item("Level1") = ""
                        MyRows(I).Item("Level2") = ""
                        MyRows(I).Item("Level3") = ""
                    ElseIf ThatsNull(MyRows(I).Item("hName")) <> "" Then
                        MyRows(I).Item("Level0") = ""
                        MyRows(I).Item("Level1") = ""
                        MyRows(I).Item("Level2") = ""
                        MyRows(I).Item("Level3") = ""
                    End If
                Else
                    ' The level name is the row's label here, so a duplicate hName is dropped.
                    MyRows(I).Item("hName") = ""
                End If
            End If

        Next I

        ' Errors in this routine are cleared without being reported.
        If Err.Number Then Err.Clear()

    End Sub

    ''' <summary>
    ''' A row whose Temp2 text is written to the previous row's Temp1 is later parsed by
    ''' SetMdbStreamHeadSpecialOkayamasiMakeVal, which looks there for "[内訳]". The hStand value set
    ''' here is cut to 255 by CarefulLeftB, while Temp1 keeps the full text.
    ''' </summary>
    Private Sub SetMdbStreamHeadSpecialOkayamasiStand()
        On Error Resume Next

        '項目名の２行目に規格行を表示されている
        '純工に表示されているものはデータのNameとStandにする（帳票2,3）

        Dim MyRows() As DataRow = gdtHead.Select("ReportId=" & EnumReport.erepUtiwake & " AND LineNo > 0", "ReportNo,LineNo")

        If MyRows IsNot Nothing AndAlso MyRows.Length > 0 Then
            Dim sTemp1 As String
            Dim sTemp2 As String
            Dim bakPageNo As Integer

            ' Starting at -1 makes the first row count as a new page, even when its PageNo is null
            ' and reads as 0.
            bakPageNo = -1

            Dim I As Integer
            While I <= MyRows.Length - 1

                Dim PageNo As Integer = ThatsNullInt(MyRows(I).Item("PageNo"), 0)
                ' Only the first row of each page is checked. A row there with no unit but with
                ' Temp2 text is deleted. Its Temp2 goes to the previous row in ReportNo, LineNo
                ' order, as hStand (cut by CarefulLeftB to 255) and as Temp1. The very first row
                ' has no previous row and stays.
                If PageNo <> bakPageNo Then
                    If I > 0 AndAlso ThatsNull(MyRows(I).Item("hUnit")).Length = 0 AndAlso ThatsNull(MyRows(I).Item("Temp2")).Length > 0 Then
                        sTemp1 = ThatsNull(MyRows(I).Item("Temp1"))
                        sTemp2 = ThatsNull(MyRows(I).Item("Temp2"))

                        MyRows(I).Delete()
                        MyRows(I - 1).Item("hStand") = CarefulLeftB(sTemp2, 255)
                        MyRows(I - 1).Item("Temp1") = sTemp2
                    End If
                    bakPageNo = PageNo
                End If

                I += 1

            End While
        End If


        ' Temp2 is blanked on every row of gdtHead, not only breakdown rows, so no scratch text
        ' reaches later steps.
        For I As Integer = 0 To gdtHead.Rows.Count - 1
            gdtHead.Rows(I).Item("Temp2") = ""
        Next I


        If Err.Number Then ShowError()
        If Err.Number Then Err.Clear()


    End Sub

    ''' <summary>
    ''' Finds the last occurrence of s2 in s1, ignoring full-width/half-width differences, and
    ''' returns positions in the unconverted s1. lHit1 is the number of characters before the match,
    ''' and lHit2 is the position just after it. Both are 0 when there is no match. Neither argument
    ''' is changed.
    ''' </summary>
    Private Sub FindStrRev(ByRef s1 As String, ByRef s2 As String, ByRef lHit1 As Integer, ByRef lHit2 As Integer)

        On Error Resume Next
        Dim i As Integer
        Dim len2 As Integer
        Dim str1 As String
        Dim str2 As String

        lHit1 = 0
        lHit2 = 0

        ' Narrowing can change a string's length, so the hit from InStrRev is found in the
        ' narrowed copies and then mapped back to s1 character by character below.
        str1 = StrConv(s1, vbNarrow)
        str2 = StrConv(s2, vbNarrow)
        i = InStrRev(str1, str2)
        If i > 0 Then
            ' Grows a prefix of s1 until its narrowed form equals the narrowed text before the
            ' hit; that prefix length is lHit1.
            For lHit1 = 1 To Len(s1)
                If StrConv(Left(s1, lHit1), vbNarrow) = Left(str1, i - 1) Then Exit For
            Next lHit1

            len2 = 1
            ' Grows the match from lHit1+1 until its narrowed form equals str2, then adds 1. For
            ' s1 "Pipe m" and s2 " m", i = 5, lHit1 = 4, and the match is found at lHit2 = 6 and
            ' returned as 7.
            For lHit2 = lHit1 + 1 To Len(s1)
                If StrConv(Mid(s1, lHit1 + 1, len2), vbNarrow) = str2 Then
                    lHit2 += 1
                    Exit For
                End If
                len2 += 1
            Next lHit2
        End If

        If Err.Number Then Err.Clear()

    End Sub

    ''' <summary>
    ''' Strips a unit that trails the item name, as in "name m3" where hUnit is "m3". It applies
    ''' only to breakdown rows with a non-empty hName and an empty Level3, and only when the unit is
    ''' preceded by a space or a line break.
    ''' </summary>
    Private Sub SetMdbStreamHeadSpecialOkayamasiName()
        On Error Resume Next

        '名称行に単位がついている場合は取除く
        '単位の後に内訳数量の情報（**m3など）がある場合は取除く

        Dim MyRows() As DataRow
        Dim sName, sUnit, sFind As String
        Dim chk As String
        Dim i, lHit1, lHit2 As Integer

        '規格なし項目の単位が連結されているかチェック(帳票2,3)
        'hNameは空でない項目を対象とする
        MyRows = gdtHead.Select("ReportId=" & EnumReport.erepUtiwake & " AND LEN(hName)>0")

        If MyRows IsNot Nothing AndAlso MyRows.Length > 0 Then

            For i = 0 To MyRows.Length - 1
                If ThatsNull(MyRows(i).Item("Level3")).Length = 0 Then
                    sName = ThatsNull(MyRows(i).Item("hName"))
                    chk = Trim(ThatsNull(sName))
                    sUnit = Trim(ThatsNull(MyRows(i).Item("hUnit")))

                    sFind = " " & sUnit

                    ' Tracing "Pipe m" with unit "m": lHit1 = 4 and lHit2 = 7, so the line below
                    ' builds "Pipe" & " " & "" and the trim leaves "Pipe".
                    FindStrRev(chk, sFind, lHit1, lHit2)
                    ' Both results are 0 only on a miss; only then is a line break before the unit
                    ' tried instead of a space.
                    If lHit1 = 0 AndAlso lHit2 = 0 Then
                        '改行がある場合の処理を追加
                        sFind = vbCrLf & sUnit
                        FindStrRev(chk, sFind, lHit1, lHit2)

                    End If
                    If lHit1 > 0 AndAlso lHit2 > 0 Then
                        ' Keeps the text before and after the matched unit, joined by a space,
                        ' then removes line breaks and outer spaces.
                        chk = Left(chk, lHit1) & " " & Right(chk, Len(chk) - lHit2 + 1)
                        chk = DeleteCrLf(chk)
                        chk = Trim(chk)
                    End If
                    ' An empty result is reported, but it is still written to hName below.
                    If Len(chk) = 0 Then ShowError()
                    If sName <> chk Then
                        MyRows(i).Item("hName") = chk
                    End If

                End If

            Next i
        End If

        If Err.Number Then ShowError()
        If Err.Number Then Err.Clear()


    End Sub

    ''' <summary>
    ''' Turns each breakdown row with UserCode 0 whose Temp1 holds a "[内訳]" block into a new
    ''' erepDaika2 report. The report gets a header row (LineNo 0) and one row per following text
    ''' line. The new report and the source row share a newly allocated UserCode, which links them.
    ''' </summary>
    Private Sub SetMdbStreamHeadSpecialOkayamasiMakeVal()
        On Error Resume Next

        '数量・単位項目・単位をhNameから分離する（帳票2,3）

        Dim sName, sText, sTemp1, sStand, sQuantity, sUnit As String
        Dim chk As String = ""
        Dim j, k, n As Integer
        Dim MyRows() As DataRow
        Dim MyRow As DataRow

        Dim maxUserCode As Integer = 0
        Dim maxReportNo As Integer = 0

        ' New ReportNo and UserCode values continue from the highest existing erepDaika2 values.
        ' With no erepDaika2 rows the routine reports an error and stops before changing anything.
        MyRows = gdtHead.Select("ReportId=" & EnumReport.erepDaika2)
        If MyRows IsNot Nothing AndAlso MyRows.Length > 0 Then
            For I As Integer = 0 To MyRows.Length - 1
                If maxUserCode < ThatsNullInt(MyRows(I).Item("UserCode"), 0) Then
                    maxUserCode = ThatsNullInt(MyRows(I).Item("UserCode"), 0)
                End If
                If maxReportNo < ThatsNullInt(MyRows(I).Item("ReportNo"), 0) Then
                    maxReportNo = ThatsNullInt(MyRows(I).Item("ReportNo"), 0)
                End If
            Next I
        Else
            ShowError()
            Exit Sub
        End If

        ' Clamping means the first new report gets at least 1 for both numbers.
        If maxUserCode < 0 Then maxUserCode = 0
        If maxReportNo < 0 Then maxReportNo = 0

        MyRows = gdtHead.Select("ReportId=" & EnumReport.erepUtiwake & " AND UserCode=0", "ReportNo,LineNo")
        If MyRows IsNot Nothing AndAlso MyRows.Length > 0 Then
            For I As Integer = 0 To MyRows.Length - 1
                ' Temp1 was filled from page-top text by SetMdbStreamHeadSpecialOkayamasiStand.
                If ThatsNull(MyRows(I).Item("Temp1")).Contains("[内訳]") Then
                    maxReportNo += 1
                    maxUserCode += 1
                    Dim PageNo As Integer = ThatsNullInt(MyRows(I).Item("PageNo"), 0)
                    sName = ThatsNull(MyRows(I).Item("hName"))
                    sTemp1 = ThatsNull(MyRows(I).Item("Temp1"))
                    sText = Trim(sTemp1)
                    sStand = ""

                    'sTextの先頭に内訳行やひごなどの行があれば
                    '※###<>pos1 000000</></>0 *h=90.0 Name=&、==があれば分離する必要なし
                    j = InStr(sText, "[内訳]")
                    ' Text before the marker becomes the specification (hStand), and sText is cut
                    ' so that it begins at "[内訳]". A marker at position 1 leaves hStand empty.
                    If j > 1 Then
                        sStand = TrimSpCrLf(Left(sText, j - 1))
                        sText = CutLeftStr(sText, j - 1)
                    End If

                    MyRows(I).Item("hStand") = sStand
                    MyRows(I).Item("UserCode") = maxUserCode
                    MyRows(I).Item("UserCodeType") = EnumReport.erepDaika2

                    Dim arr() As String = Split(sText, vbCrLf)

                    arr(0) = Trim(arr(0))

                    ' The 4 here matches the length of "[内訳]", at which the first line now begins;
                    ' two more characters are cut from the right before the quantity is read.
                    arr(0) = CutLeftStr(arr(0), 4)
                    arr(0) = CutRightStr(arr(0), 2)
                    arr(0) = Trim(arr(0))

                    sQuantity = ""
                    sUnit = ""
                    n = Len(arr(0))

                    ' Leading digits, commas, minus signs and dots form the quantity, and the rest
                    ' is the unit. For example, "12.5m3" stops at j = 5 on "m", giving quantity
                    ' "12.5" and unit Right(…, 6 - 5 + 1) = "m3".
                    j = 1
                    While j <= n
                        chk = Mid(arr(0), j, 1)
                        Select Case chk
                            Case "0" To "9", ",", "-", "."
                                sQuantity = sQuantity & chk
                            Case Else
                                Exit While
                        End Select
                        j += 1
                    End While

                    sUnit = Right(arr(0), Len(arr(0)) - j + 1)

                    sUnit = Trim(sUnit)
                    ' An empty unit or one longer than 12 characters is reported and replaced by a
                    ' full-width space, and a non-numeric quantity is reported and replaced by
                    ' "1". The row is still created.
                    If Len(sUnit) = 0 OrElse Len(sUnit) > 12 Then
                        ShowError()
                        sUnit = "　"
                    End If

                    sQuantity = Trim(sQuantity)

                    If Not IsNumeric(sQuantity) Then
                        ShowError()
                        sQuantity = "1"
                    End If

                    MyRow = gdtHead.NewRow
                    MyRow.Item("ReportId") = EnumReport.erepDaika2
                    MyRow.Item("ReportNo") = maxReportNo
                    MyRow.Item("LineNo") = 0
                    ' Both the header row and the line rows take the source row's page plus 1000.
                    MyRow.Item("PageNo") = PageNo + 1000
                    MyRow.Item("Musi") = 0
                    MyRow.Item("hName") = sName
                    MyRow.Item("hStand") = sStand
                    MyRow.Item("hUnit") = sUnit
                    MyRow.Item("Quantity1") = sQuantity
                    MyRow.Item("Quantity2") = 0
                    MyRow.Item("Price1") = 0
                    MyRow.Item("Price2") = 0
                    MyRow.Item("Total1") = 0
                    MyRow.Item("Total2") = 0


                    MyRow.Item("UserCode") = maxUserCode
                    MyRow.Item("UserCodeType") = EnumReport.erepDaika2

                    gdtHead.Rows.Add(MyRow)


                    ' Each line after the first is read from the right. The trailing unit stops at
                    ' a space or before a second digit or "一". The quantity is then read leftward,
                    ' and whatever lies to the left of it is the name.
                    For j = 1 To UBound(arr)
                        sName = ""
                        sQuantity = ""
                        sUnit = ""
                        arr(j) = Trim(arr(j))
                        k = Len(arr(j))

                        While k >= 1
                            chk = Mid(arr(j), k, 1)

                            If chk = " " Then Exit While

                            If (chk >= "0" And chk <= "9") Or chk = "一" Then
                                If Len(sUnit) = 0 Then
                                    sUnit = chk & sUnit
                                Else : Exit While
                                End If
                            Else
                                sUnit = chk & sUnit
                            End If

                            k -= 1
                        End While

                        ' A unit that is only a number is really a quantity if a space precedes
                        ' it. Otherwise the whole line is a name with quantity 0 and a
                        ' full-width-space unit.
                        If IsNumeric(sUnit) Then
                            If chk = " " Then
                                sQuantity = sUnit
                                sUnit = "　"
                            Else
                                sQuantity = "0"
                                sUnit = "　"
                                k = Len(arr(j))
                            End If
                        Else
                            ' For "溝 12.5 m", the scan passes the space after "m", collects
                            ' "12.5", and stops at the next space, so the name is "溝". A non-digit
                            ' met before a space makes the whole line the name.
                            For k = k To 1 Step -1
                                chk = Mid(arr(j), k, 1)

                                Select Case chk
                                    Case "0" To "9", ".", ","
                                        sQuantity = chk & sQuantity
                                    ' For "清掃 一式", the unit scan keeps "式" and stops on "一"; that
                                    ' gives quantity 1, k drops below "一", and the name is "清掃".
                                    Case "一" '単位行に「一式」が数量のみ入力されている場合がある｡
                                        sQuantity = 1
                                        k -= 1
                                        Exit For
                                    Case " "
                                        If Len(sQuantity) > 0 Then
                                            Exit For
                                        End If
                                    Case Else
                                        sUnit = "　"
                                        sQuantity = "0"
                                        k = Len(arr(j))
                                        Exit For
                                End Select
                            Next k
                        End If
                        ' If the For loop runs out, k ends at 0, the name is empty, and the error
                        ' just below is raised.
                        sName = Trim(Left(arr(j), k))

                        If sName = "" Then ShowError()
                        If Len(sUnit) = 0 OrElse Len(sUnit) > 12 Then
                            ShowError()
                        End If

                        MyRow = gdtHead.NewRow
                        MyRow.Item("ReportId") = EnumReport.erepDaika2
                        MyRow.Item("ReportNo") = maxReportNo
                        MyRow.Item("LineNo") = j
                        MyRow.Item("PageNo") = PageNo + 1000
                        MyRow.Item("Musi") = 0
                        MyRow.Item("hName") = sName
                        MyRow.Item("hStand") = ""
                        MyRow.Item("hUnit") = sUnit
                        MyRow.Item("Quantity1") = sQuantity
                        MyRow.Item("Quantity2") = 0
                        MyRow.Item("Price1") = 0
                        MyRow.Item("Price2") = 0
                        MyRow.Item("Total1") = 0
                        MyRow.Item("Total2") = 0

                        MyRow.Item("UserCode") = maxUserCode
                        ' Line rows carry the shared UserCode but a UserCodeType of 0; only the
                        ' header row is typed as erepDaika2.
                        MyRow.Item("UserCodeType") = 0

                        gdtHead.Rows.Add(MyRow)

                    Next j


                End If
            Next I
        End If


        ' Temp1 is blanked on every row once the parsing is done.
        For i As Integer = 0 To gdtHead.Rows.Count - 1
            gdtHead.Rows(i).Item("Temp1") = ""
        Next i

        If Err.Number Then ShowError()
        If Err.Number Then Err.Clear()

    End Sub

    ''' <summary>
    ''' Removes line breaks from multi-line hStand text on rows in any report that have UserCode 0
    ''' or UserCodeType 0. LEN&gt;1 skips values too short to hold a CrLf pair.
    ''' </summary>
    Private Sub SetMdbStreamHeadSpecialOkayamasiDelTankaLine()
        On Error Resume Next

        '帳票2,3単価行削除（余分な単価行を削除)

        Dim MyRows() As DataRow = gdtHead.Select("LEN(hStand)>1 AND (UserCode=0 OR UserCodeType=0)")
        If MyRows IsNot Nothing AndAlso MyRows.Length > 0 Then
            For I As Integer = 0 To MyRows.Length - 1
                If InStr(ThatsNull(MyRows(I).Item("hStand")), vbCrLf) > 0 Then
                    MyRows(I).Item("hStand") = DeleteCrLf(ThatsNull(MyRows(I).Item("hStand")))
                End If
            Next I
        End If

        If Err.Number Then ShowError()
        If Err.Number Then Err.Clear()

    End Sub

    ''' <summary>
    ''' Links each unlinked breakdown row to the header row (LineNo 0) of a later report that has
    ''' the same hName, hUnit and specification, and copies that row's UserCode and UserCodeType.
    ''' Specifications are compared after narrowing and after removing line breaks and spaces; names
    ''' and units must match exactly.
    ''' </summary>
    Private Sub SetMdbStreamHeadSpecialLinkUserCode()
        On Error Resume Next

        '// uppDekidaka、uppSinrin・・・帳票４、５、６、１１、１２
        'uppRatio                  // 按分項目
        'uppSakugen                // 削減項目１ＯＫ
        'uppTankaMr                // 単価調整率
        'uppKaitei                 // 改訂
        'uppSeisan                 // 精算
        '※uppSakugen1・・・削減対象でない削減項目
        '以上だけ名称でつながっているかチェック

        '帳票４、５、６、１１、１２の項目を対象に名称、規格、単位でチェック
        '　※uppRatio、uppSakugenまたはuppKaiteiまたはuppTankaMr、uppSeisanを含む

        Dim sWhere As String
        Dim sName, sStand, sUnit As String
        Dim MyRows1() As DataRow
        Dim MyRows2() As DataRow

        For I As Integer = 0 To gdtHead.Rows.Count - 1
            ' Temp3 holds each candidate header row's normalized hStand, so the normalization runs
            ' once rather than once per breakdown row.
            If ThatsNullInt(gdtHead.Rows(I).Item("ReportId"), 0) > EnumReport.erepUtiwake AndAlso ThatsNullInt(gdtHead.Rows(I).Item("LineNo"), 0) = 0 Then
                gdtHead.Rows(I).Item("Temp3") = ""
            End If
        Next I

        sWhere = "ReportId>" & EnumReport.erepUtiwake & " AND LineNo=0"
        MyRows1 = gdtHead.Select(sWhere)
        If MyRows1 IsNot Nothing AndAlso MyRows1.Length > 0 Then

            ' Narrowing turns full-width spaces into half-width ones, so the later space removal
            ' deletes both kinds.
            For i As Integer = 0 To MyRows1.Length - 1
                sStand = ThatsNull(MyRows1(i).Item("hStand"))
                sStand = StrConv(sStand, vbNarrow)
                sStand = DeleteCrLf(sStand)
                sStand = ReplaceText(sStand, " ", "")
                MyRows1(i).Item("Temp3") = sStand
            Next i
        Else
            ShowError()
            Exit Sub
        End If

        MyRows2 = gdtHead.Select("ReportId=" & EnumReport.erepUtiwake & " AND LEN(hName)>0")
        If MyRows2 IsNot Nothing AndAlso MyRows2.Length > 0 Then

            For j As Integer = 0 To MyRows2.Length - 1
                ' Rows already linked by both UserCode and UserCodeType are skipped.
                If ThatsNullInt(MyRows2(j).Item("UserCode"), 0) = 0 OrElse ThatsNullInt(MyRows2(j).Item("UserCodeType"), 0) = 0 Then
                    sName = ThatsNull(MyRows2(j).Item("hName"))
                    sStand = ThatsNull(MyRows2(j).Item("hStand"))
                    sStand = StrConv(sStand, vbNarrow)
                    sStand = DeleteCrLf(sStand)
                    sStand = ReplaceText(sStand, " ", "")
                    sUnit = ThatsNull(MyRows2(j).Item("hUnit"))

                    ' The first matching header row in Select order wins.
                    For i As Integer = 0 To MyRows1.Length - 1
                        'イリュージョンが名称、規格、単位ともに一致するものを探す
                        If ThatsNull(MyRows1(i).Item("hName")) = sName _
                            AndAlso ThatsNull(MyRows1(i).Item("Temp3")) = sStand _
                            AndAlso ThatsNull(MyRows1(i).Item("hUnit")) = sUnit Then
                            MyRows2(j).Item("UserCode") = MyRows1(i).Item("UserCode")
                            MyRows2(j).Item("UserCodeType") = MyRows1(i).Item("UserCodeType")
                            Exit For
                        End If
                    Next i

                    '名称に単位が含まれている場合は分離し、sStandを加味して名称でのマッチングをとる。
                    If StrConv(Microsoft.VisualBasic.Right(sName, Len(sUnit)), vbNarrow) = StrConv(sUnit, vbNarrow) Then
                        ' Runs even after a match above and can overwrite it. When the name ends
                        ' with the unit (compared narrowed), the unit is cut off and the search
                        ' repeats; only then is the shortened name written back. An empty unit
                        ' always takes this branch and searches with the trimmed name.
                        sName = Trim(Left(sName, Len(sName) - Len(sUnit)))
                        For i As Integer = 0 To MyRows1.Length - 1
                            'イリュージョンが名称、規格、単位ともに一致するものを探す
                            If ThatsNull(MyRows1(i).Item("hName")) = sName _
                                AndAlso ThatsNull(MyRows1(i).Item("Temp3")) = sStand _
                                AndAlso ThatsNull(MyRows1(i).Item("hUnit")) = sUnit Then
                                MyRows2(j).Item("hName") = sName
                                MyRows2(j).Item("UserCode") = MyRows1(i).Item("UserCode")
                                MyRows2(j).Item("UserCodeType") = MyRows1(i).Item("UserCodeType")
                                Exit For
                            End If
                        Next i
                    End If
                End If
            Next j
        Else
            ShowError()
            Exit Sub
        End If


        ' Temp3 is blanked on every row after matching.
        For i As Integer = 0 To gdtHead.Rows.Count - 1
            gdtHead.Rows(i).Item("Temp3") = ""
        Next i


        If Err.Number Then ShowError()
        If Err.Number Then Err.Clear()

    End Sub

    Private Sub SetMdbStreamHeadSpecialYamanasiSinrin(ByVal eTargetReport As EnumReport)

        '帳票４，５の内訳変動（数量を０にする(0行を除く）
        '数量以外の金額関連項目は計画設計書で０、実行以降は０を表示しない）
        '帳票６，１１，１２はデータベースが０のままとする

        On Error Resume Next

        SetMdbStreamHeadMusiDel()

        Dim MyRows() As DataRow
        Dim nReportNo As Integer

        Dim boolZeroKuni As Boolean
        Dim boolImgUnit As Boolean

        ' LineNo DESC puts the deciding last line first and the LineNo 0 row last in each group.
        MyRows = gdtHead.Select("ReportId=" & eTargetReport & " AND ReportNo>-1", "ReportNo,LineNo DESC")

        If MyRows IsNot Nothing AndAlso MyRows.Length > 0 Then
            nReportNo = -1
            boolZeroKuni = False
            boolImgUnit = False

            For i As Integer = 0 To MyRows.Length - 1

                ' A new ReportNo resets the flag, so the group's first row is never zeroed itself.
                If nReportNo <> ThatsNullInt(MyRows(i).Item("ReportNo"), 0) Then boolImgUnit = True : boolZeroKuni = False : nReportNo = ThatsNullInt(MyRows(i).Item("ReportNo"), 0)

                ' Reaching LineNo 0 ends zeroing for the group; any negative LineNo after it is
                ' left unchanged.
                If ThatsNullInt(MyRows(i).Item("LineNo"), 0) = 0 Then
                    boolZeroKuni = False
                ElseIf boolZeroKuni = True Then
                    MyRows(i).Item("Quantity1") = 0
                End If

                ' Only the group's first row sets the flag; And evaluates both sides, which is
                ' harmless here.
                If boolImgUnit = True Then
                    boolZeroKuni = Len(ThatsNull(MyRows(i).Item("hUnit"))) = 0 And ThatsNullNum(MyRows(i).Item("Quantity1"), 0) = 0
                    boolImgUnit = False
                End If

            Next i

        End If
        If Err.Number Then Err.Clear()
    End Sub

#End Region

#End Region

End Class
