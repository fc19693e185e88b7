Option Strict Off
Option Explicit On

Imports C1.C1Excel

''' <summary>
''' ホストが呼ぶ入口。ホストの親フォーム・アプリケーションパス・スタッフモード・作業用Mdbを受け取り、
''' 対応書式の一覧と、指定された変換パッケージ（4 クラスのいずれか）の説明を返し、
''' Excel ブックをシート順に変換して PdfStreamHead に書き込む。
''' </summary>
Public Class ClassXls

    ''' <summary>
    ''' Friend so that other code in the assembly can raise Progress through the instance kept in
    ''' gclsXls.
    ''' </summary>
    Public Event Progress(ByVal sMessage As String, ByVal sStep As String, ByVal nPercent As Integer)

    Private msWorkMdb As String
    Private mobjPackage As Object

    ''' <summary>
    ''' Only the work Mdb path is kept on the instance; the form, path and staff flag go into shared
    ''' globals, and gclsXls is pointed at the most recently constructed ClassXls.
    ''' </summary>
    Public Sub New(ByVal frmParent As Form, ByVal sAppPath As String, ByVal bStaffMode As Boolean, ByVal sWorkMdb As String)
        gfrmParent = frmParent
        gsAppPath = sAppPath
        gbStaffMode = bStaffMode
        msWorkMdb = sWorkMdb
        gclsXls = Me
    End Sub

    Friend Sub RaiseEventProgress(ByVal sMessage As String, ByVal sStep As String, ByVal nPercent As Integer)
        RaiseEvent Progress(sMessage, sStep, nPercent)
    End Sub

    ''' <summary>対応書式の一覧（GEnumDefListCol の列）。bCsv = True で CSV 用</summary>
    Public Function GetDefList(Optional ByVal bCsv As Boolean = False) As String(,)
        ' gsDefList is shared, so each call refills it for the requested kind and the array
        ' returned reflects the latest call.
        If bCsv Then InitDefListCsv() Else InitDefList()
        Return gsDefList
    End Function

    ''' <summary>使う変換パッケージをクラス名で選ぶ。知らない名前なら False</summary>
    Public Function SetConvertPackage(ByVal sPackage As String) As Boolean
        Select Case sPackage
            ' Option Strict Off lets the Get* and XlsToMdb calls below bind late to whichever
            ' class is chosen here. SetConvertPackage must succeed before any of them, because
            ' mobjPackage is Nothing otherwise.
            Case "XlsBookToMdbImporter" : mobjPackage = New XlsBookToMdbImporter
            Case "XlsDbConverter" : mobjPackage = New XlsDbConverter
            Case "XlsEstimateImporter" : mobjPackage = New XlsEstimateImporter
            Case "XlsToMdbExporter" : mobjPackage = New XlsToMdbExporter
            Case Else : mobjPackage = Nothing
        End Select
        Return mobjPackage IsNot Nothing
    End Function

    Public Sub GetFileNames(ByRef sFileNames() As String)
        mobjPackage.GetFileNames(sFileNames)
    End Sub

    Public Sub GetSheetNames(ByRef sSheetNames() As String)
        mobjPackage.GetSheetNames(sSheetNames)
    End Sub

    Public Sub GetDocumentNames(ByRef sDocumentNames(,) As String)
        mobjPackage.GetDocumentNames(sDocumentNames)
    End Sub

    Public Sub GetConvertPackageName(ByRef sConvertPackageName As String, ByRef sConvertSpecialName As String)
        mobjPackage.GetConvertPackageName(sConvertPackageName, sConvertSpecialName)
    End Sub

    ''' <summary>
    ''' sXlsFileName を選んだ変換パッケージで作業用Mdbへ変換する。戻り値はエラー番号（0 = 正常）
    ''' </summary>
    Public Function XlsToMdb(ByVal sXlsFileName As String) As Integer
        ' Under On Error Resume Next, the steps check Err.Number so that the later loading and
        ' conversion are skipped once an error is pending.
        On Error Resume Next

        Dim nRet As Integer
        ' The single file goes into a one-element array so that package code reading
        ' gsXlsFileNames sees the same shape as a list.
        gsXlsFileNames = New String() {sXlsFileName}
        gsXlsFileNameOriginal = sXlsFileName

        gclsDbWork.OpenDatabase(msWorkMdb)
        If Err.Number = 0 Then InitColName()

        RaiseEventProgress("XLSファイルを読込中...", "2/4", 0)
        Dim xlsBook As New C1XLBook
        If Err.Number = 0 Then xlsBook.Load(sXlsFileName)

        If Err.Number = 0 Then
            ' If the init call returns non-zero, the loop exits before any sheet is read.
            ' Otherwise sheets go in book order and stop at the first non-zero result. For
            ' example, with three sheets and sheet 2 returning 5, sheet 3 is never read and 5 is
            ' returned.
            nRet = mobjPackage.XlsToMdbInitType()
            For i As Integer = 0 To xlsBook.Sheets.Count - 1
                If nRet <> 0 Then Exit For
                nRet = mobjPackage.XlsToMdb(xlsBook, xlsBook.Sheets(i).Name)
            Next
            RaiseEventProgress("XLSファイルの読込終了", "3/4", 100)
        End If

        ' A pending runtime error takes precedence over the package's own return code.
        XlsToMdb = If(Err.Number <> 0, Err.Number, nRet)
        ' The database is closed on every path, and Err is cleared so the caller sees only the
        ' returned number.
        gclsDbWork.CloseDatabase()
        Err.Clear()
    End Function

End Class
