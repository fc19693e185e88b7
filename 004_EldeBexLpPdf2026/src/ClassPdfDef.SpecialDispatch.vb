' Runs report-specific post-processing chosen by keywords. For each report kind in the range, it
' reads one value through CalcStack, splits it on tabs, and calls the routine tied to each keyword
' in the order the keywords appear. Most routines receive the current report kind. A few take no
' argument, and those act the same whichever report listed them. Errors do not stop the loop; any
' error still recorded at the end is shown once and then cleared.
Option Strict Off
Option Explicit On

Imports EldeBex.LpPdfEx.Registry
Imports EldeBex.LpPdf2026.ModuleProc
Imports EldeBex.LpPdf2026.mdlPdf
Imports EldeBex.LpPdf2026.ClassPdfToPdf

Partial Friend Class ClassPdfDef

	''' <summary>
	''' Reports are handled one after another, and within a report the tokens run left to right. If
	''' a value names the same keyword twice, that routine runs twice.
	''' </summary>
	Private Sub SetMdbStreamHeadSpecial()
		' A failure inside any handler does not abort the loop. Execution continues with the next
		' statement, so later tokens and later reports are still processed.
		On Error Resume Next
		' Covers every report value from erepInfo through erepOther inclusive.
		For i As EnumReport = ClassPdfDef.EnumReport.erepInfo To ClassPdfDef.EnumReport.erepOther
			' Declared inside the loop, so each report starts with its own token array.
			Dim strTokki() As String
			' Kept as Object because CalcStack's result is tested against Nothing before it is
			' used as text.
			Dim strJoken As Object
			'join系の互換性(内訳での工種名連結など)
			strJoken = CalcStack(mtJokenValue, i, ClassPdfDef.EnumSection.esecReport, ClassPdfDef.EnumCol.ecolSpecial, "", Nothing, 0D, 0D, 0D, 0D, "", 0D, 0D, 0D, "", 0D, 0D, "", 0D, 0, Nothing, "")
			' A report with no value gets no special processing at all.
			If Not IsNothing(strJoken) Then
				' Each tab-separated part becomes one keyword. For example, "DELETENULLLINE" &
				' vbTab & "ZEROUNIT" gives two tokens, which run DeleteNullLine first and then
				' ZeroUnit. Parts are not trimmed, so a keyword with stray spaces matches nothing.
				strTokki = Split(ThatsNull(strJoken), vbTab)
				For t As Integer = 0 To UBound(strTokki)
					' The whole token must equal a Case string. A token that matches no Case is
					' skipped without any message.
					Select Case strTokki(t)
						Case "LEVELTONAME"
							SetMdbStreamHeadSpecialLevelToName(i)
						Case "LEVEL3TONAME"
							SetMdbStreamHeadSpecialLevel3ToName(i)
						Case "LEVEL0TONAME"
							SetMdbStreamHeadSpecialLevel0ToName(i)
						Case "LEVELTOUSERCODE"
							SetMdbStreamHeadSpecialLevelToUsercode(i)
						Case "STANDTONONAME"
							SetMdbStreamHeadSpecialStandToNoName(i)
						Case "DELETENULLLINE"
							SetMdbStreamHeadSpecialDeleteNullLine(i)
						Case "DELETENULLLINETRIM"
							SetMdbStreamHeadSpecialDeleteNullLineTrim(i)
						Case "SPLITUNITISSIKI"
							SetMdbStreamHeadSpecialSplitUnitIssiki(i)
						Case "KOUSYUTONAME"
							' KousyuToName is shared by two keywords, which differ only in the
							' variant number passed: 1 here, 2 below.
							SetMdbStreamHeadSpecialKousyuToName(i, 1)
						Case "KOUSYUTONAME2"
							SetMdbStreamHeadSpecialKousyuToName(i, 2)
						Case "ZEROUNIT"
							SetMdbStreamHeadSpecialZeroUnit(i)
						Case "MERGETEMP2OUTLINE"
							SetMdbStreamHeadSpecialMergeTemp2Outline(i)
						Case "MERGEKOUSYUSTAND"
							SetMdbStreamHeadSpecialMergeKousyuStand(i)
						Case "MERGEKOUSYUTOPLEVEL"
							SetMdbStreamHeadSpecialMergeKousyuTopLevel(i)
						Case "UPPERONLYUNIT"
							SetMdbStreamHeadSpecialUpperOnlyUnit(i)
						Case "NAMETOSTANDNOUNIT"
							SetMdbStreamHeadSpecialNameToStandNoUnit(i)
						Case "CONVERTSAMENUMBERBEFORE"
							SetMdbStreamHeadSpecialConvertSameNumberBefore(i)
						Case "KOKUDOKOUSTUUSYOU"
							' One routine serves both keywords. The Boolean is False for the plain
							' keyword and True for the _CONVERT keyword.
							SetMdbStreamHeadSpecialKokudokoutuusyou(i, False)
						Case "KOKUDOKOUSTUUSYOU_CONVERT"
							SetMdbStreamHeadSpecialKokudokoutuusyou(i, True)
						Case "国土交通省単価契約"
							SetMdbStreamHeadSpecialKokudokoutuusyouT(i)
						Case "農政水産部内訳書用"
							' This routine and the two after it take no report argument. If
							' several reports list the keyword, the same routine runs once for
							' each of those reports.
							SetMdbStreamHeadSpecialNousuiKeihi()
						Case "農政水産部内訳書用2"
							SetMdbStreamHeadSpecialNousuiDivideHead()
						Case "農政水産部内訳書用3"
							SetMdbStreamHeadSpecialNousuiCheckLevelName()
						Case "北海道単位変換"
							SetMdbStreamHeadSpecialHokkaido(i)
						Case "青森県数量計算書"
							SetMdbStreamHeadSpecialAomoriSuryoukeisan(i)
						Case "一関市実施工事設計書"
							SetMdbStreamHeadSpecialItinoseki(i)
						Case "秋田県一式内訳用"
							' Takes no report argument, so the current report kind does not affect
							' what it does.
							SetMdbStreamHeadSpecialAkitaken()
						Case "山形県単価表1"
							SetMdbStreamHeadSpecialYamagataVal(i)
						Case "山形県単価表2"
							SetMdbStreamHeadSpecialYamagataValPackage(i)
						Case "牛久市代価規格補正"
							SetMdbStreamHeadSpecialUsikuValOutline(i)
						Case "栃木県数量総括表"
							SetMdbStreamHeadSpecialTochigiHead(i)
						Case "大田原市施工パッケージ"
							SetMdbStreamHeadSpecialOhtawaraPackage(i)
						Case "東京都種別内訳書"
							SetMdbStreamHeadSpecialToukyouSyubetuName(i)
						Case "東京都見積参考資料優先"
							SetMdbStreamHeadSpecialToukyouSankouYusen(i)
						Case "東京都見積参考資料摘要"
							SetMdbStreamHeadSpecialToukyouSankouSMakeVal(i)
						Case "東京都建築内訳書"
							SetMdbStreamHeadSpecialToukyouKenttiku(i)
						Case "座間市単価表用"
							SetMdbStreamHeadSpecialZamaTankahyo(i)
						Case "福井県工事設計書"
							SetMdbStreamHeadSpecialFukui(i)
						Case "山梨県森林環境部用"
							SetMdbStreamHeadSpecialYamanasiSinrin(i)
						Case "山梨県森林環境部用2"
							SetMdbStreamHeadSpecialYamanasiSinrin2(i)
						Case "山梨県農務部用"
							SetMdbStreamHeadSpecialYamanasiNoumu(i)
						Case "SIZUOKAKENUTIWAKE"
							SetMdbStreamHeadSpecialSizuokakenUtiwake(i)
						Case "高山市内訳表"
							SetMdbStreamHeadSpecialTakayamaUtiwake(i)
						Case "高山市内訳表2"
							SetMdbStreamHeadSpecialTakayamaUtiwake2(i)
						Case "高山市週休２日"
							SetMdbStreamHeadSpecialTakayamaHolidayText(i)
						Case "KYOKOTOFUUTIWAKE"
							SetMdbStreamHeadSpecialKyotofuUtiwake(i)
						Case "京都府内訳書用2"
							SetMdbStreamHeadSpecialKyotofuUtiwake2(i)
						Case "京都府内訳書用3"
							SetMdbStreamHeadSpecialKyotofuUtiwake3(i)
						Case "京都府内訳書用4"
							SetMdbStreamHeadSpecialKyotofuUtiwake4(i)
						Case "京都市内訳書用"
							SetMdbStreamHeadSpecialKyotosi(i)
						Case "久御山町数量補正"
							SetMdbStreamHeadSpecialKumiyamaQuant(i)
						Case "大阪府設計書用"
							SetMdbStreamHeadSpecialOsakafu(i)
						Case "岡山市内訳書用"
							' This one keyword triggers five routines in a fixed sequence, and
							' each call starts only after the previous one has returned. None of
							' the five receives the report kind.
							SetMdbStreamHeadSpecialOkayamasiStand()
							SetMdbStreamHeadSpecialOkayamasiName()
							SetMdbStreamHeadSpecialLinkUserCode()
							SetMdbStreamHeadSpecialOkayamasiMakeVal()
							SetMdbStreamHeadSpecialOkayamasiDelTankaLine()
						Case "広島県内訳表工種数量"
							SetMdbStreamHeadSpecialHiroshimaKousyuQuant(i)
						Case "KOUTIKENVAL"
							SetMdbStreamHeadSpecialKoutikenVal(i)
						Case "佐賀県内訳書用"
							SetMdbStreamHeadSpecialSageken(i)
						Case "佐賀県内訳書用H22"
							SetMdbStreamHeadSpecialSageken3(i)
						Case "佐賀県内訳書用H22_2"
							SetMdbStreamHeadSpecialSageken2(i)
						Case "宮崎県明細書用"
							SetMdbStreamHeadSpecialMiyazakiMeisai(i)
						Case "宮崎県農水部代価算出単位"
							SetMdbStreamHeadSpecialMiyazakikenNouValUnit(i)
						Case "宮崎市内訳書工種名"
							SetMdbStreamHeadSpecialMiyazakisiHeadKousyu(i)
						Case "宮崎市代価種別調整"
							SetMdbStreamHeadSpecialMiyazakisiDaikaType(i)
						Case "Package茨城H28"
							SetMdbStreamHeadSpecialPackageIbarakiH28(i)
						Case "Package茨城2021"
							SetMdbStreamHeadSpecialPackageIbaraki2021(i)
						Case "Package牛久市H30"
							SetMdbStreamHeadSpecialPackageUshikusiH30(i)
						Case "Package埼玉H28"
							SetMdbStreamHeadSpecialPackageSaitamaH28(i)
						Case "Package千葉2021"
							SetMdbStreamHeadSpecialPackageChiba2021(i)
						Case "Package富山2021"
							SetMdbStreamHeadSpecialPackageToyama2021(i)
						Case "Package福井市2021"
							SetMdbStreamHeadSpecialPackageFukui2021(i)
						Case "Package長野H28"
							SetMdbStreamHeadSpecialPackageNaganoH28(i)
						Case "Package山梨2022"
							SetMdbStreamHeadSpecialPackageYamanashi2022(i)
						Case "Package静岡2021"
							SetMdbStreamHeadSpecialPackageShizuoka2021(i)
						Case "Package静岡市2023"
							SetMdbStreamHeadSpecialPackageShizuokasi2023(i)
						Case "Package高山市2024"
							SetMdbStreamHeadSpecialPackageTakayamasi2024(i)
						Case "Package三重H28"
							SetMdbStreamHeadSpecialPackageMieH28(i)
						Case "Package三重2021"
							SetMdbStreamHeadSpecialPackageMie2021(i)
						Case "Package滋賀2021"
							SetMdbStreamHeadSpecialPackageShiga2021(i)
						Case "Package滋賀2025"
							SetMdbStreamHeadSpecialPackageShiga2025(i)
						Case "Package京都H28"
							SetMdbStreamHeadSpecialPackageKyotoH28(i)
						Case "Package京都2019"
							SetMdbStreamHeadSpecialPackageKyoto2019(i)
						Case "Package奈良2025"
							SetMdbStreamHeadSpecialPackageNara2025(i)
						Case "Package姫路市2021"
							SetMdbStreamHeadSpecialPackageHimeji2021(i)
						Case "Package鳥取2025"
							SetMdbStreamHeadSpecialPackageTottori2025(i)
						Case "Package広島2021"
							SetMdbStreamHeadSpecialPackageHiroshima2021(i)
						Case "Package熊本H28"
							SetMdbStreamHeadSpecialPackageKumamotoH28(i)
						Case "Package熊本市2025"
							SetMdbStreamHeadSpecialPackageKumamotosi2025(i)
						Case "Package宮崎市2025"
							SetMdbStreamHeadSpecialPackageMiyazakisi2025(i)
						Case "Package土地改良2022"
							SetMdbStreamHeadSpecialPackageTotikairyo2022(i)
						Case "Condition埼玉2022"
							SetMdbStreamHeadSpecialConditionSaitama2022(i)
						Case "Condition山梨2022"
							SetMdbStreamHeadSpecialConditionYamanashi2022(i)
						Case "Condition高山市2024"
							SetMdbStreamHeadSpecialConditionTakayamasi2024(i)
						Case "Condition滋賀2025"
							SetMdbStreamHeadSpecialConditionShiga2025(i)
						Case "Condition京都2021"
							SetMdbStreamHeadSpecialConditionKyoto2021(i)
						Case "Condition奈良2025"
							SetMdbStreamHeadSpecialConditionNara2025(i)
						Case "Condition熊本市2025"
							SetMdbStreamHeadSpecialConditionKumamotosi2025(i)
						Case "Condition宮崎市2025"
							SetMdbStreamHeadSpecialConditionMiyazakisi2025(i)
					End Select
				Next t
			End If
		Next i
		' With Option Strict Off, a nonzero error number counts as True. The check happens only
		' once, after every report has been processed.
		If Err.Number Then
			ShowError()
		End If
		' The error is checked again after ShowError and cleared, so it does not reach the
		' caller's Err state.
		If Err.Number Then
			Err.Clear()
		End If
	End Sub

End Class
