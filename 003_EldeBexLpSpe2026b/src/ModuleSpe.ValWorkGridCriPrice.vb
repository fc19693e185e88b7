' Part of ModuleSpe that maintains price work rows, colours the price grid, records used prices
' and scales forms for screen DPI. A ValWorkType holds parallel arrays (Zappi, Code, Quantity,
' OutLine) indexed by row; ValOneErase deletes rows by calling ValWorkMove to shift the later rows
' up, and CheckValWorkQuant rounds quantities in place. InitColor fills the global gl/gcolor
' colour values, which SetGridEnabledColor2 reads, so it must run before any grid is coloured.
' AddUsedCri and GetCriPrice both look up price column names through gUseCriNo, using the kind
' index returned by GetUseCriKindIndex. Most routines here clear any runtime error and carry on
' instead of raising it.
Option Strict Off
Option Explicit On

Imports EldeBex.LpSpeInfo2026
Imports C1.Win.C1FlexGrid

Partial Module ModuleSpe
#Region "対象工事 新歩掛算出式取得カレント(工事変更)"
    '-- COR.F登録データを状態管理可能なデータテーブルへ移行
#End Region

#Region "グローバル変数"
    '----------------------------------------------------------------------
    ' プロシージャ名
    '----------------------------------------------------------------------

    '----------------------------------------------------------------------
    ' DB:Settingテーブルにより定義されるグローバル変数
    '----------------------------------------------------------------------
    '-- formCriSearch
#End Region

#Region "大工事情報"
#End Region

#Region "イメージグリッド用カラー(工事積算)"
#End Region

#Region "色定数"

#End Region

#Region "積算資料ライブラリ存在フラグ"
#End Region

#Region "コード桁数"
#End Region

#Region "建設物価・積算資料等使用価格番号"
#End Region

#Region "物価情報"
    ''' <summary>
    ''' Deletes every row from 0 to 38 whose code meets all the filters below; the result is always
    ''' an empty string, and any runtime error jumps to ErrorHandle, which clears it.
    ''' </summary>
    Private Function ValOneErase(ByVal mFlg As Boolean, ByRef ValWork As ValWorkType) As String
        On Error GoTo ErrorHandle
        ValOneErase = ""

        Dim i As Integer
        ' Walks from the bottom up, so that deleting row i shifts only rows that have already been
        ' checked and the lower rows keep their indexes.
        For i = 38 To 0 Step -1
            ' Val of the leading gnCodeKeta積算資料 characters must lie strictly between 100 and 2000
            ' (a prefix reading 0150 gives 150 and passes; a non-numeric prefix gives 0 and
            ' fails), the quantity must be exactly 1, and four specific codes are always kept.
            If Len(ValWork.Code(i)) < 15 _
            AndAlso Val(Left(ValWork.Code(i), gnCodeKeta積算資料)) > 100 _
            AndAlso Val(Left(ValWork.Code(i), gnCodeKeta積算資料)) < 2000 _
            AndAlso ValWork.Quantity(i) = 1 _
            AndAlso ValWork.Code(i) <> "0000000160" _
            AndAlso ValWork.Code(i) <> "0000000353" _
            AndAlso ValWork.Code(i) <> "00000019056" _
            AndAlso ValWork.Code(i) <> "00000019194" Then

                ' Deletes row i: with i = 5, rows 6..39 are copied onto 5..38 and row 39 is
                ' blanked, so the arrays need index 39.
                ValWorkMove(i + 1, 39, -1, ValWork)
            End If
        Next i

        Exit Function

' Any error ends the function silently and leaves the rows already deleted in place.
ErrorHandle:
        Err.Clear()
    End Function

    'マウスでDoubleClickした行より下を移動する
    Private Sub ValWorkMove(ByVal MoveMin As Integer, ByVal MoveMax As Integer, ByVal MoveCount As Integer, ByRef ValWork As ValWorkType)
        '--------------------------------------------------------------------
        '## MEMO ##
        ' MoveCount=+1のときはう下へ１がづれる
        ' MoveCount=-1のときはう上へ１がづれる
        '--------------------------------------------------------------------
        Dim i As Integer

        ' For a positive shift, entries are copied starting from the end so that no source entry
        ' is overwritten before it is read; the arrays must reach MoveMax + MoveCount.
        If MoveCount > 0 Then
            ' With MoveMin = 5, MoveMax = 10 and MoveCount = 1: row 10 goes to 11, then 9 to 10,
            ' down to 5 to 6.
            For i = 0 To MoveMax - MoveMin
                ValWork.Zappi(MoveMax - i + MoveCount) = ValWork.Zappi(MoveMax - i)
                ValWork.Code(MoveMax - i + MoveCount) = ValWork.Code(MoveMax - i)
                ValWork.Quantity(MoveMax - i + MoveCount) = ValWork.Quantity(MoveMax - i)
                ValWork.OutLine(MoveMax - i + MoveCount) = ValWork.OutLine(MoveMax - i)
            Next i
            ' Blanks the MoveCount rows that open up at MoveMin, setting the text fields to "" and
            ' the quantity to 0.
            For i = MoveMin To MoveMin + MoveCount - 1
                ValWork.Zappi(i) = ""
                ValWork.Code(i) = ""
                ValWork.Quantity(i) = 0
                ValWork.OutLine(i) = ""
            Next i
            Exit Sub
        End If

        ' For a negative shift, copying runs from the front so that each target row has already
        ' been read before it is overwritten.
        For i = MoveMin To MoveMax
            ValWork.Zappi(i + MoveCount) = ValWork.Zappi(i)
            ValWork.Code(i + MoveCount) = ValWork.Code(i)
            ValWork.Quantity(i + MoveCount) = ValWork.Quantity(i)
            ValWork.OutLine(i + MoveCount) = ValWork.OutLine(i)
        Next i
        ' With MoveCount = -1 this range is MoveMax To MoveMax, so only the last row, now
        ' duplicated one row higher, is blanked.
        For i = MoveMax To MoveMax + MoveCount + 1
            ValWork.Zappi(i) = ""
            ValWork.Code(i) = ""
            ValWork.Quantity(i) = 0
            ValWork.OutLine(i) = ""
        Next i
    End Sub
#End Region

#Region "物価情報"
    ''' <summary>
    ''' Rounds to 2 decimals the quantities of codes in two price-code ranges: one range for
    ''' 積算資料-length codes and one for 建設物価-length codes.
    ''' </summary>
    Private Sub CheckValWorkQuant(ByRef ValWork As ValWorkType)
        '　機能　：　処理された内訳書によるランドと単価更歩ー・を四捨五入する処理
        Dim Kais As Integer
        Dim sCode As String
        Dim iLen As Integer

        'ランド１連で二重三重の加減はしないこと

        Kais = 0
        ' Handles rows 0 through 40 (Loop Until Kais > 40) unless the 計1 marker code is reached
        ' first, so Code must have index 40.
        Do
            '# 2018/01/17 Change 計１＝1  計２＝2未満
            sCode = ValWork.Code(Kais)
            ' The 計1 code marks the end of the detail rows; rows from that point on are never
            ' rounded.
            If sCode = gtCriCodeRange.計1 Then Exit Do

            iLen = Len(sCode)
            ' A code shorter than 9 characters is treated as a blank row and left untouched.
            If iLen < 9 Then
                'ブランク行のとき
            ElseIf iLen < gnCodeKeta建設物価 Then '積算資料のとき
                ' Pads with zeros to the 積算資料 code length before comparing. The test is a string
                ' comparison, so it acts as a numeric range only when the padded code is as long
                ' as the 10-digit bounds.
                sCode = Left(sCode & "00000", gnCodeKeta積算資料)
                'sCodeが文字列の場合、NULL値でエラーとならない値を指定
                If sCode >= "8100000000" AndAlso sCode < "8200000000" Then
                    ValWork.Quantity(Kais) = RoundCur2(ValWork.Quantity(Kais), 2)
                End If
            Else                  '建設物価のとき
                ' Codes at least gnCodeKeta建設物価 long are padded to that length and checked against
                ' the 15-digit range with the same string comparison.
                sCode = Left(sCode & "000000", gnCodeKeta建設物価) '2016.12.21 000000を追加
                'sCodeが文字列の場合、NULL値でエラーとならない値を指定
                If sCode >= "150000000000000" AndAlso sCode < "160000000000000" Then
                    ValWork.Quantity(Kais) = RoundCur2(ValWork.Quantity(Kais), 2)
                End If
            End If
            Kais = Kais + 1
            '# Change END

        Loop Until Kais > 40
    End Sub

#End Region

#Region "グリッドのロック"
    ''' <summary>
    ''' グリッドのロック(濃淡表示)
    ''' </summary>
    ''' <param name="gridCri"></param>
    ''' <param name="bEnabled"></param>
    Friend Sub SetGridEnabledColor(ByRef gridCri As C1FlexGrid, ByVal bEnabled As Boolean)

        ' ## -- GridオプションFlexEx
        On Error Resume Next
        With gridCri
            If bEnabled = True Then
                ' Only a grid with more than 2 rows gets focus highlighting; otherwise the focus
                ' style is copied from Normal so that the cursor cell cannot be seen.
                If .Rows.Count > 2 Then
                    .HighLight = HighLightEnum.WithFocus
                    .Styles.Editor.BackColor = gcolorGridFocusBackColor
                    .Styles.Editor.ForeColor = gcolorGridFocusForeColor
                    ' highlight with focus
                    .Styles.Focus.BackColor = gcolorGridHighlightBackColor
                    .Styles.Focus.ForeColor = gcolorGridHighlightForeColor
                Else
                    .HighLight = HighLightEnum.Never
                    .Styles.Focus.BackColor = .Styles.Normal.BackColor
                    .Styles.Focus.ForeColor = .Styles.Normal.ForeColor
                End If
                ' Resets the text colour of row 0, columns 2 to 6, to normal, then recolours each
                ' later row by its code kind.
                ModuleGridConvert.SetGridForeColor(gridCri, 0, 2, 0, 6, SystemColors.ControlText)
                Dim i As Integer
                For i = 1 To .Rows.Count - 1
                    SetGridEnabledColor2(gridCri, i)
                Next i
            Else
                ' When disabled, every row from 0 to the last, columns 2 to 6, is greyed out and
                ' highlighting is turned off.
                If .Rows.Count >= 1 Then
                    ModuleGridConvert.SetGridForeColor(gridCri, 0, 2, .Rows.Count - 1, 6, SystemColors.GrayText)
                End If
                .HighLight = HighLightEnum.Never
            End If
        End With

        ' Errors under On Error Resume Next are cleared here, so a partly applied colour change
        ' goes unreported.
        If Err.Number Then
            Err.Clear()
        End If
    End Sub

    ''' <summary>
    ''' グリッドのロック(濃淡表示) ONE ROW
    ''' </summary>
    ''' <param name="gridCri"></param>
    ''' <param name="nRow"></param>
    Friend Sub SetGridEnabledColor2(ByRef gridCri As C1FlexGrid, ByVal nRow As Integer)

        ' ## -- GridオプションFlexEx
        On Error Resume Next
        Dim nClr As Integer
        ' Column 0 holds integer flags; if bit 2 is set the row gets the hand-entry colour,
        ' whatever its code.
        If ThatsNullInt(gridCri.Item(nRow, 0), 0) And 2 Then
            nClr = ModuleSpe.glColorHand
            '## 2013/12/25 2013年度工事の積算処理にカスタマイズ：ADD START
        ElseIf ThatsNull(gridCri.Item(nRow, 2)) = "NOTHING" Then
            nClr = ModuleSpe.glColorCri
            '## 2013/12/25 2013年度工事の積算処理にカスタマイズ：ADD END
        Else
            ' Otherwise the colour is chosen by the length of the code in column 2; if two
            ' digit-count constants were equal, Select Case would take the first matching branch.
            Select Case Len(gridCri.Item(nRow, 2))
                Case gnCodeKeta積算資料
                    nClr = ModuleSpe.glColorCri
                Case gnCodeKetaランド
                    ' A ランド-length row whose column 4 contains "⇒" gets the arrow colour instead
                    ' of the land colour.
                    If InStr(gridCri.Item(nRow, 4), "⇒") Then
                        nClr = ModuleSpe.glColorArrow
                    Else
                        nClr = ModuleSpe.glColorLand
                    End If
                Case gnCodeKeta保存単価
                    nClr = ModuleSpe.glColorUser
                Case gnCodeKeta県単価
                    nClr = ModuleSpe.glColorKen
                Case Else
                    nClr = ModuleSpe.glColorHand
            End Select
        End If
        ' Applies one OLE colour to columns 2 through 6 of the row, so InitColor must have filled
        ' these globals beforehand.
        ModuleGridConvert.SetGridForeColorOLE(gridCri, nRow, 2, nRow, 6, nClr)

        If Err.Number Then
            Err.Clear()
        End If
    End Sub
#End Region

#Region "積算済リスト用 物価･積算"

#Region "物価使用データテーブル 追加処理"
    ''' <summary>
    ''' データテーブル UsedCriへレコード追加
    ''' </summary>
    ''' <param name="sCode">コード</param>
    ''' <param name="sName">名称</param>
    ''' <param name="sStand">規格</param>
    ''' <param name="sUnit">単位</param>
    ''' <param name="sPrice">積算単価</param>
    Friend Sub AddUsedCri(sCode As String, sName As String, sStand As String, sUnit As String, sPrice As String)
        ' Records the procedure name in the shared global gsProcName.
        gsProcName = "formSpe.AddUsedCri"

        ' Normalises the price text through ThatsNullNum with 0 as the fallback, so an empty price
        ' is stored as "0".
        sPrice = ThatsNullNum(sPrice, 0).ToString
        ' 物価情報の番号の取得
        Dim eTableIndex As genumUseCriKindIndex = GetUseCriKindIndex(sCode)
        ' A code that GetUseCriKindIndex maps to eEnd has no price columns and is not added.
        If eTableIndex = genumUseCriKindIndex.eEnd Then
            Exit Sub
        End If

        '積算価格 １行追加
        Dim sPriceField1 As String = "Price" & gUseCriNo(eTableIndex, 0).CriNumber.ToString
        ' The column names come from gUseCriNo for this kind, e.g. a CriNumber of 3 yields
        ' "Price3".
        Dim sPriceField2 As String = "Price" & gUseCriNo(eTableIndex, 1).CriNumber.ToString
        Dim sEntPrice1 As String = "0"
        Dim sEntPrice2 As String = "0"

        ' Reads the registered prices for the code from the Cri table; single quotes in the code
        ' are doubled for the SQL literal.
        Using dt As DataTable = CriDatabase.DataTable("SELECT " & sPriceField1 & "," & sPriceField2 & " FROM Cri WHERE [Code]='" & Replace(sCode, "'", "''") & "';")
            ' If the row is missing or a column is DBNull, that EntPrice stays "0".
            If (dt IsNot Nothing) AndAlso (0 < dt.Rows.Count) Then
                If Not IsDBNull(dt.Rows(0)(sPriceField1)) Then
                    sEntPrice1 = CStr(dt.Rows(0)(sPriceField1))
                End If
                If Not IsDBNull(dt.Rows(0)(sPriceField2)) Then
                    sEntPrice2 = CStr(dt.Rows(0)(sPriceField2))
                End If
            End If
        End Using

        Dim sFind As String = "Code='" & sCode & "'"
        ' Each code is meant to appear once in gdtUsedCri; only the first matching row is used.
        Dim drs As DataRow() = gdtUsedCri.Select(sFind)
        If drs Is Nothing OrElse drs.Length = 0 Then
            ' For a new code, all four UsedPrice columns get the same price and the EntPrice
            ' values come from the Cri lookup above.
            Dim dr As DataRow = gdtUsedCri.NewRow
            dr.Item("Code") = sCode
            dr.Item("cName") = sName
            dr.Item("cStand") = sStand
            dr.Item("cUnit") = sUnit
            dr.Item("UsedPrice1") = sPrice
            dr.Item("UsedPrice2") = sPrice
            dr.Item("UsedPrice3") = sPrice
            dr.Item("UsedPrice4") = sPrice
            dr.Item("EntPrice1") = sEntPrice1
            dr.Item("EntPrice2") = sEntPrice2
            '#3440 2020/04/24 積算資料と物価の建単価が同一となって・物価にて採用した単価が表示される
            dr.Item("CriKind") = 6
            dr.Item("City") = GetCriCityLite(sCode)
            gdtUsedCri.Rows.Add(dr)
        Else
            ' For an existing code, the name, spec, unit and used prices are overwritten, but
            ' EntPrice1 and EntPrice2 keep their earlier values.
            drs(0).Item("cName") = sName
            drs(0).Item("cStand") = sStand
            drs(0).Item("cUnit") = sUnit
            drs(0).Item("UsedPrice1") = sPrice
            drs(0).Item("UsedPrice2") = sPrice
            drs(0).Item("UsedPrice3") = sPrice
            drs(0).Item("UsedPrice4") = sPrice
            ' The F, S and Z price sets are overwritten only when their check column is non-null
            ' and true.
            If Not IsDBNull(drs(0).Item("FactChk")) AndAlso CBool(drs(0).Item("FactChk")) Then
                drs(0).Item("FUsedPrice1") = sPrice
                drs(0).Item("FUsedPrice2") = sPrice
                drs(0).Item("FUsedPrice3") = sPrice
                drs(0).Item("FUsedPrice4") = sPrice
            End If
            If Not IsDBNull(drs(0).Item("ProvideChk")) AndAlso CBool(drs(0).Item("ProvideChk")) Then
                drs(0).Item("SUsedPrice1") = sPrice
                drs(0).Item("SUsedPrice2") = sPrice
                drs(0).Item("SUsedPrice3") = sPrice
                drs(0).Item("SUsedPrice4") = sPrice
            End If
            If Not IsDBNull(drs(0).Item("ZandoChk")) AndAlso CBool(drs(0).Item("ZandoChk")) Then
                drs(0).Item("ZUsedPrice1") = sPrice
                drs(0).Item("ZUsedPrice2") = sPrice
                drs(0).Item("ZUsedPrice3") = sPrice
                drs(0).Item("ZUsedPrice4") = sPrice
            End If
        End If
    End Sub
#End Region

#End Region

#Region "解像度と画面サイズ等の変更"
    ''' <summary>
    ''' 解像度を自動計算する
    ''' </summary>
    ''' <param name="frmTarget">Form</param>
    ''' <returns>True:解像度が１倍でない／False：解像度が１倍である（変更不要）</returns>
    Friend Function ResizeControlDpiAuto(ByRef frmTarget As Form) As Boolean

        ' With Resume Next, an error partway through leaves the form only partly scaled.
        On Error Resume Next

        Dim cYokuritsuPer As Decimal = 1
        Dim blnResize As Boolean = False

        ResizeControlDpiAuto = False

        'モニタ解像度再取得
        Dim g As Graphics = frmTarget.CreateGraphics()
        ' The ratio is the horizontal DPI over 96; at 144 DPI it is 1.5, and at 96 DPI it is
        ' exactly 1, so nothing is changed.
        cYokuritsuPer = CType(g.DpiX / 96, Decimal)
        g.Dispose()

        If cYokuritsuPer <> 1 Then
            '解像度補正倍率取得
            With frmTarget
                ' Only the width is scaled; the form is then centred horizontally in the working
                ' area of its screen, and Top and Height are left unchanged.
                .Width = Convert.ToInt32(.Width * cYokuritsuPer)
                .Left = CType(Screen.GetWorkingArea(frmTarget).Left + (Screen.GetWorkingArea(frmTarget).Width - frmTarget.Width) / 2, Integer)
                ResizeControlAuto2(frmTarget, cYokuritsuPer)

                '解像度は１倍ではない
                blnResize = True
            End With
        Else
            '解像度は１倍
            blnResize = False
        End If

        ResizeControlDpiAuto = blnResize

        If Err.Number Then
            Err.Clear()
        End If
    End Function

    ''' <summary>
    ''' Recursively scales the Left and Width of every child control by cHoseiPer, and refits the
    ''' columns of C1FlexGrid controls.
    ''' </summary>
    Private Sub ResizeControlAuto2(ByRef ctl As Control, ByVal cHoseiPer As Decimal)
        Dim c As Control
        Dim ctlGrid As C1FlexGrid
        Dim nVisibleIndexMax As Integer

        On Error Resume Next

        For Each c In ctl.Controls

            With c
                ' Only horizontal geometry changes; Top and Height keep their design values.
                .Left = Convert.ToInt32(.Left * cHoseiPer)
                .Width = Convert.ToInt32(.Width * cHoseiPer)

                If TypeOf c Is C1FlexGrid Then
                    ctlGrid = CType(c, C1FlexGrid)

                    Dim i As Integer
                    ' Scales each visible column and remembers the index of the last visible one.
                    For i = 0 To ctlGrid.Cols.Count - 1
                        If ctlGrid.Cols(i).Visible = True Then
                            With ctlGrid.Cols(i)
                                .Width = Convert.ToInt32(.Width * cHoseiPer)
                                nVisibleIndexMax = i
                            End With
                        End If
                    Next

                    ' Without ExtendLastCol, the last visible column absorbs the gap between the
                    ' total column width and the grid's already-scaled client width.
                    If ctlGrid.ExtendLastCol = False Then
                        Dim clngColWidth As Decimal = 0

                        For i = 0 To ctlGrid.Cols.Count - 1
                            If ctlGrid.Cols(i).Visible = True Then
                                clngColWidth = clngColWidth + ctlGrid.Cols(i).Width
                            End If
                        Next

                        ' With a client width of 500 and visible columns totalling 480, the last
                        ' visible column grows by 20; if the total were 520, it would shrink by
                        ' 20.
                        ctlGrid.Cols(nVisibleIndexMax).Width = ctlGrid.Cols(nVisibleIndexMax).Width + (ctlGrid.ClientSize.Width - clngColWidth)
                    End If
                End If

                ' Descends into containers so that nested controls are scaled by the same factor.
                If c.HasChildren Then
                    ResizeControlAuto2(c, cHoseiPer)
                End If
            End With
        Next

        If Err.Number Then
            Err.Clear()
        End If
    End Sub
#End Region

#Region " 解像度により色を切り替える "
    ''' <summary>
    ''' Chooses between a standard colour palette and a high-contrast one, based on the HighContrast
    ''' value in the FontSize section of the local setting file.
    ''' </summary>
    Friend Sub InitColor()
        ' Any value other than "TRUE", in any letter case, selects the standard palette.
        If GetXmlSettingStr(GetLocalSettingFilePath(True), "FontSize", "HighContrast").ToUpper <> "TRUE" Then
            ' The gl values are OLE colour integers passed to SetGridForeColorOLE, while the
            ' gcolor values are Color structures.
            glColorHand = &HC000C0
            glColorCri = ColorTranslator.ToOle(SystemColors.ControlText)
            glColorLand = &H800000 ' 群青
            glColorArrow = 8421504
            glColorUser = ColorTranslator.ToOle(Color.Blue)
            glColorKen = 24576
            glColorAuto = &HC000C0
            glColorCellBackColor = 16707825 '基本セルの設定色
            glColorCellTitleBackColor = 16699859 '基本行の設定色
            gcolorWordRed = System.Drawing.Color.Red
            gcolorBackGray = System.Drawing.Color.FromArgb(64, 64, 64)
            gcolorBackSoftGray = System.Drawing.SystemColors.AppWorkspace
        Else
            ' The high-contrast palette sets the same globals, so callers need not know which mode
            ' is active.
            glColorHand = 14418140
            glColorCri = ColorTranslator.ToOle(SystemColors.ControlText)
            glColorLand = 16765136
            glColorUser = 16752800
            glColorAuto = 15466732
            glColorKen = 53248
            glColorArrow = 10526880
            glColorCellBackColor = 4206640
            glColorCellTitleBackColor = 4202528

            gcolorWordRed = System.Drawing.ColorTranslator.FromOle(RGB(255, 48, 48))
            gcolorBackGray = System.Drawing.ColorTranslator.FromOle(RGB(224, 224, 224))
            gcolorBackSoftGray = System.Drawing.ColorTranslator.FromOle(RGB(128, 128, 128))

        End If


    End Sub

#End Region

#Region "物価単価取得"
    ''' <summary>
    ''' 物価・積算資料の単価を取得する
    ''' </summary>
    ''' <param name="drCri">物価データ行</param>
    ''' <param name="cPrice1">単価1</param>
    ''' <param name="cPrice2">単価2</param>
    ''' <param name="bSourceIsSekisan">True:積算資料／False：建設物価</param>
    ''' <param name="sKind">採用した資料の種別</param>
    ''' <param name="cPriceS">積算資料の単価</param>
    ''' <param name="cPriceK">建設物価の単価</param>
    Friend Sub GetCriPrice(ByVal drCri As DataRow, ByRef cPrice1 As Decimal, ByRef cPrice2 As Decimal, Optional ByVal bSourceIsSekisan As Boolean = True, Optional ByRef sKind As String = "", Optional ByRef cPriceS As Decimal = 0, Optional ByRef cPriceK As Decimal = 0)

        ' If a conversion fails, for example CDec on a DBNull price, Resume Next leaves that work
        ' value at 0.
        On Error Resume Next

        ' Every price output is zeroed first, so a null row or an eEnd code returns zeros; sKind
        ' is not reset on those paths.
        cPrice1 = 0
        cPrice2 = 0
        cPriceS = 0
        cPriceK = 0

        If drCri IsNot Nothing Then
            Dim sCode As String = ThatsNull(drCri("Code"))
            ' 物価情報の番号の取得
            Dim eIndex As genumUseCriKindIndex = GetUseCriKindIndex(sCode)
            If eIndex = genumUseCriKindIndex.eEnd Then
                Exit Sub
            End If

            Dim cPrice1Work As Decimal
            Dim cPrice2Work As Decimal
            ' Both branches read the same two columns; they differ only in whether price 1 is
            ' reported as the 積算資料 price (cPriceS) or the 建設物価 price (cPriceK).
            If bSourceIsSekisan Then
                cPrice1Work = CDec(drCri("Price" & CStr(gUseCriNo(eIndex, 0).CriNumber)))
                cPrice2Work = CDec(drCri("Price" & CStr(gUseCriNo(eIndex, 1).CriNumber)))
                cPriceS = cPrice1Work
            Else
                cPrice1Work = CDec(drCri("Price" & CStr(gUseCriNo(eIndex, 0).CriNumber)))
                cPrice2Work = CDec(drCri("Price" & CStr(gUseCriNo(eIndex, 1).CriNumber)))
                cPriceK = cPrice1Work
            End If

            ' With no 建設物価 data, an unexpected code length, a kind other than materials, wood or
            ' standard price, or a code that is not a standard price, no comparison is made: the
            ' own prices stand and sKind is empty.
            If Not gbCriExistKensetu _
            OrElse (sCode.Length <> gnCodeKeta積算資料 And sCode.Length <> gnCodeKetaランド And sCode.Length <> gnCodeKeta建設物価) _
            OrElse (eIndex <> genumUseCriKindIndex.eSizai And eIndex <> genumUseCriKindIndex.eWood And eIndex <> genumUseCriKindIndex.StandardPrice) _
            OrElse Not IsKijyunTanka(sCode) Then
                sKind = ""
            ElseIf gUseCriNo(eIndex, 0).CompareKind = genumCriUseHikaku.eNotCompare Then
                If sCode.Length <> gnCodeKetaランド Then
                    If bSourceIsSekisan Then
                        sKind = "資料"
                    Else
                        sKind = "物価"
                    End If
                Else
                    sKind = ""
                End If
            Else
                '比較先のコードとテーブル
                Dim sOtherCode As String = GetCriOtherCodeCache(sCode)
                Dim sTable As String = ""
                If bSourceIsSekisan Then
                    sKind = "資料"
                    If eIndex <> genumUseCriKindIndex.eWood OrElse gtOyaInfo.ParentApp = ParentAppKind.eOyaDoboku Then
                        sTable = "Cri_KB"
                    Else
                        sTable = "Woody_KB"
                    End If
                Else
                    sKind = "物価"
                    If eIndex <> genumUseCriKindIndex.eWood OrElse gtOyaInfo.ParentApp = ParentAppKind.eOyaDoboku Then
                        sTable = "Cri"
                    Else
                        sTable = "Woody"
                    End If
                End If

                Using dtOther As DataTable = GetCriCacheData(sTable, sOtherCode)
                    ' Row 0 is used if its Code is non-empty; if its first price is 0 and a second
                    ' row exists, both prices are taken from row 1 instead.
                    If dtOther IsNot Nothing AndAlso dtOther.Rows.Count <> 0 AndAlso ThatsNull(dtOther.Rows(0)("Code")) <> "" Then
                        Dim cOtherPrice1 As Decimal = ThatsNullNum(dtOther.Rows(0)("Price" & CStr(gUseCriNo(eIndex, 0).CriNumber)), 0)
                        Dim cOtherPrice2 As Decimal = ThatsNullNum(dtOther.Rows(0)("Price" & CStr(gUseCriNo(eIndex, 1).CriNumber)), 0)
                        If cOtherPrice1 = 0 AndAlso dtOther.Rows.Count >= 2 Then
                            cOtherPrice1 = ThatsNullNum(dtOther.Rows(1)("Price" & CStr(gUseCriNo(eIndex, 0).CriNumber)), 0)
                            cOtherPrice2 = ThatsNullNum(dtOther.Rows(1)("Price" & CStr(gUseCriNo(eIndex, 1).CriNumber)), 0)
                        End If

                        ' Both branches pass the 積算資料 price first and the 建設物価 price second; sKind
                        ' goes only with price 1, and price 2 gets an empty string.
                        If bSourceIsSekisan Then
                            cPrice1Work = GetCriPriceCalc(sCode, cPrice1Work, cOtherPrice1, eIndex, 0, sKind)
                            cPrice2Work = GetCriPriceCalc(sCode, cPrice2Work, cOtherPrice2, eIndex, 1, "")
                            cPriceK = cOtherPrice1
                        Else
                            cPrice1Work = GetCriPriceCalc(sCode, cOtherPrice1, cPrice1Work, eIndex, 0, sKind)
                            cPrice2Work = GetCriPriceCalc(sCode, cOtherPrice2, cPrice2Work, eIndex, 1, "")
                            cPriceS = cOtherPrice1
                        End If
                    End If
                End Using

                ' For ランド-length codes, a kind that is still just 資料 or 物価 is cleared, so only
                ' other results from GetCriPriceCalc are shown.
                If sCode.Length = gnCodeKetaランド Then
                    If sKind = "資料" OrElse sKind = "物価" Then
                        sKind = ""
                    End If
                End If
            End If

            ' If no matching row was found, the own prices are returned unchanged.
            cPrice1 = cPrice1Work
            cPrice2 = cPrice2Work
        End If

        If Err.Number Then
            Err.Clear()
        End If
    End Sub
#End Region

End Module
