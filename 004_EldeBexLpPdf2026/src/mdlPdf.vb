''' <summary>
''' Globals of the PDF part: its entry class, what the host hands in, and the option flags the
''' conversion reads. ClassPdf sets them when a conversion starts.
''' </summary>
Module mdlPdf
    Friend gclsPdf As ClassPdf
    Friend gfrmParent As Form
    Friend gsPdfFileNames() As String
    Friend gsPdfFileNameOriginal As String
    Friend gbDebugMultiBookAutoSelect As Boolean
    Friend gbStaffMode As Boolean

    '設定値
    Friend gbInitValueCheckMultiDoc As Boolean          '１ページに複数の帳票
    Friend gbInitValueGetLine As Boolean                '横線から行を求める
    Friend gbOutputLine As Boolean
    Friend gbInitValueAnalyzeAsGrid As Boolean          '罫線の格子として解析
    Friend gbInitValueAnalyzeAsGridNotTrim As Boolean
    Friend gbInitValuePreCheckRangeBody As Boolean      'ヘッダーとボディが重なればボディ
    Friend gbInitValueNotDeleteCrAfterSpace As Boolean
    Friend glAnalyzePageBegin As Integer                '解析対象ページ
    Friend glAnalyzePageEnd As Integer
End Module
