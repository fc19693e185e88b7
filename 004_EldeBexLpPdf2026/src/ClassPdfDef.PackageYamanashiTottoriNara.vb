' Reshapes the header rows of gdtHead for one report so that each special breakdown sheet
' (Kumamoto, Yamanashi, Tottori, Nara) prints its conditions on the parent row. Each Sub selects
' the report's rows ordered by ReportNo then LineNo, treats a LineNo 0 row as the parent of the
' detail rows that follow it, and keeps the parent's index while it walks on. Condition text found
' in detail rows is moved into the parent's TEMP2, and those detail rows are then deleted, marked
' with mlMUSI_ON_THIS in Musi, or have their level and temp columns blanked. Rows with ReportNo 0
' or below are never changed.
Partial Friend Class ClassPdfDef

	''' <summary>
	''' 内訳書見出し整理（熊本市　2025年様式スペシャル内訳書)
	''' </summary>
	Private Sub SetMdbStreamHeadSpecialConditionKumamotosi2025(eTargetReport As EnumReport)

		' A failing statement is skipped and execution resumes at the next one, so one malformed
		' row does not stop the rest of the report; Err is cleared before returning.
		On Error Resume Next

		Dim nParentRowNo As Integer
		' True while this parent's detail rows come before its first total row; rows seen then
		' only lose their level and temp text, later ones are merged into the parent.
		Dim bParent As Boolean

		Dim drHs() As DataRow
		' Sorting by ReportNo then LineNo puts each parent (LineNo 0) directly before its detail
		' rows, which the nParentRowNo tracking relies on.
		drHs = gdtHead.Select("ReportId=" & eTargetReport, "ReportNo,LineNo")

		If drHs Is Nothing Then
			'続行
		ElseIf drHs.Length = 0 Then
			'続行
		Else
			nParentRowNo = -1
			For nRow As Integer = 0 To drHs.Length - 1
				'内訳書見出し
				If ThatsNullInt(drHs(nRow).Item("ReportNo"), 0) > 0 Then
					If ThatsNullInt(drHs(nRow).Item("LineNo"), 0) = 0 Then
						'親行
						nParentRowNo = nRow
						bParent = True
					Else
						' Total, rounding and per-unit rows are removed and end the plain section,
						' so every later detail row of this parent is treated as condition text.
						If ThatsNull(drHs(nRow).Item("hName")) = "計" OrElse ThatsNull(drHs(nRow).Item("hName")) = "諸雑費（丸め）" OrElse ThatsNull(drHs(nRow).Item("hName")).IndexOf("単位当たり") > -1 Then
							drHs(nRow).Delete()
							bParent = False
						Else
							If bParent Then
								drHs(nRow).Item("Level0") = ""
								drHs(nRow).Item("Level1") = ""
								drHs(nRow).Item("Level2") = ""
								drHs(nRow).Item("Level3") = ""

								drHs(nRow).Item("Temp1") = ""
								drHs(nRow).Item("Temp2") = ""
							Else

								' Condition fragments from Temp1 and Temp2, one per line with the
								' [条件] tag removed; they mark where spaces are inserted into the
								' level text below.
								Dim aTemp1() As String = ThatsNull(drHs(nRow).Item("Temp1")).Replace("[条件]", "").Replace(vbCrLf, vbLf).Split(vbLf)
								Dim aTemp2() As String = ThatsNull(drHs(nRow).Item("Temp2")).Replace("[条件]", "").Replace(vbCrLf, vbLf).Split(vbLf)

								For i As Integer = 0 To aTemp2.Length - 1
									If aTemp2(i).Length > 0 Then
										' A Temp2 fragment ending in something other than a digit
										' or '.' loses that last character, e.g. '10.5m' becomes
										' '10.5'.
										Dim s As String = aTemp2(i).Trim.Substring(aTemp2(i).Trim.Length - 1, 1)
										If IsNumeric(s) = False AndAlso s <> "." Then
											aTemp2(i) = aTemp2(i).TrimEnd.Substring(0, aTemp2(i).TrimEnd.Length - 1)
										End If
									End If
								Next
								Dim aLevelCols() As String = {"Level0", "Level1", "Level2", "Level3"}
								Dim sAddTemp2 As String = ""
								For z As Integer = 0 To 3
									Dim sHierarchy As String = ThatsNull(drHs(nRow).Item(aLevelCols(z)))
									' Level text already tagged [条件] or ending in 号仕訳表 is not
									' copied.
									If sHierarchy.Length > 0 AndAlso sHierarchy.StartsWith("[条件]") = False AndAlso sHierarchy.Trim.EndsWith("号仕訳表") = False Then
										' Each bracketed item starts a new line, then each
										' fragment found gets a trailing space: with fragment '幅',
										' '[幅3.0]' becomes CRLF '[幅 3.0]'.
										sHierarchy = sHierarchy.Replace("[", vbCrLf & "[")
										For i As Integer = 0 To aTemp1.Length - 1
											If aTemp1(i).Length > 0 Then
												sHierarchy = sHierarchy.Replace(aTemp1(i), aTemp1(i) & " ")
											End If
										Next
										For i As Integer = 0 To aTemp2.Length - 1
											If aTemp2(i).Length > 0 Then
												sHierarchy = sHierarchy.Replace(aTemp2(i), aTemp2(i) & " ")
											End If
										Next
										If sHierarchy <> "" Then
											sAddTemp2 = sAddTemp2 & sHierarchy
										End If
									End If
								Next
								Dim s4 As String
								' The parent's Temp2 grows with every merged detail row; only one
								' leading CRLF, produced when Temp2 was empty and the text began
								' with '[', is removed.
								s4 = ThatsNull(drHs(nParentRowNo).Item("Temp2")) & sAddTemp2
								If s4.StartsWith(vbCrLf) Then
									s4 = s4.Substring(2)
								End If
								drHs(nParentRowNo).Item("Temp2") = s4

								' Deleting the row leaves drHs, a fixed array of the selected
								' rows, unchanged, so nParentRowNo still points at the parent.
								drHs(nRow).Delete()
							End If
						End If
					End If
				End If
			Next
		End If

		If Err.Number <> 0 Then
			Err.Clear()
		End If
	End Sub
	''' <summary>
	''' Returns the second comma-separated field of each non-empty line as an integer, dropping a
	''' value equal to the one just added: lines 'a,10', 'b,10', 'c,20', 'd,10' give 10, 20, 10.
	''' Each non-empty line needs at least two fields.
	''' </summary>
	Private Function GetTextConLineYList(s As String) As List(Of Integer)
		Dim aLine() As String = s.Replace(vbCrLf, vbLf).Split(vbLf)
		Dim nPrevNo As Integer = -1
		Dim lst As New List(Of Integer)

		For i As Integer = 0 To aLine.Length - 1
			If ThatsNull(aLine(i)) = "" Then
				Continue For
			End If
			Dim nTateStart As Integer = ThatsNullInt(aLine(i).Split(","c)(1), 0)
			If nPrevNo <> nTateStart Then
				lst.Add(nTateStart)
				nPrevNo = nTateStart
			End If
		Next

		Return lst
	End Function

	''' <summary>
	''' 内訳書見出し整理（山梨県　2022年特殊形式)
	''' </summary>
	Private Sub SetMdbStreamHeadSpecialPackageYamanashi2022(eTargetReport As EnumReport)

		On Error Resume Next

		Dim nParentRowNo As Integer
		Dim sTemp2 As String
		Dim drHs() As DataRow
		' Set by a 積算単価 or 小計 row: the detail rows after it, up to a ＊＊＊＊＊ row, are condition
		' lines for the parent.
		Dim bDel As Boolean

		drHs = gdtHead.Select("ReportId=" & eTargetReport, "ReportNo,LineNo")
		If drHs Is Nothing Then
			'続行
		ElseIf drHs.Length = 0 Then
			'続行
		Else
			nParentRowNo = -1
			sTemp2 = ""
			For nRow As Integer = 0 To drHs.Length - 1
				'内訳書見出し
				If ThatsNullInt(drHs(nRow).Item("ReportNo"), 0) > 0 Then
					If ThatsNullInt(drHs(nRow).Item("LineNo"), 0) = 0 Then
						'親行
						If nParentRowNo > -1 Then
							' Before moving on, the previous parent gets 条件なし if no condition line
							' reached it.
							If ThatsNull(drHs(nParentRowNo).Item("TEMP2")) = "" Then
								drHs(nParentRowNo).Item("TEMP2") = "条件なし"
							End If
						End If

						nParentRowNo = nRow
						bDel = False
					Else
						If nParentRowNo < 0 Then
							'続行
						Else
							'明細行
							Dim sTemp As String = ThatsNull(drHs(nRow).Item("TEMP2")).Trim
							'明細中のゴミテキスト
							If sTemp = "積算単価" Then
								drHs(nRow).Delete()
								' sTemp2 restarts at each marker row rather than at each parent,
								' so a second marker block under the same parent replaces the
								' first on the parent.
								sTemp2 = ""
								bDel = True
							ElseIf sTemp = "小計" Then
								drHs(nRow).Delete()
								bDel = True
								sTemp2 = ""
							Else
								'**************************************************
								'*****   2014/04/21 ADD    運用で追加した行を削除 　******
								If bDel Then
									'**************************************************
									If sTemp.StartsWith("＊＊＊＊＊") Then
										'明細中の補助名称情報はひっつけて親行のTemp2に移動
										drHs(nRow).Delete()
										' A ＊＊＊＊＊ row closes the condition block; rows after it
										' stay but lose TEMP2.
										bDel = False
									Else
										If sTemp2 <> "" Then
											sTemp2 = sTemp2 & vbCrLf
										End If
										sTemp2 = sTemp2 & DeleteDoubleSpace(sTemp)
										' Assigned, not appended: the parent's TEMP2 becomes all
										' lines gathered since the marker, joined by CRLF after
										' DeleteDoubleSpace.
										drHs(nParentRowNo).Item("TEMP2") = sTemp2
										drHs(nRow).Delete()
									End If
									'ZP25
								Else
									'ZP25
									drHs(nRow).Item("TEMP2") = ""

								End If
							End If
						End If
					End If
				End If
			Next
			' 条件なし is otherwise only filled when a new parent starts, so the last parent is
			' checked here.
			If nParentRowNo > -1 Then
				If ThatsNull(drHs(nParentRowNo).Item("TEMP2")) = "" Then
					drHs(nParentRowNo).Item("TEMP2") = "条件なし"
				End If
			End If
		End If

		If Err.Number <> 0 Then
			Err.Clear()
		End If
	End Sub
	''' <summary>
	''' Same gathering as the Yamanashi package routine, but 計 also opens a condition block and
	''' parents without conditions are not given 条件なし.
	''' </summary>
	Private Sub SetMdbStreamHeadSpecialConditionYamanashi2022(eTargetReport As EnumReport)

		On Error Resume Next

		Dim nParentRowNo As Integer
		Dim sTemp2 As String
		Dim drHs() As DataRow
		Dim bDel As Boolean
		drHs = gdtHead.Select("ReportId=" & eTargetReport, "ReportNo,LineNo")
		If drHs Is Nothing Then
			'続行
		ElseIf drHs.Length = 0 Then
			'続行
		Else
			nParentRowNo = -1
			sTemp2 = ""
			For nRow As Integer = 0 To drHs.Length - 1
				'内訳書見出し
				If ThatsNullInt(drHs(nRow).Item("ReportNo"), 0) > 0 Then
					If ThatsNullInt(drHs(nRow).Item("LineNo"), 0) = 0 Then
						'親行
						nParentRowNo = nRow
						bDel = False
					Else
						' Detail rows before the first parent are left as they are.
						If nParentRowNo > -1 Then
							'明細行
							Dim sTemp As String = ThatsNull(drHs(nRow).Item("TEMP2")).Trim
							'明細中のゴミテキスト
							If sTemp = "小計" OrElse sTemp = "計" Then
								drHs(nRow).Delete()
								sTemp2 = ""
								bDel = True
							ElseIf bDel Then
								If sTemp.StartsWith("＊＊＊＊＊") Then
									'明細中の補助名称情報はひっつけて親行のTemp2に移動
									drHs(nRow).Delete()
									bDel = False
								Else
									If sTemp2 <> "" Then
										sTemp2 = sTemp2 & vbCrLf
									End If
									sTemp2 = sTemp2 & DeleteDoubleSpace(sTemp)
									drHs(nParentRowNo).Item("TEMP2") = sTemp2
									drHs(nRow).Delete()
								End If
							Else
								' Detail rows outside a condition block stay but lose TEMP2.
								drHs(nRow).Item("TEMP2") = ""
							End If
						End If
					End If
				End If
			Next
		End If

		If Err.Number <> 0 Then
			Err.Clear()
		End If
	End Sub

	Private Sub SetMdbStreamHeadSpecialPackageTottori2025(eTargetReport As EnumReport)

		On Error Resume Next

		Dim nParentRowNo As Integer
		Dim sOutline1 As String = ""
		Dim drHs() As DataRow
		Dim bDel As Boolean

		drHs = gdtHead.Select("ReportId=" & eTargetReport, "ReportNo,LineNo")
		If drHs Is Nothing Then
			'続行
		ElseIf drHs.Length = 0 Then
			'続行
		Else
			nParentRowNo = -1
			For nRow As Integer = 0 To drHs.Length - 1
				'内訳書見出し
				If ThatsNullInt(drHs(nRow).Item("ReportNo"), 0) > 0 Then
					If ThatsNullInt(drHs(nRow).Item("LineNo"), 0) = 0 Then
						'親行
						If nParentRowNo > -1 Then
							'２行目の比較
							If ThatsNull(drHs(nParentRowNo).Item("TEMP2")).StartsWith(vbCrLf) Then
								' Every appended condition block starts with CRLF, so the previous
								' parent's first two characters are removed once.
								drHs(nParentRowNo).Item("TEMP2") = ThatsNull(drHs(nParentRowNo).Item("TEMP2")).Substring(2)
							End If
						End If
						nParentRowNo = nRow
						'2015/05/15 add start
						If ThatsNull(drHs(nRow).Item("TEMP3")) <> "" Then
							'１行目の結合
							drHs(nRow).Item("hStand") = (ThatsNull(drHs(nRow).Item("hStand")) & " " & ThatsNull(drHs(nRow).Item("TEMP3"))).Trim
							' TEMP3 was joined onto hStand with a space and trimmed, and is now
							' emptied.
							drHs(nRow).Item("TEMP3") = ""
						End If
						'2015/05/15 add end

						'Outline1の比較抽出
						sOutline1 = ThatsNull(drHs(nRow).Item("Outline1"))
						' Ratios become key:value pairs: '機械構成比：8%労務構成比：8%材料構成比：54%市場単価構成比：30%'
						' turns into 'K:8,R:8,Z:54,S:30,,' before the two helpers refine it. Any
						' other Outline1 text is blanked.
						If sOutline1.StartsWith("機械構成比") Then
							'機械構成比：8%労務構成比：8%材料構成比：54%市場単価構成比：30%標準単価
							'K:24.7,R:1.5,Z:9.3,S:5.1,PRICE:50.8,1
							'K:機械,R:賃料,Z:材料,S:機械賃料,PRICE:標旧
							sOutline1 = sOutline1.Replace("機械構成比：", "K:" _
								).Replace("%労務構成比：", ",R:" _
								).Replace("%材料構成比：", ",Z:" _
								).Replace("%市場単価構成比：", ",S:" _
								).Replace("%標準単価：", ",PRICE:" _
								).Replace("%", ",") & ","
							'日付が次の行にある場合があるため、取得する
							sOutline1 = GetPackageOutlineR1Per(sOutline1, drHs, nRow)

							' GetPackageOutlineR1Per gets the rows and this index so it can read
							' past the parent row; its result then goes through
							' DeletePackageStandardPriceComma.
							sOutline1 = DeletePackageStandardPriceComma(sOutline1)
						Else
							sOutline1 = ""
						End If
						drHs(nRow).Item("Outline1") = sOutline1
						bDel = False
					Else
						If nParentRowNo <= -1 Then
							'続行
						Else
							'明細行
							If ThatsNull(drHs(nRow).Item("hName")) = "積算単価" Then
								' Marked rows stay in the table; from here on this parent's later
								' detail rows are read as conditions.
								drHs(nRow).Item("Musi") = mlMUSI_ON_THIS
								bDel = True
							ElseIf ATrim(ThatsNull(drHs(nRow).Item("hStand"))).IndexOf("＊合計＊") > -1 OrElse ATrim(ThatsNull(drHs(nRow).Item("hStand"))).IndexOf("＊単位当たり＊") > -1 OrElse ATrim(ThatsNull(drHs(nRow).Item("hName"))).EndsWith("当り") Then
								drHs(nRow).Item("Musi") = mlMUSI_ON_THIS
								bDel = True
								'単位当たり金額行で条件の時
							ElseIf bDel Then
								drHs(nRow).Item("Musi") = mlMUSI_ON_THIS

								Dim aL0() As String = Split(ThatsNull(drHs(nRow).Item("Level0")), vbCrLf)
								Dim aL1() As String = Split(ThatsNull(drHs(nRow).Item("Level1")), vbCrLf)
								Dim aL2() As String = Split(ThatsNull(drHs(nRow).Item("Level2")), vbCrLf)
								Dim aL3() As String = Split(ThatsNull(drHs(nRow).Item("Level3")), vbCrLf)

								' Conditions are taken only when Level0's first line starts with a
								' capital letter and '=', as in 'A=...'; otherwise the row is just
								' marked and blanked.
								If aL0.Length > 0 Then
									Dim b As Boolean = False
									For i As Integer = 0 To 25
										If aL0(0).StartsWith(Chr(65 + i) & "=") Then
											b = True
											Exit For
										End If
									Next
									If b Then
										' Level1 to Level3 are padded or cut to Level0's line
										' count, so extra lines beyond it are dropped and the
										' index below stays in range.
										ReDim Preserve aL1(aL0.Length - 1)
										ReDim Preserve aL2(aL0.Length - 1)
										ReDim Preserve aL3(aL0.Length - 1)
										Dim sT As String = ""
										For i As Integer = 0 To aL0.Length - 1
											' Each Level0 line pairs with the same Level1 line,
											' and a non-empty Level2 line with Level3: Level0
											' 'A=1' CRLF 'B=2' with Level1 'm' CRLF 'kg' gives
											' CRLF 'A=1 m' CRLF 'B=2 kg'.
											sT = sT & vbCrLf _
											  & (ThatsNull(aL0(i)) & " " & ThatsNull(aL1(i))).Trim
											If aL2.Length > i Then
												If ThatsNull(aL2(i)).Length > 0 Then
													sT = sT & vbCrLf _
													  & (ThatsNull(aL2(i)) & " " & ThatsNull(aL3(i))).Trim
												End If
											End If

										Next
										drHs(nParentRowNo).Item("TEMP2") = ThatsNull(drHs(nParentRowNo).Item("TEMP2")) _
									  & sT
									End If
								End If
							End If
							' Every detail row under a parent loses its level text, whether or not
							' it fed the conditions.
							drHs(nRow).Item("Level0") = ""
							drHs(nRow).Item("Level1") = ""
							drHs(nRow).Item("Level2") = ""
							drHs(nRow).Item("Level3") = ""
						End If
					End If
				End If
			Next
		End If

		' The last parent has no following parent to trigger the CRLF strip, so it is done here.
		If nParentRowNo > -1 Then
			If ThatsNull(drHs(nParentRowNo).Item("TEMP2")).StartsWith(vbCrLf) Then
				drHs(nParentRowNo).Item("TEMP2") = ThatsNull(drHs(nParentRowNo).Item("TEMP2")).Substring(2)
			End If
		End If
		If Err.Number <> 0 Then
			Err.Clear()
		End If
	End Sub
	Private Sub SetMdbStreamHeadSpecialPackageNara2025(eTargetReport As EnumReport)

		'奈良 2025
		'一式単価の場合
		Dim nParentRowNo As Integer = -1

		Dim drHs() As DataRow

		' Match is not anchored, so 'J', two digits and a space anywhere in hName, in either case,
		' mark a row.
		Dim rex As New System.Text.RegularExpressions.Regex("J\d\d .*", System.Text.RegularExpressions.RegexOptions.IgnoreCase)

		drHs = gdtHead.Select("ReportId=" & eTargetReport, "ReportNo,LineNo")
		If drHs.Length > 0 Then
			nParentRowNo = -1
			For z As Integer = 0 To drHs.Length - 1
				'内訳書見出し
				If ThatsNullInt(drHs(z).Item("ReportNo"), 0) > 0 Then
					If ThatsNullInt(drHs(z).Item("LineNo"), 0) = 0 Then
						'親行
						If nParentRowNo > -1 Then
							'２行目の比較
							If ThatsNull(drHs(nParentRowNo).Item("TEMP2")).StartsWith(vbCrLf) Then
								drHs(nParentRowNo).Item("TEMP2") = ThatsNull(drHs(nParentRowNo).Item("TEMP2")).Substring(2)
							End If
						End If
						nParentRowNo = z
					Else
						If nParentRowNo > -1 Then
							if rex.match(ThatsNull(drHs(z).Item("hName"))).Success then
								'積算単価行の補正
								drHs(z).Item("Musi") = mlMUSI_ON_THIS

								' Temp1 holds labels, one per line; each non-empty level column
								' starting with a label yields 'label = rest', first label wins:
								' '幅' with Level0 '幅 3.0m' gives '幅 = 3.0m'.
								Dim aL() As String = Split(ThatsNull(drHs(z).Item("Temp1")), vbCrLf)
								If aL.Length > 0 Then
									Dim aL2() As String = New String() {ThatsNull(drHs(z).Item("Level0")), ThatsNull(drHs(z).Item("Level1")), ThatsNull(drHs(z).Item("Level2")), ThatsNull(drHs(z).Item("Level3"))}
									Dim s As String = ""
									For i As Integer = 0 To aL2.Length - 1
										If aL2(i) <> "" Then
											For j As Integer = 0 To aL.Length - 1
												If aL(j) <> "" Then
													If aL2(i).StartsWith(aL(j)) Then
														s &= vbCrLf & aL(j).Trim & " = " & aL2(i).Substring(aL(j).Length).Trim
														Exit For
													End If
												End If
											Next
										End If
									Next
									' Each line carries a leading CRLF; the first is removed when
									' the next parent starts or after the loop.
									drHs(nParentRowNo).Item("TEMP2") = ThatsNull(drHs(nParentRowNo).Item("TEMP2")) & s
								End If
							End If
							' All detail rows under a parent are cleared, matching or not.
							drHs(z).Item("Level0") = ""
							drHs(z).Item("Level1") = ""
							drHs(z).Item("Level2") = ""
							drHs(z).Item("Level3") = ""
							drHs(z).Item("Temp1") = ""
							drHs(z).Item("Temp2") = ""
							drHs(z).Item("Temp3") = ""
						End If
					End If
				End If
			Next
		End If
		If nParentRowNo > -1 Then
			If ThatsNull(drHs(nParentRowNo).Item("TEMP2")).StartsWith(vbCrLf) Then
				drHs(nParentRowNo).Item("TEMP2") = ThatsNull(drHs(nParentRowNo).Item("TEMP2")).Substring(2)
			End If
		End If

		' A fresh pass gives 条件なし to each parent still without condition text, including parents
		' with no matching detail row.
		drHs = gdtHead.Select("ReportId=" & eTargetReport, "ReportNo,LineNo")
		If drHs.Length > 0 Then
			nParentRowNo = -1
			For z As Integer = 0 To drHs.Length - 1
				'内訳書見出し
				If ThatsNullInt(drHs(z).Item("ReportNo"), 0) > 0 Then
					If ThatsNullInt(drHs(z).Item("LineNo"), 0) = 0 Then
						If ThatsNull(drHs(z).Item("Temp2")) = "" Then
							drHs(z).Item("Temp2") = "条件なし"
						End If
					End If
				End If
			Next
		End If

		If Err.Number <> 0 Then
			Err.Clear()
		End If
	End Sub
	''' <summary>
	''' Same gathering as the Nara package routine, but Level3 is kept in the first pass so a later
	''' pass can use it, and two passes follow.
	''' </summary>
	Private Sub SetMdbStreamHeadSpecialConditionNara2025(eTargetReport As EnumReport)

		'奈良 2025
		'一式単価の場合
		Dim nParentRowNo As Integer = -1

		Dim drHs() As DataRow
		Dim rex As New System.Text.RegularExpressions.Regex("J\d\d .*", System.Text.RegularExpressions.RegexOptions.IgnoreCase)

		drHs = gdtHead.Select("ReportId=" & eTargetReport, "ReportNo,LineNo")
		If drHs.Length > 0 Then
			nParentRowNo = -1
			For z As Integer = 0 To drHs.Length - 1
				'内訳書見出し
				If ThatsNullInt(drHs(z).Item("ReportNo"), 0) > 0 Then
					If ThatsNullInt(drHs(z).Item("LineNo"), 0) = 0 Then
						'親行
						If nParentRowNo > -1 Then
							'２行目の比較
							If ThatsNull(drHs(nParentRowNo).Item("TEMP2")).StartsWith(vbCrLf) Then
								drHs(nParentRowNo).Item("TEMP2") = ThatsNull(drHs(nParentRowNo).Item("TEMP2")).Substring(2)
							End If
						End If
						nParentRowNo = z
					Else
						If nParentRowNo > -1 Then
							if rex.match(ThatsNull(drHs(z).Item("hName"))).Success then
								'積算単価行の補正
								drHs(z).Item("Musi") = mlMUSI_ON_THIS

								Dim aL() As String = Split(ThatsNull(drHs(z).Item("Temp1")), vbCrLf)
								If aL.Length > 0 Then
									Dim aL2() As String = New String() {ThatsNull(drHs(z).Item("Level0")), ThatsNull(drHs(z).Item("Level1")), ThatsNull(drHs(z).Item("Level2")), ThatsNull(drHs(z).Item("Level3"))}
									Dim s As String = ""
									For i As Integer = 0 To aL2.Length - 1
										If aL2(i) <> "" Then
											For j As Integer = 0 To aL.Length - 1
												If aL(j) <> "" Then
													If aL2(i).StartsWith(aL(j)) Then
														s &= vbCrLf & aL(j).Trim & " = " & aL2(i).Substring(aL(j).Length).Trim
														Exit For
													End If
												End If
											Next
										End If
									Next
									drHs(nParentRowNo).Item("TEMP2") = ThatsNull(drHs(nParentRowNo).Item("TEMP2")) & s
								End If
							End If
							drHs(z).Item("Level0") = ""
							drHs(z).Item("Level1") = ""
							drHs(z).Item("Level2") = ""
							drHs(z).Item("Temp1") = ""
							drHs(z).Item("Temp2") = ""
							drHs(z).Item("Temp3") = ""
						End If
					End If
				End If
			Next
		End If
		If nParentRowNo > -1 Then
			If ThatsNull(drHs(nParentRowNo).Item("TEMP2")).StartsWith(vbCrLf) Then
				drHs(nParentRowNo).Item("TEMP2") = ThatsNull(drHs(nParentRowNo).Item("TEMP2")).Substring(2)
			End If
		End If

		'階層のデータを結合終了時点でhstandに付与する。
		drHs = gdtHead.Select("ReportId=" & eTargetReport, "ReportNo,LineNo")
		' Level3 is attached to hStand with no separator, e.g. '100mm' and 'L=2m' become
		' '100mmL=2m', including rows whose Level3 already went into the parent's TEMP2.
		If drHs.Length > 0 Then
			nParentRowNo = -1
			For i As Integer = 0 To drHs.Length - 1
				If ThatsNullInt(drHs(i).Item("ReportNo"), 0) > 0 AndAlso ThatsNullInt(drHs(i).Item("LineNo"), 0) > 0 Then
					If ThatsNull(drHs(i).Item("Level3")) <> "" Then
						drHs(i).Item("hStand") = drHs(i).Item("hStand") & ThatsNull(drHs(i).Item("Level3"))
						drHs(i).Item("Level3") = ""
					End If
				End If
			Next
		End If

		'交通誘導警備員A B の処理
		drHs = gdtHead.Select("ReportId=" & eTargetReport, "ReportNo,LineNo")
		If drHs.Length > 0 Then
			nParentRowNo = -1
			For i As Integer = 0 To drHs.Length - 1
				' Parent rows named 交通誘導警備員A or B with unit 人日 get 条件なし, replacing any conditions
				' gathered for them.
				If ThatsNullInt(drHs(i).Item("ReportNo"), 0) > 0 AndAlso ThatsNullInt(drHs(i).Item("LineNo"), 0) = 0 Then
					Dim hName As String = ThatsNull(drHs(i).Item("hName"))
					If hName = "交通誘導警備員A" OrElse hName = "交通誘導警備員B" Then
						If ThatsNull(drHs(i).Item("hUnit")) = "人日" Then
							drHs(i).Item("Temp2") = "条件なし"
						End If
					End If
				End If
			Next
		End If


		If Err.Number <> 0 Then
			Err.Clear()
		End If
	End Sub
End Class
