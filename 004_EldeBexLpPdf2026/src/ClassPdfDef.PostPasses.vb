Partial Friend Class ClassPdfDef

    ' The post passes that SetMdbStreamTjToMdbStreamHead runs on gdtHead after the table blocks are
    ' cut. Rows are only deleted (Delete on an Added row removes it), never accepted.

    '無視文字(部分一致)移動: rows marked MUSI ONTHISFIRST are dropped first, before the special
    'handlers see the table.
    Private Sub SetMdbStreamHeadMusiDelFirst()
        For Each dr As DataRow In gdtHead.Select("ReportNo>-1")
            If (ThatsNullInt(dr("Musi")) And mlMUSI_ON_THIS_FIRST) <> 0 Then dr.Delete()
        Next
    End Sub

    'TJデータ移動テーブルのフイールドをヘッダーテーブルに移動: SetMdbStreamTjToMdbStreamHeadDetail
    'already writes every field of a row straight into gdtHead, so nothing is left to move here.
    Private Sub SetMdbStreamTjToMdbStreamHead2()
    End Sub

    '上に並ぶ: for each report whose UPPERSTAND rule holds, its block heads (LineNo 0) take hName,
    'hStand and hUnit from a named line that refers to them (same UserCode and UserCodeType); the
    'lowest report with such a line wins.
    Private Sub SetMdbStreamHeadUpperStand()
        For eRep As EnumReport = EnumReport.erepInfo To EnumReport.erepOther
            Dim v As Object = CalcStack(mtJokenValue, eRep, EnumSection.esecReport, EnumCol.ecolUpperStand)
            If IsNothing(v) OrElse v.Equals(False) Then Continue For
            For Each drHead As DataRow In gdtHead.Select("ReportId=" & CInt(eRep) & " AND LineNo=0")
                Dim drSrc() As DataRow = gdtHead.Select("ReportId>=1 AND ReportId<=15 AND LineNo<>0 AND hName IS NOT NULL AND UserCode=" & ThatsNullInt(drHead("UserCode")) &
                                                        " AND UserCodeType=" & ThatsNullInt(drHead("UserCodeType")), "ReportId,ReportNo,LineNo")
                If drSrc.Length > 0 Then
                    For Each sCol As String In {"hName", "hStand", "hUnit"}
                        drHead(sCol) = drSrc(0)(sCol)
                    Next
                End If
            Next
        Next
    End Sub

    '無視文字移動: applies the MUSI flags within each table block (ReportId, ReportNo) in line order.
    'ONTHIS (and ONTHISFIRST, ONTHISJYOKEN, whose rows the special handlers have read by now) drops
    'the row, OFFTHIS keeps it; ONUNDER drops the rows below, OFFUNDER ends that, and
    'OFFUNDER_NEXTPAGE ends it from the next page on.
    Private Sub SetMdbStreamHeadMusiDel()
        Dim sBlock As String = "", bUnder As Boolean, lOffPage As Integer
        For Each dr As DataRow In gdtHead.Select("ReportNo>-1", "ReportId,ReportNo,LineNo")
            Dim lMusi As Integer = ThatsNullInt(dr("Musi"))
            If sBlock <> dr("ReportId") & "," & dr("ReportNo") Then
                sBlock = dr("ReportId") & "," & dr("ReportNo") : bUnder = False : lOffPage = 0
            End If
            If lOffPage > 0 AndAlso ThatsNullInt(dr("PageNo")) > lOffPage Then bUnder = False : lOffPage = 0
            Dim bDel As Boolean = bUnder OrElse (lMusi And (mlMUSI_ON_THIS Or mlMUSI_ON_THIS_FIRST Or mlMUSI_ON_THIS_JYOKEN)) <> 0
            If (lMusi And mlMUSI_OFF_THIS) <> 0 Then bDel = False
            If (lMusi And mlMUSI_ON_UNDER) <> 0 Then bUnder = True
            If (lMusi And mlMUSI_OFF_UNDER) <> 0 Then bUnder = False
            If (lMusi And mlMUSI_OFF_UNDER_NEXTPAGE) <> 0 Then lOffPage = ThatsNullInt(dr("PageNo"))
            If bDel Then dr.Delete()
        Next
    End Sub

    '単位チェック: a row with no unit gets an empty one.
    Private Sub SetMdbStreamHeadCheckNullUnit()
        For Each dr As DataRow In gdtHead.Select("hUnit IS NULL")
            dr("hUnit") = ""
        Next
    End Sub

    '代価チェック: a row with no 代価 reference (UserCode, UserCodeType) gets 0 for it.
    Private Sub SetMdbStreamHeadCheckNullDaikaNum()
        For Each dr As DataRow In gdtHead.Select("UserCode IS NULL OR UserCodeType IS NULL")
            dr("UserCode") = ThatsNullInt(dr("UserCode"))
            dr("UserCodeType") = ThatsNullInt(dr("UserCodeType"))
        Next
    End Sub

    '同一不動産番号、同一地図管理番号チェック: a line whose number (KanriCode) already came earlier in
    'its report is dropped.
    Private Sub SetMdbStreamHeadCheckSameDocNo()
        Dim hsNo As New HashSet(Of String)
        For Each dr As DataRow In gdtHead.Select("LineNo>0 AND KanriCode IS NOT NULL AND KanriCode<>''", "ReportId,ReportNo,LineNo")
            If Not hsNo.Add(dr("ReportId") & vbTab & dr("KanriCode")) Then dr.Delete()
        Next
    End Sub

End Class
