' Holds shared state for converting Excel documents: global paths and flags, a definition list of
' supported document layouts, and a name table keyed by GEnumCol. InitDefList or InitDefListCsv
' fills gsDefList from built-in semicolon-separated text, and gsDefList stays unallocated until
' one of them runs. InitColName fills gsColName. The two SetMdbStreamHeadUpperStand overloads send
' UPDATE statements through the shared gclsDbWork. These let LineNo 0 rows of one report in
' PdfStreamHead borrow hName, hStand and hUnit from numbered rows with the same user code. Most
' routines suppress errors with On Error Resume Next.
Option Strict Off
Option Explicit On

Module ModuleXls
    Friend gsAppPath As String      'このプログラムがある場所（カレント）
    Friend gsMLAppPath As String    'ML用フォルダ（メーカー別）

    Friend gbStaffMode As Boolean

    Friend gsXlsFileNames() As String
    Friend gsXlsFileNameOriginal As String
    Friend gclsXls As ClassXls

    Friend gfrmParent As System.Windows.Forms.Form
    Friend gbDebugMultiBookAutoSelect As Boolean

    Friend Const glBODYDELIMITER_NONE As Integer = 0

    Friend Const glBODYDELIMITER_HEADTOP As Integer = 1
    Friend Const glBODYDELIMITER_HEADEND As Integer = 2

    Friend Const glUNDEFINEERRNO As Integer = 999

    ''' <summary>
    ''' Column indexes for gsDefList. eNone is column 0, which the init routines never fill, so the
    ''' text field at position k lands in column k+1, and eEnd (7) sets the array width.
    ''' </summary>
    Friend Enum GEnumDefListCol
        eNone = 0
        eFolderId
        eFolderName
        eFileId
        eFileName
        eFileNaiyou
        eConvertBook
        eEnd
    End Enum
    ''' <summary>
    ''' Rows are layout entries in text order, and columns follow GEnumDefListCol. Each call to
    ''' InitDefList or InitDefListCsv reallocates it and discards the previous contents.
    ''' </summary>
    Friend gsDefList(,) As String

    ''' <summary>
    ''' Report kinds are numbered eInfo 1 through eOther 11. The one-argument
    ''' SetMdbStreamHeadUpperStand walks this range downward, so the member order decides which
    ''' report's values win.
    ''' </summary>
    Friend Enum GEnumReport
        eNone = 0

        eInfo

        eCover
        eKutiwake
        eUtiwake

        eMeisai

        eDaika1
        eDaika2
        eDaika3
        eDaika4
        eDaika5

        eOther

        eEnd
    End Enum
    ''' <summary>
    ''' Setting names share one numbering. The sentinel members eReportColNone/eReportColEnd and
    ''' eTableColNone/eTableColEnd sit around the report-level group and the table-column group.
    ''' Inserting a member shifts every later value and the gsColName slot it maps to.
    ''' </summary>
    Friend Enum GEnumCol
        eNone = 0

        eReportColNone

        eDocumentName
        eIsReport
        eIsReportNext
        eAreaS
        eBasePointCntMax
        eBasePointStart
        eBasePointEnd
        eBasePageCon
        eRowHeight
        eRowAnalyzeHLineX
        eRowAnalyzeHLineHoseiY
        eUserCodeFormat
        eUpperStand
        eSpecial

        eReportColEnd

        eTableColNone

        eMusi           '#27188 修正２７

        eBodyDelimiter
        eLevel0
        eLevel1
        eLevel2
        eLevel3
        eName
        eStand
        eUnit
        eQuant1
        eQuant2
        ePrice1
        ePrice2
        eTotal1
        eTotal2
        eUserCode
        eUserCodeType

        eOutline1
        eKanriCode
        eTemp1
        eTemp2
        eTemp3          '3656

        eIsPackage

        eTableColEnd

        eColEnd
    End Enum
    ''' <summary>
    ''' Sized to eColEnd so every member can index it. InitColName assigns the data members and
    ''' leaves the sentinel slots unassigned.
    ''' </summary>
    Friend gsColName(GEnumCol.eColEnd) As String

    Friend gclsDbWork As New ClassHandleDatabase

    Friend gsYear As Integer = 2026             '他年度対応

    Friend Enum GEnumHelpContextID
        IDH_TABXls = 120
    End Enum

    ''' <summary>
    ''' DefListの初期化
    ''' </summary>
    Friend Sub InitDefList()
        On Error Resume Next

        Dim strText As String                       'データ

        'データ作成        0          1         2       3       4       5
        'No 発注者コード;地方公共団体名;フォルダ名;ファイル名;書類名内容(冗長);新仕様か
        strText = ""
        strText = strText + "902;青森県;0009;青森県 土木関連;工事数量総括表(本工事費工事数量総括表)" & vbCrLf
        strText = strText + "908;茨城県;2191;牛久市 土木関連;設計書(本工事費内訳書)" & vbCrLf
        strText = strText + "917;石川県;0001;石川県 土木関連;工事実施設計書(本工事費内訳表)パターン１" & vbCrLf
        strText = strText + "917;石川県;0002;石川県 土木関連;工事実施設計書(本工事費内訳表)パターン２;〇" & vbCrLf
        strText = strText + "921;岐阜県;0001;岐阜県 土木関連;［試作］本工事費内訳書(内訳表)" & vbCrLf
        strText = strText + "927;大阪府;0008;大阪府 土木関連;金抜設計書パターン１;〇" & vbCrLf
        strText = strText + "927;大阪府;0009;大阪府 土木関連;金抜設計書パターン２" & vbCrLf
        strText = strText + "927;大阪府;1401;堺市 土木関連;設計書(内訳書) パターン１" & vbCrLf
        strText = strText + "927;大阪府;1402;堺市 土木関連;設計書(内訳書) パターン２" & vbCrLf
        strText = strText + "927;大阪府;1403;堺市 土木関連;設計書(内訳書) パターン３（共通を代価として取得）" & vbCrLf
        strText = strText + "927;大阪府;1404;堺市 土木関連;設計書(内訳書) パターン３（共通を単価として取得）" & vbCrLf
        strText = strText + "927;大阪府;1405;堺市 土木関連;設計書(金抜き設計書)" & vbCrLf
        strText = strText + "932;島根県;0009;島根県 土木関連;見積参考資料(工事内訳表);〇" & vbCrLf
        strText = strText + "933;岡山県;0001;岡山県 土木関連;設計図書(工事内訳表) パターン１" & vbCrLf
        strText = strText + "933;岡山県;0002;岡山県 土木関連;設計図書(工事内訳表) パターン２;〇" & vbCrLf
        strText = strText + "933;岡山県;2101;新見市 土木関連;設計図書(工事内訳表);〇" & vbCrLf
        strText = strText + "940;福岡県;0001;福岡県 土木関連;金抜設計書(本工事費内訳表)パターン１" & vbCrLf
        strText = strText + "940;福岡県;0002;福岡県 土木関連;金抜設計書(本工事費内訳表)パターン２" & vbCrLf
        strText = strText + "944;大分県;0001;大分県 土木建築部;工事費内訳書" & vbCrLf
        strText = strText + "944;大分県;0002;大分県 総務部 振興局;見積参考資料(内訳書)" & vbCrLf

        '9990001\「その他」用のXls作成時にメモリーへReadIn
        Dim strSetting As String = GetLocalSettingFilePath(True)
        Dim strLines As String()
        ' The その他 entry is appended only when the local setting file exists and its
        ' XlsDefOption/XlsEtcLoad value contains 9990001. That token is the entry's code 999 and
        ' file id 0001 written together, and because this is a substring match the token may sit
        ' among other text.
        If System.IO.File.Exists(strSetting) Then
            Dim strXlsOption As String = GetXmlSettingStr(strSetting, "XlsDefOption", "XlsEtcLoad")
            If strXlsOption.IndexOf("9990001") > -1 Then                '「その他」PDF読込時はXLSを作る機能を追加#2705
                strText = strText + "999;その他;0001;アトラス XLSファイル;本工事費表" & vbCrLf
            End If
        End If

        ' Every entry ends in vbCrLf, so Split also returns a final empty element and gsDefList
        ' gets one row more than the entries. For example, 20 entries plus the optional one give
        ' 22 rows.
        strLines = Split(strText, vbCrLf)
        ReDim gsDefList(strLines.Length - 1, GEnumDefListCol.eEnd - 1)

        For i As Integer = 0 To UBound(strLines)
            Dim strCols As String() = Split(strLines(i), ";")
            ' Entries without the trailing 〇 flag have only five fields. ReDim Preserve to index 5
            ' pads them so strCols(5) can be read, and it would drop any field beyond the sixth.
            ReDim Preserve strCols(GEnumDefListCol.eEnd - 2)

            ' Each gsDefList column k takes text field k-1 through ThatsNull. For the 917;石川県;0002
            ' line, eFolderId gets 917, eFileId gets 0002 and eConvertBook gets 〇.
            gsDefList(i, GEnumDefListCol.eFolderId) = ThatsNull(strCols(GEnumDefListCol.eFolderId - 1))
            gsDefList(i, GEnumDefListCol.eFolderName) = ThatsNull(strCols(GEnumDefListCol.eFolderName - 1))
            gsDefList(i, GEnumDefListCol.eFileId) = ThatsNull(strCols(GEnumDefListCol.eFileId - 1))
            gsDefList(i, GEnumDefListCol.eFileName) = ThatsNull(strCols(GEnumDefListCol.eFileName - 1))
            gsDefList(i, GEnumDefListCol.eFileNaiyou) = ThatsNull(strCols(GEnumDefListCol.eFileNaiyou - 1))
            gsDefList(i, GEnumDefListCol.eConvertBook) = ThatsNull(strCols(GEnumDefListCol.eConvertBook - 1))        '項目追加
        Next

    End Sub
    ''' <summary>
    ''' Builds gsDefList with the same parse and column layout as InitDefList but from one fixed
    ''' entry, replacing any list built earlier.
    ''' </summary>
    Friend Sub InitDefListCsv()
        On Error Resume Next

        Dim strText As String                       'データ

        'データ作成            0          1         2       3
        'No 発注者コード;地方公共団体名;フォルダ名;ファイル名
        strText = ""
        strText = strText + "101;国土交通省;0013;関東地方整備局_工事数量総括表" & vbCrLf

        Dim strLines As String() = Split(strText, vbCrLf)
        ' One entry plus the trailing empty element from Split gives two rows here.
        ReDim gsDefList(strLines.Length - 1, GEnumDefListCol.eEnd - 1)

        For i As Integer = 0 To strLines.Length - 1
            Dim strCols As String() = Split(strLines(i), ";")
            ReDim Preserve strCols(GEnumDefListCol.eEnd - 2)

            gsDefList(i, GEnumDefListCol.eFolderId) = ThatsNull(strCols(GEnumDefListCol.eFolderId - 1))
            gsDefList(i, GEnumDefListCol.eFolderName) = ThatsNull(strCols(GEnumDefListCol.eFolderName - 1))
            gsDefList(i, GEnumDefListCol.eFileId) = ThatsNull(strCols(GEnumDefListCol.eFileId - 1))
            gsDefList(i, GEnumDefListCol.eFileName) = ThatsNull(strCols(GEnumDefListCol.eFileName - 1))
            gsDefList(i, GEnumDefListCol.eFileNaiyou) = ThatsNull(strCols(GEnumDefListCol.eFileNaiyou - 1))
            gsDefList(i, GEnumDefListCol.eConvertBook) = ThatsNull(strCols(GEnumDefListCol.eConvertBook - 1))
        Next

    End Sub
    ''' <summary>
    ''' Fills gsColName with an uppercase name for each data member of GEnumCol. eName, eStand and
    ''' eUnit map to HNAME, HSTAND and HUNIT.
    ''' </summary>
    Friend Sub InitColName()
        On Error Resume Next

        gsColName(GEnumCol.eNone) = ""
        gsColName(GEnumCol.eDocumentName) = "DOCUMENTNAME"
        gsColName(GEnumCol.eIsReport) = "ISREPORT"
        gsColName(GEnumCol.eIsReportNext) = "ISREPORTNEXT"
        gsColName(GEnumCol.eAreaS) = "AREAS"
        gsColName(GEnumCol.eBasePointCntMax) = "BASEPOINTCNTMAX"
        gsColName(GEnumCol.eBasePointStart) = "BASEPOINTSTART"
        gsColName(GEnumCol.eBasePointEnd) = "BASEPOINTEND"
        gsColName(GEnumCol.eBasePageCon) = "BASEPAGECON"
        gsColName(GEnumCol.eRowHeight) = "ROWHEIGHT"
        gsColName(GEnumCol.eRowAnalyzeHLineX) = "ROWANALYZEHLINEX"
        gsColName(GEnumCol.eRowAnalyzeHLineHoseiY) = "ROWANALYZEHLINEHOSEIY"
        gsColName(GEnumCol.eUserCodeFormat) = "USERCODEFORMAT"
        gsColName(GEnumCol.eUpperStand) = "UPPERSTAND"
        gsColName(GEnumCol.eSpecial) = "SPECIAL"

        gsColName(GEnumCol.eBodyDelimiter) = "BODYDELIMITER"                        '項目追加 #27188

        gsColName(GEnumCol.eMusi) = "MUSI"            '#27188 修正２７

        gsColName(GEnumCol.eLevel0) = "LEVEL0"
        gsColName(GEnumCol.eLevel1) = "LEVEL1"
        gsColName(GEnumCol.eLevel2) = "LEVEL2"
        gsColName(GEnumCol.eLevel3) = "LEVEL3"
        gsColName(GEnumCol.eName) = "HNAME"
        gsColName(GEnumCol.eStand) = "HSTAND"
        gsColName(GEnumCol.eUnit) = "HUNIT"
        gsColName(GEnumCol.eQuant1) = "QUANTITY1"
        gsColName(GEnumCol.eQuant2) = "QUANTITY2"
        gsColName(GEnumCol.ePrice1) = "PRICE1"
        gsColName(GEnumCol.ePrice2) = "PRICE2"
        gsColName(GEnumCol.eTotal1) = "TOTAL1"
        gsColName(GEnumCol.eTotal2) = "TOTAL2"
        gsColName(GEnumCol.eUserCode) = "USERCODE"
        gsColName(GEnumCol.eUserCodeType) = "USERCODETYPE"
        gsColName(GEnumCol.eOutline1) = "OUTLINE1"
        gsColName(GEnumCol.eKanriCode) = "KANRICODE"
        gsColName(GEnumCol.eTemp1) = "TEMP1"
        gsColName(GEnumCol.eTemp2) = "TEMP2"
        gsColName(GEnumCol.eTemp3) = "TEMP3"
        gsColName(GEnumCol.eIsPackage) = "ISPACKAGE"

        ' Clears any error skipped by On Error Resume Next above before returning.
        If (Err.Number <> 0) Then
            Err.Clear()
        End If
    End Sub

    ''' <summary>
    ''' PdfStreamHead（内訳書を除く）の大分類下が空の行に、その大分類に出てくるものを代用する。（スタート行上だけ）
    '''  '#33936 _a_内訳書出力しない設定を伝える(4/6) 2022.08.05
    ''' </summary>
    ''' <param name="eTargetReport"></param>
    Friend Sub SetMdbStreamHeadUpperStand(ByRef eTargetReport As GEnumReport)
        On Error Resume Next

        For i As Integer = GEnumReport.eOther To GEnumReport.eInfo Step -1
            Dim strSql As String
            strSql = "UPDATE PdfStreamHead AS PdfTarget INNER JOIN PdfStreamHead AS PdfSource "
            strSql = strSql + "ON (PdfTarget.UserCode     = PdfSource.UserCode) AND "
            strSql = strSql + "   (PdfTarget.UserCodeType = PdfSource.UserCodeType) "
            strSql = strSql + "SET PdfTarget.hName = PdfSource.hName ,PdfTarget.hStand = PdfSource.hStand , PdfTarget.hUnit = PdfSource.hUnit "
            strSql = strSql + "WHERE (PdfTarget.LineNo=0)                       AND (PdfSource.LineNo<>0) AND Not ISNULL(PdfSource.hName) AND "
            ' Report values are concatenated into the SQL as their numbers, for example ReportId=5
            ' for eMeisai.
            strSql = strSql + "      (PdfTarget.ReportId=" & eTargetReport & ") AND (PdfSource.ReportId=" & i.ToString & ");"

            ' On Error Resume Next skips a failing pass, so the remaining source reports are still
            ' applied.
            gclsDbWork.Execute(strSql)
        Next

        If (Err.Number <> 0) Then
            Err.Clear()
        End If
    End Sub

    ''' <summary>
    ''' PdfStreamHead（内訳書を除く）の大分類下が空の行に、その大分類に内訳書から出てくるものを代用する。（スタート行上だけ）
    '''  '#33936 _a_内訳書出力しない設定を伝える(4/6) 2022.08.05
    ''' </summary>
    ''' <param name="eTargetReport"></param>
    Friend Sub SetMdbStreamHeadUpperStand(ByRef eTargetReport As GEnumReport, ByRef eSourceReport As GEnumReport)
        Dim strSql As String
        strSql = "UPDATE PdfStreamHead AS PdfTarget INNER JOIN PdfStreamHead AS PdfSource "
        strSql = strSql + "ON (PdfTarget.UserCode     = PdfSource.UserCode) AND "
        strSql = strSql + "   (PdfTarget.UserCodeType = PdfSource.UserCodeType) "
        strSql = strSql + "SET PdfTarget.hName = PdfSource.hName ,PdfTarget.hStand = PdfSource.hStand , PdfTarget.hUnit = PdfSource.hUnit "
        strSql = strSql + "WHERE (PdfTarget.LineNo=0)                       AND (PdfSource.LineNo<>0) AND Not ISNULL(PdfSource.hName) AND "
        strSql = strSql + "      (PdfTarget.ReportId=" & eTargetReport & ") AND (PdfSource.ReportId=" & eSourceReport & ");"

        gclsDbWork.Execute(strSql)

        If (Err.Number <> 0) Then
            Err.Clear()
        End If
    End Sub

End Module
