Option Strict Off
Option Explicit On

''' <summary>
''' PdfStreamHead の行データ（GEnumCol と同じ 42 個の配列）の位置と、その一行の保存。
''' </summary>
Module ModuleXlsLine

    ''' <summary>XlsBookToMdbImporter の行データの位置</summary>
    Friend Enum UtiwakePos
        ''' <summary>
        ''' Each name is only an alias for a GEnumCol index, so one row array can be filled by
        ''' importer-specific names or by the generic column names interchangeably.
        ''' </summary>
        ChouseihiritsuF = GEnumCol.eMusi
        FukuseiF = GEnumCol.eBodyDelimiter
        HonyouTenbou = GEnumCol.eLevel0
        DaiKoumoku = GEnumCol.eLevel1
        ChuKoumoku = GEnumCol.eLevel2
        SyoKoumoku = GEnumCol.eLevel3
        Meisyou = GEnumCol.eName
        Tekiyou = GEnumCol.eStand
        Tani = GEnumCol.eUnit
        Suuryou = GEnumCol.eQuant1
        Yosan_K_Z = GEnumCol.eQuant2
        Yosan_K_T_Z = GEnumCol.ePrice1
        Yosan_Z = GEnumCol.ePrice2
        Yosan_T_Z = GEnumCol.eTotal1
        Keiryousuuryou = GEnumCol.eTotal2
        DaikaHoyouhyoNo = GEnumCol.eUserCode
        DaikaReportId = GEnumCol.eUserCodeType
        Koumoku = GEnumCol.eOutline1
    End Enum

    ''' <summary>帳票名の列（GetDocumentNames）: eDocN は GEnumReport の N-1</summary>
    Friend Enum GEnumDocumentName
        ''' <summary>
        ''' Only eDoc5 is pinned; each later member is one more, so eDoc6 is eUtiwake + 1 and eDoc11
        ''' is eUtiwake + 6.
        ''' </summary>
        eDoc5 = GEnumReport.eUtiwake
        eDoc6
        eDoc7
        eDoc8
        eDoc9
        eDoc10
        eDoc11
    End Enum

    ''' <summary>XlsToMdbExporter 表紙の行データの位置</summary>
    Friend Enum GColumn2表紙
        工事件名 = GEnumCol.eName
        単位 = GEnumCol.eUnit
        単位数量 = GEnumCol.eQuant1
    End Enum

    ''' <summary>XlsToMdbExporter 本工事費内訳書の行データの位置</summary>
    Friend Enum GColumn2内訳書
        工種 = GEnumCol.eLevel0
        細目 = GEnumCol.eLevel1
        種別 = GEnumCol.eLevel2
        工事区分 = GEnumCol.eName
        規格 = GEnumCol.eStand
        単位 = GEnumCol.eUnit
        単位数量 = GEnumCol.eQuant1
        設計単価番号 = GEnumCol.eUserCode
        設計単価区分 = GEnumCol.eUserCodeType
    End Enum

    ''' <summary>XlsToMdbExporter 単価表の行データの位置（見出し行と明細行で同じ列を使う）</summary>
    Friend Enum GColumn2単価表
        工事区分 = GEnumCol.eName
        名称 = GEnumCol.eName
        工種 = GEnumCol.eStand
        規格 = GEnumCol.eStand
        単位 = GEnumCol.eUnit
        単価 = GEnumCol.eQuant1
        数量 = GEnumCol.eQuant1
        設計単価番号 = GEnumCol.eUserCode
        設計単価区分 = GEnumCol.eUserCodeType
        条件当たり = GEnumCol.eOutline1
    End Enum

    ''' <summary>XlsToMdbExporter 施工パッケージの行データの位置（GColumn2単価表 と同じ値）</summary>
    Friend Enum GColumn2積算
        工事区分 = GColumn2単価表.工事区分
        名称 = GColumn2単価表.名称
        工種 = GColumn2単価表.工種
        規格 = GColumn2単価表.規格
        単位 = GColumn2単価表.単位
        単価 = GColumn2単価表.単価
        数量 = GColumn2単価表.数量
        設計単価番号 = GColumn2単価表.設計単価番号
        設計単価区分 = GColumn2単価表.設計単価区分
        条件当たり = GColumn2単価表.条件当たり
        出力区分 = GEnumCol.eIsPackage
    End Enum

    ''' <summary>
    ''' PdfStreamHead に一行追加する。sData(eMusi～eIsPackage) を gsColName の列へ（Nothing は NULL のまま）。エラーは呼び出し元へ返す
    ''' </summary>
    Friend Sub SaveDBLineData(ByVal eReport As GEnumReport, ByVal lReportNo As Integer, ByVal lLineNo As Integer, ByVal lPageNo As Integer, ByVal sData() As String)
        ' This writes through the shared gclsDbWork, which must already be open. XlsToMdb opens it
        ' before the package converts sheets and closes it afterwards.
        With gclsDbWork
            ' AddNew discards any values left over from an earlier row that was never inserted.
            .AddNew("PdfStreamHead")
            ' The enum is passed as is; AddUpdate turns enum values into their underlying number
            ' before binding.
            .AddData("ReportId", eReport)
            .AddData("ReportNo", lReportNo)
            .AddData("LineNo", lLineNo)
            .AddData("PageNo", lPageNo)
            ' The range is inclusive at both ends, so sData must have at least eIsPackage + 1
            ' entries. A Nothing entry leaves that column out of the INSERT instead of sending an
            ' empty string.
            For i As Integer = GEnumCol.eMusi To GEnumCol.eIsPackage
                If sData(i) IsNot Nothing Then .AddData(gsColName(i), sData(i))
            Next
            ' The INSERT runs immediately, and any database error propagates to the caller because
            ' nothing here catches it.
            .AddUpdate()
        End With
    End Sub

End Module
