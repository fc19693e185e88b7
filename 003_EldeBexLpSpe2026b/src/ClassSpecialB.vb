''' <summary>
''' 特殊代価 host-facing entry class (held in gClsSpe). It opens the Val, Cri, Set and Work
''' databases, sets the module's globals up, and hands the host the module's jobs.
''' </summary>
Public Class ClassSpecialB

    ''' <summary>Raised with the special code being worked on and a step label.</summary>
    Public Event Progress(ByVal sCode As String, ByVal sStep As String)

    ''' <summary>
    ''' Friend, so module code can raise Progress through gClsSpe without the event being raisable
    ''' from outside the assembly.
    ''' </summary>
    Friend Sub RaiseEventProgress(ByVal sCode As String, ByVal sStep As String)
        RaiseEvent Progress(sCode, sStep)
    End Sub

    ''' <param name="frmParent">親フォーム (owner of the special-price form)</param>
    ''' <param name="nParentApp">親アプリ: 0 造園, 1 土木, 2 エクセル見積 (ParentAppKind)</param>
    Public Sub New(ByVal frmParent As Form, ByVal nParentApp As Integer, ByVal nOyaYear As Integer, ByVal nOyaVersion As Integer,
                   ByVal sDbValPath As String, ByVal sDbCriPath As String, ByVal sDbSetPath As String, ByVal sDbWorkPath As String)
        '1. 親の情報
        gClsSpe = Me
        ' CType to ParentAppKind does not check the number, so a value outside the enum is stored
        ' unchanged.
        gfrmParent = frmParent
        gtOyaInfo.ParentApp = CType(nParentApp, ParentAppKind)
        gtOyaInfo.OyaYear = nOyaYear
        gtOyaInfo.OyaVersion = nOyaVersion

        '2. データベース
        gsDbValPath = sDbValPath
        gsDbCriPath = sDbCriPath
        gsDbSetPath = sDbSetPath
        gsDbWorkPath = sDbWorkPath
        ' Each database gets its own ClassHandleDatabase and connection, and all four stay open in
        ' globals after the constructor returns.
        gclsDbVal = OpenDb(sDbValPath)
        CriDatabase = OpenDb(sDbCriPath)
        gclsDbSet = OpenDb(sDbSetPath)
        gclsDbWork = OpenDb(sDbWorkPath)

        '3. コード範囲
        InitCriCodeRange()

        '4. 物価の採用方法 (Setting: CriCompareKind/CriNumber/CriExpandDigit + kind + column, CriRoundPos/CriRoundMethod + kind + column + row)
        gdtWorkSetting = gclsDbSet.DataTable("SELECT [Type],[Name],StrValue,NumValue FROM Setting;")
        ' The setting names are built by concatenating the loop indices. For example, i = 2 and j
        ' = 1 read CriCompareKind21, CriNumber21 and CriExpandDigit21, then CriRoundPos210 through
        ' CriRoundPos215 and the matching CriRoundMethod names. The Setting rows are loaded into
        ' gdtWorkSetting just above, before this loop reads them with the work-file flag True.
        For i As Integer = 0 To 4
            For j As Integer = 0 To 1
                ' Init runs first so that every field of the entry is reset before the stored
                ' values are written over it.
                gUseCriNo(i, j).Init()
                ' When a setting is missing, the fallbacks passed here apply: eAverage for the
                ' comparison, 1 for CriNumber and eRoundDown for each rounding method.
                gUseCriNo(i, j).CompareKind = CType(GetDBSettingNumValueInteger(genumSettingType.eSave, "CriCompareKind" & i & j, True, genumCriUseHikaku.eAverage), genumCriUseHikaku)
                gUseCriNo(i, j).CriNumber = GetDBSettingNumValueInteger(genumSettingType.eSave, "CriNumber" & i & j, True, 1)
                gUseCriNo(i, j).bExpandDigit = GetDBSettingNumValueBoolean(genumSettingType.eSave, "CriExpandDigit" & i & j)
                For k As Integer = 0 To 5
                    gUseCriNo(i, j).nCriRound(k).nPos = GetDBSettingNumValueInteger(genumSettingType.eSave, "CriRoundPos" & i & j & k)
                    gUseCriNo(i, j).nCriRound(k).nMethod = CType(GetDBSettingNumValueInteger(genumSettingType.eSave, "CriRoundMethod" & i & j & k, True, genumCriRoundMethod.eRoundDown), genumCriRoundMethod)
                Next
            Next
        Next

        '5. 建設物価の有無
        gbCriExistKensetu = CriDatabase.IsExistTable("Cri_KB")

        '6. 作業用データテーブル
        gdtUsedCri = NewTable("Code,cName,cStand,cUnit,UsedPrice1,UsedPrice2,UsedPrice3,UsedPrice4,EntPrice1,EntPrice2,CriKind,City," &
                              "FactChk,FUsedPrice1,FUsedPrice2,FUsedPrice3,FUsedPrice4,ProvideChk,SUsedPrice1,SUsedPrice2,SUsedPrice3,SUsedPrice4," &
                              "ZandoChk,ZUsedPrice1,ZUsedPrice2,ZUsedPrice3,ZUsedPrice4")
        ' DataColumnCollection.Add(name) creates String columns, so these caches hold every value
        ' as text, which is why prices are added with ToString.
        gdtValCode = NewTable("Code,vName,vStand,vStand2,vQuite,vUnit")
        gdtValSave = NewTable("ValCode,Code,ID,Quantity1")
        gdtWorkCriRelationTemp = NewTable("CodeS,CodeK")
        ' The S and K temp tables share one column list, so rows can move between them by
        ' ItemArray.
        Const sCriCols As String = "Code,cName,cStand,cUnit,Price1,Price2,Price3,Price4,Price5,Price6,Price7,Price8,Price9,Price10,ChangeCode,HC"
        gdtWorkCriSTemp = NewTable(sCriCols)
        gdtWorkCriKTemp = NewTable(sCriCols)

        '7. 雑費率と色
        gcPlantZappiKenchikuOther = GetDBSettingNumValue(genumSettingType.eSave, "PlantZappiKenchikuOther")
        gcPlantZappiKenchikuJyumoku = GetDBSettingNumValue(genumSettingType.eSave, "PlantZappiKenchikuJyumoku")
        gcPlantZappiKenchikuRoumu = GetDBSettingNumValue(genumSettingType.eSave, "PlantZappiKenchikuRoumu")
        gcPlantZappiKenchikuNotRoumu = GetDBSettingNumValue(genumSettingType.eSave, "PlantZappiKenchikuNotRoumu")
        ' The grid colours are set from system colours here, before InitColor runs.
        gcolorGridFocusForeColor = SystemColors.WindowText
        gcolorGridFocusBackColor = SystemColors.Window
        gcolorGridHighlightForeColor = SystemColors.HighlightText
        gcolorGridHighlightBackColor = SystemColors.Highlight
        InitColor()

        '8. 計算条件
        ReDim gtVariable(0)
        gsSpeCodeOya = ""
        gsAutoCalcCondition = ""
        gsBookAutoCalcCondition = ""
        gnHarborLevel = 0
        gnSpeCount = 0
        ReDim frmSpecials(0)
    End Sub

    Private Shared Function OpenDb(ByVal sPath As String) As ClassHandleDatabase
        ' The handle is returned already open, so a bad path throws from the constructor.
        OpenDb = New ClassHandleDatabase
        OpenDb.OpenDatabase(sPath)
    End Function

    Private Shared Function NewTable(ByVal sColumns As String) As DataTable
        NewTable = New DataTable
        For Each sCol As String In sColumns.Split(","c)
            NewTable.Columns.Add(sCol)
        Next
    End Function

    ''' <summary>
    ''' Reads the value record and its breakdown lines into gdtValCode and gdtValSave, and the
    ''' price-book lines with their prices into gdtUsedCri.
    ''' </summary>
    Friend Shared Sub LoadValData(ByVal sValCode As String)
        ' The table is chosen by the first three characters of the value code: "ABC001" reads
        ' ValABC for the record and ValABCs for its lines. A code shorter than three characters is
        ' used whole.
        Dim sTable As String = "Val" & Left(sValCode, 3)
        ' When that table is missing, the method returns before touching the caches, so rows
        ' cached earlier for this code stay as they were.
        If Not gclsDbVal.IsExistTable(sTable) Then Exit Sub
        ' Rows already cached for this code are removed first so that reloading does not duplicate
        ' them. Select returns arrays, so removing rows inside the loop does not disturb the
        ' enumeration. Quotes are doubled for the filter expression.
        For Each dr As DataRow In gdtValCode.Select("Code='" & Replace(sValCode, "'", "''") & "'").Concat(gdtValSave.Select("ValCode='" & Replace(sValCode, "'", "''") & "'"))
            dr.Table.Rows.Remove(dr)
        Next
        Using dt As DataTable = gclsDbVal.DataTable("SELECT Code,vName,vStand,vStand2,vQuite,vUnit FROM " & sTable & " WHERE Code=@p0;", sValCode)
            ' Only the first matching record is cached.
            If dt.Rows.Count > 0 Then gdtValCode.Rows.Add(dt.Rows(0).ItemArray)
        End Using
        ' ItemArray is copied by position, so the SELECT column order must match the gdtValSave
        ' columns. Quantity is aliased to Quantity1 for that reason, and lines arrive in ID order.
        Using dt As DataTable = gclsDbVal.DataTable("SELECT ValCode,Code,ID,Quantity AS Quantity1 FROM " & sTable & "s WHERE ValCode=@p0 ORDER BY ID;", sValCode)
            For Each dr As DataRow In dt.Rows
                gdtValSave.Rows.Add(dr.ItemArray)
                Dim sCode As String = ThatsNull(dr("Code"))
                Dim cPrice1, cPrice2 As Decimal
                ' The table where the code lives, by GetCriPrice's rule: 15 characters are the other
                ' book's (_KB); wood codes are in Woody, except under 土木.
                Dim bSekisan As Boolean = sCode.Length <> gnCodeKeta建設物価
                ' A code whose length differs from gnCodeKeta建設物価 reads the table without the _KB
                ' suffix. Wood codes read Woody except when the parent app is 土木. For example,
                ' under 造園, a wood code whose length equals gnCodeKeta建設物価 reads Woody_KB.
                Dim sCriTable As String = If(GetUseCriKindIndex(sCode) <> genumUseCriKindIndex.eWood OrElse gtOyaInfo.ParentApp = ParentAppKind.eOyaDoboku, "Cri", "Woody") & If(bSekisan, "", "_KB")
                ' The null test covers a Nothing result. Only the first row is priced; a code with
                ' no row adds nothing to gdtUsedCri, so the form's name and price cells stay
                ' blank.
                Using dtCri As DataTable = GetCriCacheData(sCriTable, sCode)
                    If dtCri IsNot Nothing AndAlso dtCri.Rows.Count > 0 Then
                        ModuleSpe.GetCriPrice(dtCri.Rows(0), cPrice1, cPrice2, bSekisan)
                        ' Only the first price, cPrice1, is recorded, as text.
                        ModuleSpe.AddUsedCri(sCode, ThatsNull(dtCri.Rows(0)("cName")), ThatsNull(dtCri.Rows(0)("cStand")), ThatsNull(dtCri.Rows(0)("cUnit")), cPrice1.ToString)
                    End If
                End Using
            Next
        End Using
    End Sub

#Region "ジョブ"
    ''' <summary>
    ''' Shows the special-price form for sSpeCode (hidden when bVisible is False) and returns the
    ''' value code it made ("" when none, "-1" when the base record is missing or the value could
    ''' not be saved); nResult gets the form's result (0 = OK).
    ''' </summary>
    Public Function ShowSpecialForm(ByVal sSpeCode As String, ByVal sValCode As String, ByVal sParentCode As String, ByVal sHistory As String,
                                    ByVal vArgv As Object, ByVal bVisible As Boolean, ByVal bMakeVals As Boolean, ByVal sBookCondition As String,
                                    Optional ByVal sBookAutoCalcCondition As String = "", Optional ByRef nResult As Integer = 0) As String
        ' The module call returns an index into frmSpecials, and both results are read from that
        ' form after the call returns.
        Dim nIndex As Integer = ModuleSpe.ShowSpecialForm(sSpeCode, sValCode, sParentCode, sHistory, vArgv, bVisible, bMakeVals, sBookCondition, sBookAutoCalcCondition)
        ' gnResult starts at -1 and becomes 0 only in the OK handler, so a cancelled form reports
        ' -1.
        nResult = frmSpecials(nIndex).gnResult
        Return frmSpecials(nIndex).gsNewValCode
    End Function

    Public Function GetSpeCodeValCode(ByRef sSpeCode As String, ByRef sValCode As String, ByRef sHistory As String) As String
        Return ModuleSpe.GetSpeCodeValCode(sSpeCode, sValCode, sHistory)
    End Function

    Public Sub CloseSpeForm()
        ModuleSpe.CloseSpeForm()
    End Sub

    Public Function MakePlantValData(ByVal sValCode As String, ByVal sSpeCode As String, ByVal sAutoCalcCondition As String) As String
        Return ModuleSpe.MakePlantValData(sValCode, sSpeCode, sAutoCalcCondition)
    End Function

    Public Function GetHarborLevel() As Integer
        Return ModuleSpe.GetHarborLevel()
    End Function

    Public Function GetSourceDate() As String
        Return ModuleSpe.GetSourceDate()
    End Function

    ''' <summary>Prices of a Cri / Cri_KB row after the comparison between the two books.</summary>
    Public Sub GetCriPrice(ByVal drCri As DataRow, ByRef cPrice1 As Decimal, ByRef cPrice2 As Decimal, Optional ByVal bSourceIsSekisan As Boolean = True,
                           Optional ByRef sKind As String = "", Optional ByRef cPriceS As Decimal = 0, Optional ByRef cPriceK As Decimal = 0)
        ModuleSpe.GetCriPrice(drCri, cPrice1, cPrice2, bSourceIsSekisan, sKind, cPriceS, cPriceK)
    End Sub

    ''' <param name="nCriKind">genumUseCriKindIndex: 0 労務, 1 資材, 2 樹木, 3 機械, 4 標準単価</param>
    ''' <param name="nMit">0 = first price, 1 = second price</param>
    Public Function GetCriPriceCalc(ByVal sCode As String, ByVal cPriceS As Decimal, ByVal cPriceK As Decimal, ByVal nCriKind As Integer, ByVal nMit As Integer, Optional ByRef sKind As String = "") As Decimal
        ' The kind number is cast without a range check, so the caller must pass one of the
        ' genumUseCriKindIndex values.
        Return ModuleSpe.GetCriPriceCalc(sCode, cPriceS, cPriceK, CType(nCriKind, genumUseCriKindIndex), nMit, sKind)
    End Function

    Public Function GetCriCityLite(ByVal sCode As String) As String
        Return ModuleSpe.GetCriCityLite(sCode)
    End Function

    Public Sub AddUsedCri(ByVal sCode As String, ByVal sName As String, ByVal sStand As String, ByVal sUnit As String, ByVal sPrice As String)
        ModuleSpe.AddUsedCri(sCode, sName, sStand, sUnit, sPrice)
    End Sub

    ''' <summary>Shows the saved breakdown of sValCode (modal on the parent form).</summary>
    Public Sub ShowBeforeVal(ByVal sValCode As String)
        ' LoadValData fills the caches for this code before the module shows them, and
        ' gsBeforeValCode tells it which code to display.
        LoadValData(sValCode)
        gsBeforeValCode = sValCode
        ModuleSpe.ShowBeforeVal()
    End Sub

    ''' <param name="nType">1 = kept, 2 = temporary (genumSettingType)</param>
    ''' <param name="bWorkFile">True: the in-memory copy only; False: the Setting table</param>
    Public Sub SaveDBSetting(ByVal nType As Integer, ByVal sName As String, Optional ByVal sStrValue As String = vbTab & "NotSave" & vbTab,
                             Optional ByVal cNumValue As Decimal = -999999999, Optional ByVal bWorkFile As Boolean = True)
        ' Both defaults are passed through unchanged, so ModuleSpeProc decides what an omitted
        ' value means.
        ModuleSpeProc.SaveDBSetting(CType(nType, genumSettingType), sName, sStrValue, cNumValue, bWorkFile)
    End Sub

    Public Function GetDBSettingStrValue(ByVal nType As Integer, ByVal sName As String, Optional ByVal bWorkFile As Boolean = True, Optional ByVal sInitValue As String = "") As String
        Return ModuleSpeProc.GetDBSettingStrValue(CType(nType, genumSettingType), sName, bWorkFile, sInitValue)
    End Function

    Public Function GetDBSettingNumValue(ByVal nType As Integer, ByVal sName As String, Optional ByVal bWorkFile As Boolean = True, Optional ByVal cInitValue As Decimal = 0) As Decimal
        Return ModuleSpeProc.GetDBSettingNumValue(CType(nType, genumSettingType), sName, bWorkFile, cInitValue)
    End Function

    Public Function GetXmlSettingStr(ByVal sFileFullName As String, ByVal sSection As String, ByVal sKey As String) As String
        ' Reading goes through ModuleProc while writing goes through ModuleSpeProc.
        Return ModuleProc.GetXmlSettingStr(sFileFullName, sSection, sKey)
    End Function

    Public Sub PutXmlSetting(ByVal sFileFullName As String, ByVal sSection As String, ByVal sKey As String, ByVal sValue As String)
        ModuleSpeProc.PutXmlSetting(sFileFullName, sSection, sKey, sValue)
    End Sub

    ''' <summary>Reports the pending error (Err) in a message box and in LpSpeErr.ini.</summary>
    Public Sub ShowSpeError()
        ModuleSpe.ShowSpeError()
    End Sub
#End Region

End Class
