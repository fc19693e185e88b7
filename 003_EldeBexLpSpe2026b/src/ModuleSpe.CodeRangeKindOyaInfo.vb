' Declares two Friend structures inside the partial module ModuleSpe, so any code in the assembly
' can use them as value types. gtypeCriCodeRangeKind pairs each named breakdown category with a
' gtypeCodeRangeDetail and keeps other row kinds as bare String fields. mtypOyaInfo holds the
' year, version and ParentAppKind of the parent project. With Option Strict Off, this file accepts
' implicit narrowing conversions and late binding.
Option Strict Off
Option Explicit On
Imports C1.Win.C1FlexGrid

Partial Module ModuleSpe
    ''-----------------------------------------------------------------------------------------------
    ''内訳書出力関数群
    ''-----------------------------------------------------------------------------------------------
    Friend Structure gtypeCriCodeRangeKind    '内訳書区分範囲
        ''' <summary>
        ''' Assigning or passing this structure by value copies every field, so replacing a field on
        ''' the copy leaves the original variable's field unchanged.
        ''' </summary>
        Dim 雑費 As gtypeCodeRangeDetail
        Dim 空白行 As String
        Dim 計算式 As gtypeCodeRangeDetail
        Dim 労務 As gtypeCodeRangeDetail
        Dim 機械1 As gtypeCodeRangeDetail
        Dim 機械2 As gtypeCodeRangeDetail
        Dim 機械3 As gtypeCodeRangeDetail
        Dim 機械4 As gtypeCodeRangeDetail
        Dim 機械5 As gtypeCodeRangeDetail
        Dim 樹木1 As gtypeCodeRangeDetail
        Dim 樹木2 As gtypeCodeRangeDetail
        Dim 樹木3 As gtypeCodeRangeDetail
        Dim 樹木4 As gtypeCodeRangeDetail
        Dim 改良材1 As gtypeCodeRangeDetail
        Dim 改良材2 As gtypeCodeRangeDetail
        Dim 機械賃料1 As gtypeCodeRangeDetail
        Dim 機械賃料2 As gtypeCodeRangeDetail
        Dim 機械賃料3 As gtypeCodeRangeDetail
        Dim 市場単価1 As gtypeCodeRangeDetail
        Dim 市場単価2 As gtypeCodeRangeDetail
        Dim 市場単価3 As gtypeCodeRangeDetail
        Dim 標準単価1 As gtypeCodeRangeDetail
        Dim 標準単価2 As gtypeCodeRangeDetail
        Dim 標準単価3 As gtypeCodeRangeDetail
        Dim 標準単価4 As gtypeCodeRangeDetail

        Dim 費用項目 As gtypeCodeRangeDetail

        Dim 資材 As gtypeCodeRangeDetail

        Dim 新体系目次 As gtypeCodeRangeDetail
        Dim エクステリア As gtypeCodeRangeDetail
        Dim Maker As gtypeCodeRangeDetail
        Dim ユーザ設定 As gtypeCodeRangeDetail

        Dim その他1 As gtypeCodeRangeDetail
        Dim その他2 As gtypeCodeRangeDetail
        Dim その他3 As gtypeCodeRangeDetail
        Dim その他4 As gtypeCodeRangeDetail
        ''' <summary>
        ''' These String fields carry no range detail. Like 空白行, they stay Nothing in a new instance
        ''' until code assigns them.
        ''' </summary>
        Dim 小計1 As String
        Dim 小計2 As String
        Dim 計1 As String
        Dim 計2 As String
        Dim 合計 As String
        Dim 総計 As String
        Dim 植栽割増費 As String
        Dim 諸雑費 As String
        Dim ZappiKenchikuOther As String
        Dim ZappiKenchikuJyumoku As String
        Dim ZappiKenchikuRoumu As String
        Dim ZappiKenchikuNotRoumu As String
        Dim PackageK As String
        Dim PackageR As String
        Dim PackageZ As String
        Dim PackageS As String
        Dim PackageFuyou As String
        Dim HeadHosei As String
        Dim MarketAdjustment As String
        ''' <summary>
        ''' Range-detail fields start again here after the String run, so field order alone does not
        ''' separate the two kinds.
        ''' </summary>
        Dim 諸雑費User As gtypeCodeRangeDetail
        Dim 諸雑費Stand As gtypeCodeRangeDetail
        Dim 基準単価1 As gtypeCodeRangeDetail
        Dim 基準単価2 As gtypeCodeRangeDetail
        Dim 基準単価3 As gtypeCodeRangeDetail
        Dim 基準単価4 As gtypeCodeRangeDetail
    End Structure

    ''-----------------------------------------------------------------------------------------------
    ''開いている親プロジェクトの情報格納用構造体
    ''-----------------------------------------------------------------------------------------------
    Friend Structure mtypOyaInfo
        ''' <summary>
        ''' Both Integer fields are 0 in a newly declared instance until they are set.
        ''' </summary>
        Dim OyaYear As Integer
        Dim OyaVersion As Integer
        Dim ParentApp As ParentAppKind
    End Structure


End Module
