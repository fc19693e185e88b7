' Reads the cover, breakdown and unit-price sheets of a C1Excel workbook and writes their rows
' into the work database through SaveDBLineData and gclsDbWork. The Get* methods fill fixed
' answers for the caller: file list, sheet filter, document names and follow-up package names.
' XlsToMdbInitType adds four PdfStreamHead format rows before any sheet is read. XlsToMdb is then
' called once per sheet name, reports progress through gclsXls and hands the sheet to the reader
' chosen by its exact name. Each reader rebuilds a 42-slot string array indexed by UtiwakePos for
' every record, and GetUserCode turns a reference cell into a number and report kind. Every method
' except GetUserCode runs under On Error Resume Next, so a failing statement is skipped and later
' steps still run.
Option Strict Off
Option Explicit On

Imports C1.C1Excel

Public Class XlsBookToMdbImporter

    '/**************************************************************************/
    '/* 関数名 : GetFileNames
    '/*--------------------------------------------------------------------------
    '/* 機能 : 本パッケージで処理対象となるファイル名の配列を返す
    '/* 
    '/* 引数 : sFileNames ... 処理対象となるファイル名の配列を返す変数
    '/* 
    '/* 備考 : 
    '/*--------------------------------------------------------------------------
    '/* 機能説明 : 
    '/*
    '/*--------------------------------------------------------------------------
    '/* 履歴 : 
    '/**************************************************************************/
    Public Sub GetFileNames(ByRef sFileNames() As String)

        On Error Resume Next                                        '//エラートラップの設定

        ' The caller always gets a one-element array whose only entry is an empty string; any
        ' error is cleared before returning.
        ReDim sFileNames(0)
        sFileNames(0) = ""

        If Err.Number <> 0 Then
            Err.Clear()
        End If

    End Sub
    '/**************************************************************************/
    '/* 関数名 : GetSheetNames
    '/*--------------------------------------------------------------------------
    '/* 機能 : 本パッケージで処理対象となるシート名の配列を返す
    '/* 
    '/* 引数 : sSheetNames() ... 処理対象となるシート名の配列を返す変数
    '/* 
    '/* 備考 : 
    '/*--------------------------------------------------------------------------
    '/* 機能説明 : 
    '/*
    '/*--------------------------------------------------------------------------
    '/* 履歴 : Ver 1.00
    '/**************************************************************************/
    Public Sub GetSheetNames(ByRef sSheetNames() As String)

        On Error Resume Next                                        '//エラートラップの設定

        ReDim sSheetNames(0)
        ' A single "*" entry is the whole sheet list; actual sheet selection happens in XlsToMdb
        ' by exact name.
        sSheetNames(0) = "*"

        If Err.Number <> 0 Then
            Err.Clear()
        End If

    End Sub
    '/**************************************************************************/
    '/* 関数名 : GetDocumentNames
    '/*--------------------------------------------------------------------------
    '/* 機能 : 本パッケージで処理対象となる帳票名の配列を返す
    '/* 
    '/* 引数 : sDocumentNames() ... 処理対象となる帳票名の配列を返す変数
    '/* 
    '/* 備考 : 
    '/*--------------------------------------------------------------------------
    '/* 機能説明 : 
    '/*
    '/*--------------------------------------------------------------------------
    '/* 履歴 : Ver 1.00
    '/**************************************************************************/
    Public Sub GetDocumentNames(ByRef sDocumentNames(,) As String)

        On Error Resume Next                                        '//エラートラップの設定

        ' No ReDim is done here, so the caller must size the array with at least two rows and a
        ' column for each GEnumReport value used. An out-of-range write raises an error that the
        ' trap skips, leaving that slot as it was. Row 0 holds the plain name and row 1 the ",号"
        ' variant; eUtiwake has only row 0.
        sDocumentNames(0, GEnumReport.eUtiwake) = "内訳表"
        sDocumentNames(0, GEnumReport.eDaika1) = "施工歩掛表"
        sDocumentNames(1, GEnumReport.eDaika1) = "施工歩掛表 ,号"
        sDocumentNames(0, GEnumReport.eDaika2) = "単価表 SJ"
        sDocumentNames(1, GEnumReport.eDaika2) = "単価表 SJ ,号"

        '変換パッケージに帳票名を渡すと、PdfTitleのhNameにその帳票名がはいる、という意味です
        If Err.Number <> 0 Then
            Err.Clear()
        End If

    End Sub
    '/**************************************************************************/
    '/* 関数名 : GetConvertPackageName
    '/*--------------------------------------------------------------------------
    '/* 機能 : 本パッケージで変換後ファイルに対して後処理が必要な場合に
    '/*        後処理を行う本パッケージより呼ばれるパッケージを返す
    '/* 
    '/* 引数 : sConvertPackageName ... 変換パッケージ関数の配列を返す変数
    '/* 
    '/* 備考 : 三者モードに限っては変換パッケージを二つまでしか指定できない
    '/*        複数モードに限っては前処理が必要なパッケージを指定する
    '/*        (本名称は、変換後ファイルに対して後処理が必要な場合にも適用される名称であり)
    '/*        (後処理変換パッケージを指定する仕組みもあるがそれは現状未定義である)
    '/*--------------------------------------------------------------------------
    '/* 機能説明 : 
    '/* 
    '/*--------------------------------------------------------------------------
    '/* 履歴 : Ver 1.00
    '/**************************************************************************/
    Public Sub GetConvertPackageName(ByRef sConvertPackageName As String, ByRef sConvertSpecialName As String)

        On Error Resume Next                                        '//エラートラップの設定

        ' Both outputs are always set to empty strings, so the caller gets no follow-up package
        ' from this class.
        sConvertPackageName = ""                    '//変換後ファイルに対して後処理が必要な場合は変換後処理パッケージを返す
        sConvertSpecialName = ""                    '//現在の時点では後処理に関しては未定義である

        If Err.Number <> 0 Then
            Err.Clear()
        End If

    End Sub
    '/**************************************************************************/
    '/* 関数名 : XlsToMdbInitType
    '/*--------------------------------------------------------------------------
    '/* 機能 : 変換前Mdbファイルを初期化する 三者モード時では呼ばれないので注意すること
    '/*        (例えばPdfNameテーブル、PdfTitleテーブル、PdfStreamHeadテーブルを編集する)
    '/* 
    '/*
    '/* 備考 : １回の変換で１回のみコールされる
    '/*--------------------------------------------------------------------------
    '/* 機能説明 : 
    '/*
    '/*--------------------------------------------------------------------------
    '/* 履歴 : Ver 1.00
    '/**************************************************************************/
    Public Function XlsToMdbInitType() As Integer

        On Error Resume Next                                        '//エラートラップの設定

        ' Adds one PdfStreamHead row for each of eDaika1 to eDaika4, with ReportNo, LineNo and
        ' PageNo all -1 and Level3 "UserCodeFormat". hName carries the label format for that
        ' report kind, and the first two labels match row 1 of GetDocumentNames. Each row is built
        ' as AddNew, the AddData calls, then AddUpdate, and that order must hold within a block.
        With gclsDbWork
            .AddNew("PdfStreamHead")
            .AddData("ReportId", GEnumReport.eDaika1)
            .AddData("ReportNo", -1)
            .AddData("LineNo", -1)
            .AddData("PageNo", -1)
            .AddData("Level3", "UserCodeFormat")
            .AddData("hName", "施工歩掛表 ,号")
            .AddUpdate()
        End With

        With gclsDbWork
            .AddNew("PdfStreamHead")
            .AddData("ReportId", GEnumReport.eDaika2)
            .AddData("ReportNo", -1)
            .AddData("LineNo", -1)
            .AddData("PageNo", -1)
            .AddData("Level3", "UserCodeFormat")
            .AddData("hName", "単価表 SJ ,号")
            .AddUpdate()
        End With

        With gclsDbWork
            .AddNew("PdfStreamHead")
            .AddData("ReportId", GEnumReport.eDaika3)
            .AddData("ReportNo", -1)
            .AddData("LineNo", -1)
            .AddData("PageNo", -1)
            .AddData("Level3", "UserCodeFormat")
            .AddData("hName", "単価表 F ,号")
            .AddUpdate()
        End With

        With gclsDbWork
            .AddNew("PdfStreamHead")
            .AddData("ReportId", GEnumReport.eDaika4)
            .AddData("ReportNo", -1)
            .AddData("LineNo", -1)
            .AddData("PageNo", -1)
            .AddData("Level3", "UserCodeFormat")
            .AddData("hName", "施工P単価表 ,号")
            .AddUpdate()
        End With

        If Err.Number <> 0 Then
            Err.Clear()
        End If

    End Function
    '/**************************************************************************/
    '/* 関数名 : XlsToMdb
    '/*--------------------------------------------------------------------------
    '/* 機能 : 変換前シートから指定帳票に関連するテーブルのみに情報をコピー
    '/* 
    '/* 引数 : 
    '/* 
    '/* 備考 : Mdbデータ構造で設定される項目以外（FRBのみ設定される項目）はブランクでセットすること
    '/*        データがテーブル化されず、すべてHeadテーブルおよびLineテーブルに追加されるため
    '/*--------------------------------------------------------------------------
    '/* 機能説明 : 
    '/* 
    '/*--------------------------------------------------------------------------
    '/* 履歴 : Ver 1.00
    '/**************************************************************************/
    Public Function XlsToMdb(ByRef xlsBook As C1XLBook, ByRef sSheetName As String) As Integer

        ' nRet keeps its default 0 when the sheet name matches no branch, so unknown sheets write
        ' nothing and return 0.
        Dim nRet As Integer
        Dim nSheetIndex As Integer

        '//エラートラップの設定
        On Error Resume Next

        '//pdf出力時のプログレス制御のために現在処理中のシートインデックスを取得する
        For nSheetIndex = 0 To xlsBook.Sheets.Count - 1
            ' If no sheet has the given name, the loop ends with nSheetIndex equal to
            ' Sheets.Count.
            If xlsBook.Sheets(nSheetIndex).Name = sSheetName Then Exit For
        Next

        '//プログレスバー表示(XLS読込中)
        gclsXls.RaiseEventProgress((nSheetIndex.ToString & "シート目を読込中..."), "", CInt(10 + Int(nSheetIndex / Math.Max(xlsBook.Sheets.Count - 1, 1) * 80)))

        ' The percentage passed to the progress call above is 10 plus this sheet's share of 80.
        ' With 5 sheets and index 2, 2 / 4 * 80 = 40, giving 50. Math.Max keeps the divisor at
        ' least 1 for a one-sheet book. The names below must match the sheet name exactly.
        If sSheetName = "設計書鏡" Then
            '//プログレスバー表示(XLS読込中)
            gclsXls.RaiseEventProgress("工事情報を読込中...", "3/4", 10)
            nRet = XlsToMdbHyousi(xlsBook, sSheetName)
        ElseIf sSheetName = "内訳表" Then
            '//プログレスバー表示(XLS読込中)
            gclsXls.RaiseEventProgress("内訳表を読込中...", "3/4", 20)
            ' The sheet index is used by the breakdown reader as its report number.
            nRet = XlsToMdbUtiwake(xlsBook, sSheetName, nSheetIndex)
        ElseIf sSheetName = "単価表（施工単価）" Then
            '//プログレスバー表示(XLS読込中)
            gclsXls.RaiseEventProgress("単価表（施工単価）を読込中...", "3/4", 40)
            ' The 施工単価 sheet goes to XlsToMdbDaika under eDaika1.
            nRet = XlsToMdbDaika(xlsBook, sSheetName, nSheetIndex, GEnumReport.eDaika1)
        ElseIf sSheetName = "単価表（未登録代価）" Then
            '//プログレスバー表示(XLS読込中)
            gclsXls.RaiseEventProgress("単価表（未登録代価）を読込中...", "3/4", 60)
            ' The 未登録代価 sheet uses XlsToMdbDaika2, whose header and usage columns sit one column
            ' further left than in XlsToMdbDaika.
            nRet = XlsToMdbDaika2(xlsBook, sSheetName, nSheetIndex, GEnumReport.eDaika2)
        End If

        ' The reader's Err.Number becomes the result, so nonzero means a reader statement failed.
        XlsToMdb = nRet

        If Err.Number <> 0 Then
            Call ShowError()
            Err.Clear()
        End If

    End Function
    ''' <summary>
    ''' Writes at most one eCover line. Name comes from cell (1,4) and remarks from cell (4,4), with
    ''' quantity "1" and unit 式. Nothing is written when cell (2,2) reads "工事番号".
    ''' </summary>
    Private Function XlsToMdbHyousi(ByRef xlsBook As C1XLBook, sSheetName As String) As Integer
        Dim sUSP(41) As String
        Dim xlsSheet As XLSheet

        On Error Resume Next

        xlsSheet = xlsBook.Sheets(sSheetName)

        With xlsSheet
            ' ThatsNull is applied before the comparison, so an empty cell is compared through its
            ' converted value.
            If ThatsNull(.Item(2, 2).Text) <> "工事番号" Then

                ' Array.Clear sets all 42 slots to Nothing. The numeric fields are then given "0",
                ' so only the name, remarks, quantity and unit differ from the defaults.
                Call System.Array.Clear(sUSP, 0, sUSP.Length)
                sUSP(UtiwakePos.ChouseihiritsuF) = "0"
                sUSP(UtiwakePos.FukuseiF) = "0"
                sUSP(UtiwakePos.Suuryou) = "0"
                sUSP(UtiwakePos.Yosan_K_Z) = "0"
                sUSP(UtiwakePos.Yosan_K_T_Z) = "0"
                sUSP(UtiwakePos.Yosan_Z) = "0"
                sUSP(UtiwakePos.Yosan_T_Z) = "0"
                sUSP(UtiwakePos.Keiryousuuryou) = "0"
                sUSP(UtiwakePos.DaikaHoyouhyoNo) = "0"
                sUSP(UtiwakePos.DaikaReportId) = "0"

                sUSP(UtiwakePos.Meisyou) = ThatsNull(.Item(1, 4).Text)         '名称
                sUSP(UtiwakePos.Tekiyou) = ThatsNull(.Item(4, 4).Text)
                sUSP(UtiwakePos.Suuryou) = "1"
                sUSP(UtiwakePos.Tani) = "式"

                ' This is the same SaveDBLineData call shape as the breakdown reader, with the
                ' line and page arguments fixed at 0.
                Call SaveDBLineData(GEnumReport.eCover, 1, 0, 0, sUSP)
            End If
        End With
        xlsSheet = Nothing

        ' Err.Number is captured as the result before it is cleared below, so a failure is both
        ' shown and returned.
        XlsToMdbHyousi = Err.Number
        If Err.Number <> 0 Then
            Call ShowError()
            Err.Clear()
        End If
    End Function
    '/**************************************************************************/
    '/* 関数名 : XlsToMdbUtiwake
    '/*--------------------------------------------------------------------------
    '/* 機能 : XlsをMDBファイルに変換します
    '/* 
    '/* 引数 : 
    '/* 
    '/* 備考 : 
    '/*      :
    '/*--------------------------------------------------------------------------
    '/* 機能説明 : 
    '/*
    '/*--------------------------------------------------------------------------
    '/* 履歴 : Ver 1.00
    '/**************************************************************************/
    Private Function XlsToMdbUtiwake(
                        ByRef xlsBook As C1XLBook,
                        ByVal sSheetName As String,
                        ByVal lSheetNumber As Integer) As Integer

        ' sUSP(41) has 42 slots, one per UtiwakePos index, and is reused for every saved line.
        Dim sUSP(41) As String
        Dim xlsSheet As XLSheet

        On Error Resume Next

        xlsSheet = xlsBook.Sheets(sSheetName)

        With xlsSheet
            Dim nRow As Integer
            ' nKbn is set in every branch of the classification below, so no value carries over
            ' from the previous item.
            Dim nKbn As Integer         '；行区分 0; 大項目 1; 中項目 2; 小項目 3; 補助科目> 4 ; 積算行
            Dim nRow2 As Integer

            nRow = .Rows.Count

            ' The report number is the sheet's index in the workbook and stays fixed for every
            ' line on this sheet. nLine numbers only the lines actually saved.
            Dim nReportNo As Integer = lSheetNumber ' ・・・変換前ファイル上の「頁」単位であり、Mdbファイル上の「頁」単位ではない
            Dim nLine As Integer = 1
            nRow2 = 0
            ' Skips to the first column-1 cell reading "名称" once full-width and half-width spaces
            ' are removed. Data starts two rows below that header. If no header is found, nRow2
            ' reaches nRow - 1 and the item loop never runs.
            While nRow2 < nRow - 1
                If ThatsNull(.Item(nRow2, 1).Text).Replace("　", "").Replace(" ", "") = "名称" Then
                    nRow2 = nRow2 + 2
                    Exit While
                End If
                nRow2 = nRow2 + 1
            End While

            ' Each item spans four rows starting at nRow2. The loop stops at the last row, or
            ' earlier at the 直接工事費計 row.
            While nRow2 < nRow - 1
                ' The record is reset for every item so that no field from the previous item leaks
                ' into this one.
                Call System.Array.Clear(sUSP, 0, sUSP.Length)
                sUSP(UtiwakePos.ChouseihiritsuF) = "0"
                sUSP(UtiwakePos.FukuseiF) = "0"
                sUSP(UtiwakePos.Suuryou) = "0"
                sUSP(UtiwakePos.Yosan_K_Z) = "0"
                sUSP(UtiwakePos.Yosan_K_T_Z) = "0"
                sUSP(UtiwakePos.Yosan_Z) = "0"
                sUSP(UtiwakePos.Yosan_T_Z) = "0"
                sUSP(UtiwakePos.Keiryousuuryou) = "0"
                sUSP(UtiwakePos.DaikaHoyouhyoNo) = "0"
                sUSP(UtiwakePos.DaikaReportId) = "0"


                Dim sOutline As String = ThatsNull(.Item(nRow2, 2).Text).Replace(vbLf, "").Replace(vbCr, "")
                ' The 工種/代価 text is the column-6 cells of the item's first two rows joined, with
                ' line breaks removed from each.
                Dim sKoudai As String = ThatsNull(.Item(nRow2, 6).Text).Replace(vbLf, "").Replace(vbCr, "") & ThatsNull(.Item(nRow2 + 1, 6).Text).Replace(vbLf, "").Replace(vbCr, "")

                ' The 直接工事費計 row ends the breakdown, and nothing at or after it is read.
                If sOutline = "直接工事費計" Then
                    Exit While
                End If

                ' The level comes from the leading spaces of column 2. The longest indent must be
                ' tested first, because a 5-space prefix also starts with 4 and 2 spaces. For
                ' example, "    土工" (4 spaces) gives level 2 as ChuKoumoku. A single leading
                ' space, as in " 計", falls to -1 and is not saved. An empty outline with text in
                ' column 6 is level 4.
                If sKoudai <> "" AndAlso sOutline = "" Then
                    '' 行区分が決定できない目的変数中項目と部位毎に有る大項目を大項目と仮決定する 2019/3/27
                    sUSP(UtiwakePos.Meisyou) = Trim(sKoudai)
                    nKbn = 4
                ElseIf Left(sOutline, Len("      ")) = "      " OrElse Left(sOutline, Len("     ")) = "     " Then
                    '; 2019/3/27
                    sUSP(UtiwakePos.SyoKoumoku) = Trim(sOutline)
                    nKbn = 3
                ElseIf Left(sOutline, Len("    ")) = "    " Then
                    sUSP(UtiwakePos.ChuKoumoku) = Trim(sOutline)
                    nKbn = 2
                ElseIf Left(sOutline, Len("  ")) = "  " Then
                    sUSP(UtiwakePos.DaiKoumoku) = Trim(sOutline)
                    nKbn = 1
                ElseIf Left(sOutline, 1) <> " " Then
                    sUSP(UtiwakePos.HonyouTenbou) = Trim(sOutline)
                    nKbn = 0
                Else
                    ' 計算行
                    nKbn = -1
                End If

                ' Levels 0 to 3 are summary rows saved as quantity 1 with unit 式. Level 4 reads
                ' its remarks, unit, quantity and reference from rows 3 and 4 of the item block.
                If 0 <= nKbn Then
                    If 4 > nKbn Then
                        sUSP(UtiwakePos.Tani) = "式"
                        sUSP(UtiwakePos.Suuryou) = "1"
                    Else
                        ' 直接工事費-nameは、例えば"掘削工"、"埋戻工"の名称、nameはZレベルの摘要に当たる
                        sUSP(UtiwakePos.Tekiyou) = ThatsNull(.Item(nRow2 + 2, 6).Text).Replace(vbLf, "").Replace(vbCr, "") & ThatsNull(.Item(nRow2 + 3, 6).Text).Replace(vbLf, "").Replace(vbCr, "")
                        ' Unit is column 8 and quantity is column 7 of the item's fourth row;
                        ' remarks join column 6 of the third and fourth rows.
                        sUSP(UtiwakePos.Tani) = ThatsNull(.Item(nRow2 + 3, 8).Text)
                        sUSP(UtiwakePos.Suuryou) = ThatsNullNum(.Item(nRow2 + 3, 7).Text)

                        Dim nUserCode As Integer
                        Dim eUserCodeOf As GEnumReport
                        ' Column 13 of the fourth row holds the reference to a unit-price sheet,
                        ' such as "単価表(SJ12)".
                        GetUserCode(ThatsNull(.Item(nRow2 + 3, 13).Text), nUserCode, eUserCodeOf)
                        ' The reference fields keep their "0" defaults unless a nonzero code was
                        ' parsed.
                        If 0 <> nUserCode Then
                            sUSP(UtiwakePos.DaikaHoyouhyoNo) = nUserCode
                            sUSP(UtiwakePos.DaikaReportId) = eUserCodeOf
                        End If
                    End If

                    ' Level 0 to 4 lines all go to eUtiwake, with nLine as the running line and
                    ' the sheet index as report number.
                    Call SaveDBLineData(GEnumReport.eUtiwake, 1, nLine, nReportNo, sUSP)

                    ' nLine advances only for saved lines, which drives the eight-per-page check
                    ' below.
                    nLine = nLine + 1
                End If
                ' The next item starts four rows down, whether or not this one was saved.
                nRow2 = nRow2 + 4
                ' Each page of the sheet holds eight items, so after every eighth saved line
                ' (nLine 9, 17, ...; (9 - 1) Mod 8 = 0) the scan looks for the next "名称" header.
                If 0 <= nKbn AndAlso (nLine - 1) Mod 8 = 0 Then
                    ' This is the same header scan as before the loop. The rows from the end of
                    ' one page to the next "名称" header are skipped, and reading resumes two rows
                    ' below that header.
                    While nRow2 < nRow - 1
                        If ThatsNull(.Item(nRow2, 1).Text).Replace("　", "").Replace(" ", "") = "名称" Then
                            nRow2 = nRow2 + 2
                            Exit While
                        End If
                        nRow2 = nRow2 + 1
                    End While
                End If
            End While

        End With
        xlsSheet = Nothing

        ' Err.Number is returned before the error is cleared.
        XlsToMdbUtiwake = Err.Number
        If Err.Number <> 0 Then
            Call ShowError()
        End If

        If Err.Number <> 0 Then
            Err.Clear()
        End If

    End Function
    ''' <summary>
    ''' Parses a reference like "施工歩掛表(X-3)". The prefix picks the report kind and separators, and
    ''' the text between them becomes the code. The outputs are always reset first, so a cell with
    ''' no known prefix yields code 0 and eNone.
    ''' </summary>
    Private Function GetUserCode(sOutline As String, ByRef nUserCode As Integer, ByRef eUserCodeType As GEnumReport) As Integer
        Dim sSepS As String
        Dim sSepE As String

        eUserCodeType = GEnumReport.eNone
        nUserCode = 0

        ' "単価表(SJ" is tested before "単価表(F", and each prefix selects its own separators.
        If sOutline.StartsWith("施工歩掛表(") Then
            eUserCodeType = GEnumReport.eDaika1
            sSepS = "-" : sSepE = ")"
        ElseIf sOutline.StartsWith("単価表(SJ") Then
            eUserCodeType = GEnumReport.eDaika2
            sSepS = "(SJ" : sSepE = ")"
        ElseIf sOutline.StartsWith("単価表(F") Then
            eUserCodeType = GEnumReport.eDaika3
            sSepS = "-" : sSepE = ")"
        ElseIf sOutline.StartsWith("施工P単価表(") Then
            eUserCodeType = GEnumReport.eDaika4
            sSepS = "-" : sSepE = ")"
        Else
            sSepS = "" : sSepE = ""
        End If

        ' This is the Substring between the separators. For "施工歩掛表(X-3)", "-" is at 7 and ")" is
        ' at 9, so Substring(8, 1) gives "3". For "単価表(SJ12)", "(SJ" is at 3 and ")" at 8, so
        ' Substring(6, 2) gives "12".
        If sSepS <> "" Then
            '; 2019/4/16
            nUserCode = ThatsNullInt(sOutline.Substring(sOutline.IndexOf(sSepS) + sSepS.Length, sOutline.IndexOf(sSepE) - sOutline.IndexOf(sSepS) - sSepS.Length))
        End If

        ' A code that converts to 0 also clears the kind, so callers can test nUserCode alone.
        If nUserCode = 0 Then
            eUserCodeType = GEnumReport.eNone
        End If

        ' The callers ignore this return value and read the ByRef outputs instead.
        Return nUserCode
    End Function
    Private Function XlsToMdbDaika(ByRef xlsBook As C1XLBook, sSheetName As String, lSheetNumber As Integer, eReport As GEnumReport) As Integer
        '        如何なる場合も、既存の歩掛番号に重複する場合は考えないこと．
        '        既存の歩掛番号に重複内容の場合は、番号を変えて登録する、という約束にする。
        Dim sUSP(41) As String
        ' nSheetIndex starts at the sheet index and goes up by one for every header found. Each
        ' saved line thus carries the page the block was on.
        Dim nSheetIndex As Integer
        Dim xlsSheet As XLSheet

        On Error Resume Next

        xlsSheet = xlsBook.Sheets(sSheetName)

        With xlsSheet
            Dim nRow As Integer
            Dim nRow2 As Integer

            nRow = .Rows.Count

            ' This starts one above the largest ReportNo stored for eDaika1, and each new block
            ' adds one more before saving. For example, if the query yields -1, as when only the
            ' XlsToMdbInitType row exists, the first block is saved as report 1.
            Dim nReportNo As Integer = gclsDbWork.ExecuteScalarInteger("SELECT MAX(ReportNo) FROM PdfStreamHead WHERE ReportId=" & ThatsNullNum(GEnumReport.eDaika1).ToString) + 1 ' ・・・変換前ファイル上の「頁」単位であり、Mdbファイル上の「頁」単位ではない
            nSheetIndex = lSheetNumber
            Dim nLine As Integer = 1
            nRow2 = 1
            ' The start value never equals a converted code, so the first header always starts a
            ' new report.
            Dim sLastHoyoNo As String = "TEMP"
            Dim bHaveDetailFld As Boolean
            ' While bHaveDetailFld is False, the loop moves one row at a time looking for a
            ' header. Once inside a block, it moves four rows per item.
            While nRow2 < nRow
                If bHaveDetailFld = False Then
                    If ATrim(.Item(nRow2, 1).Text) = "名称・規格" Then
                        bHaveDetailFld = True
                        ' The reference sits in column 7 two rows above the header row.
                        Dim sHoyoNum2 As String = ThatsNull(.Item(nRow2 - 2, 7).Text).Trim
                        '//名称の入力セルの上にある文字列"施工歩掛表(－16○)"までみる
                        Dim nUserCode As Integer
                        Dim eUserCodeOf As GEnumReport
                        GetUserCode(sHoyoNum2, nUserCode, eUserCodeOf)
                        ' When a header repeats the last block's code, the block continues onto a
                        ' new page. The page number advances, but the report number and line count
                        ' carry on, so lines keep numbering across pages.
                        If sLastHoyoNo = ThatsNull(nUserCode) Then
                            nSheetIndex += 1 '↑３レコード以降 歩掛番号の登録処置省略
                        Else
                            nSheetIndex += 1
                            nReportNo += 1
                            nLine = 1
                            Call Array.Clear(sUSP, 0, sUSP.Length)
                            sUSP(UtiwakePos.ChouseihiritsuF) = "0"
                            sUSP(UtiwakePos.FukuseiF) = "0"
                            sUSP(UtiwakePos.Suuryou) = "0"
                            sUSP(UtiwakePos.Yosan_K_Z) = "0"
                            sUSP(UtiwakePos.Yosan_K_T_Z) = "0"
                            sUSP(UtiwakePos.Yosan_Z) = "0"
                            sUSP(UtiwakePos.Yosan_T_Z) = "0"
                            sUSP(UtiwakePos.Keiryousuuryou) = "0"
                            ' The block title comes from column 1 two rows above the header.
                            ' Remarks join columns 1 and 6 of the row above, and quantity and unit
                            ' come from columns 7 and 8 of that row.
                            sUSP(UtiwakePos.Meisyou) = ThatsNull(.Item(nRow2 - 2, 1).Text).Trim
                            sUSP(UtiwakePos.Tekiyou) = (ThatsNull(.Item(nRow2 - 1, 1).Text).Trim & " " & ThatsNull(.Item(nRow2 - 1, 6).Text).Trim).Trim
                            sUSP(UtiwakePos.Suuryou) = ThatsNull(.Item(nRow2 - 1, 7).Text).Trim
                            sUSP(UtiwakePos.Tani) = ThatsNull(.Item(nRow2 - 1, 8).Text).Trim

                            ' USER+"代価コード"を記録する
                            sUSP(UtiwakePos.DaikaReportId) = ThatsNull(CInt(eReport))
                            sUSP(UtiwakePos.DaikaHoyouhyoNo) = ThatsNull(nUserCode)
                            Call SaveDBLineData(eReport, nReportNo, 0, nSheetIndex, sUSP)
                            ' The stored code string is remembered for the continuation check
                            ' above.
                            sLastHoyoNo = sUSP(UtiwakePos.DaikaHoyouhyoNo)
                        End If
                    End If
                    nRow2 += 1
                Else
                    Dim sText As String = ThatsNull(.Item(nRow2, 1).Text)
                    ' A 合計 or 単位当り cell two rows down marks the closing block. Detail mode ends,
                    ' but nRow2 still moves four rows past it, and header scanning resumes after
                    ' the totals.
                    If ATrim(ThatsNull(.Item(nRow2 + 2, 1).Text)) = "合計" _
                            OrElse ATrim(ThatsNull(.Item(nRow2 + 2, 1).Text)) = "単位当り" Then
                        bHaveDetailFld = False
                    Else
                        ' Every four-row item resets the record, even when nothing is saved.
                        Call Array.Clear(sUSP, 0, sUSP.Length)
                        sUSP(UtiwakePos.ChouseihiritsuF) = "0"
                        sUSP(UtiwakePos.FukuseiF) = "0"
                        sUSP(UtiwakePos.Suuryou) = "0"
                        sUSP(UtiwakePos.Yosan_K_Z) = "0"
                        sUSP(UtiwakePos.Yosan_K_T_Z) = "0"
                        sUSP(UtiwakePos.Yosan_Z) = "0"
                        sUSP(UtiwakePos.Yosan_T_Z) = "0"
                        sUSP(UtiwakePos.Keiryousuuryou) = "0"
                        sUSP(UtiwakePos.DaikaHoyouhyoNo) = "0"
                        sUSP(UtiwakePos.DaikaReportId) = "0"
                        ' An item with an empty name is not saved, but nLine still advances, so
                        ' gaps in the sheet leave gaps in line numbers.
                        If sText <> "" Then
                            '; Here 単価表（施工単価）
                            sUSP(UtiwakePos.Meisyou) = sText '名称
                            ' Remarks are column 1 of the third row. Unit and quantity come from
                            ' columns 3 and 2 of that row.
                            sUSP(UtiwakePos.Tekiyou) = ThatsNull(.Item(nRow2 + 2, 1).Text)
                            sUSP(UtiwakePos.Tani) = ThatsNull(.Item(nRow2 + 2, 3).Text).Trim
                            sUSP(UtiwakePos.Suuryou) = ThatsNullNum(.Item(nRow2 + 2, 2).Text)

                            ' Koumoku joins column 7 of the item's four rows. When the fourth row
                            ' holds a usable code, that row is left out of the text and the code
                            ' is stored instead. For example, "a", "b", "" and "施工歩掛表(X-3)" give
                            ' Koumoku "a b" and code 3 under eDaika1.
                                '; USER-使用歩掛欄にあるUserCode
                                Dim nUserCode As Integer
                                Dim eUserCodeOf As GEnumReport
                                ' The usage column's fourth row is checked for a reference such as
                                ' "施工歩掛表(X-3)".
                                GetUserCode(ThatsNull(.Item(nRow2 + 3, 7).Text), nUserCode, eUserCodeOf)
                                If nUserCode = 0 Then
                                    sUSP(UtiwakePos.Koumoku) = (((ThatsNull(.Item(nRow2 + 0, 7).Text) & " " & ThatsNull(.Item(nRow2 + 1, 7).Text)).Trim & " " & ThatsNull(.Item(nRow2 + 2, 7).Text)).Trim & " " & ThatsNull(.Item(nRow2 + 3, 7).Text)).Trim
                                Else
                                    sUSP(UtiwakePos.Koumoku) = ((ThatsNull(.Item(nRow2 + 0, 7).Text) & " " & ThatsNull(.Item(nRow2 + 1, 7).Text)).Trim & " " & ThatsNull(.Item(nRow2 + 2, 7).Text)).Trim
                                    sUSP(UtiwakePos.DaikaHoyouhyoNo) = nUserCode
                                    sUSP(UtiwakePos.DaikaReportId) = eUserCodeOf
                                End If
                            ' Items are saved under the block's report number and current page,
                            ' with the running line number.
                            Call SaveDBLineData(eReport, nReportNo, nLine, nSheetIndex, sUSP)
                        End If
                    End If
                    nLine += 1
                    nRow2 += 4
                End If
            End While

        End With
        xlsSheet = Nothing

        ' The result is the last Err.Number, captured before ShowError and Err.Clear.
        XlsToMdbDaika = Err.Number
        If Err.Number <> 0 Then
            Call ShowError()
            Err.Clear()
        End If

    End Function
    '/**************************************************************************/
    '/* 関数名 : XlsToMdbDaika2
    '/*--------------------------------------------------------------------------
    '/* 機能 : XlsをMDBファイルに変換します
    '/* 
    '/* 引数 : 
    '/* 
    '/* 備考 : 
    '/*      :
    '/*--------------------------------------------------------------------------
    '/* 機能説明 : 
    '/*
    '/**************************************************************************/
    Private Function XlsToMdbDaika2(ByRef xlsBook As C1XLBook, sSheetName As String, lSheetNumber As Integer, eReport As GEnumReport) As Integer
        ' Reads the 未登録代価 sheet with the same block and item rules as XlsToMdbDaika. Header
        ' columns sit one to the left: reference and quantity are in column 6, remarks in column 5
        ' and unit in column 7. The usage text is in column 6.
        Dim sUSP(41) As String
        Dim nSheetIndex As Integer
        Dim xlsSheet As XLSheet

        On Error Resume Next

        xlsSheet = xlsBook.Sheets(sSheetName)

        With xlsSheet
            Dim nRow As Integer
            Dim nRow2 As Integer

            nRow = .Rows.Count

            ' The report numbering starts from the largest ReportNo stored for eReport itself,
            ' plus one, and rises by one per new block.
            Dim nReportNo As Integer = gclsDbWork.ExecuteScalarInteger("SELECT MAX(ReportNo) FROM PdfStreamHead WHERE ReportId=" & ThatsNullNum(eReport).ToString) + 1 ' ・・・変換前ファイル上の「頁」単位であり、Mdbファイル上の「頁」単位ではない
            nSheetIndex = lSheetNumber
            Dim nLine As Integer = 1
            nRow2 = 1
            ' The remembered code starts empty here instead of "TEMP"; the first header is
            ' compared against this value.
            Dim sLastHoyoNo As String = ""
            Dim bHaveDetailFld As Boolean
            While nRow2 < nRow
                If bHaveDetailFld = False Then
                    If ATrim(.Item(nRow2, 1).Text) = "名称・規格" Then
                        bHaveDetailFld = True
                        ' The reference is read from column 6 two rows above the header.
                        Dim sHoyoNum2 As String = ThatsNull(.Item(nRow2 - 2, 6).Text).Trim
                        '//名称の入力セルの上にある文字列"施工歩掛表(－16○)"までみる
                        Dim nUserCode As Integer
                        Dim eUserCodeOf As GEnumReport
                        GetUserCode(sHoyoNum2, nUserCode, eUserCodeOf)
                        ' A repeated code only advances the page, so the block's lines continue
                        ' under the same report number.
                        If sLastHoyoNo = ThatsNull(nUserCode) Then
                            nSheetIndex += 1 '↑３レコード以降 歩掛番号の登録処置省略
                        Else
                            nSheetIndex += 1
                            nReportNo += 1 'Unit単位の登録
                            nLine = 1
                            Call Array.Clear(sUSP, 0, sUSP.Length)
                            sUSP(UtiwakePos.ChouseihiritsuF) = "0"
                            sUSP(UtiwakePos.FukuseiF) = "0"
                            sUSP(UtiwakePos.Suuryou) = "0"
                            sUSP(UtiwakePos.Yosan_K_Z) = "0"
                            sUSP(UtiwakePos.Yosan_K_T_Z) = "0"
                            sUSP(UtiwakePos.Yosan_Z) = "0"
                            sUSP(UtiwakePos.Yosan_T_Z) = "0"
                            sUSP(UtiwakePos.Keiryousuuryou) = "0"
                            sUSP(UtiwakePos.DaikaHoyouhyoNo) = "0"
                            sUSP(UtiwakePos.Meisyou) = ThatsNull(.Item(nRow2 - 2, 1).Text).Trim
                            ' Remarks join column 1 and column 5 of the row above the header, and
                            ' the trimmed result is stored.
                            sUSP(UtiwakePos.Tekiyou) = (ThatsNull(.Item(nRow2 - 1, 1).Text).Trim & " " & ThatsNull(.Item(nRow2 - 1, 5).Text).Trim).Trim
                            sUSP(UtiwakePos.Suuryou) = ThatsNull(.Item(nRow2 - 1, 6).Text).Trim
                            sUSP(UtiwakePos.Tani) = ThatsNull(.Item(nRow2 - 1, 7).Text).Trim

                            ' USER+"代価コード"を記録する
                            sUSP(UtiwakePos.DaikaReportId) = ThatsNull(CInt(eReport))
                            sUSP(UtiwakePos.DaikaHoyouhyoNo) = ThatsNull(nUserCode)
                            Call SaveDBLineData(eReport, nReportNo, 0, nSheetIndex, sUSP)
                            sLastHoyoNo = sUSP(UtiwakePos.DaikaHoyouhyoNo)
                        End If
                    End If
                    nRow2 += 1
                Else
                    Dim sText As String = ThatsNull(.Item(nRow2, 1).Text)
                    ' Reaching 合計 or 単位当り ends the block exactly as in XlsToMdbDaika.
                    If ATrim(ThatsNull(.Item(nRow2 + 2, 1).Text)) = "合計" _
                       OrElse ATrim(ThatsNull(.Item(nRow2 + 2, 1).Text)) = "単位当り" Then
                        bHaveDetailFld = False
                    Else
                        Call Array.Clear(sUSP, 0, sUSP.Length)
                        sUSP(UtiwakePos.ChouseihiritsuF) = "0"
                        sUSP(UtiwakePos.FukuseiF) = "0"
                        sUSP(UtiwakePos.Suuryou) = "0"
                        sUSP(UtiwakePos.Yosan_K_Z) = "0"
                        sUSP(UtiwakePos.Yosan_K_T_Z) = "0"
                        sUSP(UtiwakePos.Yosan_Z) = "0"
                        sUSP(UtiwakePos.Yosan_T_Z) = "0"
                        sUSP(UtiwakePos.Keiryousuuryou) = "0"
                        sUSP(UtiwakePos.DaikaHoyouhyoNo) = "0"
                        sUSP(UtiwakePos.DaikaReportId) = "0"
                        If sText <> "" Then
                            sUSP(UtiwakePos.Meisyou) = sText '名称
                            sUSP(UtiwakePos.Tekiyou) = ThatsNull(.Item(nRow2 + 2, 1).Text)
                            sUSP(UtiwakePos.Tani) = ThatsNull(.Item(nRow2 + 2, 3).Text).Trim
                            sUSP(UtiwakePos.Suuryou) = ThatsNullNum(.Item(nRow2 + 2, 2).Text)

                            ' The usage column is column 6 on this sheet. The join-or-code rule is
                            ' the same as in XlsToMdbDaika.
                                '; USER-使用歩掛欄にあるUserCode
                                Dim nUserCode As Integer
                                Dim eUserCodeOf As GEnumReport
                                ' Only column 6 of the fourth item row is parsed for a code; the
                                ' other three rows only feed Koumoku.
                                GetUserCode(ThatsNull(.Item(nRow2 + 3, 6).Text), nUserCode, eUserCodeOf)
                                If nUserCode = 0 Then
                                    sUSP(UtiwakePos.Koumoku) = (((ThatsNull(.Item(nRow2 + 0, 6).Text) & " " & ThatsNull(.Item(nRow2 + 1, 6).Text)).Trim & " " & ThatsNull(.Item(nRow2 + 2, 6).Text)).Trim & " " & ThatsNull(.Item(nRow2 + 3, 6).Text)).Trim
                                Else
                                    sUSP(UtiwakePos.Koumoku) = ((ThatsNull(.Item(nRow2 + 0, 6).Text) & " " & ThatsNull(.Item(nRow2 + 1, 6).Text)).Trim & " " & ThatsNull(.Item(nRow2 + 2, 6).Text)).Trim
                                    sUSP(UtiwakePos.DaikaHoyouhyoNo) = nUserCode
                                    sUSP(UtiwakePos.DaikaReportId) = eUserCodeOf
                                End If
                            ' A saved item carries the block's report number, running line and
                            ' current page.
                            Call SaveDBLineData(eReport, nReportNo, nLine, nSheetIndex, sUSP)
                        End If
                    End If
                    ' nLine and nRow2 advance for every item step, including blank items and the
                    ' closing total block.
                    nLine += 1
                    nRow2 += 4
                End If
            End While

        End With
        xlsSheet = Nothing

        ' The error number is returned before the error is shown and cleared.
        XlsToMdbDaika2 = Err.Number
        If Err.Number <> 0 Then
            Call ShowError()
            Err.Clear()
        End If
    End Function

End Class
