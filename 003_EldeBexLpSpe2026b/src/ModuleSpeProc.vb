''' <summary>
''' Gathers helpers shared across the program: turning database values into Booleans and numbers,
''' rounding by a named rule, display formatting, reading and writing settings in XML files and in a
''' settings table, and a few cached lookups. Fract is the hub for rounding. It resolves an alias
''' through gtVariable, splits the rule into a word and a digit position with GetInStr and GetInNum,
''' and dispatches to RoundUpCur, RoundDownCur, RoundCur or the Effect family, which derive a
''' position from GetLog10. The Format functions convert a value and then pass the result, the raw
''' value and the pattern to CompareFormat. GetKenId and GetPriceFieldCnt cache their answer in
''' module fields, and the debug timer needs OpenDebugTimer before WriteDebugTimer and
''' CloseDebugTimer. Many routines use On Error Resume Next, so a failing step is skipped and the
''' result falls back to a default instead of raising.
''' </summary>
Module ModuleSpeProc ' ユーティリティ関数等をまとめたもの

    ''' <summary>
    ''' TextBox/ComboBoxの最大入力文字数を、指定バイト数の半分に設定する
    ''' </summary>
    ''' <param name="Source">設定するcontrol</param>
    ''' <param name="lLimitTextBytes">最大バイト数</param>
    Public Sub SetControlInputMaxLength(ByVal Source As System.Windows.Forms.Control, ByVal lLimitTextBytes As Integer)

        ' Integer division halves the byte budget, so 21 bytes gives a MaxLength of 10. Controls
        ' other than TextBox and ComboBox are left unchanged.
        If TypeOf Source Is System.Windows.Forms.TextBox Then
            DirectCast(Source, System.Windows.Forms.TextBox).MaxLength = lLimitTextBytes \ 2
        ElseIf TypeOf Source Is System.Windows.Forms.ComboBox Then

            DirectCast(Source, System.Windows.Forms.ComboBox).MaxLength = lLimitTextBytes \ 2
        End If
    End Sub

    ''' <summary>
    ''' スクロールバーの幅を考慮したサイズを返す。
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetScrollBarWidth() As Integer

        '-->スクロールバーの幅を考慮したサイズを返す。--2009.01.28
        gsProcName = "mdlSpeProc.GetScrollBarWidth"

        ' Returns the system's vertical scroll bar width in pixels as it is; nothing is added to
        ' or taken from it here.
        Return System.Windows.Forms.SystemInformation.VerticalScrollBarWidth

    End Function

    ''' <summary>
    ''' データベースの値をBoolean型に変換する　※旧名：ToBln
    ''' </summary>
    ''' <param name="vValue">データベースの値</param>
    Public Function GetToBln(ByRef vValue As Object) As Boolean
        ' With Resume Next, a comparison that throws skips its assignment, so the function keeps
        ' its default of False; the error is cleared before returning.
        On Error Resume Next
        If Not vValue Is Nothing Then
            Select Case VarType(vValue)
                ' Nothing, Empty and DBNull (VarType reports DBNull as vbNull) all count as True,
                ' unlike GetBool, which gives False for empty input.
                Case vbEmpty, vbNull
                    GetToBln = True
                ' Text is False only for exactly "0" or "False"; any other text, including an
                ' empty string, is True.
                Case vbString
                    GetToBln = (vValue <> "0") And (vValue <> "False")
                ' Other values are compared against False, so a numeric 0 gives False and 2 or -1
                ' gives True.
                Case Else
                    GetToBln = (vValue <> False)
            End Select
        Else
            GetToBln = True
        End If
        If Err.Number Then
            Err.Clear()
        End If
    End Function

    ''' <summary>
    ''' データベースの値をBoolean型に変換する２　※旧名：ToBln
    ''' </summary>
    ''' <param name="vValue">データベースの値</param>
    Public Function GetBool(ByRef vValue As Object) As Boolean
        On Error Resume Next
        ' Empty input skips the conversion and leaves the default False. Text that CBool cannot
        ' read, such as "abc", raises; the error is cleared and False is returned.
        If Len(vValue) <> 0 Then
            GetBool = CBool(vValue)
        End If
        If Err.Number Then
            Err.Clear()
        End If
    End Function

    ''' <summary>
    ''' Stringを直接Booleanに変換する関数。
    ''' </summary>
    ''' <param name="vValue">文字列</param>
    ''' <remarks></remarks>
    Public Function GetBool(ByRef vValue As String) As Boolean
        ' Follows the same rule as the Object overload for direct String arguments: "" stays
        ' False, "1" or "True" become True, and unreadable text becomes False.
        On Error Resume Next
        If Len(vValue) <> 0 Then
            GetBool = CBool(vValue)
        End If
        If Err.Number Then
            Err.Clear()
        End If
    End Function

    ''' <summary>
    ''' 文字列の最初の数字以外の文字列を返す。
    ''' </summary>
    ''' <param name="sTarget"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetInStr(ByRef sTarget As String) As String

        Dim rtnVal = ""

        Dim sMoji As String '１文字
        Dim NotNum As Boolean

        gsProcName = "mdlSpeProc.GetInStr(" & sTarget & ")"

        ' Leading digits and signs are skipped. Collection starts at the first other character and
        ' stops at the next digit, + or - after it. So "ROUNDDOWN-1" gives "ROUNDDOWN", "2ROUND"
        ' gives "ROUND" and "AB1CD" gives "AB".
        For i As Integer = 1 To Len(sTarget)
            sMoji = Mid(sTarget, i, 1)
            Select Case sMoji
                Case "0" To "9", "-", "+"
                    If NotNum Then Exit For
                Case Else
                    NotNum = True
                    rtnVal = rtnVal & sMoji
            End Select
        Next i

        Return rtnVal

    End Function

    ''' <summary>
    ''' 文字列の最初の数字列を返す。
    ''' </summary>
    ''' <param name="sTarget">対象文字列</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetInNum(ByRef sTarget As String) As Integer

        Dim rtnInteger As Integer
        Dim rtnVal = ""

        Dim sMoji As String '１文字
        Dim Num As Boolean

        gsProcName = "mdlSpeProc.GetInNum(" & sTarget & ")"

        ' Collects the first unbroken run of digits, + and -, ignoring any text before it:
        ' "ROUNDDOWN-1" gives "-1" and "A12B34" gives "12".
        For i As Integer = 1 To Len(sTarget)
            sMoji = Mid(sTarget, i, 1)
            Select Case sMoji
                Case "0" To "9", "-", "+"
                    Num = True
                    rtnVal = rtnVal & sMoji
                Case Else
                    If Num Then Exit For
            End Select
        Next i
        ' With no run found the result stays 0. A run that CInt cannot read, such as "1-2" or a
        ' lone "+", raises an error that this function does not catch.
        If Len(rtnVal) <> 0 Then
            rtnInteger = CInt(rtnVal)
        End If
        Return rtnInteger

    End Function

    ''' <summary>
    ''' グリッド等で使用する為、数値を表示用にフォーマットする。
    ''' </summary>
    ''' <param name="vValue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetNumFormat(ByVal vValue As Object) As String

        gsProcName = "mdlSpeProc.GetNumFormat(" & vValue & ")"

        ' DBNull and non-numeric input both display as "0".
        If IsDBNull(vValue) Then
            Return "0"
        ElseIf IsNumeric(vValue) Then
            ' Tests for a fractional part. 12.5 leaves 0.5 and uses the decimal pattern, while
            ' 1200 leaves 0 and goes to FormatNumericComma as "1,200". Because Int floors, -2.5
            ' also leaves 0.5.
            If vValue - Int(CDbl(vValue)) > 0 Then
                ' The tiny addend lifts a value whose binary form sits just under a halfway point,
                ' such as 1.005, above it before the pattern (one or two decimals) is applied.
                Return FormatNumericDecimal(vValue + 0.00000001, "#,##0.0#")
            Else
                Return FormatNumericComma(vValue)
            End If
        Else
            Return "0"
        End If

    End Function

    ''' <summary>
    ''' 負の数値をゼロに変換する。
    ''' </summary>
    ''' <param name="vpAry"></param>
    ''' <remarks></remarks>
    Public Sub ToZeroIjou(ByVal ParamArray vpAry() As Object)

        gsProcName = "mdlSpeProc.ToZeroIjou"

        ' DBNull entries and negative values become 0, and others are left as they are. When the
        ' caller passes an existing Object array, its elements are changed in place. A non-numeric
        ' string entry makes the < 0 test raise, and nothing here catches it.
        For i As Integer = 0 To UBound(vpAry)
            If IsDBNull(vpAry(i)) Then
                vpAry(i) = 0
            ElseIf vpAry(i) < 0 Then
                vpAry(i) = 0
            End If
        Next

    End Sub

    ''' <summary>
    ''' ファイルフルパスからファイルパスのみを抽出する。
    ''' </summary>
    ''' <param name="sFileFullName"></param>
    ''' <returns></returns>
    Public Function GetFilePath(ByRef sFileFullName As String) As String

        Dim i As Integer

        gsProcName = "mdlSpeProc.GetFilePath(" & sFileFullName & ")"

        ' Scans back to the last backslash. If there is none, the loop leaves i at 0 and the whole
        ' input comes back. Otherwise the path keeps its trailing backslash: "C:\a\b.txt" gives
        ' "C:\a\", "b.txt" gives "b.txt", and "" gives "".
        For i = Len(sFileFullName) To 1 Step -1
            If Mid(sFileFullName, i, 1) = "\" Then Exit For
        Next i
        If i > 0 Then
            GetFilePath = Left(sFileFullName, i)
        Else
            GetFilePath = sFileFullName
        End If

    End Function

    ''' <summary>
    ''' 配列を昇順にソートする。
    ''' </summary>
    ''' <param name="a">配列</param>
    ''' <returns></returns>
    Public Function SortArray(ByRef a() As String) As Object
        Dim i As Integer, j As Integer, min As Integer

        Dim ret As Object = Nothing
        Dim max As Integer
        Dim tmp As String

        gsProcName = "mdlSpeProc.SortArray"

        ' Selection sort in place: each pass finds the smallest remaining string and swaps it to
        ' position i. {"b","c","a"} becomes {"a","c","b"} after the first pass and {"a","b","c"}
        ' after the second. The sorted result is left in a, and the return value is Nothing. An
        ' empty array (UBound -1) skips the loop.
        max = UBound(a)
        For i = 0 To max - 1
            min = i
            For j = i + 1 To max
                If a(min) > a(j) Then min = j
            Next
            tmp = a(i)
            a(i) = a(min)
            a(min) = tmp
        Next
        Return ret
    End Function

    ''' <summary>
    ''' 数値を丸める
    ''' </summary>
    ''' <param name="wNum">数値</param>
    ''' <param name="sRound">丸め方法</param>
    ''' <returns></returns>
    Public Function Fract(ByVal wNum As Double, ByVal sRound As String) As Decimal
        On Error Resume Next
        '''修正2006.06.13
        Dim Num As Decimal
        Dim Pos As Integer

        Dim sWork As String
        Dim id As Integer
        ' If sRound matches a Key in gtVariable, it is replaced by that entry's Item, so a named
        ' alias can stand for a rule string.
        For id = LBound(gtVariable) To UBound(gtVariable)
            If sRound = gtVariable(id).Key Then
                sRound = gtVariable(id).Item
                Exit For
            End If
        Next id

        Pos = GetInNum(sRound) '小数点以下スケール

        ' The word picks the method and the number from GetInNum is the digit position.
        ' "ROUNDDOWN2" on 3.14159 gives 3.14, and "ROUND-2" on 1250 gives 1300. The word is
        ' upper-cased, so "round2" matches too.
        sWork = GetInStr(sRound)
        Select Case UCase(sWork)
            Case "ROUNDUP" '切上げ
                ''' 2011.04.04 add Start
                ''' 消費税換算計算 切上
                Num = RoundUpCur(wNum, Pos)
                ''' 2011.04.04 add End

            Case "ROUNDDOWN" '切捨て
                Num = RoundDownCur(wNum, Pos)
            Case "ROUND" '四捨五入
                Num = RoundCur(wNum, Pos)
            Case "EFFECTUP" '有効桁数で切上げ
                Num = EffectUp(wNum, Pos)
            Case "EFFECTDOWN" '有効桁数で切捨て
                Num = EffectDown(wNum, Pos)
            Case "EFFECT"
                Num = Effect(wNum, Pos)
            ' An unknown or empty word falls back to ordinary rounding at two decimals.
            Case Else
                Num = RoundCur(wNum, 2)
        End Select
        ' If a step raises, Resume Next carries on and Num keeps what it held, which is 0 if no
        ' method ran.
        Fract = Num
        If Err.Number Then
            Err.Clear()
        End If
    End Function
    ' 四捨五入用関数
    ' 四捨五入を行う関数
    ' numが四捨五入を行う数値、posが小数点の第何位までかを示す正数

    ''' <summary>
    ''' 切り捨て
    ''' </summary>
    ''' <param name="cNum"></param>
    ''' <param name="nPos"></param>
    ''' <returns></returns>
    Public Function RoundDownCur(ByVal cNum As Decimal, ByVal nPos As Integer) As Decimal
        ' Truncates toward minus infinity: positives use Fix and negatives use Int. So 1.27 at
        ' nPos 1 gives 1.2, while -1.25 gives -1.3. A negative nPos cuts left of the point, so
        ' 1234 at nPos -2 gives 1200.
        On Error Resume Next

        Dim dw As Decimal
        Dim dm As Decimal
        dw = 10 ^ nPos
        If cNum >= 0 Then
            ' Below -4 the division by dw is done in two steps, first by 0.0001 and then by
            ' dw*10000, which together equal dividing by dw. For 1234567 at nPos -5, dw is
            ' 0.00001, 12.34567 truncates to 12, 12/0.0001 is 120000, and 120000/0.1 is 1200000.
            If nPos < -4 Then
                dm = Fix(cNum * dw) / 0.0001 '''修正 2006.06.13
                RoundDownCur = dm / CDec(dw * 10000.0)
            Else
                RoundDownCur = Fix(cNum * dw) / dw
            End If
        Else
            If nPos < -4 Then
                dm = Int(cNum * dw) / 0.0001 '''修正 2006.06.13
                RoundDownCur = dm / CDec(dw * 10000.0)
            Else
                RoundDownCur = Int(cNum * dw) / dw
            End If
        End If
        If Err.Number Then
            Err.Clear()
        End If

    End Function

    ''' <summary>
    ''' 切り上げ
    ''' </summary>
    ''' <param name="wNum"></param>
    ''' <param name="nPos"></param>
    ''' <returns></returns>
    Public Function RoundUpCur(ByVal wNum As Double, ByVal nPos As Integer) As Decimal
        On Error Resume Next

        Dim dw As Decimal
        Dim dm As Decimal
        dw = 10 ^ nPos
        ' dm is the reciprocal of dw, so Fix(wNum*dw)*dm rebuilds the value truncated at the
        ' wanted digit. A value already on that digit comes back unchanged. Otherwise the rounding
        ' is toward plus infinity: 12.31 at nPos 1 gives 12.4, while -12.31 truncates toward zero
        ' to -12.3.
        dm = 0.1 ^ nPos

        '商はDoubleだが計算結果は誤差の為小数点が正しく表現されない
        '例:12.6 / 0.1
        'の場合126になるとは限らない
        '例:
        'UP(10,-1) => 増減１なので 10 が返る
        ' → Fix(10.0000000000001 * 10 ) * 0.1 で 9.9999999999999991 が返る為、max(wNum,cNum)にならない
        If Fix(wNum * dw) * dm = wNum Then
            RoundUpCur = wNum
        ElseIf wNum < 0 Then
            RoundUpCur = Fix(wNum * dw) * dm
        Else
            RoundUpCur = (Fix(wNum * dw) + 1) * dm
        End If
        If Err.Number Then
            Err.Clear()
        End If

    End Function

    ''' <summary>
    ''' 四捨五入
    ''' </summary>
    ''' <param name="wNum"></param>
    ''' <param name="nPos"></param>
    ''' <returns></returns>
    Public Function RoundCur(ByVal wNum As Double, ByVal nPos As Integer) As Decimal
        On Error Resume Next

        Dim dw As Decimal '――掛ける数
        dw = 10 ^ nPos '　　――掛ける数を求める
        ' Rounds half away from zero, with the fraction left after Fix deciding: 1.26 at nPos 1
        ' gives 1.3, 2.5 at nPos 0 gives 3, and -2.5 gives -3. Here wNum is a Double, so the
        ' product wNum*dw is computed in Double.
        If wNum >= 0 Then
            '       ＝――　切り捨て――＝　　　　端数が無い数を求める　　　　      商が０．５以上かを
            '            　　　　　　　                             　　求める
            '       　切り捨てと元の数の−　making　掛ける数　−　making　と切り捨て
            '              ＝ゼロ以上かを求めた結果　
            '          真の場合　切り捨て何割る　掛ける数　　＋１する　　　　　　　　　　　　　　　―――（四捨五入された数）
            '―	  偽の場合　切り捨て何割る　掛ける数　　　　　　         　　　　　　　　　　　　　　　　　
            If CDec(wNum * dw - Fix(wNum * dw)) >= 0.5 Then
                RoundCur = (Fix(wNum * dw) + 1) / dw
            Else
                RoundCur = Fix(wNum * dw) / dw
            End If
        Else
            '                                  ＝0以下
            '              |　　　　　　　　　　　　　　　　　　　　　　　――――――――
            '           切り捨て――以下　　　　　―切り捨て――＝　　　　端数が無い数を求める
            '       	   　と元の数の−　　making　掛ける数　−　making　と切り捨て求めた結果　
            '          　　  真の場合　切り捨て何割る　掛ける数　　＋１する　　　　　　　　　　　　　　　―――（四捨五入された数）
            '―	             偽の場合　切り捨て何割る　掛ける数　　　　　　         　　　　　　　　　　　　　　　　　
            If CDec(Math.Abs(wNum * dw - Fix(wNum * dw))) >= 0.5 Then
                RoundCur = (Fix(wNum * dw) - 1) / dw
            Else
                RoundCur = Fix(wNum * dw) / dw
            End If
        End If
        If Err.Number Then
            Err.Clear()
        End If

    End Function

    ''' <summary>
    ''' 現在の標準関数
    ''' </summary>
    ''' <param name="cNum"></param>
    ''' <param name="nPos"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RoundCur2(ByVal cNum As Decimal, ByVal nPos As Integer) As Decimal
        On Error Resume Next

        Dim dw As Decimal

        ' Follows the same half-away-from-zero rule as RoundCur, but cNum and dw are both Decimal,
        ' so cNum*dw stays Decimal. For 2.345 at nPos 2 the product is exactly 234.5 with a
        ' fraction of 0.5, giving 2.35; -2.345 gives -2.35.
        dw = 10 ^ nPos
        If cNum >= 0 Then
            If (cNum * dw) - Fix(cNum * dw) >= 0.5 Then
                RoundCur2 = (Fix(cNum * dw) + 1) / dw
            Else
                RoundCur2 = Fix(cNum * dw) / dw
            End If
        Else
            If Math.Abs((cNum * dw) - Fix(cNum * dw)) >= 0.5 Then
                RoundCur2 = (Fix(cNum * dw) - 1) / dw
            Else
                RoundCur2 = Fix(cNum * dw) / dw
            End If
        End If

        If Err.Number Then
            Err.Clear()
        End If

    End Function

    ''' <summary>
    ''' Boolean型をInteger型に変換する
    ''' </summary>
    ''' <param name="bValue">Booklean型値</param>
    Public Function GetBlnToNum(ByRef bValue As Boolean) As Integer
        If bValue = True Then
            GetBlnToNum = 1
        Else
            GetBlnToNum = 0
        End If
    End Function

    ''' <summary>
    ''' For sizes below 1 the floor goes negative: 0.05 gives -2 and 0.5 gives -1.
    ''' </summary>
    Private Function GetLog10(ByRef wNum As Double) As Integer
        ' Gives the floor of log10 of the size of wNum, so -12345 gives 4 as 12345 does. A wNum
        ' of 0 returns 0 without calling Log.
        If wNum <> 0 Then GetLog10 = Int(Math.Log(Math.Abs(wNum)) / Math.Log(10))
    End Function

    ''' <summary>
    ''' Rounds to nPos significant digits. GetLog10 gives the exponent of the leading digit, and
    ''' nKeta - nPos + 1 is how many places left of the point to round at. For 12345 with nPos 2,
    ''' nPoint is 3 and RoundCur(12345, -3) is 12000; for 0.012345, nPoint is -3 and the result is
    ''' 0.012.
    ''' </summary>
    Public Function Effect(ByVal wNum As Double, ByVal nPos As Integer) As Decimal
        On Error Resume Next
        Dim nKeta As Integer
        Dim nPoint As Integer
        nKeta = GetLog10(wNum)
        nPoint = nKeta - nPos + 1
        Effect = RoundCur(wNum, -nPoint)
        If Err.Number Then
            Err.Clear()
        End If
    End Function

    ''' <summary>
    ''' Uses the same digit position as Effect, then RoundUpCur: 12345 with nPos 2 becomes 13000,
    ''' and 0.012345 becomes 0.013.
    ''' </summary>
    Public Function EffectUp(ByVal wNum As Double, ByVal nPos As Integer) As Decimal
        On Error Resume Next
        Dim nKeta As Integer
        Dim nPoint As Integer
        nKeta = GetLog10(wNum)
        nPoint = nKeta - nPos + 1
        EffectUp = RoundUpCur(wNum, -nPoint)
        If Err.Number Then
            Err.Clear()
        End If
    End Function

    ''' <summary>
    ''' Uses the same digit position, then RoundDownCur, which floors negatives: 12345 with nPos 2
    ''' becomes 12000 and -12345 becomes -13000.
    ''' </summary>
    Public Function EffectDown(ByVal wNum As Double, ByVal nPos As Integer) As Decimal
        On Error Resume Next
        Dim nKeta As Integer
        Dim nPoint As Integer
        nKeta = GetLog10(wNum)
        nPoint = nKeta - nPos + 1
        EffectDown = RoundDownCur(wNum, -nPoint)
        If Err.Number Then
            Err.Clear()
        End If
    End Function

    ''' <summary>
    ''' コードからID取得
    ''' </summary>
    ''' <param name="sCode">コード</param>
    ''' <returns></returns>
    Public Function GetCodeToId(ByRef sCode As String) As Integer
        Dim sWork As String = ""
        ' Finds the Cri_Ind row whose range holds sCode, with StrtCode inclusive and EndCode
        ' exclusive. Single quotes are doubled so the code can sit inside the quoted SQL literals.
        sWork = "SELECT [ID] FROM Cri_Ind " & _
                "WHERE StrtCode <= '" & Replace(sCode, "'", "''") & "' AND " & _
                "EndCode > '" & Replace(sCode, "'", "''") & "';"
        GetCodeToId = CriDatabase.ExecuteScalarInteger(sWork)
        ' No error handler is set here, so an exception from the query still reaches the caller;
        ' this line only resets any earlier Err state.
        Err.Clear()
    End Function

    ''' <summary>
    ''' Cache for GetKenId. -2 means not yet looked up; any loaded value, including -1, is returned
    ''' from the cache on later calls.
    ''' </summary>
    Private mnKenId As Long = -2
    Public Function GetKenId() As Integer

        On Error GoTo ErrorHandler

        Dim nKenId As Integer

        If mnKenId > -2 Then Return mnKenId

        Dim iTemp As Integer : iTemp = -1

        ' When _CriBaseInd is absent or has no row with Kind 0 and Used 1, the result is -1, and
        ' that -1 is cached like any other value.
        If gclsDbWork.IsExistTable("_CriBaseInd") Then
            Dim sSelect As String = "SELECT * FROM _CriBaseInd " & _
                                        "WHERE Kind = 0 And [Used] = 1;"

            Using dt As DataTable = gclsDbWork.DataTable(sSelect)

                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                    ' Only the first matching row's PrefId is used.
                    iTemp = ThatsNullInt(dt.Rows(0).Item("PrefId"))
                End If

            End Using
        End If
        nKenId = iTemp
        mnKenId = nKenId
        Return nKenId

' An error jumps here before mnKenId is set, so -1 is returned without caching and the next call
' queries again.
ErrorHandler:
        Err.Clear()

        ' エラー時は-1返却
        Return -1

    End Function

    ''' <summary>
    ''' Cache for GetPriceFieldCnt. A value of 0 or less counts as unknown, so a computed 0 is
    ''' looked up again on every call.
    ''' </summary>
    Friend gnPriceFieldCnt As Integer
    Public Function GetPriceFieldCnt() As Integer
        Dim nRtnVal As Integer = 1

        If gnPriceFieldCnt > 0 Then Return gnPriceFieldCnt

        ' Reads one row only to get the column list. An empty table leaves the default of 1 even
        ' if Price columns exist.
        Using dt As DataTable = CriDatabase.DataTable("SELECT Top 1 * FROM Cri_Base_Ind")
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                ' Scans from the last column back and stops at the first name starting with PRICE
                ' in any case, taking the number after the prefix. With columns Price1 to Price5
                ' in that order the result is 5; the last-placed Price column decides, not the
                ' highest number.
                For i As Integer = dt.Columns.Count - 1 To 0 Step -1
                    Dim sColName As String = dt.Columns.Item(i).ColumnName
                    If UCase(Microsoft.VisualBasic.Left(sColName, 5)) = "PRICE" Then

                        nRtnVal = ThatsNullInt(Microsoft.VisualBasic.Right(sColName, Len(sColName) - 5))
                        Exit For
                    End If
                Next
            End If
        End Using

        gnPriceFieldCnt = nRtnVal
        Return nRtnVal
    End Function

    ''' <summary>
    ''' 変数をXML出力するサブルーチン
    ''' </summary>
    ''' <param name="sFileFullName"></param>
    ''' <param name="sSection"></param>
    ''' <param name="sKey"></param>
    ''' <param name="sValue"></param>
    ''' <remarks></remarks>
    Public Sub PutXmlSetting(ByVal sFileFullName As String, ByVal sSection As String, ByVal sKey As String, ByVal sValue As String)
        On Error Resume Next

        Dim xdoc As New System.Xml.XmlDocument

        ' Nothing is written when the file does not exist, and new sections are added under its
        ' Root element.
        If System.IO.File.Exists(sFileFullName) Then

            '**Xmlをロード
            xdoc.Load(sFileFullName)

            Dim db_nodes As System.Xml.XmlNodeList

            ' Section and key are joined into the XPath Root/section/key, so both must be plain
            ' element names.
            db_nodes = xdoc.SelectNodes("Root/" & sSection & "/" & sKey)

            ' If several nodes match, only the first is updated.
            If db_nodes.Count > 0 Then
                '**ノードの設定
                For Each node As System.Xml.XmlNode In db_nodes
                    node.InnerText = sValue
                    Exit For
                Next
            Else
                '** Xml Element を生成する 
                Dim e_sec As System.Xml.XmlElement

                Dim sec_node As System.Xml.XmlNode = xdoc.SelectSingleNode("Root/" & sSection)  '-- Db/基幹　, Db/単価
                ' A missing section is created under Root first, and the key element is then
                ' appended to it.
                If sec_node Is Nothing Then
                    ' 該当Nodeなし
                    Dim root_node = xdoc.SelectSingleNode("Root") '-- 該当ノードを取得する
                    Dim e_db = xdoc.CreateElement(sSection)
                    root_node.AppendChild(e_db) '-- 該当ノードに追加    

                    ' Re-selecting finds the element just appended, because no section of this
                    ' name existed before.
                    sec_node = xdoc.SelectSingleNode("Root/" & sSection)  '-- Db/基幹　, Db/単価
                    e_db = Nothing
                    root_node = Nothing
                End If

                e_sec = xdoc.CreateElement(sKey)
                e_sec.InnerText = sValue
                sec_node.AppendChild(e_sec) '-- 該当ノードに追加

                e_sec = Nothing
                sec_node = Nothing
            End If

            db_nodes = Nothing


            '**保存
            xdoc.Save(sFileFullName)

        End If

        xdoc = Nothing

    End Sub

    ''' <summary>
    ''' 変数の値を取得する
    ''' </summary>
    ''' <param name="sFileFullName"></param>
    ''' <param name="sSection"></param>
    ''' <param name="sKey"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetXmlSettingNum(ByVal sFileFullName As String, ByVal sSection As String, ByVal sKey As String) As Decimal
        On Error Resume Next

        Dim xdoc As New System.Xml.XmlDocument
        GetXmlSettingNum = 0

        ' Returns 0 when the file is missing or no node matches; otherwise the first match's text
        ' is converted by ThatsNullCur.
        If System.IO.File.Exists(sFileFullName) Then

            '**Xmlをロード
            xdoc.Load(sFileFullName)
            Dim nodeList = xdoc.SelectNodes("Root/" & sSection & "/" & sKey)

            For Each node As System.Xml.XmlNode In nodeList
                GetXmlSettingNum = ThatsNullCur(node.InnerText)
                Exit For
            Next

            xdoc = Nothing
            If Err.Number Then
                Err.Clear()
            End If
        End If


    End Function

    ''' <summary>
    ''' LandSetting.xmlファイルから設定を取得する 2016.01.20
    ''' </summary>
    ''' <param name="sSection"></param>
    ''' <param name="sKey"></param>
    ''' <param name="bShowErrMessage"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetLocalSettingStr(ByVal sSection As String, ByVal sKey As String, ByVal bShowErrMessage As Boolean)
        On Error Resume Next

        ' An empty path from GetLocalSettingFilePath means no settings file, and the result is "".
        ' bShowErrMessage is only passed on to that lookup. With no As clause the function returns
        ' Object.
        Dim sFile As String = GetLocalSettingFilePath(bShowErrMessage)

        If sFile <> "" Then
            ' あればファイルパス返却
            GetLocalSettingStr = GetXmlSettingStr(sFile, sSection, sKey)
        Else
            ' なければ空白返却
            GetLocalSettingStr = ""
        End If

        If Err.Number Then
            Err.Clear()
        End If
    End Function

    Public Function ChooseData(ByVal sSource As String, ByVal nChooseIndex As Integer) As String

        Dim sWord As String

        ' Picks the nChooseIndex-th item (1-based) of a ;-separated list, so "a;b;c" with 2 gives
        ' "b". Text with no ; counts as a single item, so only index 1 returns it.
        If InStr(sSource, ";") = 0 Then
            If nChooseIndex = 1 Then
                Return sSource
            Else
                Return ""
            End If
        ElseIf nChooseIndex < 1 Or nChooseIndex > 40 Then
            ' 40個まで
            Return ""
        Else

            ' Characters go into the current slot and each ; moves on to the next. At the 40th ;
            ' the loop stops, so any text after it is dropped. An index past the last item, or an
            ' empty item such as index 2 of "a;;c", returns an unset slot, which is Nothing.
            Dim words(40) As String
            Dim n = 0
            For i As Integer = 1 To Len(sSource)
                sWord = Mid(sSource, i, 1)
                If sWord = ";" Then
                    n = n + 1
                    If n = 40 Then
                        Exit For
                    End If
                Else
                    words(n) &= sWord
                End If
            Next
            Return words(nChooseIndex - 1)
        End If

    End Function

    ''' <summary>
    ''' Builds the result by concatenating fixed parts around GetPNumString's output, with the last
    ''' pair repeated twice. GetShortP below uses the same parts with that pair once.
    ''' </summary>
    Friend Function GetLongP() As String
        On Error Resume Next
        Dim sYama As String = "abcdefgh"
        sYama = GetPNumString(sYama)
        Dim sBon As String = "<PASSWORD_PART>"
        Dim sOn As String = "<PASSWORD_"
        sOn &= "SUFFIX>"
        GetLongP = "<PASSWORD_PREFIX>" & sYama & sBon & sOn & sBon & sOn
        If Err.Number Then Err.Clear()
    End Function

    Friend Function GetShortP() As String
        On Error Resume Next
        Dim sYama As String = "abcde"
        sYama = GetPNumString(sYama)
        Dim sBon As String = "<PASSWORD_PART>"
        Dim sOn As String = "<PASSWORD_"
        sOn &= "SUFFIX>"
        GetShortP = "<PASSWORD_PREFIX>" & sYama & sBon & sOn
        If Err.Number Then Err.Clear()
    End Function

    ''' <summary>
    ''' 設定DBに設定を保存する
    ''' </summary>
    ''' <param name="eSettingType"></param>
    ''' <param name="sName"></param>
    ''' <param name="sStrValue"></param>
    ''' <param name="cNumValue"></param>
    ''' <remarks></remarks>
    Friend Sub SaveDBSetting(ByVal eSettingType As ModuleSpe.genumSettingType, ByVal sName As String, _
                      Optional ByVal sStrValue As String = vbTab & "NotSave" & vbTab, _
                      Optional ByVal cNumValue As Decimal = -999999999, _
                      Optional ByRef bWorkFile As Boolean = True)
        On Error Resume Next

        ' The two optional defaults act as markers: a StrValue of tab, NotSave, tab or a NumValue
        ' of -999999999 means leave that column alone, so a caller can set one column without
        ' touching the other.
        If bWorkFile = True Then
            ' With bWorkFile the setting goes to the in-memory gdtWorkSetting, matched by Type and
            ' Name, and only the first matching row is changed. A new row gets only the columns
            ' that were given.
            Dim rs As DataRow() = gdtWorkSetting.Select("[Type]=" & eSettingType & " AND [Name]='" & Replace(sName, "'", "''") & "'")
            If Not rs Is Nothing AndAlso rs.Length > 0 Then

                If sStrValue <> vbTab & "NotSave" & vbTab Then
                    rs(0).Item("StrValue") = sStrValue
                End If
                If cNumValue <> -999999999 Then
                    rs(0).Item("NumValue") = cNumValue
                End If

            Else
                Dim r As DataRow
                r = gdtWorkSetting.NewRow
                r.Item("Type") = eSettingType
                r.Item("Name") = sName

                If sStrValue <> vbTab & "NotSave" & vbTab Then
                    r.Item("StrValue") = sStrValue
                End If
                If cNumValue <> -999999999 Then
                    r.Item("NumValue") = cNumValue
                End If

                gdtWorkSetting.Rows.Add(r)
            End If

        Else
            ' Otherwise the Setting table in gclsDbSet is read first to choose between UPDATE and
            ' INSERT.
            Using dt As DataTable = gclsDbSet.DataTable("SELECT * FROM Setting WHERE [Type]=" & eSettingType & " AND [Name]='" & Replace(sName, "'", "''") & "'")
                Dim sSQL As String = ""
                If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                    ' あれば更新
                    sSQL = "UPDATE Setting SET "
                    If sStrValue <> vbTab & "NotSave" & vbTab Then
                        sSQL &= "StrValue='" & Replace(sStrValue, "'", "''") & "',"
                    End If
                    If cNumValue <> -999999999 Then
                        sSQL &= "NumValue=" & cNumValue & ","
                    End If
                    ' Drops the trailing comma left by the last SET item.
                    sSQL = sSQL.Substring(0, sSQL.Length - 1)
                    sSQL &= " WHERE [Type]=" & eSettingType & " AND [Name]='" & Replace(sName, "'", "''") & "'"

                Else
                    ' なければインサート
                    sSQL = "INSERT INTO Setting (Type,Name,StrValue,NumValue) "
                    sSQL &= "VALUES"
                    ' On INSERT an unset string is stored as '' and an unset number as 0.
                    sSQL &= "(" & eSettingType & ",'" & Replace(sName, "'", "''") & "','" & IIf(sStrValue <> vbTab & "NotSave" & vbTab, Replace(sStrValue, "'", "''"), "").ToString & "'," & IIf(cNumValue <> -999999999, ThatsNull(cNumValue), "0").ToString & ")"
                End If

                gclsDbSet.Execute(sSQL)

            End Using
        End If

        If Err.Number Then
            Err.Clear()
        End If
    End Sub

    Friend Function GetDBSettingStrValue(ByVal eSettingType As ModuleSpe.genumSettingType, ByVal sName As String, Optional ByRef bWorkFile As Boolean = True, Optional ByVal sInitValue As String = "") As String

        On Error Resume Next
        Dim sValue As String = sInitValue

        ' A matching work-table row wins even when its StrValue is empty. From the database an
        ' empty result counts as missing, so sInitValue comes back both for a missing row and for
        ' an empty stored string.
        If bWorkFile Then
            Dim rs As DataRow() = gdtWorkSetting.Select("[Type]=" & eSettingType & " AND [Name]='" & Replace(sName, "'", "''") & "'")
            If Not rs Is Nothing AndAlso rs.Length > 0 Then
                sValue = ThatsNull(rs(0).Item("StrValue"))
            End If

        Else
            Dim sDbValue As String = gclsDbSet.ExecuteScalarString("SELECT StrValue FROM Setting WHERE [Type]=" & eSettingType & " AND [Name]='" & Replace(sName, "'", "''") & "'")
            If sDbValue <> "" Then
                sValue = sDbValue
            End If
        End If

        If Err.Number Then
            Err.Clear()
        End If
        Return sValue

    End Function

    Friend Function GetDBSettingNumValue(ByVal eSettingType As ModuleSpe.genumSettingType, ByVal sName As String, Optional ByRef bWorkFile As Boolean = True, Optional ByVal cInitValue As Decimal = 0) As Decimal

        On Error Resume Next
        ' The default is carried as text so that the fallback and both sources go through one
        ' ThatsNullNum conversion at the end. An empty database result keeps the default.
        Dim sValue As String = ThatsNull(cInitValue)

        If bWorkFile Then
            Dim rs As DataRow() = gdtWorkSetting.Select("[Type]=" & eSettingType & " AND [Name]='" & Replace(sName, "'", "''") & "'")
            If Not rs Is Nothing AndAlso rs.Length > 0 Then
                sValue = ThatsNull(rs(0).Item("NumValue"))
            End If

        Else
            Dim sDbValue As String = gclsDbSet.ExecuteScalarString("SELECT NumValue FROM Setting WHERE [Type]=" & eSettingType & " AND [Name]='" & Replace(sName, "'", "''") & "'")
            If sDbValue <> "" Then
                sValue = sDbValue
            End If
        End If
        Return ThatsNullNum(sValue)

    End Function

    Friend Function GetDBSettingNumValueInteger(ByVal eSettingType As ModuleSpe.genumSettingType, ByVal sName As String, Optional ByRef bWorkFile As Boolean = True, Optional ByVal cInitValue As Integer = 0) As Integer
        ' Reads through GetDBSettingNumValue with the default turned into a number, then converts
        ' the Decimal result to Integer.
        Return ThatsNullInt(GetDBSettingNumValue(eSettingType, sName, bWorkFile, ThatsNullNum(cInitValue)))
    End Function

    Friend Function GetDBSettingNumValueBoolean(ByVal eSettingType As ModuleSpe.genumSettingType, ByVal sName As String, Optional ByRef bWorkFile As Boolean = True, Optional ByVal bInitValue As Boolean = False) As Boolean
        ' Sends the Boolean default through the numeric reader and converts the Decimal result
        ' back with ThatsNullBln.
        Return ThatsNullBln(GetDBSettingNumValue(eSettingType, sName, bWorkFile, ThatsNullNum(bInitValue)))
    End Function

    ''' <summary>
    ''' Text buffer for the debug timer: OpenDebugTimer replaces it, and the other two timer
    ''' routines append to it.
    ''' </summary>
    Friend gsDebugTimer As String
    ''' <summary>
    ''' Start tick recorded by OpenDebugTimer; every elapsed figure is measured from it.
    ''' </summary>
    Friend glDebugTimerBeginTick As Long

    ''' <summary>
    ''' ログファイルにTIMER時間の記録を開始。
    ''' </summary>
    Friend Sub OpenDebugTimer()
        gsDebugTimer = Now.ToLongDateString & " " & Now.ToLongTimeString & vbCrLf
        glDebugTimerBeginTick = Now.Ticks
    End Sub

    ''' <summary>
    ''' 前のタイマー書き込みからの時間を記録する。
    ''' </summary>
    ''' <param name="sName">処理名</param>
    ''' <remarks></remarks>
    Friend Sub WriteDebugTimer(ByVal sName As String)
        ' Elapsed time is measured from OpenDebugTimer, not from the previous write. Ticks are 100
        ' ns, so dividing by 10,000,000 gives seconds: 25,000,000 ticks shows as 2.5.
        gsDebugTimer &= sName & vbTab & ((Now.Ticks - glDebugTimerBeginTick) / 10000000) & vbCrLf
    End Sub

    ''' <summary>
    ''' 記録の終了
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub CloseDebugTimer()
        gsDebugTimer &= "End" & vbTab & ((Now.Ticks - glDebugTimerBeginTick) / 10000000) & vbCrLf & "----------------------------" & vbCrLf

        Dim sAppPath As String = My.Application.Info.DirectoryPath
        If Right(sAppPath, 1) <> "\" Then
            sAppPath &= "\"
        End If
        ' Appends the whole buffer to _Log2.txt beside the executable, creating the file if
        ' needed. The buffer stays as it is until the next OpenDebugTimer.
        Using oFile As New System.IO.StreamWriter(sAppPath & "_Log2.txt", True)
            oFile.Write(gsDebugTimer)
        End Using

    End Sub

    Private Function GetPNumString(ByVal s As String) As String
        Return ThatsNull("p"c)
    End Function


    ''' <summary>
    ''' 数値を指定されたフォーマット通りに整形する。
    ''' </summary>
    ''' <param name="o">数値の入っているObject</param>
    ''' <param name="ZeroFormat">フォーマット (#.########=指定されたフォーマットまで有効桁数を表示。,000,001=有効桁を強制表示。,000000.000000=指定されたPrecisionに合わせ有効桁数をゼロ表示。)</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function FormatPaddingZero(ByVal o As Object, ByVal ZeroFormat As String) As String

        On Error Resume Next

        If o Is Nothing Then
            Return ""
        End If

        ' The value becomes a Decimal (0 if unreadable) and is formatted with the custom pattern
        ' under the current culture. With , and . as separators, 1234.5 with "#,##0.00" gives
        ' "1,234.50". An empty pattern becomes "0", which rounds to a whole number.
        Dim num As Decimal = ThatsNullNum(o, 0)
        If ThatsNull(ZeroFormat).Length = 0 Then
            ZeroFormat = "0"
        End If
        Dim result As String = num.ToString(ZeroFormat)

        CompareFormat("FormatPaddingZero", result, o, ZeroFormat)

        If Err.Number Then
            Err.Clear()
        End If
        Return result
    End Function

    ''' <summary>
    ''' 日付以外の値を文字列に変換する。数値の場合は末尾の無効な0を取り除く
    ''' </summary>
    ''' <param name="o">日付以外の値</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function FormatToString(ByVal o As Object) As String
        On Error Resume Next
        If o Is Nothing Then
            Return ""
        End If
        Dim result As String = ""

        ' Numbers are converted through Decimal. When the text holds a point, trailing zeros are
        ' cut and then a bare point, so 12.500 gives "12.5" and 3.000 gives "3"; 100 has no point
        ' and stays "100".
        If IsNumeric(o) Then
            result = ThatsNull(ThatsNullNum(o, 0))
            If result.IndexOf(".") > -1 Then
                While result.EndsWith("0")
                    result = result.Substring(0, result.Length - 1)
                End While
                If result.EndsWith(".") Then
                    result = result.Substring(0, result.Length - 1)
                End If
            End If
        Else
            result = ThatsNull(o)
        End If

        CompareFormat("FormatToString", result, o, "")
        If Err.Number Then
            Err.Clear()
        End If
        Return result
    End Function


    ''' <summary>
    ''' 数字をカンマ付きにする。#,##0
    ''' </summary>
    ''' <param name="o"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function FormatNumericComma(ByVal o As Object) As String

        On Error Resume Next

        If o Is Nothing Then
            Return ""
        End If
        Dim result As String = ""

        ' Numbers get group separators and no decimals, so 1234.56 shows as "1,235"; anything
        ' non-numeric is returned as its text.
        If IsNumeric(o) Then
            result = ThatsNullNum(o, 0).ToString("#,0")
        Else
            result = ThatsNull(o)
        End If

        CompareFormat("FormatNumericComma", result, o, "#,##0")

        If Err.Number Then
            Err.Clear()
        End If
        Return result

    End Function


    ''' <summary>
    ''' 和暦、異字体を組み合わせることができる日付文字列返却
    ''' </summary>
    ''' <param name="o"></param>
    ''' <param name="DateFormat"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function FormatDate(ByVal o As Object, ByVal DateFormat As String) As String
        On Error Resume Next
        If o Is Nothing Then
            Return ""
        End If
        Dim result As String = ""
        Dim changeSingleDateFormat As Boolean = False

        ' A one-character pattern such as "d" would be read by .NET as a standard format, here the
        ' short date. Prefixing the literal 仮 makes it a custom pattern, so "d" yields only the
        ' day number, and the prefix is cut off again after CompareFormat.
        If DateFormat.Length = 1 Then
            DateFormat = "仮" & DateFormat
            changeSingleDateFormat = True
        End If

        If IsDate(o) Then
            Dim d As Date = o
            result = d.ToString(DateFormat)
        Else
            result = ThatsNull(o)
        End If

        CompareFormat("FormatDate", result, o, DateFormat)

        If changeSingleDateFormat AndAlso DateFormat.StartsWith("仮") Then
            result = result.Substring(1)
        End If

        If Err.Number Then
            Err.Clear()
        End If
        Return result
    End Function

    ''' <summary>
    ''' 和暦、異字体を組み合わせることができる和暦形式の日付文字列返却 ※旧名：GetDateWAREKI
    ''' </summary>
    ''' <param name="o"></param>
    ''' <param name="DateFormat"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function FormatDateWareki(ByVal o As Object, ByVal DateFormat As String) As String

        On Error Resume Next
        If o Is Nothing Then
            Return ""
        End If
        Dim result As String = ""
        Dim changeSingleDateFormat As Boolean = False

        If DateFormat.Length = 1 Then
            DateFormat = "仮" & DateFormat
            changeSingleDateFormat = True
        End If

        If IsDate(o) Then
            Dim d As Date = o
            ' With JapaneseCalendar on a ja-JP culture, y gives the year within the era and gg
            ' gives the era name.
            Dim JpCul As System.Globalization.CultureInfo = New System.Globalization.CultureInfo("ja-JP", False)
            '和暦形式カレンダー
            JpCul.DateTimeFormat.Calendar = New System.Globalization.JapaneseCalendar
            result = d.ToString(DateFormat, JpCul)
        Else
            result = ThatsNull(o)
        End If

        ' Only the pattern sent to CompareFormat has y turned into e; the result was already built
        ' with the original pattern.
        DateFormat = DateFormat.Replace("y", "e")
        CompareFormat("FormatDateWareki", result, o, DateFormat)

        If changeSingleDateFormat AndAlso DateFormat.StartsWith("仮") Then
            result = result.Substring(1)
        End If

        If Err.Number Then
            Err.Clear()
        End If
        Return result

    End Function

    ''' <summary>
    ''' グリッドに入れる単価をチェックするロジック
    ''' </summary>
    ''' <param name="sValue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function CheckGridPriceErr(ByRef sValue As String) As String
        On Error Resume Next

        Dim rtnStr As String

        rtnStr = ""
        ' Returns "" for an acceptable price and a message otherwise. The negative check
        ' overwrites the too-large message, a CInt error overwrites both, and the decimal-places
        ' check runs only when nothing has failed.
        If IsNumeric(sValue) Then
            Dim nValue As Integer
            ' CInt rounds, so only the size of the integer part matters for the range checks. A
            ' value past Integer's range, such as 3000000000, makes CInt raise, leaves nValue at 0
            ' and ends in the enter-a-number message.
            nValue = CInt(sValue)
            If nValue > 100000000 Then
                rtnStr = "金額が大きすぎます。"
            End If
            If nValue < 0 Then
                rtnStr = "０以上の値を入力してください。"
            End If

            If Err.Number Then
                rtnStr = "数値を入力してください。"
            End If

            If Len(rtnStr) = 0 Then
                ' InStr gives the 1-based position of the point, so the digits after it number Len
                ' minus that position. "12.345" has 3 and is rejected; "12.34" has 2 and passes.
                nValue = InStr(sValue, ".")
                If nValue Then
                    If Len(sValue) - nValue > 2 Then
                        rtnStr = "小数点以下は２桁までで入力してください。"
                    End If
                End If
            End If
        Else
            rtnStr = "数値を入力してください。"
        End If

        ' Any error not yet turned into a message reports its own description.
        If Err.Number > 0 And rtnStr = "" Then
            rtnStr = Err.Description
        End If

        CheckGridPriceErr = rtnStr

        If Err.Number > 0 Then
            Err.Clear()
        End If

    End Function

End Module
