' Builds a derived breakdown record for sValCode and saves it, returning the new code or "-1" on
' failure. It reads the base record and takes four scale values from numeric tags in
' sAutoCalcCondition. It then walks the Planttable rows of the Kind for the code's size: columns
' 0–49 place lines directly, and columns 50–98 are rules gated by tags in the condition string.
' Those rules replace, insert, delete or rescale lines, and rewrite the comma-separated Zappi rate
' list. Each applied rule adds a bit to nHaiCode, and some rules set nHaiType; the two form the
' code suffix. The condition string grows during the walk, so later rows see tags that earlier
' rows appended, and the result replaces any earlier record in one transaction.
Option Strict Off
Option Explicit On

Imports C1.Win.C1FlexGrid

Partial Module ModuleSpe
    ''' <summary>
    ''' Builds the breakdown for sValCode from the Planttable rules of the Kind taken from sSpeCode
    ''' and the tags in sAutoCalcCondition. It saves the result under a derived code and returns
    ''' that code, or "-1" when the base record is missing or the result could not be saved.
    ''' </summary>
    Public Function MakePlantValData(ByVal sValCode As String, ByVal sSpeCode As String, ByVal sAutoCalcCondition As String) As String
        ' Runtime errors while building the lines are passed over and the next statement runs, so
        ' a failed conversion leaves the target value as it was. Err is cleared before the write,
        ' so only database errors reach the rollback check.
        On Error Resume Next
        ' aVal is the header that is written under the derived code; most fields come straight
        ' from the base row.
        Dim aVal As ValType = New ValType
        aVal.Initialize()
        ' aValWork holds the lines as parallel arrays used at indexes 0 to 39. ID keeps each
        ' line's original position, so a rule can address a line by number even after earlier
        ' inserts and deletes have moved it.
        Dim aValWork As ValWorkType = New ValWorkType
        aValWork.Initialize()

        ' nCnt3 is reused: first as a found-tag flag, then as the index of the line a rule acts
        ' on, and inside the rate rewrites as the Zappi slot number.
        Dim nCnt, nCnt2, nCnt3 As Integer
        Dim BwkCode As String
        Dim sValTable, wStr As String
        Dim sSearch1 As String
        Dim SearchWork As String = ""
        Dim sSearch2 As String = ""
        Dim sPlantDisp As String = ""
        Dim wCur As Decimal
        Dim aEntryFlag As Boolean
        ' nMakeFlag is reused: next free line for columns 0–49, target ID for rules, slot counter
        ' in rate rewrites, and finally the insertion point for closing lines. nWorkFlag counts
        ' rule rows and is the bit position for nHaiCode. nHaiType is a value-based part of the
        ' suffix.
        Dim nMakeFlag, nWorkFlag, nHaiType As Integer
        Dim SearchWork3 As String
        ' Working values for range rules: 0 is the value read from the condition, 1 the base
        ' range, 2 the base quantity, 3 the step, 4 the increment per step, and 5 the result.
        ' Rules 112 and 113 reuse 0 and 1 as two read values.
        Dim aWorkCur(5) As Decimal
        ' Four scale bands taken from the condition tags. Case "10" compares one of them, chosen
        ' by wCur, against a range.
        Dim aSpeCur(3) As Double
        Dim sHaiType As String
        ' aPaternFlag(n) is set when Zappi slot n is rewritten. Flags 2 to 8 each add a pattern
        ' line after the item lines, and flag 1 makes rows 31 and 32 add a 諸雑費 line first.
        Dim aPaternFlag(8) As Boolean
        Dim aWorkFlag As Boolean
        ' Set once a 31 or 32 row has added its own rate line; the closing 諸雑費 line is then left
        ' out.
        Dim aZappiFlag As Boolean
        Dim nHaiCode As Integer
        ' When true, CheckValWorkQuant is not run on the lines before saving.
        Dim aHaiCodeSgn As Boolean
        ' Set when the existing derived record has any positive Quantity2, so Quantity2 is written
        ' back.
        Dim aQuantity2Flag As Boolean
        Dim nStartPos, nEndPos As Integer

        ' The table name comes from the first three characters, e.g. a code starting "123" reads
        ' "Val123". The derived record is written to the same table, and its lines to "Val123s".
        sValTable = "Val" & Left(sValCode, 3)
        '基本情報
        wStr = "SELECT * FROM " & sValTable & " WHERE CODE ='" & Replace(sValCode, "'", "''") & "';"
        ' Only the first row is read; with no row, "-1" is returned before anything is written.
        Using aTable As DataTable = gclsDbVal.DataTable(wStr)
            If aTable Is Nothing OrElse aTable.Rows.Count <= 0 Then
                MakePlantValData = "-1"
                Exit Function
            End If
            ' Each field goes through ThatsNull so that null columns become text. vStand2 is not
            ' read here; rule labels build it below.
            aVal.Code = ModuleProc.ThatsNull(aTable.Rows(0)("Code"))
            aVal.vName = ModuleProc.ThatsNull(aTable.Rows(0)("vName"))
            aVal.vStand = ModuleProc.ThatsNull(aTable.Rows(0)("vStand"))
            aVal.vQuite = ModuleProc.ThatsNull(aTable.Rows(0)("vQuite"))
            aVal.vUnit = ModuleProc.ThatsNull(aTable.Rows(0)("vUnit"))
            aVal.Zappi = ModuleProc.ThatsNull(aTable.Rows(0)("Zappi"))
            ' OutLine of the header is always saved empty.
            aVal.OutLine = ""
            aVal.ReCode = ModuleProc.ThatsNull(aTable.Rows(0)("ReCode"))
            aVal.UserCode = ModuleProc.ThatsNull(aTable.Rows(0)("UserCode"))
            aVal.Reference = ModuleProc.ThatsNull(aTable.Rows(0)("Reference"))
            aVal.MakeDay = ModuleProc.ThatsNull(aTable.Rows(0)("MakeDay"))
            aVal.Search1 = ModuleProc.ThatsNull(aTable.Rows(0)("Search1"))
            aVal.Search2 = ModuleProc.ThatsNull(aTable.Rows(0)("Search2"))
            aVal.Search3 = ModuleProc.ThatsNull(aTable.Rows(0)("Search3"))
            aVal.Message1 = ModuleProc.ThatsNull(aTable.Rows(0)("Message1"))
            aVal.Message2 = ModuleProc.ThatsNull(aTable.Rows(0)("Message2"))
            ' Rate from JPer, 0 when null. It is replaced later by the rate of an existing derived
            ' record if that one is non-empty.
            aVal.ProcessRate = ModuleProc.ThatsNullCur(aTable.Rows(0)("JPer"), 0)
        End Using

        '備考を入れる
        Select Case sSpeCode
            ' For 90410 a note goes into Message2 only when the number in characters 8 to 12 of
            ' sValCode is 5 or more.
            Case "90410"
                If ModuleProc.ThatsNullCur(Mid(sValCode, 8, 5), 0) >= 5 Then
                    If ModuleProc.ThatsNullCur(Mid(sValCode, 8, 5), 0) < 60 Then
                        aVal.Message2 = "補植において枯木の撤去を行った場合、枯木の運搬は含まれるが処分費は別途計上すること。"
                    Else
                        aVal.Message2 = "補植において枯木の撤去を行った場合、枯木の運搬は含まれるが処分費は別途計上すること。"
                    End If
                End If
            ' For 90411 the note is set unconditionally, replacing the base Message2.
            Case "90411"
                aVal.Message2 = "移植工には､堀り取り後の埋戻し土(不足土)の材料費及び運搬費は別途計上する｡また低木は根巻きを含まない｡樹木運搬における運搬距離は問わない｡"
        End Select


        ' BwkCode starts as the base code, and the rule-driven suffix is appended near the end.
        BwkCode = sValCode
        ' The Kind used in Planttable is the last four characters of sSpeCode, e.g. "90410" gives
        ' "0410".
        sHaiType = Right(sSpeCode, 4)
        ' Characters 7 to 12 scaled by 0.01, e.g. "000150" gives 1.5. wCur selects the Planttable
        ' rows through HC and picks the band in Case "10".
        wCur = ModuleProc.ThatsNullCur(Mid(sValCode, 7, 6), 0) * 0.01
        SearchWork3 = ""

        '2018.2.19.溝渠工は補正なし
        aHaiCodeSgn = False
        ' Kinds starting with "09" skip CheckValWorkQuant later; rule 114 sets the same flag.
        If sHaiType.StartsWith("09") Then
            aHaiCodeSgn = True
        End If
        '場所打暗渠工
        If Mid(sSpeCode, 3, 1) = "2" Then
            ' Each tag is followed by six characters read with Val and scaled by 0.01, e.g.
            ' "GC1000250" gives 2.5. For third character "2", the bands are GC1, SM1+SM2, ME1 and
            ' ME1 again.
            aSpeCur(0) = Val(Mid(sAutoCalcCondition, InStr(sAutoCalcCondition, "GC1") + 3, 6)) * 0.01
            aSpeCur(1) = (Val(Mid(sAutoCalcCondition, InStr(sAutoCalcCondition, "SM1") + 3, 6)) + Val(Mid(sAutoCalcCondition, InStr(sAutoCalcCondition, "SM2") + 3, 6))) * 0.01
            aSpeCur(2) = Val(Mid(sAutoCalcCondition, InStr(sAutoCalcCondition, "ME1") + 3, 6)) * 0.01
            aSpeCur(3) = aSpeCur(2)
            '溝渠工（現場打ち）
        ElseIf Mid(sSpeCode, 3, 1) = "4" Then
            ' For third character "4" with last character "1", bands 1 and 2 are SM1+SM2+ME1 and
            ' band 3 is LA1 alone.
            If Right(sSpeCode, 1) = "1" Then
                aSpeCur(0) = Val(Mid(sAutoCalcCondition, InStr(sAutoCalcCondition, "GC1") + 3, 6)) * 0.01
                aSpeCur(1) = (Val(Mid(sAutoCalcCondition, InStr(sAutoCalcCondition, "SM1") + 3, 6)) + Val(Mid(sAutoCalcCondition, InStr(sAutoCalcCondition, "SM2") + 3, 6)) + Val(Mid(sAutoCalcCondition, InStr(sAutoCalcCondition, "ME1") + 3, 6))) * 0.01
                aSpeCur(2) = aSpeCur(1)
                aSpeCur(3) = Val(Mid(sAutoCalcCondition, InStr(sAutoCalcCondition, "LA1") + 3, 6)) * 0.01
            Else
                ' For third character "4" with any other ending, ME1+LA1 fills bands 2 and 3.
                aSpeCur(0) = Val(Mid(sAutoCalcCondition, InStr(sAutoCalcCondition, "GC1") + 3, 6)) * 0.01
                aSpeCur(1) = (Val(Mid(sAutoCalcCondition, InStr(sAutoCalcCondition, "SM1") + 3, 6)) + Val(Mid(sAutoCalcCondition, InStr(sAutoCalcCondition, "SM2") + 3, 6))) * 0.01
                aSpeCur(2) = (Val(Mid(sAutoCalcCondition, InStr(sAutoCalcCondition, "ME1") + 3, 6)) + Val(Mid(sAutoCalcCondition, InStr(sAutoCalcCondition, "LA1") + 3, 6))) * 0.01
                aSpeCur(3) = aSpeCur(2)
            End If
        Else
            ' All other kinds use the same bands as third character "2".
            aSpeCur(0) = Val(Mid(sAutoCalcCondition, InStr(sAutoCalcCondition, "GC1") + 3, 6)) * 0.01
            aSpeCur(1) = (Val(Mid(sAutoCalcCondition, InStr(sAutoCalcCondition, "SM1") + 3, 6)) + Val(Mid(sAutoCalcCondition, InStr(sAutoCalcCondition, "SM2") + 3, 6))) * 0.01
            aSpeCur(2) = Val(Mid(sAutoCalcCondition, InStr(sAutoCalcCondition, "ME1") + 3, 6)) * 0.01
            aSpeCur(3) = aSpeCur(2)
        End If
        ' Lines from columns 0–49 are placed from index 0 upward in row order.
        nMakeFlag = 0
        ' IDs start equal to positions, so a rule's target number minus one names a line.
        For nCnt = 0 To 39
            aValWork.ID(nCnt) = nCnt
        Next
        ' Header rows (HC = 0) hold per-column data for the rules: Code is the tag list that gates
        ' a column, Disp holds label markers, and Zappi holds exclusion tags.
        wStr = "SELECT * FROM Planttable WHERE Kind = '" & Replace(sHaiType, "'", "''") & "'AND HC = 0 ORDER BY Col,HC;"
        ' This table stays open across the whole row loop and is disposed after it.
        Dim aTableCOL As DataTable = gclsDbVal.DataTable(wStr)
        ' Rows for this size are matched on HC equal to wCur's text form and ordered by Col.
        ' Direct lines therefore come before rules, and rules run in column order, which rules 102
        ' and 114 rely on.
        wStr = "SELECT * FROM Planttable WHERE Kind='" & Replace(sHaiType, "'", "''") & "' AND HC=" & CStr(wCur) & " ORDER BY Col,HC;"
        '株立本数の取得
        Using aTable As DataTable = gclsDbVal.DataTable(wStr)
            If aTable IsNot Nothing AndAlso aTable.Rows.Count > 0 Then
                For nCnt = 0 To aTable.Rows.Count - 1
                    '配植データ用
                    Dim cCol As Decimal = ModuleProc.ThatsNullNum(aTable.Rows(nCnt)("Col"), 0)
                    ' Columns 0–49 put a line at the next free index; rows with an empty Code are
                    ' ignored.
                    If cCol >= 0 AndAlso cCol <= 49 Then
                        If Len(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Code"))) > 0 Then
                            Select Case ModuleProc.ThatsNull(aTable.Rows(nCnt)("Code"))
                                ' Code "5" rewrites one Zappi slot instead of adding a line.
                                Case "5"    '雑費
                                    Dim nSlot As Integer = 1
                                    ' Part 3 of Number is the 1-based slot number to rewrite.
                                    Dim nArch As Integer = ModuleProc.ThatsNullInt(ModuleSpeProc.ChooseData(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Number")), 3), 0)
                                    SearchWork = ""
                                    sSearch1 = ""
                                    ' A trailing comma ensures the last field is flushed by the
                                    ' comma test in the loop.
                                    aVal.Zappi = aVal.Zappi & IIf(Right(aVal.Zappi, 1) = ",", "", ",")
                                    aPaternFlag(nArch) = True
                                    ' Characters collect in SearchWork until a comma, and then the
                                    ' field is copied or, for the target slot, compounded.
                                    For nCnt2 = 1 To Len(aVal.Zappi)
                                        If Mid(aVal.Zappi, nCnt2, 1) = "," Then
                                            If nSlot = nArch Then
                                                If Val(SearchWork) <> 0 Then
                                                    ' The existing percentage and the new one are
                                                    ' compounded, e.g. existing 10 and new 5 give (110 ×
                                                    ' 105) × 0.01 − 100 = 15.50. An empty or zero slot
                                                    ' just takes the new value as "5.00".
                                                    sSearch1 = sSearch1 & ModuleProc.FormatNumericDecimal(((ModuleProc.ThatsNullCur(SearchWork, 0) + 100) * (ModuleProc.ThatsNullCur(ModuleSpeProc.ChooseData(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Number")), 1), 0) + 100)) * 0.01 - 100, "0.00") + ","
                                                Else
                                                    sSearch1 = sSearch1 & ModuleProc.FormatNumericDecimal(ModuleSpeProc.ChooseData(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Number")), 1), "0.00") + ","
                                                End If
                                            Else
                                                sSearch1 = sSearch1 & SearchWork & ","
                                            End If
                                            nSlot = nSlot + 1
                                            SearchWork = ""
                                        Else
                                            SearchWork = SearchWork & Mid(aVal.Zappi, nCnt2, 1)
                                        End If
                                    Next
                                    ' Drops the trailing comma that was added for the walk.
                                    aVal.Zappi = Left(sSearch1, Len(sSearch1) - 1)

                                    ' Offsets the increment after the Select, so a Code "5" row
                                    ' uses no line.
                                    nMakeFlag = nMakeFlag - 1
                                ' Number 1 picks the Jyumoku rate and code; any other value picks
                                ' Other.
                                Case "31" '建設機械損料
                                    aZappiFlag = True
                                    Dim wDai As Decimal
                                    Dim wDaiZap As String
                                    If ModuleProc.ThatsNullInt(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Number")), 0) = 1 Then
                                        wDai = gcPlantZappiKenchikuJyumoku
                                        wDaiZap = gtCriCodeRange.ZappiKenchikuJyumoku
                                    Else
                                        wDai = gcPlantZappiKenchikuOther
                                        wDaiZap = gtCriCodeRange.ZappiKenchikuOther
                                    End If
                                    ' When slot 1 has been rewritten, a 諸雑費 line with Zappi "11"
                                    ' goes before the rate line. Every 31 row does this.
                                    If aPaternFlag(1) = True Then
                                        aValWork.Zappi(nMakeFlag) = "11"
                                        aValWork.Code(nMakeFlag) = gtCriCodeRange.諸雑費
                                        aValWork.Quantity(nMakeFlag) = 1
                                        aValWork.OutLine(nMakeFlag) = ""
                                        nMakeFlag = nMakeFlag + 1
                                    End If
                                    aValWork.Zappi(nMakeFlag) = ""
                                    aValWork.Code(nMakeFlag) = wDaiZap
                                    aValWork.Quantity(nMakeFlag) = 1
                                    aValWork.OutLine(nMakeFlag) = ""
                                    ' The rate and its code are appended to the Zappi list as a
                                    ' new "rate;code" field, so the list grows by one slot per
                                    ' such row.
                                    aVal.Zappi = aVal.Zappi + "," + ModuleProc.FormatNumericDecimal(wDai, "0.00") + ";" + wDaiZap
                                Case "32" '雑工
                                    aZappiFlag = True

                                    Dim wDai As Decimal
                                    Dim wDaiZap As String
                                    Dim swkZappi As String
                                    ' Number 1 gives the NotRoumu rate with Zappi "12", 2 gives
                                    ' Roumu with "12", and any other value gives Roumu with "11".
                                    Dim hai As Integer = ModuleProc.ThatsNullInt(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Number")), 0)
                                    If hai = 1 Then
                                        wDai = gcPlantZappiKenchikuNotRoumu
                                        wDaiZap = gtCriCodeRange.ZappiKenchikuNotRoumu
                                        swkZappi = "12"
                                    ElseIf hai = 2 Then
                                        wDai = gcPlantZappiKenchikuRoumu
                                        wDaiZap = gtCriCodeRange.ZappiKenchikuRoumu
                                        swkZappi = "12"
                                    Else
                                        wDai = gcPlantZappiKenchikuRoumu
                                        wDaiZap = gtCriCodeRange.ZappiKenchikuRoumu
                                        swkZappi = "11"
                                    End If
                                    ' aEntryFlag limits the extra 諸雑費 line to the first 32 row
                                    ' that needs it.
                                    If aPaternFlag(1) = True AndAlso aEntryFlag = False Then
                                        aValWork.Zappi(nMakeFlag) = swkZappi
                                        aValWork.Code(nMakeFlag) = gtCriCodeRange.諸雑費
                                        aValWork.Quantity(nMakeFlag) = 1
                                        aValWork.OutLine(nMakeFlag) = ""
                                        nMakeFlag = nMakeFlag + 1
                                        aEntryFlag = True
                                    End If

                                    aValWork.Zappi(nMakeFlag) = ""
                                    aValWork.Code(nMakeFlag) = wDaiZap  '雑工
                                    aValWork.Quantity(nMakeFlag) = 1
                                    aValWork.OutLine(nMakeFlag) = ""
                                    aVal.Zappi = aVal.Zappi + "," + ModuleProc.FormatNumericDecimal(wDai, "0.00") + ";" + wDaiZap

                                Case Else
                                    ' Other codes are copied as a line, with Number converted by
                                    ' CDec as the quantity.
                                    aValWork.Zappi(nMakeFlag) = ModuleProc.ThatsNull(aTable.Rows(nCnt)("Zappi"))
                                    aValWork.Code(nMakeFlag) = ModuleProc.ThatsNull(aTable.Rows(nCnt)("Code"))
                                    aValWork.Quantity(nMakeFlag) = CDec(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Number")))
                                    aValWork.OutLine(nMakeFlag) = ""
                            End Select
                            ' Moves to the next free index. For Code "5" this brings nMakeFlag
                            ' back to where it was.
                            nMakeFlag = nMakeFlag + 1
                        End If
                    ElseIf cCol >= 50 AndAlso cCol <= 98 Then          '構造物
                        ' Every row in this range advances nWorkFlag, including rows that are
                        ' later skipped, so the first rule row is bit 1, the next bit 2, and so
                        ' on.
                        If nWorkFlag < 1 Then
                            nWorkFlag = 1
                        Else
                            nWorkFlag = nWorkFlag + 1
                        End If
                        ' Rule rows hold ';'-separated parts in Number, read by position with
                        ' ChooseData. Part 2 picks the action below, and part 3 usually names the
                        ' target line.
                        If InStr(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Number")), ";") Then
                            If Not aTableCOL Is Nothing Then
                                ' Finds the header of the same column. When none matches,
                                ' sSearch2, sPlantDisp and SearchWork3 keep the previous row's
                                ' values.
                                For nCnt2 = 0 To aTableCOL.Rows.Count - 1
                                    If ModuleProc.ThatsNull(aTableCOL.Rows(nCnt2)("Col")) = ModuleProc.ThatsNull(aTable.Rows(nCnt)("Col")) Then
                                        sSearch2 = ModuleProc.ThatsNull(aTableCOL.Rows(nCnt2)("Code"))
                                        sPlantDisp = ModuleProc.ThatsNull(aTableCOL.Rows(nCnt2)("Disp"))
                                        SearchWork3 = ModuleProc.ThatsNull(aTableCOL.Rows(nCnt2)("Zappi"))
                                        Exit For
                                    End If
                                Next
                            End If
                            ' The row applies only if one of up to 39 header tags occurs in the
                            ' condition. The scan stops at the first empty tag.
                            nCnt3 = 0
                            For nCnt2 = 1 To 39
                                SearchWork = ModuleSpeProc.ChooseData(sSearch2, nCnt2)
                                If Len(SearchWork) = 0 Then
                                    Exit For
                                End If
                                If InStr(sAutoCalcCondition, SearchWork) > 0 Then
                                    nCnt3 = 1
                                    Exit For
                                End If
                            Next
                            If nCnt3 <> 0 Then
                                ' Any exclusion tag found in the condition skips the row, without
                                ' adding its nHaiCode bit.
                                If Len(SearchWork3) > 0 Then
                                    For nCnt2 = 1 To 39
                                        If Len(ModuleSpeProc.ChooseData(SearchWork3, nCnt2)) = 0 Then
                                            Exit For
                                        End If
                                        If InStr(sAutoCalcCondition, ModuleSpeProc.ChooseData(SearchWork3, nCnt2)) > 0 Then
                                            GoTo EntryNextContinue
                                        End If
                                    Next
                                End If
                                ' Target ID is part 3 minus one, e.g. "4" targets the line that
                                ' started at index 3.
                                nMakeFlag = CInt(ModuleProc.ThatsNullCur(ModuleSpeProc.ChooseData(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Number")), 3), 0) - 1)
                                ' Finds the first line whose ID is at or past the target. If there
                                ' is none, Exit For leaves the whole row loop, so no later row is
                                ' applied.
                                For nCnt3 = 0 To 39
                                    If aValWork.ID(nCnt3) >= nMakeFlag Then
                                        Exit For
                                    End If
                                Next
                                If nCnt3 = 40 Then Exit For
                                Select Case ModuleSpeProc.ChooseData(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Number")), 2)
                                    ' Action 1 replaces the line that still has the target ID,
                                    ' taking quantity from part 1.
                                    Case "1"
                                        For nCnt3 = 0 To 39
                                            If aValWork.ID(nCnt3) = nMakeFlag Then Exit For
                                        Next
                                        If nCnt3 = 40 Then Exit For
                                        aValWork.Zappi(nCnt3) = ModuleProc.ThatsNull(aTable.Rows(nCnt)("Zappi"))
                                        aValWork.Code(nCnt3) = ModuleProc.ThatsNull(aTable.Rows(nCnt)("Code"))
                                        aValWork.Quantity(nCnt3) = ModuleProc.ThatsNullCur(ModuleSpeProc.ChooseData(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Number")), 1), 0)
                                        aValWork.OutLine(nCnt3) = ""
                                        '2000.3.23
                                    Case "2"
                                        For nCnt3 = 0 To 39
                                            If aValWork.ID(nCnt3) >= nMakeFlag Then Exit For
                                        Next
                                        If nCnt3 = 40 Then Exit For
                                        '前へシフト
                                        For nCnt4 As Integer = 39 To nCnt3 Step -1
                                            aValWork.Zappi(nCnt4 + 1) = aValWork.Zappi(nCnt4)
                                            aValWork.ID(nCnt4 + 1) = aValWork.ID(nCnt4)
                                            aValWork.Code(nCnt4 + 1) = aValWork.Code(nCnt4)
                                            aValWork.Quantity(nCnt4 + 1) = aValWork.Quantity(nCnt4)
                                            aValWork.OutLine(nCnt4 + 1) = aValWork.OutLine(nCnt4)
                                        Next
                                        '項目を挿入
                                        aValWork.Zappi(nCnt3) = ModuleProc.ThatsNull(aTable.Rows(nCnt)("Zappi"))
                                        aValWork.ID(nCnt3) = -1
                                        aValWork.Code(nCnt3) = ModuleProc.ThatsNull(aTable.Rows(nCnt)("Code"))
                                        aValWork.Quantity(nCnt3) = ModuleProc.ThatsNullCur(ModuleSpeProc.ChooseData(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Number")), 1), 0)
                                        aValWork.OutLine(nCnt3) = ""
                                    ' Action 3 deletes the target line, moves the rest up, and
                                    ' clears the last index with ID −1.
                                    Case "3"
                                        For nCnt3 = 0 To 39
                                            If aValWork.ID(nCnt3) = nMakeFlag Then Exit For
                                        Next
                                        If nCnt3 = 40 Then Exit For
                                        '詰める
                                        For nCnt4 As Integer = nCnt3 + 1 To 39
                                            aValWork.Zappi(nCnt4 - 1) = aValWork.Zappi(nCnt4)
                                            aValWork.ID(nCnt4 - 1) = aValWork.ID(nCnt4)
                                            aValWork.Code(nCnt4 - 1) = aValWork.Code(nCnt4)
                                            aValWork.Quantity(nCnt4 - 1) = aValWork.Quantity(nCnt4)
                                            aValWork.OutLine(nCnt4 - 1) = aValWork.OutLine(nCnt4)
                                        Next
                                        aValWork.Zappi(39) = ""
                                        aValWork.ID(39) = -1
                                        aValWork.Code(39) = ""
                                        aValWork.Quantity(39) = 0
                                        aValWork.OutLine(39) = ""
                                    ' Action 4 treats part 1 as a factor on slot 8, e.g. existing
                                    ' 10 and factor 1.05 give (110 × 105) × 0.01 − 100 = 15.50. An
                                    ' empty slot becomes 1.05 × 100 − 100 = 5.00.
                                    Case "4"    '雑費
                                        nMakeFlag = 1
                                        nCnt3 = 8
                                        SearchWork = ""
                                        sSearch1 = ""
                                        aVal.Zappi = aVal.Zappi & IIf(Right(aVal.Zappi, 1) = ",", "", ",")
                                        aPaternFlag(nCnt3) = True
                                        For nCnt2 = 1 To Len(aVal.Zappi)
                                            If Mid(aVal.Zappi, nCnt2, 1) = "," Then
                                                If nMakeFlag = nCnt3 Then
                                                    If Val(SearchWork) <> 0 Then
                                                        sSearch1 = sSearch1 & ModuleProc.FormatNumericDecimal(((ModuleProc.ThatsNullCur(SearchWork, 0) + 100) * (ModuleProc.ThatsNullCur(ModuleSpeProc.ChooseData(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Number")), 1), 0) * 100)) * 0.01 - 100, "0.00") + ","
                                                    Else
                                                        sSearch1 = sSearch1 & ModuleProc.FormatNumericDecimal(ModuleProc.ThatsNullCur(ModuleSpeProc.ChooseData(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Number")), 1), 0) * 100 - 100, "0.00") + ","
                                                    End If
                                                Else
                                                    sSearch1 = sSearch1 + SearchWork + ","
                                                End If
                                                nMakeFlag = nMakeFlag + 1
                                                SearchWork = ""
                                            Else
                                                SearchWork = SearchWork & Mid(aVal.Zappi, nCnt2, 1)
                                            End If
                                        Next
                                        aVal.Zappi = Left(sSearch1, Len(sSearch1) - 1)
                                    ' Action 5 compounds slot part 3 with the percentage in part
                                    ' 1. A part 1 of "0" forces the slot to 0.00.
                                    Case "5"    '雑費
                                        nMakeFlag = 1
                                        nCnt3 = ModuleProc.ThatsNullInt(ModuleSpeProc.ChooseData(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Number")), 3), 0)
                                        SearchWork = ""
                                        sSearch1 = ""
                                        aVal.Zappi = aVal.Zappi & IIf(Right(aVal.Zappi, 1) = ",", "", ",")
                                        aPaternFlag(nCnt3) = True
                                        For nCnt2 = 1 To Len(aVal.Zappi)
                                            If Mid(aVal.Zappi, nCnt2, 1) = "," Then
                                                If nMakeFlag = nCnt3 Then
                                                    If ModuleSpeProc.ChooseData(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Number")), 1) = "0" Then
                                                        sSearch1 = sSearch1 + "0.00,"
                                                    Else
                                                        If Val(SearchWork) <> 0 Then
                                                            sSearch1 = sSearch1 & ModuleProc.FormatNumericDecimal(((ModuleProc.ThatsNullCur(SearchWork, 0) + 100) * (ModuleProc.ThatsNullCur(ModuleSpeProc.ChooseData(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Number")), 1), 0) + 100)) * 0.01 - 100, "0.00") + ","
                                                        Else
                                                            sSearch1 = sSearch1 & ModuleProc.FormatNumericDecimal(ModuleSpeProc.ChooseData(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Number")), 1), "0.00") + ","
                                                        End If
                                                    End If
                                                Else
                                                    sSearch1 = sSearch1 + SearchWork + ","
                                                End If
                                                nMakeFlag = nMakeFlag + 1
                                                SearchWork = ""
                                            Else
                                                SearchWork = SearchWork & Mid(aVal.Zappi, nCnt2, 1)
                                            End If
                                        Next
                                        aVal.Zappi = Left(sSearch1, Len(sSearch1) - 1)
                                    ' Action 10 applies only at certain scales. wCur below 0.02
                                    ' never applies; below 0.05 uses band 0, below 0.6 band 1,
                                    ' below 3 band 2, and otherwise band 3. The band value must be
                                    ' at least part 4 and below part 5.
                                    Case "10"   '雑工を本数で割る
                                        sSearch2 = ""
                                        ' For third characters 2, 6 and 4, a band outside the
                                        ' range skips the row directly. For other kinds sSearch2
                                        ' stays empty and the check after the Select skips it,
                                        ' with the same outcome.
                                        Select Case Mid(sSpeCode, 3, 1)
                                            Case "2", "6"
                                                If wCur < 0.02 Then
                                                    '計算不要
                                                ElseIf wCur < 0.05 Then
                                                    ' Example: wCur 0.03 uses band 0; with GC1 giving
                                                    ' 2.5 and parts 4 and 5 of 2 and 5, the row applies.
                                                    If aSpeCur(0) >= ModuleProc.ThatsNullCur(ModuleSpeProc.ChooseData(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Number")), 4), 0) And aSpeCur(0) < ModuleProc.ThatsNullCur(ModuleSpeProc.ChooseData(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Number")), 5), 0) Then
                                                    Else
                                                        GoTo EntryNextContinue
                                                    End If
                                                    sSearch2 = "YES"
                                                ElseIf wCur < 0.6 Then
                                                    If aSpeCur(1) >= ModuleProc.ThatsNullCur(ModuleSpeProc.ChooseData(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Number")), 4), 0) And aSpeCur(1) < ModuleProc.ThatsNullCur(ModuleSpeProc.ChooseData(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Number")), 5), 0) Then
                                                    Else
                                                        GoTo EntryNextContinue
                                                    End If
                                                    sSearch2 = "YES"
                                                ElseIf wCur < 3 Then
                                                    If aSpeCur(2) >= ModuleProc.ThatsNullCur(ModuleSpeProc.ChooseData(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Number")), 4), 0) And aSpeCur(2) < ModuleProc.ThatsNullCur(ModuleSpeProc.ChooseData(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Number")), 5), 0) Then
                                                    Else
                                                        GoTo EntryNextContinue
                                                    End If
                                                    sSearch2 = "YES"
                                                Else
                                                    If aSpeCur(3) >= ModuleProc.ThatsNullCur(ModuleSpeProc.ChooseData(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Number")), 4), 0) And aSpeCur(3) < ModuleProc.ThatsNullCur(ModuleSpeProc.ChooseData(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Number")), 5), 0) Then
                                                    Else
                                                        GoTo EntryNextContinue
                                                    End If
                                                    sSearch2 = "YES"
                                                End If
                                            Case "4"
                                                If wCur < 0.02 Then
                                                    '計算不要
                                                ElseIf wCur < 0.05 Then
                                                    If aSpeCur(0) >= ModuleProc.ThatsNullCur(ModuleSpeProc.ChooseData(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Number")), 4), 0) And aSpeCur(0) < ModuleProc.ThatsNullCur(ModuleSpeProc.ChooseData(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Number")), 5), 0) Then
                                                    Else
                                                        GoTo EntryNextContinue
                                                    End If
                                                    sSearch2 = "YES"
                                                ElseIf wCur < 0.6 Then
                                                    If aSpeCur(1) >= ModuleProc.ThatsNullCur(ModuleSpeProc.ChooseData(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Number")), 4), 0) And aSpeCur(1) < ModuleProc.ThatsNullCur(ModuleSpeProc.ChooseData(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Number")), 5), 0) Then
                                                    Else
                                                        GoTo EntryNextContinue
                                                    End If
                                                    sSearch2 = "YES"
                                                ElseIf wCur < 3 Then
                                                    If aSpeCur(2) >= ModuleProc.ThatsNullCur(ModuleSpeProc.ChooseData(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Number")), 4), 0) And aSpeCur(2) < ModuleProc.ThatsNullCur(ModuleSpeProc.ChooseData(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Number")), 5), 0) Then
                                                    Else
                                                        GoTo EntryNextContinue
                                                    End If
                                                    sSearch2 = "YES"
                                                Else
                                                    If aSpeCur(3) >= ModuleProc.ThatsNullCur(ModuleSpeProc.ChooseData(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Number")), 4), 0) And aSpeCur(3) < ModuleProc.ThatsNullCur(ModuleSpeProc.ChooseData(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Number")), 5), 0) Then
                                                    Else
                                                        GoTo EntryNextContinue
                                                    End If
                                                    sSearch2 = "YES"
                                                End If
                                            Case Else
                                                If wCur < 0.02 Then
                                                    '計算不要
                                                ElseIf wCur < 0.05 Then
                                                    If aSpeCur(0) >= ModuleProc.ThatsNullCur(ModuleSpeProc.ChooseData(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Number")), 4), 0) And aSpeCur(0) < ModuleProc.ThatsNullCur(ModuleSpeProc.ChooseData(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Number")), 5), 0) Then
                                                        sSearch2 = "YES"
                                                    End If
                                                ElseIf wCur < 0.6 Then
                                                    If aSpeCur(1) >= ModuleProc.ThatsNullCur(ModuleSpeProc.ChooseData(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Number")), 4), 0) And aSpeCur(1) < ModuleProc.ThatsNullCur(ModuleSpeProc.ChooseData(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Number")), 5), 0) Then
                                                        sSearch2 = "YES"
                                                    End If
                                                ElseIf wCur < 3 Then
                                                    If aSpeCur(2) >= ModuleProc.ThatsNullCur(ModuleSpeProc.ChooseData(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Number")), 4), 0) And aSpeCur(2) < ModuleProc.ThatsNullCur(ModuleSpeProc.ChooseData(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Number")), 5), 0) Then
                                                        sSearch2 = "YES"
                                                    End If
                                                Else
                                                    If aSpeCur(3) >= ModuleProc.ThatsNullCur(ModuleSpeProc.ChooseData(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Number")), 4), 0) And aSpeCur(3) < ModuleProc.ThatsNullCur(ModuleSpeProc.ChooseData(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Number")), 5), 0) Then
                                                        sSearch2 = "YES"
                                                    End If
                                                End If
                                        End Select
                                        ' An empty sSearch2 means no band matched or the scale was
                                        ' too small, so the row is skipped without its bit.
                                        If Len(sSearch2) = 0 Then GoTo EntryNextContinue
                                        If sSearch2 <> "YES" Then Exit Select
                                        aPaternFlag(8) = True
                                        ' Appending "施工規模" lets later rows whose tag lists contain
                                        ' it match.
                                        sAutoCalcCondition = sAutoCalcCondition + "施工規模"
                                        nMakeFlag = 1
                                        nCnt3 = 8
                                        SearchWork = ""
                                        sSearch1 = ""
                                        aVal.Zappi = aVal.Zappi & IIf(Right(aVal.Zappi, 1) = ",", "", ",")
                                        aPaternFlag(nCnt3) = True
                                        For nCnt2 = 1 To Len(aVal.Zappi)
                                            If Mid(aVal.Zappi, nCnt2, 1) = "," Then
                                                If nMakeFlag = nCnt3 Then
                                                    If Val(SearchWork) <> 0 Then
                                                        ' Slot 8 is compounded with the part 1 percentage,
                                                        ' as for Code "5".
                                                        sSearch1 = sSearch1 & ModuleProc.FormatNumericDecimal(((ModuleProc.ThatsNullCur(SearchWork, 0) + 100) * (ModuleProc.ThatsNullCur(ModuleSpeProc.ChooseData(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Number")), 1), 0) + 100)) * 0.01 - 100, "0.00") + ","
                                                    Else
                                                        sSearch1 = sSearch1 & ModuleProc.FormatNumericDecimal(ModuleSpeProc.ChooseData(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Number")), 1), "0.00") + ","
                                                    End If
                                                Else
                                                    sSearch1 = sSearch1 + SearchWork + ","
                                                End If
                                                nMakeFlag = nMakeFlag + 1
                                                SearchWork = ""
                                            Else
                                                SearchWork = SearchWork & Mid(aVal.Zappi, nCnt2, 1)
                                            End If
                                        Next
                                        aVal.Zappi = Left(sSearch1, Len(sSearch1) - 1)
                                        ' The target is part 6 minus one here. The line at the
                                        ' first ID at or past it is overwritten, without any
                                        ' shift.
                                        nMakeFlag = CInt(ModuleProc.ThatsNullCur(ModuleSpeProc.ChooseData(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Number")), 6), 0) - 1)
                                        For nCnt3 = 0 To 39
                                            If aValWork.ID(nCnt3) >= nMakeFlag Then Exit For
                                        Next
                                        If nCnt3 = 40 Then Exit For
                                        aValWork.Zappi(nCnt3) = ModuleProc.ThatsNull(aTable.Rows(nCnt)("Zappi"))
                                        aValWork.Code(nCnt3) = ModuleProc.ThatsNull(aTable.Rows(nCnt)("Code"))
                                        ' When part 2 of Disp, narrowed from full width, is "%",
                                        ' the quantity is part 1 × 0.01, e.g. 5 gives 0.05;
                                        ' otherwise part 1 is used as is.
                                        aValWork.Quantity(nCnt3) = CDec(ModuleProc.ThatsNullCur(ModuleSpeProc.ChooseData(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Number")), 1), 0) * IIf(StrConv(ModuleProc.ThatsNull(ModuleSpeProc.ChooseData(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Disp")), 2)), VbStrConv.Narrow) = "%", 0.01, 1)) '2002 7/2
                                        aValWork.OutLine(nCnt3) = ""
                                        sSearch1 = ModuleProc.ThatsNull(aTable.Rows(nCnt)("Disp"))
                                        ' The text between brackets in Disp becomes the label
                                        ' added to vStand2 after the Select.
                                        If InStr(sSearch1, "[") Then
                                            sSearch2 = Mid(sSearch1, InStr(sSearch1, "[") + 1, InStr(sSearch1, "]") - InStr(sSearch1, "[") - 1)
                                        Else
                                            sSearch2 = ""
                                        End If
                                    ' Action 21 adds part 1 to the quantity of the line whose ID
                                    ' is the target.
                                    Case "21"
                                        For nCnt3 = 0 To 39
                                            If aValWork.ID(nCnt3) = nMakeFlag Then Exit For
                                        Next
                                        If nCnt3 = 40 Then Exit For
                                        aValWork.Quantity(nCnt3) = aValWork.Quantity(nCnt3) + ModuleProc.ThatsNullCur(ModuleSpeProc.ChooseData(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Number")), 1), 0)
                                    ' Action 22 multiplies that quantity by part 1, rounded by
                                    ' RoundCur2 to 4 places.
                                    Case "22"
                                        For nCnt3 = 0 To 39
                                            If aValWork.ID(nCnt3) = nMakeFlag Then Exit For
                                        Next
                                        If nCnt3 = 40 Then Exit For
                                        aValWork.Quantity(nCnt3) = ModuleSpeProc.RoundCur2(aValWork.Quantity(nCnt3) * ModuleProc.ThatsNullCur(ModuleSpeProc.ChooseData(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Number")), 1), 0), 4)
                                    ' Action 25 picks an option by which header tag occurs. Each
                                    ' earlier tag not found adds its own bit and advances
                                    ' nWorkFlag. For example, with nWorkFlag 3 and the second tag
                                    ' matching, the loop adds 8 and the common step adds 16,
                                    ' giving 24.
                                    Case "25"
                                        For nCnt2 = 1 To 39
                                            If InStr(sAutoCalcCondition, ModuleSpeProc.ChooseData(sSearch2, nCnt2)) > 0 Then Exit For
                                            nHaiCode = CInt(nHaiCode + 2 ^ nWorkFlag)
                                            nWorkFlag = nWorkFlag + 1
                                        Next
                                        ' The factor for the k-th tag is part k + 2 of Number, and
                                        ' the label becomes that tag.
                                        SearchWork = ModuleSpeProc.ChooseData(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Number")), nCnt2 + 2)
                                        sSearch2 = ModuleSpeProc.ChooseData(sSearch2, nCnt2)
                                        ' Code part k, when present, replaces the code and
                                        ' quantity of the line found by the target search. A line
                                        ' at index 0 is never replaced here.
                                        If nCnt3 > 0 And Len(ModuleSpeProc.ChooseData(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Code")), nCnt2)) > 0 Then
                                            aValWork.Code(nCnt3) = ModuleSpeProc.ChooseData(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Code")), nCnt2)
                                            aValWork.Quantity(nCnt3) = ModuleProc.ThatsNullCur(SearchWork, 0)
                                        End If
                                        ' A non-empty Zappi lists 1-based line IDs whose
                                        ' quantities are multiplied by the factor; "99" turns this
                                        ' off.
                                        If Len(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Zappi"))) > 0 Then
                                            If ModuleProc.ThatsNull(aTable.Rows(nCnt)("Zappi")) <> "99" Then
                                                For nCnt2 = 1 To 40
                                                    If Len(ModuleSpeProc.ChooseData(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Zappi")), nCnt2)) = 0 Then Exit For
                                                    nMakeFlag = CInt(ModuleProc.ThatsNullCur(ModuleSpeProc.ChooseData(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Zappi")), nCnt2), 0) - 1)
                                                    For nCnt3 = 0 To 39
                                                        If aValWork.ID(nCnt3) = nMakeFlag Then
                                                            aValWork.Quantity(nCnt3) = aValWork.Quantity(nCnt3) * ModuleProc.ThatsNullCur(SearchWork, 0)
                                                            Exit For
                                                        End If
                                                    Next
                                                Next
                                            End If
                                        Else
                                            ' With no Zappi, the factor is applied to slot 8 as a
                                            ' multiplier, as in action 4.
                                            wStr = SearchWork
                                            nMakeFlag = 1
                                            nCnt3 = 8
                                            SearchWork = ""
                                            sSearch1 = ""
                                            aVal.Zappi = aVal.Zappi & IIf(Right(aVal.Zappi, 1) = ",", "", ",")
                                            aPaternFlag(nCnt3) = True
                                            For nCnt2 = 1 To Len(aVal.Zappi)
                                                If Mid(aVal.Zappi, nCnt2, 1) = "," Then
                                                    If nMakeFlag = nCnt3 Then
                                                        If ModuleProc.ThatsNullNum(SearchWork, 0) <> 0 Then
                                                            sSearch1 = sSearch1 & ModuleProc.FormatNumericDecimal(((ModuleProc.ThatsNullCur(SearchWork, 0) + 100) * (ModuleProc.ThatsNullCur(wStr, 0) * 100)) * 0.01 - 100, "0.00") + ","
                                                        Else
                                                            sSearch1 = sSearch1 & ModuleProc.FormatNumericDecimal(ModuleProc.ThatsNullCur(wStr, 0) * 100 - 100, "0.00") + ","
                                                        End If
                                                    Else
                                                        sSearch1 = sSearch1 + SearchWork + ","
                                                    End If
                                                    nMakeFlag = nMakeFlag + 1
                                                    SearchWork = ""
                                                Else
                                                    SearchWork = SearchWork & Mid(aVal.Zappi, nCnt2, 1)
                                                End If
                                            Next
                                            aVal.Zappi = Left(sSearch1, Len(sSearch1) - 1)
                                        End If
                                        ' Code part 1 is appended to the condition so that later
                                        ' rows can match it.
                                        sAutoCalcCondition = sAutoCalcCondition + ModuleSpeProc.ChooseData(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Code")), 1)
                                    ' Action 100 sets the base range (part 3) and base quantity
                                    ' (part 1) for a later 102 row.
                                    Case "100"
                                        aWorkCur(1) = ModuleProc.ThatsNullCur(ModuleSpeProc.ChooseData(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Number")), 3), 0)
                                        aWorkCur(2) = ModuleProc.ThatsNullCur(ModuleSpeProc.ChooseData(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Number")), 1), 0)
                                        sSearch2 = ""
                                    ' Action 101 sets the step (part 3) and the increment per step
                                    ' (part 1).
                                    Case "101"
                                        aWorkCur(3) = ModuleProc.ThatsNullCur(ModuleSpeProc.ChooseData(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Number")), 3), 0)
                                        aWorkCur(4) = ModuleProc.ThatsNullCur(ModuleSpeProc.ChooseData(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Number")), 1), 0)
                                        sSearch2 = ""
                                    Case "102"
                                        ' The value is the text in the condition between header
                                        ' tags 1 and 2, read as a number.
                                        aWorkCur(0) = ModuleProc.ThatsNullCur(Mid(sAutoCalcCondition, InStr(sAutoCalcCondition, ModuleSpeProc.ChooseData(sSearch2, 1)) + Len(ModuleSpeProc.ChooseData(sSearch2, 1)), InStr(sAutoCalcCondition, ModuleSpeProc.ChooseData(sSearch2, 2)) - InStr(sAutoCalcCondition, ModuleSpeProc.ChooseData(sSearch2, 1)) - Len(ModuleSpeProc.ChooseData(sSearch2, 1))), 0)
                                        ' Up to the base range the quantity is the base quantity.
                                        ' Past it, each started step adds the increment: with base
                                        ' 10 and quantity 2, step 5, increment 1 and value 17, the
                                        ' result is 2 + 1 + 1 = 4.
                                        If aWorkCur(0) <= aWorkCur(1) Then
                                            aWorkCur(5) = aWorkCur(2)
                                        Else
                                            aWorkCur(5) = aWorkCur(2)
                                            aWorkCur(0) = aWorkCur(0) - aWorkCur(1)
                                            Do While (aWorkCur(0) > 0)
                                                aWorkCur(5) = aWorkCur(5) + aWorkCur(4)
                                                aWorkCur(0) = aWorkCur(0) - aWorkCur(3)
                                            Loop
                                        End If
                                        For nCnt3 = 0 To 39
                                            If aValWork.ID(nCnt3) = nMakeFlag Then Exit For
                                        Next
                                        ' No line with the target ID skips the row without its
                                        ' bit.
                                        If nCnt3 = 40 Then GoTo EntryNextContinue
                                        aValWork.Quantity(nCnt3) = aWorkCur(5)
                                        ' The value × 100, rounded, goes into the suffix, e.g. 17
                                        ' gives 1700.
                                        nHaiType = CInt(ModuleSpeProc.RoundCur2(ModuleProc.ThatsNullNum(Mid(sAutoCalcCondition, InStr(sAutoCalcCondition, ModuleSpeProc.ChooseData(sSearch2, 1)) + Len(ModuleSpeProc.ChooseData(sSearch2, 1)), InStr(sAutoCalcCondition, ModuleSpeProc.ChooseData(sSearch2, 2)) - InStr(sAutoCalcCondition, ModuleSpeProc.ChooseData(sSearch2, 1)) - Len(ModuleSpeProc.ChooseData(sSearch2, 1))), 0) * 100, 0))
                                        ' The label runs from the first tag through two characters
                                        ' past the start of the second tag.
                                        sSearch2 = Mid(sAutoCalcCondition, InStr(sAutoCalcCondition, ModuleSpeProc.ChooseData(sSearch2, 1)), InStr(sAutoCalcCondition, ModuleSpeProc.ChooseData(sSearch2, 2)) - InStr(sAutoCalcCondition, ModuleSpeProc.ChooseData(sSearch2, 1)) + 2)
                                    ' Action 105 only reads the value and its label into nHaiType,
                                    ' e.g. 12.5 gives 1250.
                                    Case "105"
                                        aWorkCur(0) = ModuleProc.ThatsNullCur(Mid(sAutoCalcCondition, InStr(sAutoCalcCondition, ModuleSpeProc.ChooseData(sSearch2, 1)) + Len(ModuleSpeProc.ChooseData(sSearch2, 1)), InStr(sAutoCalcCondition, ModuleSpeProc.ChooseData(sSearch2, 2)) - InStr(sAutoCalcCondition, ModuleSpeProc.ChooseData(sSearch2, 1)) - Len(ModuleSpeProc.ChooseData(sSearch2, 1))), 0)
                                        nHaiType = CInt(ModuleSpeProc.RoundCur2(aWorkCur(0) * 100, 0))
                                        sSearch2 = Mid(sAutoCalcCondition, InStr(sAutoCalcCondition, ModuleSpeProc.ChooseData(sSearch2, 1)), InStr(sAutoCalcCondition, ModuleSpeProc.ChooseData(sSearch2, 2)) - InStr(sAutoCalcCondition, ModuleSpeProc.ChooseData(sSearch2, 1)) + 2)
                                        ' When none of "8t", "4t" or "2t" occurs, "4t" is appended
                                        ' so that rows gated on it still apply.
                                        If InStr(sAutoCalcCondition, "8t") + InStr(sAutoCalcCondition, "4t") + InStr(sAutoCalcCondition, "2t") = 0 Then
                                            sAutoCalcCondition = sAutoCalcCondition + "4t"
                                        End If
                                    Case "106"
                                        ' A missing or zero value counts as 1 and prefixes "運搬1㎞ "
                                        ' to the label.
                                        If aWorkCur(0) = 0 Then
                                            aWorkCur(0) = 1
                                            nHaiType = 1
                                            sSearch2 = "運搬1㎞ " + sSearch2
                                        End If
                                        ' Sub-rows of the same Kind and column with HC above 0 are
                                        ' thresholds. The first one whose part 1 is at or above
                                        ' the value sets the line's code, e.g. thresholds 1, 5 and
                                        ' 10 with value 3 pick the 5 row. Above every threshold
                                        ' the code stays.
                                        wStr = "SELECT * FROM PlantTable WHERE Kind ='" + Replace(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Kind")), "'", "''") + "' AND COL = " + ModuleProc.ThatsNull(aTable.Rows(nCnt)("Col")) + " AND HC > 0 ORDER BY HC;"

                                        Using aTable2 As DataTable = gclsDbVal.DataTable(wStr)
                                            If Not aTable2 Is Nothing AndAlso aTable2.Rows.Count > 0 Then
                                                For nCnt2 = 0 To aTable2.Rows.Count - 1
                                                    If aWorkCur(0) <= Val(ModuleSpeProc.ChooseData(ModuleProc.ThatsNull(aTable2.Rows(nCnt2)("Number")), 1)) Then
                                                        aValWork.Code(nCnt3) = aTable2.Rows(nCnt2)("Code")
                                                        Exit For
                                                    End If
                                                Next
                                            End If
                                        End Using

                                        ' The label goes in front of vStand2 unless it is already
                                        ' there. It is then cleared, so the common label step adds
                                        ' nothing.
                                        If Len(aVal.vStand2) = 0 Then
                                            aVal.vStand2 = sSearch2
                                        ElseIf InStr(aVal.vStand2, sSearch2) = 0 Then
                                            aVal.vStand2 = sSearch2 & " " & aVal.vStand2
                                        End If
                                        sSearch2 = ""
                                    Case "107"
                                        aWorkCur(2) = ModuleProc.ThatsNullCur(ModuleSpeProc.ChooseData(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Number")), 1), 0)
                                        ' The quantity is 1000 / part 1 rounded to 2 places, e.g.
                                        ' 250 gives 4.00 and 300 gives 3.33.
                                        aValWork.Quantity(nCnt3) = ModuleProc.ThatsNullCur(ModuleSpeProc.RoundCur2(1000 / aWorkCur(2), 2), 0)
                                        sSearch2 = ""
                                    Case "110"
                                        aWorkCur(0) = ModuleProc.ThatsNullCur(Mid(sAutoCalcCondition, InStr(sAutoCalcCondition, ModuleSpeProc.ChooseData(sSearch2, 1)) + Len(ModuleSpeProc.ChooseData(sSearch2, 1)), InStr(sAutoCalcCondition, ModuleSpeProc.ChooseData(sSearch2, 2)) - InStr(sAutoCalcCondition, ModuleSpeProc.ChooseData(sSearch2, 1)) - Len(ModuleSpeProc.ChooseData(sSearch2, 1))), 0)
                                        ' Action 110 replaces the whole nHaiCode with value × 100,
                                        ' dropping earlier bits. This row's bit is still added
                                        ' after the Select.
                                        nHaiCode = CInt(ModuleSpeProc.RoundCur2(aWorkCur(0) * 100, 0))
                                        sSearch2 = Mid(sAutoCalcCondition, InStr(sAutoCalcCondition, ModuleSpeProc.ChooseData(sSearch2, 1)), InStr(sAutoCalcCondition, ModuleSpeProc.ChooseData(sSearch2, 2)) - InStr(sAutoCalcCondition, ModuleSpeProc.ChooseData(sSearch2, 1)) + 2)
                                    Case "111"
                                        sSearch2 = ""
                                        ' A zero value counts as 1 and nHaiCode is reset to 1.
                                        If aWorkCur(0) = 0 Then
                                            aWorkCur(0) = 1
                                            nHaiCode = 1
                                        End If
                                        ' Parts 4 to 23 are ascending thresholds. The first one at
                                        ' or above the value, at position k, gives code Disp part
                                        ' k + 1 and quantity vQuite / part 1. For example,
                                        ' thresholds 10 and 20 with value 15 use Disp part 3, and
                                        ' vQuite 100 with part 1 of 40 gives 2.5.
                                        For nCnt2 = 1 To 20
                                            If aWorkCur(0) <= Val(ModuleSpeProc.ChooseData(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Number")), nCnt2 + 3)) Then
                                                sSearch2 = ModuleSpeProc.ChooseData(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Disp")), 1) + sSearch2
                                                aValWork.Code(nCnt3) = ModuleSpeProc.ChooseData(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Disp")), nCnt2 + 1)
                                                aValWork.Quantity(nCnt3) = ModuleProc.ThatsNullCur(ModuleSpeProc.RoundCur2(ModuleProc.ThatsNullCur(aVal.vQuite, 0) / ModuleProc.ThatsNullCur(ModuleSpeProc.ChooseData(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Number")), 1), 0), 2), 0)
                                                Exit For
                                            End If
                                        Next
                                        If Len(aVal.vStand2) = 0 Then
                                            aVal.vStand2 = sSearch2
                                        ElseIf InStr(aVal.vStand2, sSearch2) = 0 Then
                                            aVal.vStand2 = sSearch2 & " " & aVal.vStand2
                                        End If
                                        sSearch2 = ""
                                    Case "112"
                                        ' Action 112 reads the value between the header's Disp
                                        ' markers 1 and 2, with the end searched from the start.
                                        ' When the end is missing or not after the start, the
                                        ' value is 0.
                                        nStartPos = InStr(sAutoCalcCondition, ModuleSpeProc.ChooseData(sPlantDisp, 1)) + Len(ModuleSpeProc.ChooseData(sPlantDisp, 1))
                                        nEndPos = InStr(nStartPos, sAutoCalcCondition, ModuleSpeProc.ChooseData(sPlantDisp, 2))
                                        If nEndPos > nStartPos Then aWorkCur(0) = ModuleProc.ThatsNullCur(Mid(sAutoCalcCondition, nStartPos, nEndPos - nStartPos), 0) Else aWorkCur(0) = 0
                                        ' The label is tag-list part 1, then the value, then part
                                        ' 2.
                                        sSearch2 = ModuleSpeProc.ChooseData(sSearch2, 1) & aWorkCur(0) & ModuleSpeProc.ChooseData(sSearch2, 2)
                                    Case "113"
                                        ' Action 113 reads a second value the same way into
                                        ' aWorkCur(1), for use by 114.
                                        nStartPos = InStr(sAutoCalcCondition, ModuleSpeProc.ChooseData(sPlantDisp, 1)) + Len(ModuleSpeProc.ChooseData(sPlantDisp, 1))
                                        nEndPos = InStr(nStartPos, sAutoCalcCondition, ModuleSpeProc.ChooseData(sPlantDisp, 2))
                                        If nEndPos > nStartPos Then aWorkCur(1) = ModuleProc.ThatsNullCur(Mid(sAutoCalcCondition, nStartPos, nEndPos - nStartPos), 0) Else aWorkCur(1) = 0
                                        sSearch2 = ModuleSpeProc.ChooseData(sSearch2, 1) & aWorkCur(1) & ModuleSpeProc.ChooseData(sSearch2, 2)
                                    Case "114"
                                        aWorkCur(2) = ModuleProc.ThatsNullCur(ModuleSpeProc.ChooseData(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Number")), 1), 0)
                                        ' Action 114 uses the 112 and 113 values: vQuite 100 with
                                        ' values 3 and 2 and part 1 of 0.5 gives 250. nHaiType
                                        ' becomes 30200, and CheckValWorkQuant is skipped.
                                        aValWork.Quantity(nCnt3) = ModuleProc.ThatsNullCur(ModuleSpeProc.RoundCur2(ModuleProc.ThatsNullCur(aVal.vQuite, 0) * (aWorkCur(0) + aWorkCur(1)) * aWorkCur(2), 4), 0)
                                        nHaiType = CInt(aWorkCur(0) * 10000 + aWorkCur(1) * 100)
                                        aHaiCodeSgn = True
                                    Case "999"
                                        ' Action 999 clears the label so that nothing is added to
                                        ' vStand2.
                                        sSearch2 = ""
                                    Case Else
                                End Select
                                ' The label is appended to vStand2 unless it is already there. An
                                ' empty label never changes a non-empty vStand2, since InStr finds
                                ' the empty text.
                                If Len(ModuleSpeProc.ChooseData(ModuleProc.ThatsNull(aTable.Rows(nCnt)("Number")), 2)) > 0 Then
                                    If Len(aVal.vStand2) = 0 Then
                                        aVal.vStand2 = sSearch2
                                    ElseIf InStr(aVal.vStand2, sSearch2) = 0 Then
                                        aVal.vStand2 = aVal.vStand2 & " " & sSearch2
                                    End If
                                End If
                                ' Each applied rule row sets bit nWorkFlag, e.g. 2 for the first
                                ' rule row and 8 for the third. Skipped rows jump past this step.
                                nHaiCode = CInt(nHaiCode + 2 ^ nWorkFlag)
                            End If
EntryNextContinue:          '2018.2.14
                        End If
                    End If
                Next
            End If
        End Using
        aTableCOL.Dispose()
        aTableCOL = Nothing
        ' 999 marks that the last item line has not been found yet.
        nMakeFlag = 999
        '空白行 20160218
        For nCnt = 39 To 0 Step -1
            aValWork.ID(nCnt) = nCnt + 1
            If nMakeFlag = 999 Then
                If Len(aValWork.Code(nCnt)) >= 15 Then
                    nMakeFlag = nCnt
                ElseIf Left(aValWork.Code(nCnt), gnCodeKeta積算資料) > "0000002000" Then
                    nMakeFlag = nCnt
                Else
                    Select Case aValWork.Code(nCnt)
                        Case gtCriCodeRange.ZappiKenchikuOther, gtCriCodeRange.ZappiKenchikuJyumoku, gtCriCodeRange.ZappiKenchikuRoumu, gtCriCodeRange.ZappiKenchikuNotRoumu
                            nMakeFlag = nCnt
                        Case Else
                    End Select
                End If
            End If
        Next
        ' The cap keeps the inserted pattern lines within the arrays; with no item line found, 999
        ' is cut to 37.
        If nMakeFlag > 37 Then nMakeFlag = 37

        ' Each of flags 2 to 8 adds a pattern line after the insertion point, coded flag + 2 in
        ' ten digits. Flag 8 gives "0000000010", which the market adjustment step below looks for.
        For nCnt = 2 To 8
            If aPaternFlag(nCnt) = True Then
                '項目を入れる
                For nCnt4 As Integer = 39 To nMakeFlag + 1 Step -1
                    aValWork.Zappi(nCnt4 + 1) = aValWork.Zappi(nCnt4)
                    aValWork.Code(nCnt4 + 1) = aValWork.Code(nCnt4)
                    aValWork.Quantity(nCnt4 + 1) = aValWork.Quantity(nCnt4)
                    aValWork.OutLine(nCnt4 + 1) = aValWork.OutLine(nCnt4)
                Next
                aValWork.Zappi(nMakeFlag + 1) = ""
                aValWork.Code(nMakeFlag + 1) = ModuleSpeProc.FormatPaddingZero(nCnt + 2, "0000000000")
                aValWork.Quantity(nMakeFlag + 1) = 1
                aValWork.OutLine(nMakeFlag + 1) = ""
                nMakeFlag = nMakeFlag + 1
            End If
        Next
        ' Three one-line shifts open the slots for the closing lines.
        If nMakeFlag > 38 Then nMakeFlag = 38
        For nCnt = 1 To 3
            '項目を入れる
            For nCnt4 As Integer = 39 To nMakeFlag + 1 Step -1
                aValWork.Zappi(nCnt4 + 1) = aValWork.Zappi(nCnt4)
                aValWork.Code(nCnt4 + 1) = aValWork.Code(nCnt4)
                aValWork.Quantity(nCnt4 + 1) = aValWork.Quantity(nCnt4)
                aValWork.OutLine(nCnt4 + 1) = aValWork.OutLine(nCnt4)
            Next
        Next

        ' The closing lines are 諸雑費 (only when no 31 or 32 row added a rate line), then 計1 and
        ' 空白行, all directly after the insertion point.
        nWorkFlag = 1
        If aZappiFlag = False Then
            aValWork.Zappi(nMakeFlag + nWorkFlag) = ""
            aValWork.Code(nMakeFlag + nWorkFlag) = gtCriCodeRange.諸雑費
            aValWork.Quantity(nMakeFlag + nWorkFlag) = 1
            aValWork.OutLine(nMakeFlag + nWorkFlag) = ""
            nWorkFlag = nWorkFlag + 1
        End If
        aValWork.Zappi(nMakeFlag + nWorkFlag) = ""
        aValWork.Code(nMakeFlag + nWorkFlag) = gtCriCodeRange.計1
        aValWork.Quantity(nMakeFlag + nWorkFlag) = 0
        aValWork.OutLine(nMakeFlag + nWorkFlag) = ""
        nWorkFlag = nWorkFlag + 1
        aValWork.Zappi(nMakeFlag + nWorkFlag) = ""
        aValWork.Code(nMakeFlag + nWorkFlag) = gtCriCodeRange.空白行
        aValWork.Quantity(nMakeFlag + nWorkFlag) = 0
        aValWork.OutLine(nMakeFlag + nWorkFlag) = ""

        ' ValOneErase works on the finished lines before the code is derived.
        Call ValOneErase(False, aValWork)

        sValTable = "Val" & Left(BwkCode, 3)

        ' With no nHaiType, nHaiCode is zero-padded to the pattern's width, so the code reaches
        ' gnCodeKeta代価表SpeMadeMin characters. Otherwise six digits of nHaiType come first, and
        ' nHaiCode is padded to 29 minus the base length, taken before appending. For example,
        ' base length 12 with 1700 and 24 gives "001700" and 17 digits.
        If nHaiType = 0 Then
            BwkCode = BwkCode & ModuleSpeProc.FormatPaddingZero(nHaiCode, New String("0"c, gnCodeKeta代価表SpeMadeMin - Len(BwkCode)))
        Else
            BwkCode = BwkCode & ModuleSpeProc.FormatPaddingZero(nHaiType, "000000") & ModuleSpeProc.FormatPaddingZero(nHaiCode, New String("0"c, 29 - Len(BwkCode)))
        End If
        ' An existing record under the derived code keeps its non-empty JPer, so a rebuild does
        ' not reset the rate.
        wStr = "Select JPer FROM " & sValTable & " WHERE Code='" & Replace(BwkCode, "'", "''") & "';"
        Using aTable As DataTable = gclsDbVal.DataTable(wStr)
            If Not aTable Is Nothing AndAlso aTable.Rows.Count > 0 Then
                If Len(ModuleProc.ThatsNull(aTable.Rows(0).Item(0))) > 0 Then
                    aVal.ProcessRate = ModuleProc.ThatsNullCur(aTable.Rows(0).Item(0), 0)
                End If

                'Val**s読み込み(机積内訳）
                aQuantity2Flag = False
                wStr = "SELECT [ID],[Code],[Quantity2] FROM  " & sValTable & "s WHERE ValCode = '" & Replace(BwkCode, "'", "''") & "' ORDER BY [ID];"
                Using aTable2 As DataTable = gclsDbVal.DataTable(wStr)
                    If Not aTable2 Is Nothing AndAlso aTable2.Rows.Count > 0 Then
                        For nCnt = 0 To aTable2.Rows.Count - 1
                            ' Quantity2 values of the existing record go back to the line of
                            ' their ID (position + 1). They are written back only when at least
                            ' one is positive.
                            If ModuleProc.ThatsNullCur(aTable2.Rows(nCnt)("Quantity2"), 0) > 0 Then
                                aQuantity2Flag = True
                                aValWork.Quantity2(ModuleProc.ThatsNullInt(aTable2.Rows(nCnt)("ID"), 0) - 1) = ModuleProc.ThatsNullCur(aTable2.Rows(nCnt)("Quantity2"), 0)
                            End If
                        Next
                    End If
                End Using
            End If
        End Using
        If aHaiCodeSgn = False Then
            ' CheckValWorkQuant adjusts the lines unless the Kind starts with "09" or rule 114
            ' applied.
            Call CheckValWorkQuant(aValWork)
            'aValWork（計8が存在する）
        End If
        For nCnt = 0 To 39
            ' "0000000010" is the pattern line added for slot 8.
            If aValWork.Code(nCnt) = "0000000010" Then aWorkFlag = True
        Next
        If aWorkFlag = True Then
            Dim aStr As String()
            ' Slot 8 moves to a new field at the end tagged with the MarketAdjustment code. For
            ' example, with eight fields the eighth becomes "0.00", its value reappears as a ninth
            ' "value;code" field, and lines with Zappi "8" point to 9.
            aStr = aVal.Zappi.Split(CChar(","))
            Dim aStr1 As String = ""
            Dim aStr2 As String = ""
            Dim aStr3 As String = ""
            For nCnt = 0 To aStr.Length - 1
                Select Case nCnt
                    Case 0
                        aStr1 = aStr1 & "," & aStr(nCnt)
                        aStr3 = aStr(nCnt)
                    Case 7
                        aStr1 = aStr1 & "," & "0.00"
                        aStr2 = aStr(nCnt)
                    Case Else
                        aStr1 = aStr1 & "," & aStr(nCnt)
                End Select
            Next
            aVal.Zappi = aStr1.Substring(1) & "," & aStr2 & ";" & gtCriCodeRange.MarketAdjustment
            For nCnt = 0 To 39
                If aValWork.Code(nCnt) = "0000000010" Then aValWork.Code(nCnt) = gtCriCodeRange.MarketAdjustment
                If aValWork.Zappi(nCnt) = "8" Then aValWork.Zappi(nCnt) = CStr(aStr.Length + 1)
            Next
            ' When slot 1 is zero or not numeric, the first 諸雑費 line is removed and the lines
            ' below move up.
            If ModuleProc.ThatsNullNum(aStr3, 0) = 0 Then
                For nCnt = 0 To 39
                    If aValWork.Code(nCnt) = gtCriCodeRange.諸雑費 Then
                        For nCnt2 = nCnt + 1 To 39
                            aValWork.Code(nCnt2 - 1) = aValWork.Code(nCnt2)
                            aValWork.Zappi(nCnt2 - 1) = aValWork.Zappi(nCnt2)
                            aValWork.Quantity(nCnt2 - 1) = aValWork.Quantity(nCnt2)
                            aValWork.Quantity2(nCnt2 - 1) = aValWork.Quantity2(nCnt2)
                            aValWork.OutLine(nCnt2 - 1) = aValWork.OutLine(nCnt2)
                        Next
                        aValWork.Code(39) = ""
                        aValWork.Zappi(39) = ""
                        ' Assigning Nothing gives the last quantities the value 0.
                        aValWork.Quantity(39) = Nothing
                        aValWork.Quantity2(39) = Nothing
                        aValWork.OutLine(39) = ""
                        Exit For
                    End If
                Next
            End If
        End If


        ' The delete and the insert run in one transaction, so a rerun with the same inputs
        ' replaces the record under the same code. Errors skipped while building the lines
        ' are cleared first, so only a failed write below rolls the record back.
        Err.Clear()
        Call gclsDbVal.BeginTrans()
        ' The old header under the derived code is deleted before the insert, so a rebuild never
        ' leaves two headers.
        Call gclsDbVal.Execute("DELETE * FROM " & sValTable & " WHERE Code = '" & Replace(BwkCode, "'", "''") & "';")
        Call gclsDbVal.AddNew(sValTable)
        Call gclsDbVal.AddData("Special", "")
        Call gclsDbVal.AddData("Code", BwkCode)
        Call gclsDbVal.AddData("vName", aVal.vName)
        Call gclsDbVal.AddData("vStand", aVal.vStand)
        Call gclsDbVal.AddData("vQuite", aVal.vQuite)
        Call gclsDbVal.AddData("vUnit", aVal.vUnit)
        Call gclsDbVal.AddData("Zappi", aVal.Zappi)
        Call gclsDbVal.AddData("outLine", aVal.OutLine)
        Call gclsDbVal.AddData("ReCode", aVal.ReCode)
        Call gclsDbVal.AddData("UserCode", aVal.UserCode)
        Call gclsDbVal.AddData("Reference", aVal.Reference)
        Call gclsDbVal.AddData("MakeDay", aVal.MakeDay)
        Call gclsDbVal.AddData("Search1", aVal.Search1)
        Call gclsDbVal.AddData("Search2", aVal.Search2)
        Call gclsDbVal.AddData("Search3", aVal.Search3)
        Call gclsDbVal.AddData("vStand2", aVal.vStand2)
        Call gclsDbVal.AddData("Message1", aVal.Message1)
        Call gclsDbVal.AddData("Message2", aVal.Message2)
        ' A negative rate is stored as empty text.
        Call gclsDbVal.AddData("Jper", IIf((aVal.ProcessRate >= 0), aVal.ProcessRate, ""))   '2020.01.14はここが呼ばれない
        Call gclsDbVal.AddUpdate()

        ' All old lines go, and every line with a code is written with its ID. Empty lines are
        ' skipped, and Quantity2 is written only when an earlier record had positive values.
        Call gclsDbVal.Execute("DELETE * FROM " & sValTable & "s WHERE ValCode = '" & Replace(BwkCode, "'", "''") & "';")
        For nCnt = 0 To 39
            If aValWork.Code(nCnt).Length > 0 Then
                Call gclsDbVal.AddNew(sValTable & "s")
                Call gclsDbVal.AddData("ValCode", BwkCode)
                Call gclsDbVal.AddData("Zappi", aValWork.Zappi(nCnt))
                Call gclsDbVal.AddData("ID", aValWork.ID(nCnt))
                Call gclsDbVal.AddData("Code", aValWork.Code(nCnt))
                Call gclsDbVal.AddData("Quantity", aValWork.Quantity(nCnt))
                Call gclsDbVal.AddData("OutLine", aValWork.OutLine(nCnt))
                If aQuantity2Flag = True Then
                    Call gclsDbVal.AddData("Quantity2", aValWork.Quantity2(nCnt))
                End If
                Call gclsDbVal.AddUpdate()
            End If
        Next

        ' A failed delete or insert keeps the old record and returns "-1".
        If Err.Number <> 0 Then
            Call gclsDbVal.RollbackTrans()
            GoTo ErrExit
        End If
        Call gclsDbVal.CommitTrans()
        ' On success the derived code is returned; aVal.Code takes it as well.
        aVal.Code = BwkCode
        MakePlantValData = BwkCode
        Exit Function
' Reached only from a failed write after the rollback; it returns "-1".
ErrExit:
        Err.Clear()
        MakePlantValData = "-1"
        Exit Function
    End Function

End Module
