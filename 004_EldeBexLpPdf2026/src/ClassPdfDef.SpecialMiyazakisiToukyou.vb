' Reworks rows of the shared gdtHead table in place for report output. The first routine moves the
' chosen heading text into hName, then shifts the remaining heading fields toward Level3. The
' second copies UserCodeType from management rows to detail rows with the same UserCode. The third
' copies a LineNo=1 row's Level2 text into the hName of the following LineNo=0 row, and the fourth
' moves each target report block into the erepMeisai report under a reused or new ReportNo. The
' fifth tags rows that share a qualifying S code with erepDaika3 and a running mnValNumberTemp
' number.
Option Strict Off
Option Explicit On

Imports C1.Win.C1FlexGrid

Partial Friend Class ClassPdfDef
	
	'**************************************************
	'機能：処理群-特殊処理
	'　　：見出し列補正-同じ見出しを統合
	'引数：eTargetReport　= 対象報告書種別
	'戻値：
	'**************************************************
	Private Sub SetMdbStreamHeadSpecialMiyazakisiHeadKousyu(ByVal eTargetReport As EnumReport)
		
		Dim tblHead As DataRow()
		Dim sFldValue As String
		Dim sHeadLevelFld As String
		
		Dim vHeadChk As String()
		
		Dim iCnt As Integer
		Dim iCnt2 As Integer
		
		Dim iCnt3 As Integer
		
		Dim bFlg As Boolean
		
		
		
		Call SetMdbStreamHeadMusiDel()
		
		'内訳年号
		tblHead = ModuleDataBase.gdtHead.Select("ReportId=" & eTargetReport & " AND ReportNo>0 AND LineNo >= 0")
		
		' An empty value means no heading field was chosen. The first loop inspects only the first
		' row with UserCodeType above 0 and takes its first non-empty field in the order Temp1,
		' Temp2, Level0 to Level3; for example, empty Temp1 and Temp2 with Level0 "A" gives
		' "Level0".
		sHeadLevelFld = ""
		
		'見出し行を統合
		'2010/05/27
		'統合した空欄は後で事前行コピーで埋められるため
		'統合は最低の見出し行まとめる　
		For iCnt = 0 To UBound(tblHead)
			
			'見出し行以外チェックしない
			If ThatsNullInt(tblHead(iCnt).Item("UserCodeType"), 0) > 0 Then
				If Len(ThatsNull(tblHead(iCnt).Item("Temp1"))) > 0 Then
					sHeadLevelFld = "Temp1"
					Exit For
				ElseIf Len(ThatsNull(tblHead(iCnt).Item("Temp2"))) > 0 Then
					sHeadLevelFld = "Temp2"
					Exit For
				ElseIf Len(ThatsNull(tblHead(iCnt).Item("Level0"))) > 0 Then 
					sHeadLevelFld = "Level0"
					Exit For
				ElseIf Len(ThatsNull(tblHead(iCnt).Item("Level1"))) > 0 Then 
					sHeadLevelFld = "Level1"
					Exit For
				ElseIf Len(ThatsNull(tblHead(iCnt).Item("Level2"))) > 0 Then 
					sHeadLevelFld = "Level2"
					Exit For
				ElseIf Len(ThatsNull(tblHead(iCnt).Item("Level3"))) > 0 Then 
					sHeadLevelFld = "Level3"
					Exit For
				Else
					' Even when every field is empty the loop stops here, so later header rows are
					' never tried and the hUnit fallback runs instead.
					Exit For
				End If
			End If
		Next 
		
		
		' Fallback takes the first row whose hUnit is 式 and picks the field the same way.
		If sHeadLevelFld = "" Then
			
			For iCnt = 0 To UBound(tblHead)
				'見出し行以外チェックしない
				'2010/0106内訳単位 =="式" ならば見出し行とする
				If ThatsNull(tblHead(iCnt).Item("hUnit")) = "式" Then
					If Len(ThatsNull(tblHead(iCnt).Item("Temp1"))) > 0 Then
						sHeadLevelFld = "Temp1"
						Exit For
					ElseIf Len(ThatsNull(tblHead(iCnt).Item("Temp2"))) > 0 Then
						sHeadLevelFld = "Temp2"
						Exit For
					ElseIf Len(ThatsNull(tblHead(iCnt).Item("Level0"))) > 0 Then 
						sHeadLevelFld = "Level0"
						Exit For
					ElseIf Len(ThatsNull(tblHead(iCnt).Item("Level1"))) > 0 Then 
						sHeadLevelFld = "Level1"
						Exit For
					ElseIf Len(ThatsNull(tblHead(iCnt).Item("Level2"))) > 0 Then 
						sHeadLevelFld = "Level2"
						Exit For
					ElseIf Len(ThatsNull(tblHead(iCnt).Item("Level3"))) > 0 Then 
						sHeadLevelFld = "Level3"
						Exit For
					Else
						' As above, only the first 式 row is inspected; if all its fields are
						' empty, no field is chosen and the merge below is skipped.
						Exit For
					End If
				End If
			Next 
		End If
		If sHeadLevelFld <> "" Then
			' Every row with text in the chosen field gets that text as hName, and all six heading
			' fields are cleared, both above and below the chosen one; rows with the field empty
			' keep their values.
			For iCnt = 0 To UBound(tblHead)
				'見出し行以外チェックしない
				If ThatsNull(tblHead(iCnt).Item(sHeadLevelFld)) <> "" Then
					tblHead(iCnt).Item("hName") = ThatsNull(tblHead(iCnt).Item(sHeadLevelFld))
					'不用領域にデータコピー
					tblHead(iCnt).Item("Temp1") = ""
					tblHead(iCnt).Item("Temp2") = ""
					tblHead(iCnt).Item("Level0") = ""
					tblHead(iCnt).Item("Level1") = ""
					tblHead(iCnt).Item("Level2") = ""
					tblHead(iCnt).Item("Level3") = ""
				End If
			Next 
		End If
		
		'Level0から上にレベルをずらす不要なレベル0-3(見出し2,1,後で使用しない)に入れる
		vHeadChk = New String(){"Level3", "Level2", "Level1", "Level0", "Temp2", "Temp1"}
		' The loop stops while iCnt is below UBound (5), so only Level3 to Temp2 are filled as
		' target slots. The occupancy test skips rows whose Musi is non-zero, but the shift below
		' moves values in every row.
		iCnt = 0
		While iCnt < UBound(vHeadChk)
			bFlg = False
			'イチバン下（一番最後にとり込んだ項目＝レベル0の現在登録されている最も下の次の領域）を確認
			For iCnt2 = 0 To UBound(tblHead)
				'見出し行以外チェックしない
				If ThatsNullInt(tblHead(iCnt2).Item("Musi"), 0) = 0 Then
					If ThatsNull(tblHead(iCnt2).Item(vHeadChk(iCnt))) <> "" Then
						bFlg = True
						Exit For
					End If
				End If
			Next 
			
			'イチバン下に既にデータが置いてある場合一つあげる
			If bFlg Then
				' Some row already fills this slot, so the next slot up becomes the target.
				iCnt = iCnt + 1
			Else
				'2015/04/22下を上げる
				bFlg = False
				' In each row, only the first non-empty field above the target moves, and it moves
				' one step down (iCnt3-1), not straight into the target. If every row has only
				' Level1, pass one moves it to Level2 and pass two to Level3. Pass three finds
				' Level3 filled and moves on, and with nothing left above, the loop exits.
				For iCnt2 = 0 To UBound(tblHead)
					For iCnt3 = iCnt + 1 To UBound(vHeadChk)
						'見出し行以外チェックしない
						sFldValue = ThatsNull(tblHead(iCnt2).Item(vHeadChk(iCnt3)))
						If sFldValue <> "" Then
							tblHead(iCnt2).Item(vHeadChk(iCnt3 - 1)) = sFldValue
							tblHead(iCnt2).Item(vHeadChk(iCnt3)) = ""
							bFlg = True
							Exit For
						End If
					Next 
				Next 
				If bFlg = False Then
					Exit While
				End If
			End If
		End While
		
		'temp1,2にあるのが上から来ている見出し
		For iCnt = 0 To UBound(tblHead)
			'見出し行以外チェックしない
			If ThatsNull(tblHead(iCnt).Item("Temp1")) <> "" Then
				' If both Temp1 and Temp2 still hold text, Temp2 runs second and overwrites
				' Level0.
				tblHead(iCnt).Item("Level0") = ThatsNull(tblHead(iCnt).Item("Temp1"))
				'不用領域にデータコピー
				tblHead(iCnt).Item("Temp1") = ""
			End If
			'見出し行以外チェックしない
			If ThatsNull(tblHead(iCnt).Item("Temp2")) <> "" Then
				tblHead(iCnt).Item("Level0") = ThatsNull(tblHead(iCnt).Item("Temp2"))
				'不用領域にデータコピー
				tblHead(iCnt).Item("Temp2") = ""
			End If
		Next 
		
		' Any pending Err state is cleared so it does not reach the caller.
		If Err.Number <> 0 Then
			Err.Clear()
		End If
	End Sub
	
	
	
	'**************************************************
	'機能：処理群-特殊処理
	'　　：大過タイプ調整
	'引数：eTargetReport　= 対象報告書種別
	'戻値：
	'**************************************************
	Private Sub SetMdbStreamHeadSpecialMiyazakisiDaikaType(ByVal eTargetReport As EnumReport)
		
		Dim tblHeadManage() As DataRow
		Dim tblHead() As DataRow
		
		Dim iNo As Integer
		Dim iCnt As Integer
		Dim iCntMeisai As Integer
		
		' No ReportId filter is applied, so management rows of every report are used;
		' eTargetReport is not read here.
		tblHeadManage = ModuleDataBase.gdtHead.Select("ReportNo>0 AND LineNo=0 AND UserCodeType>" & EnumReport.erepUtiwake)
		tblHead = ModuleDataBase.gdtHead.Select("ReportNo>0 AND LineNo>0")
		For iCnt = 0 To UBound(tblHeadManage)
			'大項目を特定
			iNo = ThatsNullInt(tblHeadManage(iCnt).Item("UserCode"), 0)
			' A detail row takes the type of every management row with its UserCode; when several
			' share a UserCode, the last one in Select order wins.
			For iCntMeisai = 0 To UBound(tblHead)
				If ThatsNullInt(tblHead(iCntMeisai).Item("UserCode"), 0) = iNo Then
					tblHead(iCntMeisai).Item("UserCodeType") = tblHeadManage(iCnt).Item("UserCodeType")
				End If
			Next 
		Next 
		
		If Err.Number <> 0 Then
			Err.Clear()
		End If
	End Sub
	
	
	
	'**************************************************
	'機能：処理群-特殊処理
	'　　：種別略名
	'引数：eTargetReport　= 対象報告書種別
	'戻値：
	'**************************************************
	Private Sub SetMdbStreamHeadSpecialToukyouSyubetuName(ByVal eTargetReport As EnumReport)
		
		Dim tblHead() As DataRow
		Dim sName As String
		
		Dim iCnt As Integer
		
		
		'内訳種別
		tblHead = ModuleDataBase.gdtHead.Select("ReportId=" & eTargetReport & " AND ReportNo > 0 AND (LineNo = 0 OR LineNo = 1)", "ReportNo,LineNo DESC")
		' The sort puts each ReportNo's LineNo=1 row ahead of its LineNo=0 row, so sName holds
		' that report's abbreviation when its LineNo=0 row arrives.
		If Not tblHead Is Nothing Then
			If UBound(tblHead) >= 0 Then
				sName = ""
				For iCnt = 0 To UBound(tblHead)
					If ThatsNullInt(tblHead(iCnt).Item("LineNo"), 0) = 1 Then
						'種別略名設定
						sName = ThatsNull(tblHead(iCnt).Item("Level2"))
					Else
						' Resetting sName gives a report with no LineNo=1 row an empty hName
						' instead of the previous report's name.
						tblHead(iCnt).Item("hName") = sName
						sName = ""
					End If
				Next 
			End If
		End If
		
		If Err.Number <> 0 Then
			Err.Clear()
		End If
	End Sub
	
	
	
	'**************************************************
	'機能：処理群-特殊処理
	'　　：積算優先
	'引数：eTargetReport　= 対象報告書種別
	'戻値：
	'**************************************************
	Private Sub SetMdbStreamHeadSpecialToukyouSankouYusen(ByVal eTargetReport As EnumReport)
		
		Dim tblHead() As DataRow
		Dim tblHead2() As DataRow
		
		Dim iNo As Integer
		Dim iUc As Integer
		Dim iNo2 As Integer
		
		Dim iCnt As Integer
		Dim iCnt2 As Integer
		
		' Each LineNo=0 row marks one report block to move into the erepMeisai report.
		tblHead = ModuleDataBase.gdtHead.Select("ReportId=" & eTargetReport & " AND ReportNo > 0 AND LineNo=0", "ReportNo")
		If Not tblHead Is Nothing Then
			If UBound(tblHead) >= 0 Then
				For iCnt = 0 To UBound(tblHead)
					iNo = ThatsNullInt(tblHead(iCnt).Item("ReportNo"), 0)
					iUc = ThatsNullInt(tblHead(iCnt).Item("UserCode"), 0)
					
					'2010/01/06 コメント行なので処理止め
					'** 優先行を削除 **
					tblHead2 = ModuleDataBase.gdtHead.Select("ReportId=" & EnumReport.erepMeisai & " AND ReportNo > 0 AND LineNo=0 AND UserCode=" & iUc.ToString)
					' Only the first erepMeisai LineNo=0 row with the same UserCode counts. Its
					' ReportNo is reused, and all rows under it are deleted before the target rows
					' are moved in, so the old block is replaced.
					If Not tblHead2 Is Nothing AndAlso UBound(tblHead2) >= 0 Then
						iNo2 = ThatsNullInt(tblHead2(0).Item("ReportNo"), 0)
						'優先分類があるか
						tblHead2 = ModuleDataBase.gdtHead.Select("ReportId=" & EnumReport.erepMeisai & " AND ReportNo=" & iNo2.ToString)
						'--優先行を削除--
						For iCnt2 = UBound(tblHead2) To 0 Step -1
							tblHead2(iCnt2).Delete()
						Next 
					Else
						'優先行を作成
						tblHead2 = ModuleDataBase.gdtHead.Select("ReportId=" & EnumReport.erepMeisai & " AND LineNo=0", "ReportNo DESC")
                        If Not tblHead2 Is Nothing Then
                            If UBound(tblHead2) >= 0 Then
                                iNo2 = ThatsNullInt(tblHead2(0).Item("ReportNo"), 0) + 1
                            Else
                                iNo2 = 1
                            End If
                        Else
                            iNo2 = 1
                        End If
					End If
					'** ReportNoを入れ替え **
					tblHead2 = ModuleDataBase.gdtHead.Select("ReportId=" & eTargetReport & " AND ReportNo=" & iNo.ToString)
                    ' Every row of the block, whatever its LineNo, is moved; only LineNo=0 rows
                    ' also get UserCodeType set to erepMeisai.
                    If Not tblHead2 Is Nothing Then
                        If UBound(tblHead2) >= 0 Then
                            ' iNo is reused as the index here; its ReportNo value is no longer
                            ' needed after the Select above.
                            For iNo = 0 To UBound(tblHead2)
                                tblHead2(iNo).Item("ReportID") = EnumReport.erepMeisai
                                tblHead2(iNo).Item("ReportNo") = iNo2
                                If ThatsNullInt(tblHead2(iNo).Item("LineNo"), 0) = 0 Then
                                    tblHead2(iNo).Item("UserCodeType") = EnumReport.erepMeisai
                                End If
                            Next 
                        End If
                    End If
                Next
            End If
        End If
		
		If Err.Number <> 0 Then
			Err.Clear()
		End If
	End Sub
	
	
	'/*********************************************************
	'機能：処理群
	'  　：特殊設計書コードを積算コードに変換する処理
	'/*********************************************************
	Private Sub SetMdbStreamHeadSpecialToukyouSankouSMakeVal(ByVal eTargetReport As EnumReport)
		
		Dim tblHead() As DataRow
		Dim tblHead2() As DataRow
		
		Dim sCode As String
		Dim bSCode As Boolean
		
		Dim iCnt As Integer
		Dim iCnt2 As Integer
		
		tblHead = ModuleDataBase.gdtHead.Select("ReportId=" & eTargetReport & " AND ReportNo > 0 AND LineNo>0", "ReportNo")
		If Not tblHead Is Nothing Then
            If UBound(tblHead) >= 0 Then
                'S含む項目
                For iCnt = 0 To UBound(tblHead)
					' Only rows with UserCodeType 0 or null are used as sources.
					If ThatsNullInt(tblHead(iCnt).Item("UserCodeType"), 0) = 0 Then
						sCode = ThatsNull(tblHead(iCnt).Item("Outline1"))
						If sCode.StartsWith("S") Then
							bSCode = False
							' The code qualifies only if it has at least 8 characters. "SP123456"
							' passes through the SP branch on "123456", and "S1234567" passes on
							' "1234567". "SPA12345" fails, because the S branch is not reached
							' once the code starts with "SP".
							If sCode.Length >= 8 Then
								If sCode.StartsWith("SP") Then
									bSCode = IsNumeric(sCode.Substring(2, 6))
								ElseIf sCode.StartsWith("S") Then 
									bSCode = IsNumeric(sCode.Substring(1, 7))
								End If
							End If
							If bSCode Then
								
								' The match covers rows of every report with the same Outline1;
								' single quotes are doubled for the filter expression.
								tblHead2 = ModuleDataBase.gdtHead.Select("Outline1='" & sCode.Replace("'", "''") & "'")
                                For iCnt2 = 0 To UBound(tblHead2)
                                    '行Noあり　もしくは内訳名　数量　検索は単位までしか一致していない(urlenでしか見ていない)
                                    'urlenでもすでに不一致品目はNoなしである
                                    If ThatsNullInt(tblHead2(iCnt2).Item("LineNo"), 0) > 0 AndAlso ThatsNull(tblHead2(iCnt2).Item("hName")) = ThatsNull(tblHead(iCnt).Item("hName")) AndAlso ThatsNull(tblHead2(iCnt2).Item("hStand")) = ThatsNull(tblHead(iCnt).Item("hStand")) AndAlso ThatsNull(tblHead2(iCnt2).Item("hUnit")) = ThatsNull(tblHead(iCnt).Item("hUnit")) Then
                                        ' Only detail rows whose hName, hStand and hUnit all equal
                                        ' the source row's are tagged, and the source row itself
                                        ' qualifies.
                                        tblHead2(iCnt2).Item("UserCodeType") = EnumReport.erepDaika3
                                        tblHead2(iCnt2).Item("UserCode") = mnValNumberTemp
                                    End If
                                Next
                                ' The counter advances once per qualifying source row, even when
                                ' nothing matched. As a class field, it carries across calls.
                                mnValNumberTemp += 1
							End If
						End If
					End If
				Next 
			End If
		End If
		
		If Err.Number <> 0 Then
			Err.Clear()
		End If
	End Sub
End Class
