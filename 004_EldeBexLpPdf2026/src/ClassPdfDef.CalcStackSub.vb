' Evaluates one compiled expression for the PDF definition and returns its value. vStackValue
' holds tokens in postfix order, and CalcStackSub runs them against a local value stack, returning
' whatever is left at the bottom. Operands come from literals, named constants, the current text
' item's position, text and context passed in by the caller, and class state such as the
' horizontal-line arrays, the previous report ID and the matrix object. Operators take their
' arguments from the top of the stack and write the result into the lowest argument slot. Besides
' the return value, INAREA can lower cXMin and cYMin and fill sInArea, which the caller receives
' through ByRef. Errors are trapped with On Error Resume Next and reported through ShowError once
' the loop ends.
Imports System.Math

Partial Friend Class ClassPdfDef

    ''' <summary>
    ''' vStackValue is read as a two-row array: row 0 is the token kind (NUM, STR, CONST, BOOL,
    ''' VALUE, PROC) and row 1 its text. Most parameters are ByRef, so the nested call for comma
    ''' lists and the INAREA operator can change the caller's cXMin, cYMin and sInArea directly.
    ''' cRowHeight and cBaseY1 are ByVal and only read.
    ''' </summary>
    Private Function CalcStackSub(ByRef vStackValue As Object, ByRef sConText As String, ByRef vConValue As Object, ByRef cXMin As Decimal, ByRef cYMin As Decimal, ByRef cX1S As Decimal, ByRef cY1S As Decimal, ByRef sText As String, ByRef cX1 As Decimal, ByRef cY1 As Decimal, ByRef cTfs As Decimal, ByRef sInArea As String, cRowHeight As Decimal, cBaseY1 As Decimal, ByRef sConTextLine As String, ByRef cConTextLineY As Decimal, ByRef lCurrentPage As Integer, ByRef clsMatrix As ClassAnalyzeAsGrid, ByRef sConTextLineWithY As String) As Object
        ' Records whether the most recent coordinate operand came from XS/YS (True) or XZ/YZ
        ' (False). INAREA reads it to choose the S or Z prefix of sInArea.
        Dim bInAreaIsS As Boolean = False
        Dim vOprStack() As Object
        Dim vTmp As Object
        Dim aSplit() As String
        ' Stack depth, which is also the index of the next free slot; the top value sits at
        ' lBackUpGStack - 1.
        Dim lBackUpGStack As Integer
        Dim I As Integer
        Dim J As Integer
        Dim M As Integer
        Dim lIndex As Integer
        '類別
        Dim sType As String = ""
        Dim sCode As String = ""

        ' With Resume Next a failing statement, such as a type mismatch or an index out of range,
        ' is skipped and the loop carries on. Err.Number keeps the error so the check after the
        ' loop can still report it.
        On Error Resume Next

        ' Cleared first so it stays empty when no INAREA operator runs.
        sInArea = ""
        lBackUpGStack = 0
        ' One slot per token is enough for every token except comma lists, because each other
        ' token adds at most one value net.
        ReDim vOprStack(UBound(vStackValue, 2))
        For I = 0 To UBound(vStackValue, 2) - 1
            Select Case vStackValue(0, I)
                Case "NUM"        '数値
                    ' A NUM token with commas pushes each part as its own value. For 10,20 the
                    ' stack gets 10 then 20, and the depth rises by two.
                    If InStr(CType(vStackValue(1, I), String), ",") Then
                        aSplit = Split(CType(vStackValue(1, I), String), ",")
                        ' Adds one extra slot because a single token now occupies more than one
                        ' entry.
                        ReDim Preserve vOprStack(UBound(vOprStack, 1) + 1)
                        For M = 0 To UBound(aSplit, 1)
                            If IsNumeric(aSplit(M)) Then
                                ' Numeric parts are stored through ThatsNullNum with 0 as the
                                ' default.
                                vOprStack(lBackUpGStack) = ThatsNullNum(aSplit(M), 0)
                            Else
                                ' A non-numeric part goes to a nested CalcStackSub call, with
                                ' sInArea passed as an empty string. The other ByRef arguments are
                                ' shared with that call by reference.
                                vTmp = CalcStackSub(aSplit(M), sConText, vConValue, cXMin, cYMin, cX1S, cY1S, sText, cX1, cY1, cTfs, "", cRowHeight, cBaseY1, sConTextLine, cConTextLineY, lCurrentPage, clsMatrix, sConTextLineWithY)
                                vOprStack(lBackUpGStack) = ThatsNullNum(aSplit(M), 0)
                            End If
                            lBackUpGStack = lBackUpGStack + 1
                        Next M
                        aSplit = Nothing
                    Else
                        ' A plain NUM goes through ThatsNullNum without a default argument.
                        vOprStack(lBackUpGStack) = ThatsNullNum(vStackValue(1, I))
                        lBackUpGStack = lBackUpGStack + 1
                    End If

                Case "STR"    '文字列
                    vOprStack(lBackUpGStack) = CType(vStackValue(1, I), String)
                    ' Mid from position 2 for Len - 2 characters drops the first and last
                    ' character of the literal, so a five-character token yields its middle three.
                    vOprStack(lBackUpGStack) = Mid(CType(vOprStack(lBackUpGStack), String), 2, Len(vOprStack(lBackUpGStack)) - 2)
                    lBackUpGStack = lBackUpGStack + 1

                Case "CONST" '定数
                    ' SplitStackValue fills sType and sCode from the token text. sType selects the
                    ' constant table and sCode selects the entry.
                    Call SplitStackValue(vStackValue(1, I), sType, sCode)
                    Select Case sType
                        Case "REP"
                            ' REP codes are looked up by sCode in the first element of mcoToId.
                            vOprStack(lBackUpGStack) = mcoToId(0)(sCode)

                        Case "MUSI"
                            Select Case sCode
                                Case "NONE"
                                    vOprStack(lBackUpGStack) = mlMUSI_NONE
                                Case "ONTHIS"
                                    vOprStack(lBackUpGStack) = mlMUSI_ON_THIS
                                Case "ONUNDER"
                                    vOprStack(lBackUpGStack) = mlMUSI_ON_UNDER
                                Case "ONTHISUNDER"
                                    vOprStack(lBackUpGStack) = 3
                                Case "OFFTHIS"
                                    vOprStack(lBackUpGStack) = mlMUSI_OFF_THIS
                                Case "OFFUNDER"
                                    vOprStack(lBackUpGStack) = mlMUSI_OFF_UNDER
                                Case "OFFTHISUNDER"
                                    vOprStack(lBackUpGStack) = 12
                                Case "ONTHISFIRST"
                                    vOprStack(lBackUpGStack) = mlMUSI_ON_THIS_FIRST
                                Case "ONTHISJYOKEN"
                                    vOprStack(lBackUpGStack) = mlMUSI_ON_THIS_JYOKEN
                                Case Else
                                    ' An unknown MUSI code is reported, but the depth still rises
                                    ' at the end of the CONST branch, leaving that slot with
                                    ' whatever it already held.
                                    Call ShowError()
                            End Select

                        Case "SPECIAL"
                            vOprStack(lBackUpGStack) = sCode

                        Case "C"
                            Select Case sCode
                                Case "CRLF"
                                    ' C codes push a CRLF pair, a comma, a tab or a space as
                                    ' strings; EMPTY pushes Nothing rather than a string.
                                    vOprStack(lBackUpGStack) = vbCrLf
                                Case "KANMA"
                                    vOprStack(lBackUpGStack) = ","
                                Case "TAB"
                                    vOprStack(lBackUpGStack) = vbTab
                                Case "SPACE"
                                    vOprStack(lBackUpGStack) = " "
                                Case "EMPTY"
                                    vOprStack(lBackUpGStack) = Nothing
                                Case Else
                                    Call ShowError()
                            End Select

                        '改ヘッダの行位置
                        Case "BODYDELIMITER"
                            ' Each header-row position code maps to a fixed integer from 0 to 4,
                            ' with NONE as 0.
                            Select Case sCode
                                Case "HEADTOP"
                                    vOprStack(lBackUpGStack) = 1
                                Case "HEADEND"
                                    vOprStack(lBackUpGStack) = 2
                                Case "HEADTOPTHIS"
                                    vOprStack(lBackUpGStack) = 3
                                Case "HEADENDNEXT"
                                    vOprStack(lBackUpGStack) = 4
                                Case "NONE"
                                    vOprStack(lBackUpGStack) = 0
                                Case Else
                                    Call ShowError()
                            End Select
                        Case Else
                            Call ShowError()
                    End Select
                    ' Every CONST token pushes exactly one slot, even after ShowError was called
                    ' for an unknown type or code.
                    lBackUpGStack = lBackUpGStack + 1

                Case "BOOL" 'Boolean
                    ' CType to Boolean converts the token text by VB string rules, such as True or
                    ' False.
                    vOprStack(lBackUpGStack) = CType(vStackValue(1, I), Boolean)
                    lBackUpGStack = lBackUpGStack + 1

                Case "VALUE" '文字列
                    Select Case vStackValue(1, I)
                        Case "TEXTCON"
                            ' Appends sText to the accumulated context text without any separator.
                            vOprStack(lBackUpGStack) = sConText & sText
                        Case "TEXTCONLINE"
                            ' The current item joins the line context directly when it sits on the
                            ' same Y as that line or when cConTextLineY is -999; otherwise a line
                            ' break separates them. With sConTextLine AB, sText C, cY1 100 and
                            ' cConTextLineY 90, the result is AB, a CRLF, then C.
                            If cY1 = cConTextLineY OrElse cConTextLineY = -999 Then
                                vOprStack(lBackUpGStack) = sConTextLine & sText
                            Else
                                vOprStack(lBackUpGStack) = sConTextLine & vbCrLf & sText
                            End If
                        Case "TEXTCONLINEWITHY" 'タグ付データ
                            ' Appends a line holding the current X and Y, comma-separated, after
                            ' the tagged context.
                            vOprStack(lBackUpGStack) = sConTextLineWithY & vbCrLf & ThatsNull(cX1) & "," & ThatsNull(cY1)
                        Case "VALUECON"
                            vOprStack(lBackUpGStack) = vConValue
                        Case "XZ"
                            vOprStack(lBackUpGStack) = cX1
                            ' XZ/YZ push the current coordinates and XS/YS push the alternative
                            ' ones. Each also sets bInAreaIsS, and the last one pushed before
                            ' INAREA decides the prefix INAREA writes.
                            bInAreaIsS = False
                        Case "XS"
                            vOprStack(lBackUpGStack) = cX1S
                            bInAreaIsS = True
                        Case "YZ"
                            vOprStack(lBackUpGStack) = cY1
                            bInAreaIsS = False
                        Case "YS"
                            vOprStack(lBackUpGStack) = cY1S
                            bInAreaIsS = True
                        Case "XMIN"
                            vOprStack(lBackUpGStack) = cXMin
                        Case "YMIN"
                            vOprStack(lBackUpGStack) = cYMin
                        Case "TEXT"
                            vOprStack(lBackUpGStack) = sText
                        Case "TFS"
                            vOprStack(lBackUpGStack) = cTfs
                        ' A cRowHeight of 0 or more is used as given; -1 or lower falls back to
                        ' GetRowHeightFromHorizontalLine with the current Y and the base line Y.
                        Case "ROWHEIGHT"
                            '指定があればその値を設定する
                            If cRowHeight > -1 Then
                                vOprStack(lBackUpGStack) = cRowHeight
                            Else
                                '指定がnoneならば、基準線との差
                                vOprStack(lBackUpGStack) = GetRowHeightFromHorizontalLine(cY1, cBaseY1)
                            End If

                        ' The string range covers every token that sorts between LINE0X and
                        ' LINE9Y. LINE1X alone returns mcRowFromHorizontalLineX. For any other
                        ' token, the index is read with Val from CutLeftStr(token, 4); Val stops
                        ' at the first non-digit. That index is one-based into
                        ' mcRowFromHorizontalLineY, so index 1 gives element 0.
                        Case "LINE0X" To "LINE9Y" '水平線座標
                            If vStackValue(1, I) = "LINE1X" Then
                                vOprStack(lBackUpGStack) = mcRowFromHorizontalLineX
                            Else
                                Dim Idx As Integer = Val(CutLeftStr(vStackValue(1, I), 4))
                                ' An index of 999 selects the last element of
                                ' mcRowFromHorizontalLineY, whatever its length.
                                If Idx <> 999 Then
                                    vOprStack(lBackUpGStack) = mcRowFromHorizontalLineY(Idx - 1)
                                Else
                                    vOprStack(lBackUpGStack) = mcRowFromHorizontalLineY(UBound(mcRowFromHorizontalLineY, 1))
                                End If
                            End If
                        Case "PAGENUMBER"
                            vOprStack(lBackUpGStack) = lCurrentPage
                        Case "GETBEFOREPAGEREPORTID"
                            ' mePreviousReportId is class state, so this value depends on what
                            ' earlier processing stored there.
                            vOprStack(lBackUpGStack) = mePreviousReportId
                        Case Else
                            ' VALUE tokens not matched above carry a type and a code, split the
                            ' same way as CONST tokens.
                            Call SplitStackValue(vStackValue(1, I), sType, sCode)
                            Select Case sType
                                ' For MATRIXCOL, the column number is converted with ThatsNullNum
                                ' before GetColData. MATRIXCOLRANGE instead passes the code text
                                ' unchanged to GetColDataRange.
                                Case "MATRIXCOL"
                                    'sCode 列タイトル「商品コード」
                                    vOprStack(lBackUpGStack) = clsMatrix.GetColData(ThatsNullNum(sCode))
                                Case "MATRIXCOLRANGE"
                                    'sCode 列タイトル「1234」
                                    vOprStack(lBackUpGStack) = clsMatrix.GetColDataRange(sCode)
                                ' Unknown report codes give erepNone instead of calling ShowError,
                                ' unlike the other code tables.
                                Case "REPORTID"
                                    Select Case sCode
                                        Case "COVER"
                                            vOprStack(lBackUpGStack) = EnumReport.erepCover
                                        Case "KUTIWAKE"
                                            vOprStack(lBackUpGStack) = EnumReport.erepKutiwake
                                        Case "UTIWAKE"
                                            vOprStack(lBackUpGStack) = EnumReport.erepUtiwake
                                        Case "MEISAI"
                                            vOprStack(lBackUpGStack) = EnumReport.erepMeisai
                                        Case "DAIKA1"
                                            vOprStack(lBackUpGStack) = EnumReport.erepDaika1
                                        Case "DAIKA2"
                                            vOprStack(lBackUpGStack) = EnumReport.erepDaika2
                                        Case "DAIKA3"
                                            vOprStack(lBackUpGStack) = EnumReport.erepDaika3
                                        Case "DAIKA4"
                                            vOprStack(lBackUpGStack) = EnumReport.erepDaika4
                                        Case "DAIKA5"
                                            vOprStack(lBackUpGStack) = EnumReport.erepDaika5
                                        Case "DAIKA6"
                                            vOprStack(lBackUpGStack) = EnumReport.erepDaika6
                                        Case "DAIKA7"
                                            vOprStack(lBackUpGStack) = EnumReport.erepDaika7
                                        Case "DAIKA8"
                                            vOprStack(lBackUpGStack) = EnumReport.erepDaika8
                                        Case "DAIKA9"
                                            vOprStack(lBackUpGStack) = EnumReport.erepDaika9
                                        Case Else
                                            vOprStack(lBackUpGStack) = EnumReport.erepNone
                                    End Select
                                Case Else
                                    Call ShowError()
                            End Select
                    End Select
                    ' As with CONST, each VALUE token pushes exactly one slot.
                    lBackUpGStack = lBackUpGStack + 1

                ' Operators read their arguments from the top of the stack, write the result into
                ' the lowest argument slot, and lower the depth by the argument count minus one.
                ' For a stack holding 5 and 3, the minus operator leaves 2 in slot 0 and depth 1.
                Case "PROC"   '命令
                    Select Case vStackValue(1, I)
                        ' The slots are Object, so And and Or are late bound: Boolean operands
                        ' give logical results, integer operands give bitwise ones, and both sides
                        ' are always evaluated.
                        Case "AND"
                            vOprStack(lBackUpGStack - 2) = vOprStack(lBackUpGStack - 2) And vOprStack(lBackUpGStack - 1)
                            lBackUpGStack = lBackUpGStack - 1
                        Case "OR"
                            vOprStack(lBackUpGStack - 2) = vOprStack(lBackUpGStack - 2) Or vOprStack(lBackUpGStack - 1)
                            lBackUpGStack = lBackUpGStack - 1
                        Case "NOT"
                            vOprStack(lBackUpGStack - 1) = Not vOprStack(lBackUpGStack - 1)
                        Case "="
                            ' Comparisons are late bound too, so the result depends on the runtime
                            ' types; two strings compare as strings even when they hold digits.
                            vOprStack(lBackUpGStack - 2) = (vOprStack(lBackUpGStack - 2) = vOprStack(lBackUpGStack - 1))
                            lBackUpGStack = lBackUpGStack - 1
                        Case "<>"
                            vOprStack(lBackUpGStack - 2) = (vOprStack(lBackUpGStack - 2) <> vOprStack(lBackUpGStack - 1))
                            lBackUpGStack = lBackUpGStack - 1
                        Case "<"
                            vOprStack(lBackUpGStack - 2) = (vOprStack(lBackUpGStack - 2) < vOprStack(lBackUpGStack - 1))
                            lBackUpGStack = lBackUpGStack - 1
                        Case "<="
                            vOprStack(lBackUpGStack - 2) = (vOprStack(lBackUpGStack - 2) <= vOprStack(lBackUpGStack - 1))
                            lBackUpGStack = lBackUpGStack - 1
                        Case ">"
                            vOprStack(lBackUpGStack - 2) = (vOprStack(lBackUpGStack - 2) > vOprStack(lBackUpGStack - 1))
                            lBackUpGStack = lBackUpGStack - 1
                        Case ">="
                            vOprStack(lBackUpGStack - 2) = (vOprStack(lBackUpGStack - 2) >= vOprStack(lBackUpGStack - 1))
                            lBackUpGStack = lBackUpGStack - 1
                        Case "BETWEEN"
                            ' BETWEEN takes a value, a low bound and a high bound, inclusive at
                            ' both ends. The values 5, 1, 10 give True, and the depth drops by
                            ' two.
                            vTmp = False
                            If vOprStack(lBackUpGStack - 3) >= vOprStack(lBackUpGStack - 2) Then
                                If vOprStack(lBackUpGStack - 3) <= vOprStack(lBackUpGStack - 1) Then
                                    vTmp = True
                                End If
                            End If
                            vOprStack(lBackUpGStack - 3) = vTmp
                            lBackUpGStack = lBackUpGStack - 2
                        Case "LIKE"
                            ' Like uses VB pattern syntax, with the top value as the pattern.
                            vOprStack(lBackUpGStack - 2) = vOprStack(lBackUpGStack - 2) Like vOprStack(lBackUpGStack - 1)
                            lBackUpGStack = lBackUpGStack - 1
                        Case "+"
                            vOprStack(lBackUpGStack - 2) = vOprStack(lBackUpGStack - 2) + vOprStack(lBackUpGStack - 1)
                            lBackUpGStack = lBackUpGStack - 1
                        Case "-"
                            vOprStack(lBackUpGStack - 2) = vOprStack(lBackUpGStack - 2) - vOprStack(lBackUpGStack - 1)
                            lBackUpGStack = lBackUpGStack - 1
                        Case "*"
                            vOprStack(lBackUpGStack - 2) = vOprStack(lBackUpGStack - 2) * vOprStack(lBackUpGStack - 1)
                            lBackUpGStack = lBackUpGStack - 1
                        Case "/"
                            vOprStack(lBackUpGStack - 2) = vOprStack(lBackUpGStack - 2) / vOprStack(lBackUpGStack - 1)
                            lBackUpGStack = lBackUpGStack - 1
                        Case "MOD"
                            vOprStack(lBackUpGStack - 2) = vOprStack(lBackUpGStack - 2) Mod vOprStack(lBackUpGStack - 1)
                            lBackUpGStack = lBackUpGStack - 1
                        Case "&"
                            vOprStack(lBackUpGStack - 2) = vOprStack(lBackUpGStack - 2) & vOprStack(lBackUpGStack - 1)
                            lBackUpGStack = lBackUpGStack - 1
                        Case "INSTR"
                            vOprStack(lBackUpGStack - 2) = InStr(vOprStack(lBackUpGStack - 2), vOprStack(lBackUpGStack - 1)) > 0 '20200604 ※InstrはIntを返す。戻り値は開始インデックス 仮想リポートカスなしで不具合になった
                            lBackUpGStack = lBackUpGStack - 1
                        Case "INSTRREVN"
                            ' INSTRREVN keeps the numeric position, 0 when the text is absent,
                            ' unlike INSTR, which turns the position into a Boolean.
                            vOprStack(lBackUpGStack - 2) = InStrRev(vOprStack(lBackUpGStack - 2), vOprStack(lBackUpGStack - 1))
                            lBackUpGStack = lBackUpGStack - 1
                        Case "RIGHT"
                            ' A count of 0 or less yields an empty string instead of calling
                            ' Right.
                            If vOprStack(lBackUpGStack - 1) > 0 Then
                                vOprStack(lBackUpGStack - 2) = Right(vOprStack(lBackUpGStack - 2), vOprStack(lBackUpGStack - 1))
                            Else
                                vOprStack(lBackUpGStack - 2) = ""
                            End If
                            lBackUpGStack = lBackUpGStack - 1
                        Case "LEFT"
                            ' Same guard as RIGHT. LEFTB hands positive counts to CarefulLeftB.
                            If vOprStack(lBackUpGStack - 1) > 0 Then
                                vOprStack(lBackUpGStack - 2) = Left(vOprStack(lBackUpGStack - 2), vOprStack(lBackUpGStack - 1))
                            Else
                                vOprStack(lBackUpGStack - 2) = ""
                            End If
                            lBackUpGStack = lBackUpGStack - 1
                        Case "LEFTB"
                            If vOprStack(lBackUpGStack - 1) > 0 Then
                                vOprStack(lBackUpGStack - 2) = CarefulLeftB(vOprStack(lBackUpGStack - 2), vOprStack(lBackUpGStack - 1))
                            Else
                                vOprStack(lBackUpGStack - 2) = ""
                            End If
                            lBackUpGStack = lBackUpGStack - 1
                        Case "LEFTSPACECNT"
                            ' Unary functions replace the top value in place and leave the depth
                            ' unchanged.
                            vOprStack(lBackUpGStack - 1) = GetLeftSpaceCnt(vOprStack(lBackUpGStack - 1))
                        Case "RIGHTSPACECNT"
                            vOprStack(lBackUpGStack - 1) = GetRightSpaceCnt(vOprStack(lBackUpGStack - 1))
                        Case "LINECNT"
                            vOprStack(lBackUpGStack - 1) = GetLineCnt(vOprStack(lBackUpGStack - 1))
                        Case "LASTTEXTLINE"
                            vOprStack(lBackUpGStack - 1) = GetLastTextLine(vOprStack(lBackUpGStack - 1))
                        Case "FIRSTTEXTLINE"
                            vOprStack(lBackUpGStack - 1) = GetFirstTextLine(vOprStack(lBackUpGStack - 1))
                        Case "BELOWTEXTLINE"
                            vOprStack(lBackUpGStack - 2) = GetBelowTextLine(vOprStack(lBackUpGStack - 2), vOprStack(lBackUpGStack - 1))
                            lBackUpGStack = lBackUpGStack - 1
                        Case "NUMINTEXT"
                            vOprStack(lBackUpGStack - 1) = GetNumInText(vOprStack(lBackUpGStack - 1))
                        Case "TRIM"
                            vOprStack(lBackUpGStack - 1) = Trim(vOprStack(lBackUpGStack - 1))
                        Case "ATRIM"
                            vOprStack(lBackUpGStack - 1) = ATrim(vOprStack(lBackUpGStack - 1))
                        Case "LEN"
                            ' CStr runs first, so a number's length is that of its text form: 12.5
                            ' gives 4.
                            vOprStack(lBackUpGStack - 1) = Len(CStr(vOprStack(lBackUpGStack - 1)))
                        Case "REPLACE"
                            ' REPLACE takes the text, a search string and a replacement. When the
                            ' search string is absent the text stays as it was, and either way the
                            ' depth drops by two.
                            If InStr(vOprStack(lBackUpGStack - 3), vOprStack(lBackUpGStack - 2)) > 0 Then
                                vOprStack(lBackUpGStack - 3) = ReplaceText(vOprStack(lBackUpGStack - 3), vOprStack(lBackUpGStack - 2), vOprStack(lBackUpGStack - 1))
                            End If
                            lBackUpGStack = lBackUpGStack - 2
                        Case "ASC"
                            ' vbNarrow converts full-width characters to half-width; JIS below
                            ' does the reverse with vbWide.
                            vOprStack(lBackUpGStack - 1) = StrConv(vOprStack(lBackUpGStack - 1), vbNarrow)
                        Case "JIS"
                            vOprStack(lBackUpGStack - 1) = StrConv(vOprStack(lBackUpGStack - 1), vbWide)
                        Case "SPLIT"
                            ' SPLIT takes the text, a delimiter and a zero-based index: A-B-C with
                            ' - and 1 gives B. An index past the end raises an error, so the
                            ' assignment is skipped and the original text stays in that slot.
                            aSplit = Split(CStr(vOprStack(lBackUpGStack - 3)), CStr(vOprStack(lBackUpGStack - 2)))
                            vOprStack(lBackUpGStack - 3) = aSplit(ThatsNullNum(vOprStack(lBackUpGStack - 1), 0))
                            lBackUpGStack = lBackUpGStack - 2
                        Case "SPLITCRLF"
                            ' The text is split only when it holds a CR or an LF. Each LF becomes
                            ' a CR and then a doubled CR becomes one, so a CR LF pair ends as a
                            ' single CR before splitting: A, CRLF, B with index 1 gives B. Text
                            ' without a break is kept whole, whatever the index.
                            If InStr(CStr(vOprStack(lBackUpGStack - 2)), vbLf) > 0 OrElse InStr(CStr(vOprStack(lBackUpGStack - 2)), vbCr) > 0 Then
                                vOprStack(lBackUpGStack - 2) = ReplaceText(CStr(vOprStack(lBackUpGStack - 2)), vbLf, vbCr)
                                vOprStack(lBackUpGStack - 2) = ReplaceText(CStr(vOprStack(lBackUpGStack - 2)), vbCr & vbCr, vbCr)
                                aSplit = Split(CStr(vOprStack(lBackUpGStack - 2)), vbCr)
                                vOprStack(lBackUpGStack - 2) = aSplit(ThatsNullNum(vOprStack(lBackUpGStack - 1), 0))
                            End If
                            lBackUpGStack = lBackUpGStack - 1
                        Case "SPLITCRLF2" '改行がない場合区切り文字をspaceとして使う
                            If InStr(CStr(vOprStack(lBackUpGStack - 2)), vbLf) > 0 OrElse InStr(CStr(vOprStack(lBackUpGStack - 2)), vbCr) > 0 Then
                                vOprStack(lBackUpGStack - 2) = ReplaceText(CStr(vOprStack(lBackUpGStack - 2)), vbLf, vbCr)
                                vOprStack(lBackUpGStack - 2) = ReplaceText(CStr(vOprStack(lBackUpGStack - 2)), vbCr & vbCr, vbCr)
                                aSplit = Split(CStr(vOprStack(lBackUpGStack - 2)), vbCr)
                                vOprStack(lBackUpGStack - 2) = aSplit(ThatsNullNum(vOprStack(lBackUpGStack - 1), 0))
                            Else
                                ' Without a line break the text counts as one line: index 0 keeps
                                ' it and any higher index gives an empty string.
                                If ThatsNullNum(vOprStack(lBackUpGStack - 1), 0) > 0 Then
                                    vOprStack(lBackUpGStack - 2) = ""
                                End If
                            End If
                            lBackUpGStack = lBackUpGStack - 1
                        Case "JOIN2"
                            ' JOIN2 takes a, b and a separator, and puts the separator between
                            ' them: X, Y and - give X-Y.
                            vOprStack(lBackUpGStack - 3) = CStr(vOprStack(lBackUpGStack - 3)) & vOprStack(lBackUpGStack - 1) & CStr(vOprStack(lBackUpGStack - 2))
                            lBackUpGStack = lBackUpGStack - 2
                        Case "JOIN4"
                            ' JOIN4 takes four parts and then the separator, which is the top
                            ' value reused three times; the depth drops by four.
                            vOprStack(lBackUpGStack - 5) = CStr(vOprStack(lBackUpGStack - 5)) & vOprStack(lBackUpGStack - 1) & CStr(vOprStack(lBackUpGStack - 4)) & vOprStack(lBackUpGStack - 1) & CStr(vOprStack(lBackUpGStack - 3)) & vOprStack(lBackUpGStack - 1) & CType(vOprStack(lBackUpGStack - 2), String)
                            lBackUpGStack = lBackUpGStack - 4
                        Case "MULTIFORMAT"
                            ' MULTIFORMAT takes the text, a split delimiter, a join delimiter and
                            ' a format. Each part is read with ThatsNullNum (0 if not numeric),
                            ' formatted by FormatNumericDecimal, then rejoined with the join
                            ' delimiter. Empty text is left untouched, and the depth drops by
                            ' three either way.
                            If ThatsNull(vOprStack(lBackUpGStack - 4)).Length > 0 Then
                                aSplit = Split(vOprStack(lBackUpGStack - 4), vOprStack(lBackUpGStack - 3))
                                For M = 0 To UBound(aSplit, 1)
                                    aSplit(M) = FormatNumericDecimal(ThatsNullNum(aSplit(M), 0), (vOprStack(lBackUpGStack - 1)))
                                Next
                                vOprStack(lBackUpGStack - 4) = Join(aSplit, vOprStack(lBackUpGStack - 2))
                            End If
                            lBackUpGStack = lBackUpGStack - 3
                        Case "DELETERANGE"
                            vOprStack(lBackUpGStack - 3) = DeleteRange(CType(vOprStack(lBackUpGStack - 3), String), CType(vOprStack(lBackUpGStack - 2), String), CType(vOprStack(lBackUpGStack - 1), String))
                            lBackUpGStack = lBackUpGStack - 2
                        Case "DELETECRLF"     '後の後処理の二重改行置き換えに影響が出る可能性があるため
                            vOprStack(lBackUpGStack - 1) = DeleteCrLf(CType(vOprStack(lBackUpGStack - 1), String))
                        Case "DELETECRLFAUTO" '再現 意味がわからない
                            vOprStack(lBackUpGStack - 1) = DeleteCrLfAuto(CType(vOprStack(lBackUpGStack - 1), String))
                        Case "REGFIND"
                            ' REGFIND takes the text, a pattern and an integer. When that integer
                            ' is 0, the RegFind result is turned into a Boolean.
                            vOprStack(lBackUpGStack - 3) = RegFind(CType(vOprStack(lBackUpGStack - 3), String), CType(vOprStack(lBackUpGStack - 2), String), CType(vOprStack(lBackUpGStack - 1), Integer))
                            If CType(vOprStack(lBackUpGStack - 1), Integer) = 0 Then
                                vOprStack(lBackUpGStack - 3) = CType(vOprStack(lBackUpGStack - 3), Boolean)
                            End If
                            lBackUpGStack = lBackUpGStack - 2
                        Case "DELETELEFT"
                            ' DELETELEFT keeps the last Len minus n characters: ABCDE with 2 gives
                            ' CDE. When n is Len or more, the result is empty.
                            lIndex = Len(vOprStack(lBackUpGStack - 2)) - vOprStack(lBackUpGStack - 1)
                            If lIndex > 0 Then
                                vOprStack(lBackUpGStack - 2) = Right(vOprStack(lBackUpGStack - 2), lIndex)
                            Else
                                vOprStack(lBackUpGStack - 2) = ""
                            End If
                            lBackUpGStack = lBackUpGStack - 1
                        Case "DELETERIGHT"
                            ' DELETERIGHT works the same way from the other end: ABCDE with 2
                            ' gives ABC.
                            lIndex = Len(vOprStack(lBackUpGStack - 2)) - vOprStack(lBackUpGStack - 1)
                            If lIndex > 0 Then
                                vOprStack(lBackUpGStack - 2) = Left(vOprStack(lBackUpGStack - 2), lIndex)
                            Else
                                vOprStack(lBackUpGStack - 2) = ""
                            End If
                            lBackUpGStack = lBackUpGStack - 1
                        Case "DELETELEFTNUM"
                            vOprStack(lBackUpGStack - 1) = DeleteLeftNum(vOprStack(lBackUpGStack - 1))
                        Case "CCUR"
                            ' Non-numeric input gives 0 as a Decimal rather than raising an error.
                            If IsNumeric(vOprStack(lBackUpGStack - 1)) Then
                                vOprStack(lBackUpGStack - 1) = CDec(vOprStack(lBackUpGStack - 1))
                            Else
                                vOprStack(lBackUpGStack - 1) = 0D
                            End If

                        Case "CSTR"
                            vOprStack(lBackUpGStack - 1) = CType(vOprStack(lBackUpGStack - 1), String)
                        Case "CBOOL"
                            vOprStack(lBackUpGStack - 1) = CType(vOprStack(lBackUpGStack - 1), Boolean)
                        Case "INT"
                            ' Int rounds toward negative infinity, so -2.5 gives -3 and 2.5 gives
                            ' 2.
                            vOprStack(lBackUpGStack - 1) = Int(CDbl(vOprStack(lBackUpGStack - 1)))
                        Case "ISNUMERIC"
                            vOprStack(lBackUpGStack - 1) = IsNumeric(vOprStack(lBackUpGStack - 1))
                        Case "ABS"
                            vOprStack(lBackUpGStack - 1) = Abs(vOprStack(lBackUpGStack - 1))
                        Case "INAREA"
                            ' INAREA takes six values, the point's X and Y followed by the four
                            ' area bounds, and passes all of them to GetInArea.
                            vTmp = GetInArea(vOprStack(lBackUpGStack - 6), vOprStack(lBackUpGStack - 5), vOprStack(lBackUpGStack - 4), vOprStack(lBackUpGStack - 3), vOprStack(lBackUpGStack - 2), vOprStack(lBackUpGStack - 1))
                            If vTmp = True Then
                                ' Only a hit feeds the point into cXMin and cYMin through
                                ' GetMinNum. Both are ByRef, so the caller sees the new values.
                                cXMin = GetMinNum(cXMin, vOprStack(lBackUpGStack - 6))
                                cYMin = GetMinNum(cYMin, vOprStack(lBackUpGStack - 5))
                            End If
                            ' sInArea is written whether or not the point is inside, for example
                            ' S,10,200,50,80 after an XS or YS operand.
                            If bInAreaIsS Then
                                sInArea = "S,"
                            Else
                                sInArea = "Z,"
                            End If
                            sInArea = sInArea & vOprStack(lBackUpGStack - 4) & "," & vOprStack(lBackUpGStack - 3) & "," & vOprStack(lBackUpGStack - 2) & "," & vOprStack(lBackUpGStack - 1) 'XS,XEのみ返すようにする(AreaはXS,XE,YS,YE)なので
                            vOprStack(lBackUpGStack - 6) = vTmp
                            ' Six arguments become one Boolean, so the depth drops by five.
                            lBackUpGStack = lBackUpGStack - 5
                        Case "STACKCOPY"
                            ' STACKCOPY duplicates the top value, raising the depth by one.
                            vOprStack(lBackUpGStack) = vOprStack(lBackUpGStack - 1)
                            lBackUpGStack = lBackUpGStack + 1

                        ' IIFn takes n conditions, n matching values and one else value, 2n + 1
                        ' slots in all. The first true condition picks its value; if none is true,
                        ' the loop ends with J equal to n and the else value is taken. For IIF2
                        ' over False, True, A, B, C, the result is B, stored where the first
                        ' condition was, and the depth drops by four.
                        Case "IIF1" To "IIF9"
                            lIndex = CType(Right(vStackValue(1, I), 1), Integer)
                            For J = 0 To lIndex - 1 '条件数
                                If vOprStack(lBackUpGStack - (lIndex * 2) - 1 + J) Then
                                    Exit For
                                End If
                            Next
                            If J <= lIndex - 1 Then '条件が発生した場合
                                vOprStack(lBackUpGStack - (lIndex * 2) - 1) = vOprStack(lBackUpGStack - (lIndex) + J - 1) '条件発生タームの値をコピー
                            Else
                                vOprStack(lBackUpGStack - (lIndex * 2) - 1) = vOprStack(lBackUpGStack - 1)              'elseの値をコピー
                            End If
                            lBackUpGStack = lBackUpGStack - (lIndex * 2)
                        Case "ISANALYZEPAGE"    '現在のページが解析対象ページかを評価
                            ' Pushes a new value that is True only when lCurrentPage lies between
                            ' glAnalyzePageBegin and glAnalyzePageEnd, both ends included.
                            vOprStack(lBackUpGStack) = lCurrentPage >= glAnalyzePageBegin And lCurrentPage <= glAnalyzePageEnd
                            lBackUpGStack = lBackUpGStack + 1
                        Case "GETAREATEXT"
                            ' GETAREATEXT passes the current page and the top four values to
                            ' GetAreaText, then pops three.
                            vOprStack(lBackUpGStack - 4) = GetAreaText(lCurrentPage, vOprStack(lBackUpGStack - 4), vOprStack(lBackUpGStack - 3), vOprStack(lBackUpGStack - 2), vOprStack(lBackUpGStack - 1))
                            lBackUpGStack = lBackUpGStack - 3
                        Case "STARTS"
                            ' String.StartsWith and EndsWith with a string argument compare using
                            ' the current culture.
                            vOprStack(lBackUpGStack - 2) = ThatsNull(vOprStack(lBackUpGStack - 2)).StartsWith(ThatsNull(vOprStack(lBackUpGStack - 1)))
                            lBackUpGStack = lBackUpGStack - 1
                        Case "ENDS"
                            vOprStack(lBackUpGStack - 2) = ThatsNull(vOprStack(lBackUpGStack - 2)).EndsWith(ThatsNull(vOprStack(lBackUpGStack - 1)))
                            lBackUpGStack = lBackUpGStack - 1
                        Case Else
                            Call ShowError()
                    End Select
                Case Else
                    Call ShowError()
            End Select
        Next

        ' The result is whatever remains in slot 0. A depth above 1 means the token list left
        ' unused values, which is reported after the result is set.
        CalcStackSub = vOprStack(0)
        If lBackUpGStack > 1 Then Call ShowError()
        ' Any error skipped under Resume Next during the loop is reported here, then cleared so it
        ' does not reach the caller.
        If Err.Number <> 0 Then Call ShowError()
        If Err.Number <> 0 Then Err.Clear()
    End Function

End Class
