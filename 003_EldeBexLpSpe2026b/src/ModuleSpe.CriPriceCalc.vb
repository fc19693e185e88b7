' Picks the unit price to use for a code from two price inputs, cPriceS and cPriceK, following the
' per-kind, per-index compare and rounding settings held in gUseCriNo, with GetYukouKeta and
' GetPriceKeta sizing how finely an average may be rounded. GetCriCacheData and
' GetCriOtherCodeCache answer code lookups from shared in-memory DataTables (gdtWorkCriSTemp,
' gdtWorkCriKTemp, gdtWorkCriRelationTemp) and fall back to CriDatabase, appending what they find
' so later calls hit the cache. The remaining functions classify a code by testing it against the
' half-open ranges [Min, Max) in gtCriCodeRange in a fixed order, where the first match wins. A
' kind of eEnd, which GetUseCriKindIndex gives for short or Nothing codes, makes GetCriPriceCalc
' return 0. Most functions run under On Error Resume Next and clear Err before returning, so a
' failing step leaves the result at whatever was last assigned.
Option Strict Off
Option Explicit On

Imports C1.Win.C1FlexGrid
Imports System.Runtime.InteropServices

Imports EldeBex.LpSpeInfo2026.LpSpeInfoModule2

Partial Module ModuleSpe

#Region "//メイン"

#End Region

#Region "//資料設定関数"

#End Region


#Region "//資料関数"

    ''' <summary>
    ''' sKind receives a label for the rule that produced the price; the early exits and any
    ''' CompareKind not handled below leave it as the caller passed it. The checks run in order:
    ''' eEnd gives 0, a Nothing code gives 0, and when gbCriExistKensetu is not True cPriceS is
    ''' returned as is, without rounding.
    ''' </summary>
    Friend Function GetCriPriceCalc(ByVal sCode As String, ByVal cPriceS As Decimal, ByVal cPriceK As Decimal, ByVal eCriKind As genumUseCriKindIndex, ByVal nMit As Integer, Optional ByRef sKind As String = "") As Decimal
        ' An error in any later step, for example while reading gUseCriNo, moves on to the next
        ' statement, so cTemp keeps its last value, starting from 0.
        On Error Resume Next
        Dim cTemp As Decimal
        cTemp = 0

            If eCriKind = genumUseCriKindIndex.eEnd Then
                GetCriPriceCalc = 0
                Exit Function
            End If

            If sCode Is Nothing Then
                GetCriPriceCalc = 0
                Exit Function
            End If

            If gbCriExistKensetu <> True Then
                GetCriPriceCalc = cPriceS
                Exit Function
            End If

            ' For average, lower and higher, a zero price on one side counts as absent and the
            ' other side is used unrounded: cPriceS 0 and cPriceK 1200 give 1200 with "物価". Both
            ' zero take the first branch and give 0 with "資料".
            Select Case gUseCriNo(eCriKind, nMit).CompareKind
                Case genumCriUseHikaku.eAverage, genumCriUseHikaku.eLower, genumCriUseHikaku.eHigher
                    If cPriceK = 0 Then
                        cTemp = cPriceS
                        sKind = "資料"
                    ElseIf cPriceS = 0 Then
                        cTemp = cPriceK
                        sKind = "物価"
                    Else
                        Select Case gUseCriNo(eCriKind, nMit).CompareKind
                            Case genumCriUseHikaku.eAverage    '平均

                                ' Decimal division keeps the fraction, so 1234 and 1300 give 1267
                                ' and 1235 and 1300 give 1267.5 before rounding.
                                cTemp = (cPriceS + cPriceK) / 2

                                Dim nKari As Integer
                                ' Chooses the rounding rule row by the size of the average: below
                                ' 10 uses row 5, each further power of ten steps down one row, and
                                ' 100000 or more uses row 0. For example, 1267 uses row 2. A
                                ' negative average lands in row 5.
                                Select Case cTemp
                                    Case Is < 10
                                        nKari = 5
                                    Case Is < 100
                                        nKari = 4
                                    Case Is < 1000
                                        nKari = 3
                                    Case Is < 10000
                                        nKari = 2
                                    Case Is < 100000
                                        nKari = 1
                                    Case Else
                                        nKari = 0
                                End Select

                                Dim nUsePos As Integer
                                nUsePos = gUseCriNo(eCriKind, nMit).nCriRound(nKari).nPos

                                ' With bExpandDigit set, nUsePos is only ever raised, to at least
                                ' minus the leading-digit position plus the significant-digit
                                ' count of each nonzero price. cPriceS 1250 gives -4 + 3 = -1 and
                                ' cPriceK 1300 gives -4 + 2 = -2, so a row position below -1
                                ' becomes -1.
                                If gUseCriNo(eCriKind, nMit).bExpandDigit Then
                                    Dim nUseKetaS As Integer
                                    Dim nUseKetaK As Integer
                                    Dim nPriceKetaS As Integer
                                    Dim nPriceKetaK As Integer

                                    nUseKetaS = GetYukouKeta(cPriceS)
                                    nUseKetaK = GetYukouKeta(cPriceK)
                                    nPriceKetaS = GetPriceKeta(cPriceS)
                                    nPriceKetaK = GetPriceKeta(cPriceK)

                                    If cPriceS <> 0 Then
                                        If nUsePos < -nPriceKetaS + nUseKetaS Then
                                            nUsePos = -nPriceKetaS + nUseKetaS
                                        End If
                                    End If

                                    If cPriceK <> 0 Then
                                        If nUsePos < -nPriceKetaK + nUseKetaK Then
                                            nUsePos = -nPriceKetaK + nUseKetaK
                                        End If
                                    End If

                                End If

                                ' A method other than these three leaves the average unrounded,
                                ' but sKind is still set to "平均".
                                Select Case gUseCriNo(eCriKind, nMit).nCriRound(nKari).nMethod
                                    Case genumCriRoundMethod.eRound
                                        cTemp = RoundCur2(cTemp, nUsePos)
                                    Case genumCriRoundMethod.eRoundDown
                                        cTemp = RoundDownCur(cTemp, nUsePos)
                                    Case genumCriRoundMethod.eRoundUp
                                        cTemp = RoundUpCur(cTemp, nUsePos)
                                End Select
                                sKind = "平均"

                            ' When the prices are equal the cPriceS side is taken, which gives the
                            ' same amount.
                            Case genumCriUseHikaku.eLower    '安値
                                'まず安い方の抽出
                                If cPriceS > cPriceK Then
                                    cTemp = cPriceK
                                Else
                                    cTemp = cPriceS
                                End If
                                sKind = "安値"

                            Case genumCriUseHikaku.eHigher   '高値
                                'まず高い方の抽出
                                If cPriceS < cPriceK Then
                                    cTemp = cPriceK
                                Else
                                    cTemp = cPriceS
                                End If
                                sKind = "高値"
                        End Select
                    End If

                ' These two kinds take their side even when it is zero; unlisted CompareKind
                ' values return 0.
                Case genumCriUseHikaku.eSekisan
                    cTemp = cPriceS
                    sKind = "資料"
                Case genumCriUseHikaku.eKensetu
                    cTemp = cPriceK
                    sKind = "物価"
            End Select

        ' Clears a swallowed error so it does not show in Err after the call returns.
        If Err.Number Then Err.Clear()

        GetCriPriceCalc = cTemp
    End Function

    ''' <summary>
    ''' Counts significant digits. Only the characters 0 to 9 of the text from ThatsNull are kept,
    ''' so the sign and decimal point drop out. Leading and trailing zeros are then stripped and the
    ''' remaining length is returned. For example, 0.0520 becomes "00520", then "520", then "52",
    ''' which gives 2.
    ''' </summary>
    Friend Function GetYukouKeta(ByVal PriceT As Decimal) As Integer
        On Error Resume Next
        Dim sPriceT As String
        Dim sTokei As String
        Dim nTemp As Integer

        sPriceT = ThatsNull(PriceT)
        sTokei = ""

        For nTemp = 0 To sPriceT.Length - 1

            Select Case sPriceT.Substring(nTemp, 1)
                Case "0" To "9"
                    sTokei = sTokei & sPriceT.Substring(nTemp, 1)
            End Select

        Next nTemp

        'ゼロットバシ'
        Do Until Not sTokei.StartsWith("0")
            ' Stripping stops on an empty string, so a zero price counts as 0 digits.
            sTokei = sTokei.Substring(1)
        Loop

        ' Zeros in the integer part are stripped as well, so 1000 counts as 1 digit and 1250 as 3.
        Do Until Not sTokei.EndsWith("0")
            sTokei = sTokei.Substring(0, sTokei.Length - 1)
        Loop

        If Err.Number Then Err.Clear()
        Return sTokei.Length

    End Function

    ''' <summary>
    ''' Gives the digit position of the leading digit. At 1 or above it is the count of integer
    ''' digits: 1250 gives 4 and 1 gives 1. Between 0 and 1 it is that count less the zeros after
    ''' the point: 0.125 and 0.1 give 0, 0.05 gives -1. The comparison uses Double powers of ten.
    ''' </summary>
    Friend Function GetPriceKeta(ByVal PriceT As Decimal) As Integer
        On Error Resume Next
        Dim nPriceKeta As Integer
        Select Case PriceT
            Case Is >= 1
                nPriceKeta = 1
                Do Until CDbl(PriceT) < (10 ^ nPriceKeta)
                    nPriceKeta = nPriceKeta + 1
                Loop

            Case Is > 0
                nPriceKeta = 0
                Do Until CDbl(PriceT) >= (10 ^ (nPriceKeta - 1))
                    nPriceKeta = nPriceKeta - 1
                Loop

            Case 0
                Return 0

            ' Between -1 and 0 the loop goes down until the value falls below minus the power of
            ' ten. -0.05 stops at -2 because it is below -0.01, whereas +0.05 gives -1.
            Case Is > -1
                nPriceKeta = -1
                Do Until CDbl(PriceT) < (10 ^ nPriceKeta) * -1
                    nPriceKeta = nPriceKeta - 1
                Loop

            ' At -1 or below, the result is the integer digit count, as for positives: -1250 first
            ' exceeds -10000 at 4, and -1 gives 1.
            Case Else
                nPriceKeta = 1
                Do Until CDbl(PriceT) > (10 ^ nPriceKeta) * -1
                    nPriceKeta = nPriceKeta + 1
                Loop
        End Select

        If Err.Number Then Err.Clear()
        Return nPriceKeta

    End Function

    ''' <summary>
    ''' Returns a table holding the row for sCode in sTable. While gdtWorkCriSTemp is Nothing it
    ''' always queries CriDatabase directly. Otherwise CRI and WOODY use the S cache, CRI_KB and
    ''' WOODY_KB use the K cache, and any other name returns Nothing. Quotes in the code are doubled
    ''' for both the filter and the SQL literal. There is no On Error here, so exceptions reach the
    ''' caller.
    ''' </summary>
    Public Function GetCriCacheData(ByVal sTable As String, ByVal sCode As String) As DataTable
        Dim cDt As DataTable
        If gdtWorkCriSTemp Is Nothing Then
            Return CriDatabase.DataTable("SELECT * FROM " & sTable & " WHERE Code='" & Replace(sCode, "'", "''") & "'")
        End If

        Dim bKensetuTable As Boolean
        ' Decides which extra column is cached: ChangeCode for CRI and CRI_KB, HC for the WOODY
        ' tables.
        bKensetuTable = ((sTable.ToUpper = "CRI") Or (sTable.ToUpper = "CRI_KB"))

        Dim dtWork As DataTable
        Select Case sTable.ToUpper
            Case "CRI", "WOODY"
                dtWork = gdtWorkCriSTemp
            Case "CRI_KB", "WOODY_KB"
                dtWork = gdtWorkCriKTemp
            Case Else
                Return Nothing
        End Select

        Dim drFind As DataRow()
        drFind = dtWork.Select("Code='" & Replace(sCode, "'", "''") & "'")
        If drFind.Length > 0 Then
            '存在している場合
            cDt = dtWork.Clone
            cDt.ImportRow(drFind(0))

        Else
            Dim dtCri As DataTable
            dtCri = CriDatabase.DataTable("SELECT * FROM " & sTable & " WHERE Code='" & Replace(sCode, "'", "''") & "'")
            If dtCri IsNot Nothing AndAlso dtCri.Rows.Count > 0 Then
                '存在している場合
                cDt = dtCri
                Dim drNew As DataRow = dtWork.NewRow
                drNew("Code") = ThatsNull(sCode)
                drNew("cName") = ThatsNull(dtCri.Rows(0)("cName"))
                drNew("cStand") = ThatsNull(dtCri.Rows(0)("cStand"))
                drNew("cUnit") = ThatsNull(dtCri.Rows(0)("cUnit"))
                For nTemp As Integer = 1 To gnCodeKeta積算資料
                    drNew("Price" & nTemp.ToString) = dtCri.Rows(0)("Price" & nTemp.ToString)
                Next
                If bKensetuTable Then
                    drNew("ChangeCode") = ThatsNull(dtCri.Rows(0)("ChangeCode"))
                Else
                    drNew("HC") = ThatsNull(dtCri.Rows(0)("HC"))
                End If
                dtWork.Rows.Add(drNew)
            Else
                ' A code found nowhere yields a table with no columns and is not cached, so each
                ' later request for it queries the database again.
                cDt = New DataTable
            End If
        End If

        Return cDt

    End Function

    ''' <summary>
    ''' Maps a code to its counterpart through Cri_Relation. A code whose length equals
    ''' gnCodeKeta建設物価 is looked up in CodeK and returns CodeS; any other length is looked up in
    ''' CodeS and returns CodeK. The cache is checked first, and only the first matching row is
    ''' used.
    ''' </summary>
    Public Function GetCriOtherCodeCache(ByVal sCode As String) As String
        On Error Resume Next
        Dim sTemp As String
        sTemp = ""
        Dim sFindColumn As String
        Dim sRetColumn As String
        If sCode.Length <> gnCodeKeta建設物価 Then
            sFindColumn = "CodeS"
            sRetColumn = "CodeK"
        Else
            sFindColumn = "CodeK"
            sRetColumn = "CodeS"
        End If

        Dim drFind As DataRow()
        drFind = gdtWorkCriRelationTemp.Select(sFindColumn & "='" & Replace(sCode, "'", "''") & "'")
        ' A cached empty counterpart also returns here, so a code without a relation costs one
        ' query at most.
        If drFind.Length > 0 Then
            sTemp = ThatsNull(drFind(0)(sRetColumn))
            Return sTemp
        End If

        Dim dtList As DataTable
        dtList = CriDatabase.DataTable("SELECT " & sRetColumn & " FROM Cri_Relation WHERE " & sFindColumn & "='" & Replace(sCode, "'", "''") & "'")

        If dtList IsNot Nothing AndAlso dtList.Rows.Count > 0 Then
            sTemp = ThatsNull(dtList.Rows(0)(0))
            Dim drNew As DataRow = gdtWorkCriRelationTemp.NewRow
            drNew(sFindColumn) = sCode
            drNew(sRetColumn) = sTemp
            gdtWorkCriRelationTemp.Rows.Add(drNew)
        Else
            Dim drNew As DataRow = gdtWorkCriRelationTemp.NewRow
            drNew(sFindColumn) = sCode
            drNew(sRetColumn) = ""
            gdtWorkCriRelationTemp.Rows.Add(drNew)
        End If

        If Err.Number Then Err.Clear()
        Return sTemp
    End Function

    ''' <summary>
    ''' Range checks run in this order: labor, machinery 1 to 5, trees 1 to 4, standard price 1 to
    ''' 4, then base price 1 to 4. Codes matching none of them also get eSizai, so a code in a base
    ''' price range gets the same result as an unmatched one.
    ''' </summary>
    Friend Function GetUseCriKindIndex(ByVal sCode As String) As genumUseCriKindIndex
        On Error Resume Next
        ' OrElse keeps Length from being read on Nothing; codes shorter than gnCodeKeta積算資料 get
        ' eEnd, which GetCriPriceCalc turns into a price of 0.
        If sCode Is Nothing OrElse sCode.Length < gnCodeKeta積算資料 Then
            GetUseCriKindIndex = genumUseCriKindIndex.eEnd

        ElseIf (sCode >= gtCriCodeRange.労務.Min) And (sCode < gtCriCodeRange.労務.Max) Then
            GetUseCriKindIndex = genumUseCriKindIndex.eRoumu

        ElseIf (sCode >= gtCriCodeRange.機械1.Min) And (sCode < gtCriCodeRange.機械1.Max) Then
            GetUseCriKindIndex = genumUseCriKindIndex.Machinery

        ElseIf (sCode >= gtCriCodeRange.機械2.Min) And (sCode < gtCriCodeRange.機械2.Max) Then
            GetUseCriKindIndex = genumUseCriKindIndex.Machinery

        ElseIf (sCode >= gtCriCodeRange.機械3.Min) And (sCode < gtCriCodeRange.機械3.Max) Then
            GetUseCriKindIndex = genumUseCriKindIndex.Machinery

        ElseIf (sCode >= gtCriCodeRange.機械4.Min) And (sCode < gtCriCodeRange.機械4.Max) Then
            GetUseCriKindIndex = genumUseCriKindIndex.Machinery

        ElseIf (sCode >= gtCriCodeRange.機械5.Min) And (sCode < gtCriCodeRange.機械5.Max) Then
            GetUseCriKindIndex = genumUseCriKindIndex.Machinery

        ElseIf (sCode >= gtCriCodeRange.樹木1.Min) And (sCode < gtCriCodeRange.樹木1.Max) Then
            GetUseCriKindIndex = genumUseCriKindIndex.eWood

        ElseIf (sCode >= gtCriCodeRange.樹木2.Min) And (sCode < gtCriCodeRange.樹木2.Max) Then
            GetUseCriKindIndex = genumUseCriKindIndex.eWood

        ElseIf (sCode >= gtCriCodeRange.樹木3.Min) And (sCode < gtCriCodeRange.樹木3.Max) Then
            GetUseCriKindIndex = genumUseCriKindIndex.eWood

        ElseIf (sCode >= gtCriCodeRange.樹木4.Min) And (sCode < gtCriCodeRange.樹木4.Max) Then
            GetUseCriKindIndex = genumUseCriKindIndex.eWood

        ElseIf (sCode >= gtCriCodeRange.標準単価1.Min) And (sCode < gtCriCodeRange.標準単価1.Max) Then
            GetUseCriKindIndex = genumUseCriKindIndex.StandardPrice

        ElseIf (sCode >= gtCriCodeRange.標準単価2.Min) And (sCode < gtCriCodeRange.標準単価2.Max) Then
            GetUseCriKindIndex = genumUseCriKindIndex.StandardPrice

        ElseIf (sCode >= gtCriCodeRange.標準単価3.Min) And (sCode < gtCriCodeRange.標準単価3.Max) Then
            GetUseCriKindIndex = genumUseCriKindIndex.StandardPrice

        ElseIf (sCode >= gtCriCodeRange.標準単価4.Min) And (sCode < gtCriCodeRange.標準単価4.Max) Then
            GetUseCriKindIndex = genumUseCriKindIndex.StandardPrice

        ElseIf (sCode >= gtCriCodeRange.基準単価1.Min) And (sCode < gtCriCodeRange.基準単価1.Max) Then
            GetUseCriKindIndex = genumUseCriKindIndex.eSizai

        ElseIf (sCode >= gtCriCodeRange.基準単価2.Min) And (sCode < gtCriCodeRange.基準単価2.Max) Then
            GetUseCriKindIndex = genumUseCriKindIndex.eSizai

        ElseIf (sCode >= gtCriCodeRange.基準単価3.Min) And (sCode < gtCriCodeRange.基準単価3.Max) Then
            GetUseCriKindIndex = genumUseCriKindIndex.eSizai

        ElseIf (sCode >= gtCriCodeRange.基準単価4.Min) And (sCode < gtCriCodeRange.基準単価4.Max) Then
            GetUseCriKindIndex = genumUseCriKindIndex.eSizai

        Else
            GetUseCriKindIndex = genumUseCriKindIndex.eSizai
        End If
        If Err.Number Then Err.Clear()

    End Function

    ''' <summary>
    ''' Tab classification has no length or Nothing guard at the start. It adds the exterior, maker
    ''' and user-made ranges and splits unmatched material codes by length.
    ''' </summary>
    Friend Function GetTabCriKindIndex(ByVal sCode As String) As genumTabCriKindIndex
        On Error Resume Next

        If (sCode >= gtCriCodeRange.労務.Min) And (sCode < gtCriCodeRange.労務.Max) Then
            GetTabCriKindIndex = genumTabCriKindIndex.eRoumu

        ElseIf (sCode >= gtCriCodeRange.機械1.Min) And (sCode < gtCriCodeRange.機械1.Max) Then
            GetTabCriKindIndex = genumTabCriKindIndex.Machinery

        ElseIf (sCode >= gtCriCodeRange.機械2.Min) And (sCode < gtCriCodeRange.機械2.Max) Then
            GetTabCriKindIndex = genumTabCriKindIndex.Machinery

        ElseIf (sCode >= gtCriCodeRange.機械3.Min) And (sCode < gtCriCodeRange.機械3.Max) Then
            GetTabCriKindIndex = genumTabCriKindIndex.Machinery

        ElseIf (sCode >= gtCriCodeRange.機械4.Min) And (sCode < gtCriCodeRange.機械4.Max) Then
            GetTabCriKindIndex = genumTabCriKindIndex.Machinery

        ElseIf (sCode >= gtCriCodeRange.機械5.Min) And (sCode < gtCriCodeRange.機械5.Max) Then
            GetTabCriKindIndex = genumTabCriKindIndex.Machinery

        ElseIf (sCode >= gtCriCodeRange.樹木1.Min) And (sCode < gtCriCodeRange.樹木1.Max) AndAlso gtOyaInfo.ParentApp = ParentAppKind.エクセル見積 Then
            GetTabCriKindIndex = genumTabCriKindIndex.eWoodSekisan

        ElseIf (sCode >= gtCriCodeRange.樹木2.Min) And (sCode < gtCriCodeRange.樹木2.Max) AndAlso gtOyaInfo.ParentApp = ParentAppKind.エクセル見積 Then
            GetTabCriKindIndex = genumTabCriKindIndex.eWoodSekisan

        ElseIf (sCode >= gtCriCodeRange.樹木3.Min) And (sCode < gtCriCodeRange.樹木3.Max) AndAlso gtOyaInfo.ParentApp = ParentAppKind.エクセル見積 Then
            GetTabCriKindIndex = genumTabCriKindIndex.eWoodSekisan

        ElseIf (sCode >= gtCriCodeRange.樹木4.Min) And (sCode < gtCriCodeRange.樹木4.Max) AndAlso gtOyaInfo.ParentApp = ParentAppKind.エクセル見積 Then
            GetTabCriKindIndex = genumTabCriKindIndex.eWoodSekisan

        ElseIf (sCode >= gtCriCodeRange.エクステリア.Min) And (sCode < gtCriCodeRange.エクステリア.Max) Then
            GetTabCriKindIndex = genumTabCriKindIndex.eExterior

        ElseIf (sCode >= gtCriCodeRange.Maker.Min) And (sCode < gtCriCodeRange.Maker.Max) Then
            GetTabCriKindIndex = genumTabCriKindIndex.eMaker

        ElseIf (sCode >= gtCriCodeRange.ユーザ設定.Min) And (sCode < gtCriCodeRange.ユーザ設定.Max) Then
            GetTabCriKindIndex = genumTabCriKindIndex.eUserMade

        ElseIf (sCode >= gtCriCodeRange.資材.Min) = False Then
            GetTabCriKindIndex = genumTabCriKindIndex.eOther

        ElseIf (sCode >= gtCriCodeRange.その他1.Min) And (sCode < gtCriCodeRange.その他1.Max) Then
            GetTabCriKindIndex = genumTabCriKindIndex.eOther

        ElseIf (sCode >= gtCriCodeRange.その他2.Min) And (sCode < gtCriCodeRange.その他2.Max) Then
            GetTabCriKindIndex = genumTabCriKindIndex.eOther

        ElseIf (sCode >= gtCriCodeRange.その他3.Min) And (sCode < gtCriCodeRange.その他3.Max) Then
            GetTabCriKindIndex = genumTabCriKindIndex.eOther

        ElseIf (sCode >= gtCriCodeRange.その他4.Min) And (sCode < gtCriCodeRange.その他4.Max) Then
            GetTabCriKindIndex = genumTabCriKindIndex.eOther

        Else
            ' A remaining code whose length equals gnCodeKeta建設物価 is classed as a 建設物価 material
            ' and every other length as a 積算資料 material.
            If sCode.Length = gnCodeKeta建設物価 Then
                GetTabCriKindIndex = genumTabCriKindIndex.eSizaiKensetu
            Else
                GetTabCriKindIndex = genumTabCriKindIndex.eSizaiSekisan
            End If
        End If
        If Err.Number Then Err.Clear()

    End Function

    ''' <summary>
    ''' True only for a code whose length is at least gnCodeKeta積算資料 and below gnCodeKeta代価表Min and
    ''' which lies in one of the four base price ranges. Every other code leaves the default False.
    ''' </summary>
    Friend Function IsKijyunTanka(ByVal sCode As String) As Boolean
        On Error Resume Next

        If sCode Is Nothing OrElse sCode.Length < gnCodeKeta積算資料 OrElse sCode.Length >= gnCodeKeta代価表Min Then
            IsKijyunTanka = False

        ElseIf (sCode >= gtCriCodeRange.基準単価1.Min) And (sCode < gtCriCodeRange.基準単価1.Max) Then
            IsKijyunTanka = True

        ElseIf (sCode >= gtCriCodeRange.基準単価2.Min) And (sCode < gtCriCodeRange.基準単価2.Max) Then
            IsKijyunTanka = True

        ElseIf (sCode >= gtCriCodeRange.基準単価3.Min) And (sCode < gtCriCodeRange.基準単価3.Max) Then
            IsKijyunTanka = True

        ElseIf (sCode >= gtCriCodeRange.基準単価4.Min) And (sCode < gtCriCodeRange.基準単価4.Max) Then
            IsKijyunTanka = True

        End If
        If Err.Number Then Err.Clear()

    End Function

#End Region
End Module
