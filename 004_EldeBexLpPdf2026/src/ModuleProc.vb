''' <summary>
''' 共通関数 (部品002、003、004が同じこのファイルを共有する)
''' </summary>
Friend Module ModuleProc

    ''' <summary>
    ''' Each routine sets this on entry to its own name (the routine last entered).
    ''' </summary>
    Friend gsProcName As String

    ''' <summary>
    ''' 単純な文字列byte数を返す。
    ''' </summary>
    ''' <param name="sTarget"></param>
    ''' <returns></returns>
    Public Function GetLenB(ByVal sTarget As String) As Integer

        '-->単純に文字のバイト数を返す。--2009.11.26
        gsProcName = "mdlSpeProc.GetLenB(" & sTarget & ")"

        ' Counts bytes in Shift-JIS, so a half-width letter or digit is one byte and a full-width
        ' character two: "aあ" gives 3. CarefulLeftB calls this one character at a time.
        Return System.Text.Encoding.GetEncoding("Shift-JIS").GetByteCount(sTarget)

    End Function

    ''' <summary>
    ''' Null値対応(文字)
    ''' </summary>
    ''' <param name="vValue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ThatsNull(ByVal vValue As Object) As String
        ' Nothing, DBNull and any value CStr cannot convert all come back as "", so callers never
        ' get Nothing.
        Try
            If vValue Is Nothing Then
                Return ""
            ElseIf IsDBNull(vValue) Then
                Return ""
            Else
                If vValue Is Nothing Then
                    Return ""
                Else
                    Return CStr(vValue)
                End If

            End If
        Catch
            ' In a Catch, Err holds the caught exception. Clearing it keeps callers that test
            ' Err.Number later, such as ConvertPdf, from taking a failure handled here as their
            ' own.
            Err.Clear()
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' 文字列をDecimalに変換する。(NULL値もDecimal値とする)
    ''' </summary>
    ''' <param name="vValue"></param>
    ''' <param name="cInit"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ThatsNullNum(ByVal vValue As Object, Optional ByVal cInit As Decimal = 0) As Decimal
        Return ThatsNullCur(vValue, cInit)
    End Function

    ''' <summary>
    ''' 文字列をDecimalに変換する。(NULL値もDecimal値とする)
    ''' </summary>
    ''' <param name="vValue"></param>
    ''' <param name="cInit"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ThatsNullCur(ByVal vValue As Object, Optional ByVal cInit As Decimal = 0) As Decimal
        ' IsNumeric screens out text like "abc" without an exception. The Catch covers values
        ' IsNumeric accepts but Decimal cannot hold: the Double 1E30 makes CDec overflow, and that
        ' also gives cInit.
        Try
            If vValue Is Nothing Then
                Return cInit
            ElseIf IsDBNull(vValue) Then
                Return cInit
            ElseIf Not IsNumeric(vValue) Then
                Return cInit
            Else
                Return CDec(vValue)
            End If
        Catch
            Err.Clear()
            Return cInit
        End Try
    End Function

    ''' <summary>
    ''' 文字列をIntegerに変換する。(NULL値もInteger値とする)
    ''' </summary>
    ''' <param name="vValue"></param>
    ''' <param name="nInit"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ThatsNullInt(ByVal vValue As Object, Optional ByVal nInit As Integer = 0) As Integer
        ' CInt rounds half to even, so "2.5" gives 2 and "3.5" gives 4. A value outside the
        ' Integer range, such as 3000000000, overflows into the Catch and gives nInit.
        Try
            If vValue Is Nothing Then
                Return nInit
            ElseIf IsDBNull(vValue) Then
                Return nInit
            ElseIf Not IsNumeric(vValue) Then
                Return nInit
            Else
                Return CInt(vValue)
            End If
        Catch
            Err.Clear()
            Return nInit
        End Try
    End Function

    ''' <summary>
    ''' 文字列をBooleanに変換する。(NULL値もBoolean値とする)
    ''' </summary>
    ''' <param name="vValue"></param>
    ''' <param name="bInitValue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function ThatsNullBln(ByVal vValue As Object, Optional bInitValue As Boolean = False) As Boolean

        ' A real Boolean is returned as it is, and "true" or "FALSE" match without regard to case.
        ' Anything else goes to CBool: "0" gives False, other numbers True, and text such as "yes"
        ' throws and ends in bInitValue.
        Try
            If vValue Is Nothing Then
                Return bInitValue
            ElseIf IsDBNull(vValue) Then
                Return bInitValue
            ElseIf vValue.GetType Is Type.GetType("System.Boolean") Then
                Return CBool(vValue)
            ElseIf ThatsNull(vValue).ToUpper() = "TRUE" Then
                Return True
            ElseIf ThatsNull(vValue).ToUpper() = "FALSE" Then
                Return False
            Else
                Return CBool(vValue)
            End If
        Catch
            Err.Clear()
            Return bInitValue
        End Try
    End Function

    ''' <summary>
    ''' 文字列中の空白を取る　※旧名：Atrim
    ''' </summary>
    ''' <param name="sValue">変換する文字列</param>
    Public Function Atrim(ByVal sValue As String) As String
        Dim i As Integer
        Dim sMoji As String
        Dim sWork As String = ""
        For i = 1 To Len(sValue)
            sMoji = Mid(sValue, i, 1)
            If sMoji <> " " And sMoji <> "　" Then
                sWork = sWork & sMoji
            End If
        Next i
        Atrim = sWork
    End Function

    ''' <summary>
    ''' 変数の値を取得する
    ''' </summary>
    ''' <param name="sFileFullName"></param>
    ''' <param name="sSection"></param>
    ''' <param name="sKey"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetXmlSettingStr(ByVal sFileFullName As String, ByVal sSection As String, ByVal sKey As String) As String
        ' Any failure, such as a file that is not XML or a bad section or key, is passed over and
        ' leaves the result "".
        On Error Resume Next

        Dim xdoc As New System.Xml.XmlDocument
        Dim rtnSt = ""

        If System.IO.File.Exists(sFileFullName) Then
            '**Xmlをロード
            xdoc.Load(sFileFullName)
            ' sSection and sKey go into the XPath as given, so each must be a plain element name
            ' under Root. Only the first matching node's text is used.
            Dim nodeList = xdoc.SelectNodes("Root/" & sSection & "/" & sKey)

            For Each node As System.Xml.XmlNode In nodeList
                rtnSt = node.InnerText
                Exit For
            Next

            nodeList = Nothing
            xdoc = Nothing
        End If

        ' Clears the error that Resume Next passed over, so it does not reach a caller that tests
        ' Err.Number.
        If Err.Number Then
            Err.Clear()
        End If
        Return rtnSt

    End Function

    Public Function GetLocalSettingFilePath(Optional ByVal bShowErrMessage As Boolean = True) As String
        On Error Resume Next
        Dim sFilePath As String = My.Application.Info.DirectoryPath
        If sFilePath.Substring(sFilePath.Length - 1, 1) <> "\" Then
            sFilePath = sFilePath & "\"
        End If
        sFilePath = sFilePath & "LandSetting.xml"

        If Not System.IO.File.Exists(sFilePath) Then
            If bShowErrMessage = True Then
                MsgBox("設定保存用のファイルが見つかりません", , "エラーメッセージ")
            End If
            ' With "" as the path, a later GetXmlSettingStr call also returns "", since
            ' File.Exists("") is False.
            sFilePath = "" '2013.11.12 追加
        End If
        Return sFilePath
    End Function

    ''' <summary>
    ''' 数字をカンマ付き、小数点付で桁をそろえる。DecimalFormatに小数点以下を#なら無効なケタをスキップ、０なら無効なケタは０ で置き換える。
    ''' DecimalFormat付きであればDecimal値に変換する。書式209;
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function FormatNumericDecimal(ByVal o As Object, ByVal DecimalFormat As String) As String

        ' Numbers are formatted with the .NET custom format DecimalFormat: 1234.5 with "#,##0.00"
        ' gives "1,234.50", and with "#,##0.##" gives "1,234.5".
        On Error Resume Next

        If o Is Nothing Then
            Return ""
        End If
        Dim result As String = ""

        If IsNumeric(o) Then
            ' ThatsNullNum first turns a numeric string such as "1234.5" into a Decimal, so it is
            ' formatted like the number rather than copied as text.
            result = ThatsNullNum(o, 0).ToString(DecimalFormat)
        Else
            result = ThatsNull(o)
        End If

        CompareFormat("FormatNumericDecimal", result, o, DecimalFormat)

        If Err.Number Then
            Err.Clear()
        End If
        Return result
    End Function

    ''' <summary>
    ''' 整形前と整形後の値を比較する　※旧名：myFormatComp
    ''' </summary>
    ''' <param name="MethodName"></param>
    ''' <param name="result"></param>
    ''' <param name="o"></param>
    ''' <param name="ZeroFormat"></param>
    ''' <remarks></remarks>
    Friend Sub CompareFormat(ByVal MethodName As String, ByVal result As String, ByVal o As Object, ByVal ZeroFormat As String)

    End Sub

    ''' <summary>
    ''' 保留中のエラー(Err)をメッセージボックスで知らせる。Err.Numberが0なら何もしない
    ''' </summary>
    Public Sub ShowError()
        ' No On Error line here: it would clear Err before it is read. Err is left for the caller
        ' to clear.
        If Err.Number = 0 Then Exit Sub
        Dim wMsg As String = "エラー内容 : " & Err.Description & vbCrLf
        wMsg &= "エラー番号 : " & Err.Number & vbCrLf
        wMsg &= "アプリケーション名 : " & Err.Source & vbCrLf
        ' Resets the cursor so the message box does not appear under a wait cursor.
        Cursor.Current = System.Windows.Forms.Cursors.Default
        MsgBox(wMsg, MsgBoxStyle.Critical, "エラーメッセージ")
    End Sub

    ''' <summary>
    ''' 文字列中の最初の数値を返す("10m当り計"→10、"割戻: ÷4"→4)。無ければ0
    ''' </summary>
    Public Function GetNumInText(ByVal sText As String) As Decimal
        Dim cNum As Decimal
        ' The invariant culture makes "." the decimal point whatever the system settings. An empty
        ' string fails to parse and leaves cNum at 0.
        Decimal.TryParse(GetNumInTextStr(sText), Globalization.NumberStyles.AllowDecimalPoint, Globalization.CultureInfo.InvariantCulture, cNum)
        Return cNum
    End Function

    ''' <summary>
    ''' Goes through ThatsNullInt, so a fraction is rounded half to even: "2.5m" gives 2.
    ''' </summary>
    Public Function GetNumInTextInt(ByVal sText As String) As Integer
        Return ThatsNullInt(GetNumInText(sText))
    End Function

    ''' <summary>
    ''' 文字列中の最初の数字の並び(小数点を含む、全角は半角にする)を返す。無ければ""
    ''' </summary>
    Public Function GetNumInTextStr(ByVal sText As String) As String
        Dim sNum As String = ""
        ' A sign is not part of the number, so "1-2" gives "1".
        For Each c As Char In Text.RegularExpressions.Regex.Match(ThatsNull(sText), "[0-9０-９]+([.．][0-9０-９]+)?").Value
            ' The regex lets through only ASCII digits, ".", the full-width digits U+FF10 to
            ' U+FF19 and the full-width point U+FF0E. Only the full-width ones reach &HFF0E, and
            ' subtracting &HFEE0 maps each to ASCII: "１２．５" becomes "12.5". A point with no digit
            ' after it is not matched, so "12." gives "12".
            sNum &= If(AscW(c) >= &HFF0E, ChrW(AscW(c) - &HFEE0), c)
        Next
        Return sNum
    End Function

    ''' <summary>
    ''' 連続する半角空白を1つにする
    ''' </summary>
    Public Function DeleteDoubleSpace(ByVal sValue As String) As String
        Return Text.RegularExpressions.Regex.Replace(ThatsNull(sValue), " {2,}", " ")
    End Function

    ''' <summary>
    ''' 改行(CR、LF)を取り除く
    ''' </summary>
    Public Function DeleteCrLf(ByVal sValue As String) As String
        ' Removes breaks anywhere, so "a" & vbCrLf & "b" gives "ab".
        Return ThatsNull(sValue).Replace(vbCr, "").Replace(vbLf, "")
    End Function

    ''' <summary>
    ''' 改行を取り除く。半角英数字どうしの間の改行は語が繋がらないよう空白にする
    ''' </summary>
    Public Function DeleteCrLfAuto(ByVal sValue As String) As String
        ' The lookarounds match only the break itself, so a run of CR and LF between two ASCII
        ' letters or digits becomes one space ("ABC" & vbCrLf & "123" gives "ABC 123"). Every
        ' other break is then removed by DeleteCrLf: "数量" & vbCrLf & "10" gives "数量10".
        Return DeleteCrLf(Text.RegularExpressions.Regex.Replace(ThatsNull(sValue), "(?<=[0-9A-Za-z])[\r\n]+(?=[0-9A-Za-z])", " "))
    End Function

    ''' <summary>
    ''' 前後の空白(半角、全角)と改行を取る
    ''' </summary>
    Public Function TrimSpCrLf(ByVal sValue As String) As String
        Return ThatsNull(sValue).Trim(" "c, "　"c, ControlChars.Cr, ControlChars.Lf)
    End Function

    ''' <summary>
    ''' 先頭からShift-JISでnBytesバイト以内に収まる部分を返す(全角文字を途中で切らない)
    ''' </summary>
    Public Function CarefulLeftB(ByVal sValue As String, ByVal nBytes As Integer) As String
        ' Adds each character's bytes and stops before the first character that would pass nBytes:
        ' "あいう" with nBytes 5 gives "あい" (4 bytes). nBytes 0 gives "".
        Dim sWork As String = ThatsNull(sValue)
        Dim nLen As Integer = 0
        For i As Integer = 1 To Len(sWork)
            nLen += GetLenB(Mid(sWork, i, 1))
            If nLen > nBytes Then Return Left(sWork, i - 1)
        Next
        Return sWork
    End Function

    ''' <summary>
    ''' 左からnLen文字を除いた文字列を返す
    ''' </summary>
    Public Function CutLeftStr(ByVal sValue As String, ByVal nLen As Integer) As String
        ' A negative nLen counts as 0, and an nLen at or past the length gives "". For example,
        ' "abcde" with 2 gives "cde".
        Return Mid(ThatsNull(sValue), Math.Max(nLen, 0) + 1)
    End Function

    ''' <summary>
    ''' 右からnLen文字を除いた文字列を返す
    ''' </summary>
    Public Function CutRightStr(ByVal sValue As String, ByVal nLen As Integer) As String
        ' "abcde" with 2 gives "abc". Through the Math.Max floor, an nLen longer than the text
        ' gives "".
        Return Left(ThatsNull(sValue), Math.Max(Len(ThatsNull(sValue)) - nLen, 0))
    End Function

    ''' <summary>
    ''' sFindをすべてsReplaceに置き換える(大文字小文字を区別)
    ''' </summary>
    Public Function ReplaceText(ByVal sValue As String, ByVal sFind As String, ByVal sReplace As String) As String
        ' String.Replace throws on an empty search string, so an empty or null sFind returns the
        ' text unchanged. A null sReplace removes each match.
        If ThatsNull(sFind) = "" Then Return ThatsNull(sValue)
        Return ThatsNull(sValue).Replace(sFind, ThatsNull(sReplace))
    End Function

    ''' <summary>
    ''' 正規表現で検索する。パターンのTAB区切りの各部分がそれぞれフィールドになる。
    ''' nMode 0: 一致すれば"TRUE"、しなければ"FALSE"。nMode n: 最初の一致のn番目のフィールド(無ければ"")
    ''' 例: RegFind("算出数量10m3", "算出数量" &amp; vbTab &amp; "\d+" &amp; vbTab &amp; ".*", 3) → "m3"
    ''' </summary>
    Public Function RegFind(ByVal sText As String, ByVal sPattern As String, ByVal nMode As Integer) As String
        ' Each TAB-separated part becomes a named group f1, f2 and so on. The groups are joined
        ' with nothing between them, so the parts must match one right after another. The parts
        ' are regular expressions and are not escaped.
        Dim aPart() As String = Split(ThatsNull(sPattern), vbTab)
        For i As Integer = 0 To UBound(aPart)
            aPart(i) = "(?<f" & (i + 1) & ">" & aPart(i) & ")"
        Next
        Dim m = Text.RegularExpressions.Regex.Match(ThatsNull(sText), Join(aPart, ""))
        If nMode = 0 Then Return If(m.Success, "TRUE", "FALSE")
        ' A group number past the last part, or a failed match, gives "" rather than an error.
        Return m.Groups("f" & nMode).Value
    End Function

    ''' <summary>
    ''' 配列の上限がnUBoundであるか(bNumericなら全要素が数値であるかも)を調べる
    ''' </summary>
    Public Function CheckArray(ByVal aValue() As String, ByVal nUBound As Integer, ByVal bNumeric As Boolean) As Boolean
        ' nUBound is the last index, so 2 asks for exactly three elements and -1 for an empty
        ' array.
        If aValue Is Nothing OrElse UBound(aValue) <> nUBound Then Return False
        Return Not bNumeric OrElse aValue.All(Function(s) IsNumeric(s))
    End Function

    ''' <summary>
    ''' 前後の改行を除いた文字列を行に分ける(CRLF、CR、LFのどれも改行とする)
    ''' </summary>
    Private Function GetTextLines(ByVal sValue As String) As String()
        ' CRLF and CR become LF first, so every break style splits alike. Only breaks at the two
        ' ends are trimmed, so blank lines inside stay as empty entries. An empty string gives one
        ' empty line.
        Return Split(ThatsNull(sValue).Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Trim(ControlChars.Lf), vbLf)
    End Function

    ''' <summary>
    ''' 改行の数を返す(前後の改行は数えない)。"a" &amp; vbCrLf &amp; "b" → 1
    ''' </summary>
    Public Function GetLineCnt(ByVal sValue As String) As Integer
        ' Inner blank lines count: "a" & vbCrLf & vbCrLf & "b" gives 2, and "" gives 0.
        Return UBound(GetTextLines(sValue))
    End Function

    Public Function GetFirstTextLine(ByVal sValue As String) As String
        Return GetTextLines(sValue)(0)
    End Function

    Public Function GetLastTextLine(ByVal sValue As String) As String
        Return GetTextLines(sValue).Last()
    End Function

    ''' <summary>
    ''' nLine行目より下の行をCRLFで繋いで返す
    ''' </summary>
    Public Function GetBelowTextLine(ByVal sValue As String, ByVal nLine As Integer) As String
        ' "a", "b", "c" with nLine 1 gives "b" & vbCrLf & "c". An nLine at or past the line count
        ' gives "".
        Return Join(GetTextLines(sValue).Skip(nLine).ToArray(), vbCrLf)
    End Function

    ''' <summary>
    ''' 先頭の空白(半角、全角)の数を返す
    ''' </summary>
    Public Function GetLeftSpaceCnt(ByVal sValue As String) As Integer
        Return Len(ThatsNull(sValue)) - Len(ThatsNull(sValue).TrimStart(" "c, "　"c))
    End Function

    ''' <summary>
    ''' 末尾の空白(半角、全角)の数を返す
    ''' </summary>
    Public Function GetRightSpaceCnt(ByVal sValue As String) As Integer
        Return Len(ThatsNull(sValue)) - Len(ThatsNull(sValue).TrimEnd(" "c, "　"c))
    End Function

    ''' <summary>
    ''' 先頭の数字(半角、全角)を取り除く
    ''' </summary>
    Public Function DeleteLeftNum(ByVal sValue As String) As String
        ' Only the leading run of digits goes: "12ab3" gives "ab3" and "１２項目" gives "項目".
        Return ThatsNull(sValue).TrimStart("0123456789０１２３４５６７８９".ToCharArray())
    End Function

    ''' <summary>
    ''' sFromからsToまで(両端を含む)をすべて取り除く
    ''' </summary>
    Public Function DeleteRange(ByVal sValue As String, ByVal sFrom As String, ByVal sTo As String) As String
        ' sFrom and sTo are escaped, so they match literally. The lazy ".*?" removes each pair on
        ' its own, and Singleline lets a range cross line breaks: "a(b)c(d)e" with "(" and ")"
        ' gives "ace". An sFrom with no later sTo stays.
        Return Text.RegularExpressions.Regex.Replace(ThatsNull(sValue), Text.RegularExpressions.Regex.Escape(ThatsNull(sFrom)) & ".*?" & Text.RegularExpressions.Regex.Escape(ThatsNull(sTo)), "", Text.RegularExpressions.RegexOptions.Singleline)
    End Function

    ''' <summary>
    ''' 相対座標の範囲"X1,Y1,X2,Y2"を絶対座標にする。XにはcBaseX、YにはcBaseY+cAddYを足す。-999(指定なし)はそのまま
    ''' </summary>
    Public Function GetSoutaiXYToZettaiXY(ByVal sArea As String, ByVal cBaseX As Decimal, ByVal cBaseY As Decimal, Optional ByVal cAddY As Decimal = 0) As String
        Dim aXY() As String = Split(ThatsNull(sArea), ",")
        For i As Integer = 0 To UBound(aXY)
            ' Even indexes are X and odd ones Y: "10,5,-999,20" with cBaseX 100, cBaseY 200 and
            ' cAddY 3 gives "110,208,-999,223". An empty or non-numeric entry counts as 0, so it
            ' becomes the base itself.
            If ThatsNullNum(aXY(i)) <> -999 Then aXY(i) = ThatsNull(ThatsNullNum(aXY(i)) + If(i Mod 2 = 0, cBaseX, cBaseY + cAddY))
        Next
        Return Join(aXY, ",")
    End Function

End Module
