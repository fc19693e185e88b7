' Holds the shared state for special-price input forms: database handles and paths, cached tables,
' colours, code-length constants and the open forms. ShowSpecialForm fills in missing price codes
' through GetSpeCodeValCode and looks for an open form through GetFormNumber. It reuses that form
' or appends a new FormSpe to frmSpecials. It then shows the form modally or runs it hidden, where
' it may trigger the OK handler. CloseSpeForm closes every form and resets the list,
' GetHarborLevel loads and caches a level value, ShowSpeError reports and logs errors, and
' GetSqlFindPrice builds price column lists for SQL.
Imports System.Data.OleDb
Imports System.IO
Imports System.Text

Imports EldeBex.LpSpeInfo2026

Partial Module ModuleSpe

    ''' <summary>
    ''' Used as the caption of the message box in ShowSpeError.
    ''' </summary>
    Friend Const gsTITLE As String = "特殊代価"

    Friend CriDatabase As ClassHandleDatabase 'クラスの初期化をしない
    Friend gclsDbVal As ClassHandleDatabase
    Friend gclsDbSet As ClassHandleDatabase
    Friend gclsDbWork As ClassHandleDatabase

    Friend gsDbValPath As String
    Friend gsDbCriPath As String
    Friend gsDbSetPath As String
    Friend gsDbWorkPath As String

    Friend gdtUsedCri As DataTable
    'ファイル Val***.mdbの中のよく使う単価のDataTable
    Friend gdtValCode As DataTable
    Friend gdtValSave As DataTable
    Friend gdtWorkSetting As DataTable

    Friend gdtWorkCriSTemp As DataTable 'クラスの初期化をしない
    Friend gdtWorkCriKTemp As DataTable
    Friend gdtWorkCriRelationTemp As DataTable

    Friend gbStaffMode As Boolean

    Friend gsMakeInfo As String         '運用保証管理 使用していない？
    Friend gsSep As String
    Friend gsSpeCodeOya As String
    Friend gfrmParent As Form

    Friend gnHarborLevel As Integer 'クラスの初期化をしない
    Friend gbOnceInfo2 As Boolean
    Friend gClsSpe As ClassSpecialB 'クラスの初期化をしない

    'メニュー単価金額計算用パラメータ 保存単価か様式か？
    '金額なし                        -1     -1
    '標準単価以外採用 ２枚目へ       0      0
    '標準単価採用 １枚目に遷移       1      1
    '保存単価採用                    10     0
    '標準単価入力                    0      1

    Friend frmSpecials() As FormSpe  '配列の定義
    ''' <summary>
    ''' Number of open forms and also the highest used index of frmSpecials. Slot 0 is never filled,
    ''' so forms sit at 1 through gnSpeCount and 0 means none.
    ''' </summary>
    Friend gnSpeCount As Integer
    ''' <summary>
    ''' Reset to 0 by CloseSpeForm.
    ''' </summary>
    Private mnUsePrice As Integer

    Friend gclsInfo As ClassInfo
    Friend gclsInfoBeforeVal As ClassInfo

#Region "単価変更などで修正する変数"
    'vArgv                     計算用　0限界利益 1経費率  - 2012     2022/03/03(水)
    '   現在  0限界利益 1経費率 2経費率その他 3経費率人件費 4経費率その他 5拾率 6資材機械率 7作業率 8材料率 9資材率 10その他率 11人件費率 12雑材料率 13職務率 14土木率
    '        15間接法助率 16共通仮設率(図書作成時に算出)16年2期 2015/02/24(火) 17機械器具設置 18機械器具<--県項目ではない
    '   或いは 0限界利益 1経費率 2計算単価率の時があるっぽい

    Friend gsAutoCalcCondition As String              '自動計算した時の条件として様式に入ります
    ''' <summary>
    ''' Together with gsAutoCalcCondition, a non-empty value makes a hidden first form run its OK
    ''' handler in ShowSpecialForm.
    ''' </summary>
    Friend gsBookAutoCalcCondition As String          '帳票印刷時の条件
    ''' <summary>
    ''' ShowSpecialForm clears this before refreshing or opening a form and reads it afterwards, so
    ''' only errors raised during that call turn into result -2.
    ''' </summary>
    Friend gbBookAutoCalcError As Boolean             '帳票印刷時の計算エラー
#End Region

#Region "グリッドのフォーカス色変更()"
    '共通変数
    Friend gcolorGridFocusForeColor As Color    'フォーカスの前景色
    Friend gcolorGridFocusBackColor As Color    'フォーカスの背景色
    Friend gcolorGridHighlightForeColor As Color    '選択セルの前景色
    Friend gcolorGridHighlightBackColor As Color    '選択セルの背景色
#End Region

#Region "直工費"

    'Plant 常駐雑費　建築　その他経費
    Friend gcPlantZappiKenchikuOther As Decimal

    'Plant 常駐雑費　建築　純工事
    Friend gcPlantZappiKenchikuJyumoku As Decimal

    'Plant 常駐雑費　建築　外注費
    Friend gcPlantZappiKenchikuRoumu As Decimal

    '建築労務費を除いた諸雑費
    Friend gcPlantZappiKenchikuNotRoumu As Decimal

#End Region

#Region ""

    ''' <summary>
    ''' The existing comment says this variable is not initialised as a class.
    ''' </summary>
    Friend gtOyaInfo As mtypOyaInfo 'クラスの初期化をしない

#End Region

#Region "Mouse_Down以外でのマウス制御()"
    Friend glColorHand As Integer
    Friend glColorCri As Integer
    Friend glColorLand As Integer
    Friend glColorArrow As Integer
    Friend glColorUser As Integer
    Friend glColorKen As Integer
    Friend glColorAuto As Integer

    'セルでの色
    Friend glColorCellBackColor As Integer
    Friend glColorCellTitleBackColor As Integer
#End Region

    Friend gcolorWordRed As Color
    Friend gcolorBackGray As Color
    Friend gcolorBackSoftGray As Color

    Friend gtVariable() As gtypVariable
#Region "特定の資料(CRi)を使っていないと使用できない項目"
    '略号・規格 DbValでない限り変更不可
    Friend gbCriExistKensetu As Boolean     '建設資材があるならTrue
    Friend gbCriExistExterior As Boolean    '外国建設資材があるならTrue
#End Region

#Region "単価のコード長"
    ''' <summary>
    ''' Several of these lengths are also used as plain numbers elsewhere. 保存代価表 (18) and 保存単価 (12)
    ''' are Mid positions in GetSpeCodeValCode, 自動保存 (13) is a Mid start there, and 積算資料 (10) is the
    ''' price field count in GetSqlFindPrice, so changing a value also shifts those substrings and
    ''' lists.
    ''' </summary>
    Friend Const gnCodeKeta工種 As Integer = 5      '単価（工種）コード長
    Friend Const gnCodeKeta経費 As Integer = 5      '単価（経費）コード長
    Friend Const gnCodeKeta明細 As Integer = 6      '単価（明細）コード長
    Friend Const gnCodeKeta計算 As Integer = 8      '単価（計算）コード長
    Friend Const gnCodeKeta手入力 As Integer = 9    '単価（手入力）コード長
    Friend Const gnCodeKeta積算資料 As Integer = 10  '単価（積算資料単価）コード長
    Friend Const gnCodeKetaランド As Integer = 11    '単価（ランド標準単価）
    Friend Const gnCodeKeta保存単価 As Integer = 12   '単価（保存単価）コード長
    Friend Const gnCodeKeta自動保存 As Integer = 13   '単価（自動保存）コード長
    Friend Const gnCodeKeta県単価 As Integer = 14    '単価（県単価）コード長
    Friend Const gnCodeKeta建設物価 As Integer = 15  '単価（建設物価単価）コード長
    Friend Const gnCodeKeta代価表MinOld As Integer = 15   '単価（代価表コード Min）コード長 旧版
    Friend Const gnCodeKeta代価表Min As Integer = 16   '単価（代価表コード Min）コード長
    Friend Const gnCodeKeta代価表SpeMadeMin As Integer = 35    '単価（代価表作成コード Min）コード長
    Friend Const gnCodeKeta保存代価表 As Integer = 18       '保存代価表としてのコード長
    Friend Const gnCodeKeta代価表自動保存 As Integer = 19   '代価表自動保存

    'コマンドボタン価格計算を使用するCriコードのランク 2014/05/22(木)から
    Friend gtCriCodeRange As gtypeCriCodeRangeKind
#End Region

#Region "画面から画面を呼び出す時に使用"
    Friend gsBeforeValCode As String = ""           '直前の単価コード

    ''' <summary>
    ''' Declared with upper bound 46, so it has 47 elements, 0 through 46.
    ''' </summary>
    Friend gePropertyOrder(46) As genmProperty 'クラスの初期化をしない

#End Region

#Region "このSpecialで使われているCriを探す。"
    Friend gbCriExistMaker As Boolean = False      'メーカー名があればTrue

    ''' <summary>
    ''' A 5 by 2 array, with indexes 0 to 4 and 0 to 1.
    ''' </summary>
    Friend gUseCriNo(4, 1) As gtypeUseCriNo
#End Region

#Region "入力フォーム表示"
    ''' <summary>
    ''' 特殊代価用　入力フォーム表示
    ''' </summary>
    ''' <param name="sSpeCode">Special Cri_S.Code 複数特殊代価では未設定であればnull</param>
    ''' <param name="sValCode">Val***.Val****.Code </param>
    ''' <param name="sParentCode">親Specialコード 親なしならnull</param>
    ''' <param name="sHistory">呼び出し履歴</param>
    ''' <param name="vArgv">Val***.Work****と関連箇所に情報をセットする 1行目が単価コード 2行目以降がパラメータ</param>
    ''' <param name="bVisible"> フォーム表示するかどうかのフラグ</param>
    ''' <param name="bMakeVals">代価表作成フォーム作成フラグ</param>
    ''' <param name="sBookCondition">帳票計算条件</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ShowSpecialForm(ByRef sSpeCode As String,
                                    ByRef sValCode As String, ByRef sParentCode As String,
                                    ByRef sHistory As String, ByRef vArgv As Object, ByRef bVisible As Boolean,
                                    ByRef bMakeVals As Boolean, sBookCondition As String) As Integer
        ' Same as the full overload with an empty per-table auto-calc condition.
        Return ShowSpecialForm(sSpeCode, sValCode, sParentCode,
                          sHistory, vArgv, bVisible,
                          bMakeVals, sBookCondition, "")
    End Function

    ''' <summary>
    ''' 特殊代価用　入力フォーム表示
    ''' </summary>
    ''' <param name="sSpeCode">Special Cri_S.Code 複数特殊代価では未設定であればnull</param>
    ''' <param name="sValCode">Val***.Val****.Code </param>
    ''' <param name="sParentCode">親Specialコード 親なしならnull</param>
    ''' <param name="sHistory">呼び出し履歴</param>
    ''' <param name="vArgv">Val***.Work****と関連箇所に情報をセットする
    ''' 1行目が単価コード               -- SpeCode (計算の単価コード)
    ''' ２行目以降がパラメータ           
    ''' 計算     -- 1行目 単価    2行目 数量　     3行目 金額
    ''' 単価     -- 1行目 単価    2行目 金額   
    ''' 原単位   -- 1行目 金額       
    ''' Work***  -- 1行目 限界利益  2行目 限界利益率
    ''' </param>
    ''' <param name="bVisible"> フォーム表示するかどうかのフラグ</param>
    ''' <param name="bMakeVals">代価表作成フォーム作成フラグ</param>
    ''' <param name="sBookCondition">帳票計算条件</param>
    ''' <param name="sBookAutoCalcCondition">代価表毎の計算条件を直接指定する</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ShowSpecialForm(ByRef sSpeCode As String,
                                    ByRef sValCode As String, ByRef sParentCode As String,
                                    ByRef sHistory As String, ByRef vArgv As Object, ByRef bVisible As Boolean,
                                    ByRef bMakeVals As Boolean, sBookCondition As String,
                                    sBookAutoCalcCondition As String) As Integer
        'vArgv                     計算用　0限界利益 1経費率  - 2012     2022/03/03(水)
        '   現在  0限界利益 1経費率 2経費率その他 3経費率人件費 4経費率その他 5拾率 6資材機械率 7作業率 8材料率 9資材率 10その他率 11人件費率 12雑材料率 13職務率 14土木率
        '       15間接法助率 16共通仮設率(図書作成時に算出)16年2期 2015/02/24(火) 17機械器具設置 18機械器具<--県項目ではない
        '   或いは 0限界利益 1経費率 2計算単価率の時があるっぽい

        gsProcName = "mdlSpe.ShowSpecialForm(" & sSpeCode & "," & sValCode & "," & sParentCode & ")"

        ' Copies are passed on so that codes completed by GetSpeCodeValCode do not flow back into
        ' the caller's ByRef arguments.
        Dim sCode As String = sSpeCode
        Dim sVcode As String = sValCode
        GetSpeCodeValCode(sCode, sVcode, sHistory) '単価のコードが未設定なら履歴やDBから補完する

        ' Returns 0 when no open form has this code, which selects the new-form branch below.
        Dim nFormIndex As Integer = GetFormNumber(sCode)
        '代価表のFlexGridのセル選択メニューの選択後、前項目遷移と次項目遷移は、New及び表示しない。

        gbBookAutoCalcError = False
        ' A form that is already open only gets the new vArgv and make-vals flag; ShowSpecial is
        ' not called again, so the parent code, history and book condition from this call are not
        ' applied to it.
        If nFormIndex <> 0 Then '前項目遷移と次項目遷移は、New及び表示しない。
            '(2)のArgvをrefSpeface0009に登録する。
            frmSpecials(nFormIndex).RefreshArgv(vArgv)
            frmSpecials(nFormIndex).gbMakeVals = bMakeVals
        Else
            '(1)呼出画面が無い場合には、新規呼出画面をNewし、frmSpeface0009空間上にセットする。
            nFormIndex = gnSpeCount + 1
            ' Example: with two forms open the new form goes to index 3, and ReDim Preserve grows
            ' the array to 0..3 while keeping forms 1 and 2.
            gnSpeCount = nFormIndex
            ReDim Preserve frmSpecials(gnSpeCount)
            frmSpecials(nFormIndex) = New FormSpe
            frmSpecials(nFormIndex).ShowSpecial(sCode, sVcode, sParentCode, sHistory, vArgv, bMakeVals, sBookCondition, sBookAutoCalcCondition)
        End If

        ' The visible path sets TopMost and blocks in ShowDialog, owned by gfrmParent, until the
        ' form closes; gnResult is not set by this method on this path.
        If bVisible = True Then
            frmSpecials(nFormIndex).TopMost = True
            frmSpecials(nFormIndex).ShowDialog(gfrmParent)
        Else
            frmSpecials(nFormIndex).Visible = False
            ' Hidden path: -2 marks a calculation error raised during this call.
            If gbBookAutoCalcError Then
                frmSpecials(nFormIndex).gnResult = -2
            Else

                ' When the form has no new value code yet, the OK handler is run for every form
                ' after the first. The first form gets it only when an auto-calc condition is set.
                If Len(frmSpecials(nFormIndex).gsNewValCode) = 0 Then
                    If nFormIndex > 1 OrElse (nFormIndex = 1 AndAlso (gsAutoCalcCondition <> "" OrElse gsBookAutoCalcCondition <> "")) Then
                        frmSpecials(nFormIndex).ButtonOK_Click(frmSpecials(nFormIndex), New EventArgs)
                    End If
                End If

                ' Set to 0 even after the OK handler has run.
                frmSpecials(nFormIndex).gnResult = 0
            End If
        End If

        ' Callers reach the form through frmSpecials with this index.
        ShowSpecialForm = nFormIndex
    End Function
#End Region

#Region "単価コード補完"
    ''' <summary>
    ''' Fills in an empty spe code or value code in place, in this order: from the value code, from
    ''' the history string, then by searching Val tables in the database. The return value is always
    ''' empty; results come back only through the ByRef arguments.
    ''' </summary>
    Public Function GetSpeCodeValCode(ByRef sSpeCode As String, ByRef sValCode As String, ByRef sHistory As String) As String
        gsProcName = "mdlSpe.GetSpeCodeValCode"
        GetSpeCodeValCode = ""

        ' Mid takes the constants as position and length here: 12 characters starting at character
        ' 18 of the value code, so the value code needs at least 29 characters.
        If Len(sSpeCode) = 0 AndAlso Len(sValCode) >= gnCodeKeta保存代価表 + gnCodeKeta保存単価 - 1 Then
            'Spe呼び出し
            'SpeCode が Nullで渡された時、ValCode と History から取得を試みる
            sSpeCode = Mid(sValCode, gnCodeKeta保存代価表, gnCodeKeta保存単価)
        End If
        ' Characters 13 to 24 of the history, used when the value code could not supply a spe
        ' code.
        If Len(sSpeCode) = 0 AndAlso Len(sHistory) <> 0 Then
            '略号・規格入力から呼ばれた時
            sSpeCode = Mid(sHistory, gnCodeKeta自動保存, gnCodeKeta保存単価)
        End If
        ' Characters 38 to 54 of the history give the value code.
        If Len(sValCode) = 0 AndAlso Len(sHistory) <> 0 Then
            '略号・規格入力から呼ばれた時
            sValCode = Mid(sHistory, 38, 17)
        End If
        If Len(sValCode) = 0 Then
            ' Looks in the Val table named by the first three characters of the spe code, for
            ' example "Val123" for a code starting "123". Single quotes are doubled so the code
            ' stays inside the SQL literal.
            sValCode = ThatsNull(gclsDbVal.ExecuteScalarString("SELECT TOP 1 Code FROM Val" & Left(sSpeCode, 3) & " WHERE Special='" & Replace(sSpeCode, "'", "''") & "';"))
        End If
        If Len(sValCode) = 0 Then
            Dim sTbl() As String
            Dim nLoop As Integer
            Dim nUpper As Integer
            sTbl = gclsDbVal.GetDbTableNames
            nUpper = sTbl.GetUpperBound(0)
            For nLoop = 0 To nUpper
                ' Scans every other table named VAL followed by three digits, skipping the table
                ' already queried above, and stops at the first one that returns a code.
                If UCase(sTbl(nLoop)) Like "VAL###" And UCase(sTbl(nLoop)) <> "VAL" & Left(sSpeCode, 3) Then
                    sValCode = ThatsNull(gclsDbVal.ExecuteScalarString("SELECT TOP 1 Code FROM " & sTbl(nLoop) & " WHERE Special='" & Replace(sSpeCode, "'", "''") & "';"))
                    If Len(sValCode) <> 0 Then
                        Exit For
                    End If
                End If
            Next
        End If
    End Function
#End Region

#Region "各単価コードに割り当てられたFormを示すインデックス番号を返します。"
    ''' <summary>
    ''' Linear search over slots 1 to gnSpeCount that returns the first matching index, or the
    ''' default 0 when nothing matches or no forms are open.
    ''' </summary>
    Friend Function GetFormNumber(ByRef sSpeCode As String) As Integer
        Dim nLoop As Integer

        gsProcName = "mdlSpe.GetFormNumber"
        For nLoop = 1 To gnSpeCount
            If frmSpecials(nLoop).gsSpeCode = sSpeCode Then
                GetFormNumber = nLoop
                Exit For
            End If
        Next

    End Function
#End Region

#Region "特殊代価　入力フォーム解放"
    Public Sub CloseSpeForm()
        ' Errors are ignored so that one form failing to close or dispose does not stop the others
        ' from being released.
        On Error Resume Next

        mnUsePrice = 0

        ' gnSpeCount itself is the loop variable, so it ends at 0 once the loop finishes. Forms
        ' are released from the last index down to 1.
        For gnSpeCount = gnSpeCount To 1 Step -1
            frmSpecials(gnSpeCount).Close()
            frmSpecials(gnSpeCount).Dispose()
        Next gnSpeCount

        ' Leaves only the empty slot 0, matching a count of 0.
        ReDim frmSpecials(0)

        If Err.Number <> 0 Then
            Err.Clear()
        End If

    End Sub
#End Region

#Region "インスタンス生成時の初期化～デストラクタ規定値クラス"

#Region "港湾施設規模によって、単価が異なるもの ------------------"
    '港湾施設規模によって、単価が異なるもの
    '港湾プランナーでは、冷凍機の規模
    Public Function GetHarborLevel() As Integer
        gsProcName = "mdlSpe.GetHarborLevel"
        ' 0 means not loaded yet. The level defaults to 1 when the _Public row with ID 30 is
        ' missing or null. A stored Result of 0 keeps the cache empty, so the table is read again
        ' on the next call.
        If gnHarborLevel = 0 Then
            gnHarborLevel = 1
            Dim sSql As String = "SELECT TOP 1 [Result] FROM _Public WHERE [ID]=30;"
            Using dt As DataTable = gclsDbWork.DataTable(sSql)
                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 AndAlso Not IsDBNull(dt.Rows(0)("Result")) Then
                    gnHarborLevel = CInt(dt.Rows(0)("Result"))
                End If
            End Using
            ' Sends a progress event for the parent special code after each load.
            If gClsSpe IsNot Nothing Then
                gClsSpe.RaiseEventProgress(gsSpeCodeOya, "")
            End If
        End If
        GetHarborLevel = gnHarborLevel
    End Function
#End Region

#End Region

#Region "エラー処理"
    Public Sub ShowSpeError()
        Dim exErr As Exception = Err.GetException() ' On Error and FormatDate clear Err, so the error is put back below
        On Error Resume Next

        '有効なエラーを捕捉した場合、エラー情報を与えるメッセージボックスを表示します。
        If exErr IsNot Nothing Then
            Dim wMsg As String

            wMsg = "日付 : " & FormatDate(Now, "yy/MM/dd HH:mm") & vbCrLf
            ' Puts the captured exception back into Err so the Source, Description and Number
            ' lines below describe the original error and not the state after On Error and
            ' FormatDate.
            Microsoft.VisualBasic.CompilerServices.ProjectData.SetProjectError(exErr)
            wMsg &= "アプリケーション名 : " & Err.Source & vbCrLf
            wMsg &= "アプリケーションパス : " & My.Application.Info.DirectoryPath & vbCrLf
            wMsg &= "アプリケーションバージョン : " & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Revision & vbCrLf
            wMsg &= "Special : " & gsSpeCodeOya & vbCrLf
            wMsg &= "エラー内容 : " & Err.Description & vbCrLf
            wMsg &= "エラー番号 : " & Err.Number & vbCrLf
            wMsg &= "エラー発生場所 : " & gsProcName & vbCrLf
            wMsg &= "ヘルプ コンテキスト番号 : " & Err.HelpContext & vbCrLf
            wMsg &= "ヘルプ ファイルパス : " & Err.HelpFile & vbCrLf
            wMsg &= "最後に呼び出したDLL : " & Err.LastDllError & vbCrLf

            ' Restores the normal cursor so it is not left busy while the message box is open.
            Cursor.Current = System.Windows.Forms.Cursors.Default
            MsgBox(wMsg, MsgBoxStyle.Critical, gsTITLE)

            Dim sInfFile As String '2010/07/09 追加()
            Dim bAppend As Boolean = False '2010/07/09 追加()

            sInfFile = My.Application.Info.DirectoryPath
            If Not sInfFile.EndsWith("\") Then
                sInfFile = sInfFile & "\"
            End If
            sInfFile = sInfFile & "LpSpeErr.ini"

            If File.Exists(sInfFile) Then
                Dim fi As New FileInfo(sInfFile)
                ' The log is appended only while it is under 32000 bytes; otherwise bAppend stays
                ' False and the file is overwritten, which caps its size.
                If fi.Length < 32000 Then '一応30k
                    bAppend = True
                End If
            End If
            ' Written in Shift_JIS, like the Japanese labels in the message.
            Dim oFile As New StreamWriter(sInfFile, bAppend, Encoding.GetEncoding("shift_jis"))
            oFile.Write(wMsg)
            oFile.Close()

            Dim nLoop As Integer
            ' Hides every open special form after the report so the user is not left facing a form
            ' in a failed state.
            For nLoop = 1 To gnSpeCount
                frmSpecials(nLoop).Hide()
            Next

            If Err.Number <> 0 Then
                Err.Clear()
            End If
        End If

    End Sub
#End Region

#Region "FindPriceの為の価格のField名の簡単な編集"
    ''' <summary>
    ''' Builds a comma-separated SELECT list of price columns; any index other than 1 or 2 returns
    ''' an empty string.
    ''' </summary>
    Public Function GetSqlFindPrice(ByRef Index As Integer) As String
        '(1)項目シーケンス    １～４　＝　価格1～　５額　＝	価格5 
        On Error Resume Next
        Dim nLoop As Integer
        GetSqlFindPrice = ""

        Select Case Index
            Case 1
                ' Index 1 takes Cri.Price1 to Cri.Price10 and then pads with zero columns up to
                ' GetPriceFieldCnt. Example: with 12 fields the list ends "Cri.Price10,0 AS
                ' Price11,0 AS Price12"; with 10 or fewer, no padding is added.
                For nLoop = 1 To gnCodeKeta積算資料
                    ' Len is non-zero after the first item, so a comma goes before every item
                    ' except the first.
                    If Len(GetSqlFindPrice) Then
                        GetSqlFindPrice &= ","
                    End If
                    GetSqlFindPrice &= "Cri.Price" & CStr(nLoop)
                Next
                For nLoop = nLoop To GetPriceFieldCnt()
                    If Len(GetSqlFindPrice) Then
                        GetSqlFindPrice &= ","
                    End If
                    GetSqlFindPrice &= "0 AS Price" & CStr(nLoop)
                Next
            Case 2
                ' Index 2 takes Cri_Base columns up to GetPriceFieldCnt and then pads with zero
                ' columns up to Price10. Example: with 8 fields, "Cri_Base.Price8,0 AS Price9,0 AS
                ' Price10".
                For nLoop = 1 To GetPriceFieldCnt()
                    If Len(GetSqlFindPrice) Then
                        GetSqlFindPrice &= ","
                    End If
                    GetSqlFindPrice &= "Cri_Base.Price" & CStr(nLoop)
                Next
                ' nLoop keeps its value from the finished loop above, so padding starts at one
                ' past the last real column.
                For nLoop = nLoop To gnCodeKeta積算資料
                    If Len(GetSqlFindPrice) Then
                        GetSqlFindPrice &= ","
                    End If
                    GetSqlFindPrice &= "0 AS Price" & CStr(nLoop)
                Next
        End Select

        If Err.Number <> 0 Then
            Err.Clear()
        End If
    End Function
#End Region


End Module
