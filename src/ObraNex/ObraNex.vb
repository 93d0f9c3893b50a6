' Provides helpers for numbers and text: unit conversion, arithmetic on decimal strings, rounding
' by named modes, Japanese-era and fiscal-year date text, number formatting, and small evaluators
' for aggregate, date, string and math functions. Adding, subtracting and multiplying all pass
' through cal_小数位と桁をそろえる. It gives both operands the same fraction and integer width and drops the
' point, so digits can be worked column by column. cal_足算 hands mixed signs to cal_減算, cal_乗算
' builds products from repeated cal_足算 calls, and cal_端数処理 uses cal_足算 to carry a rounding upward.
' Numeric rounding meets in the two HasuSyori overloads: the significant-digit overload turns a
' digit count into a decimal position and calls the positional one. Alias_Kansuu turns named rules
' into that mode and position for the quantity and unit-price helpers. No instance state is
' shared, so each method works only from its arguments.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Globalization
Imports System.Windows.Forms
Imports Microsoft.VisualBasic.Compatibility


Namespace ObraNex
''' <summary>
''' The three GUID constants below are the identities COM clients use for the class, its interface
''' and its events; changing any of them changes what registered clients bind to.
''' </summary>
<ComClass(ObraNex.ClassId, ObraNex.InterfaceId, ObraNex.EventsId)>
Public Class ObraNex
    Public Const ClassId As String = "f28b1125-98ef-4b22-a087-fa2e451d51cc"
    Public Const InterfaceId As String = "a8b47fda-de7f-4c78-8a47-26764ca5f4d3"
    Public Const EventsId As String = "ca0ee2f3-d027-4f99-8f48-8789c1034b42"

    ''' <summary>
    ''' Converts strOrg値 from strOrg単位 into strDest単位 for the length units M, CM, MM and the mass
    ''' units G, KG, T, and writes the text result into the ByRef strDest値. Returns True only for a
    ''' supported pair. A non-numeric value, an unknown unit, the same unit on both sides or an
    ''' unlisted pair returns False and leaves strDest値 unchanged. Example: "250" from ＣＭ to Ｍ gives
    ''' 250 / 100 = "2.5".
    ''' </summary>
    Function 単位変換(ByRef strDest値 As String, strDest単位 As String, strOrg値 As String, strOrg単位 As String) As Boolean
        Try
            If IsNumeric(strOrg値) = False Then Return False
            ' Both unit names are widened to full-width and then uppercased, so "cm", "CM" and
            ' "ｃｍ" all compare equal to the full-width literal "ＣＭ" in the cases below.
            strDest単位 = StrConv(StrConv(strDest単位, VbStrConv.Wide), VbStrConv.Uppercase).Trim
            strOrg単位 = StrConv(StrConv(strOrg単位, VbStrConv.Wide), VbStrConv.Uppercase).Trim

            Dim isれんかん As Boolean = True
            Dim dec値 As Decimal = CDec(strOrg値)
            ' The outer Select picks the target unit and the inner one the source unit. Every
            ' combination not written out, including converting a unit to itself, lands in a Case
            ' Else that clears isれんかん.
            Select Case strDest単位
                Case Is = "Ｍ"
                    Select Case strOrg単位
                        Case Is = "ＣＭ"
                            strDest値 = (dec値 / 100).ToString
                        Case Is = "ＭＭ"
                            strDest値 = (dec値 / 1000).ToString
                        Case Else
                            isれんかん = False
                    End Select
                Case Is = "ＣＭ"
                    Select Case strOrg単位
                        Case Is = "Ｍ"
                            strDest値 = (dec値 * 100).ToString
                        Case Is = "ＭＭ"
                            strDest値 = (dec値 / 10).ToString
                        Case Else
                            isれんかん = False
                    End Select
                Case Is = "ＭＭ"
                    Select Case strOrg単位
                        Case Is = "Ｍ"
                            strDest値 = (dec値 * 1000).ToString
                        Case Is = "ＣＭ"
                            strDest値 = (dec値 * 10).ToString
                        Case Else
                            isれんかん = False
                    End Select
                ' The mass pairs are asymmetric: Ｇ is reached only from ＫＧ and Ｔ only from ＫＧ,
                ' while ＫＧ accepts both. So 2 Ｔ to ＫＧ gives "2000", but Ｔ to Ｇ returns False.
                Case Is = "Ｇ"
                    Select Case strOrg単位
                        Case Is = "ＫＧ"
                            strDest値 = (dec値 * 1000).ToString
                        Case Else
                            isれんかん = False
                    End Select
                Case Is = "ＫＧ"
                    Select Case strOrg単位
                        Case Is = "Ｇ"
                            strDest値 = (dec値 / 1000).ToString
                        Case Is = "Ｔ"
                            strDest値 = (dec値 * 1000).ToString
                        Case Else
                            isれんかん = False
                    End Select
                Case Is = "Ｔ"
                    Select Case strOrg単位
                        Case Is = "ＫＧ"
                            strDest値 = (dec値 / 1000).ToString
                        Case Else
                            isれんかん = False
                    End Select
                Case Else
                    isれんかん = False
            End Select
            ' The Decimal result keeps the scale produced by the division or multiplication, so
            ' "1.50" from ＣＭ to ＭＭ prints as "15.00".
            Return isれんかん
        Catch ex As Exception
            ' Throw with no operand rethrows the caught exception with its stack intact. The same
            ' pass-through Catch wraps most methods here, so conversion errors such as a Decimal
            ' overflow reach the caller unchanged.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Starts Python.exe on hello.py from strPythonPath, passing the two numbers, the operator text
    ''' and the decimal-place count as arguments, and returns one value picked from the script's
    ''' standard output. strPythonPath must end with a path separator because the file names are
    ''' appended directly, and a blank path falls back to a fixed folder.
    ''' </summary>
    Function cal_Python(str数1 As String, str数2 As String, str符号 As String, int指定_小数位桁 As Integer, strPythonPath As String) As String

        ' Output such as "(Decimal('1'), Decimal('2'), '+', 2, Decimal('3.00'))" followed by CRLF
        ' loses its parentheses, quotes, the word Decimal and the line break. That leaves "1, 2,
        ' +, 2, 3.00": five comma fields, of which the fifth, "3.00", is returned.
        Try
            'python 配置パス
            If String.IsNullOrWhiteSpace(strPythonPath) Then strPythonPath = "C:\H2\H2.Tankahyo\bin\Release\"

            'プロセスの設定
            Dim p As New System.Diagnostics.ProcessStartInfo()
            'ファイル名を指定する
            p.FileName = strPythonPath & "Python.exe"
            'コマンドライン引数を指定する
            p.Arguments = QuoteArg(strPythonPath & "hello.py") & " " & QuoteArg(str数1) & " " & QuoteArg(str数2) & " " & QuoteArg(str符号) & " " & int指定_小数位桁.ToString

            '出力を読み取れるようにする
            p.RedirectStandardOutput = True
            'ウィンドウを表示しないようにする
            p.CreateNoWindow = True
            ' Redirecting standard output needs UseShellExecute set to False; with shell execution
            ' Process.Start refuses the redirection.
            p.UseShellExecute = False
            '起動
            Dim strTemp As String
            ' ReadToEnd blocks until the script closes its output stream, which is what makes the
            ' method wait for the script; the Using block then disposes the Process object.
            Using objProcess As System.Diagnostics.Process = System.Diagnostics.Process.Start(p)
                strTemp = objProcess.StandardOutput.ReadToEnd()
            End Using
            ' Each cleanup step removes every occurrence of its text. A field value that itself
            ' contains parentheses, quotes or the word Decimal loses those characters too.
            strTemp = Replace(strTemp, "(", "")
            strTemp = Replace(strTemp, ")", "")
            strTemp = Replace(strTemp, "'", "")
            strTemp = Replace(strTemp, "Decimal", "")
            strTemp = Replace(strTemp, vbCrLf, "")
            ' Only an output of exactly five comma-separated fields is accepted. Any other shape,
            ' including empty output from a failed start of the script, gives "-1", so a caller
            ' cannot tell a real result of -1 from a failure.
            If Split(strTemp, ",").Count = 5 Then
                strTemp = Split(strTemp, ",")(4).Trim
            Else
                ' Callers receive "-1" as text rather than an exception when the output shape is
                ' wrong.
                strTemp = "-1"
            End If
            Return strTemp
        Catch ex As Exception
            Throw
        End Try
    End Function

    'コマンドライン引数を1つの引数として引用符で囲む
    Private Function QuoteArg(strArg As String) As String
        ' Wraps one value so the command-line parser of the started process sees it as a single
        ' argument, using the backslash-and-quote escaping rules of the Windows C runtime. A null
        ' value becomes the empty argument "".
        If strArg Is Nothing Then strArg = ""
        ' Every run of backslashes directly before a quote is doubled and the quote gets its own
        ' backslash. So a"b becomes a\"b, and x\"y becomes x\\\"y; the parser then reads those
        ' back as the original text.
        strArg = Regex.Replace(strArg, "(\\*)""", "$1$1\""")
        ' Trailing backslashes are doubled so they do not escape the closing quote added next.
        ' C:\dir\ becomes "C:\dir\\", which the parser reads back as C:\dir\.
        strArg = Regex.Replace(strArg, "(\\+)$", "$1$1")
        Return """" & strArg & """"
    End Function

#Region "単価変えた（桁数指定）乗算"

    '''////////////////////////////////////////////////////////////////
    ''' <summary>
    ''' 単価変えた（桁数指定）乗算
    ''' </summary>
    ''' <param name="str被乗数"></param>
    ''' <param name="str乗数"></param>
    ''' <returns></returns>
    '''    '''////////////////////////////////////////////////////////////////
    Function cal_乗算(str被乗数 As String, str乗数 As String, int指定_小数位桁 As Integer) As String
        ' Multiplies two decimal strings without floating point. Both are aligned to a common
        ' fraction width n and stripped of the point, so each becomes an integer scaled by 10^n.
        ' For every digit d of the multiplier, counted from the right, the multiplicand shifted by
        ' that many zeros is added d times through cal_足算. The product carries 2n decimals.
        ' Example: "1.5" × "2.3" aligns to 15 and 23 (n = 1); 15 added three times gives 45, then
        ' 150 added twice gives 345, which becomes "3.45".
        Try
            Dim i小数位桁 As Integer = 0
            '被乗数と乗数とで桁をそろえる（この方が早い）
            Call cal_小数位と桁をそろえる(str被乗数, str乗数, i小数位桁)
            '答えを求める
            Dim sz答え As String = "0"
            Dim strA As String = ""
            Dim strB As String = ""

            If str被乗数.Length > 0 Then
                ' The sign characters left on by the alignment, "+", "-" or a space, are moved
                ' into strA and strB so the digit loop sees digits only.
                If "+ -".Contains(str被乗数.Substring(0, 1)) Then
                    strA = str被乗数.Substring(0, 1)
                    str被乗数 = str被乗数.Substring(1)
                End If
            End If
            If str乗数.Length > 0 Then
                If "+ -".Contains(str乗数.Substring(0, 1)) Then
                    strB = str乗数.Substring(0, 1)
                    str乗数 = str乗数.Substring(1)
                End If
            End If

            ' Walking the multiplier from its last digit means the shift for position i乗数 is its
            ' distance from the end: the ones digit adds no zeros, the tens digit adds one, and so
            ' on.
            For i乗数 As Integer = str乗数.Length - 1 To 0 Step -1
                Dim i1桁数値 As Integer = CInt(str乗数.Substring(i乗数, 1))
                Dim i数値 As Integer = 1
                For i数値 = 1 To i1桁数値
                    ' Each call aligns sz答え, which ends in a bare point after the first add,
                    ' against the shifted multiplicand and returns a sum with a trailing point.
                    ' The place count of 31 is high enough that this integer-only sum is never
                    ' cut.
                    sz答え = cal_足算(sz答え, str被乗数 & StrDup(str乗数.Length - 1 - i乗数, "0"), 31)
                    ' Each partial sum and its repeat counter go to the Trace listeners. With many
                    ' digits this is one trace line per single addition, so a multiplier digit of
                    ' 9 writes nine lines.
                    Trace.WriteLine(sz答え & " ： " & CStr(i数値))
                Next
            Next
            '小数点を除去。ここでの値としてはあくまで整数の計算数値(例1235*4567)
            sz答え = Replace(sz答え, ".", "")
            ' A zero product stays "0" with no point inserted, so a zero result comes back as "0"
            ' whatever the operands' fraction widths.
            If sz答え <> "0" Then
                '負の場合は倍の桁数分ゼロ足す　例00000034(0.0034*100)
                If i小数位桁 * 2 - (sz答え.Length - 1) > 0 Then
                    ' Left zeros are added until the product has at least 2n + 1 characters, which
                    ' leaves one integer digit before the point. Example: "0.02" × "0.3" aligns to
                    ' 002 and 030 (n = 2) and yields "0060"; padding gives "00060", and the point
                    ' then gives "0.0060".
                    sz答え = StrDup(i小数位桁 * 2 - (sz答え.Length - 1), "0") & sz答え
                End If
                '答えは小数位と桁をそろえた小数位桁の２倍小数部をもつので単価変えた（桁数指定）にて必要な桁の小数位に直す。　文字列数-小数位桁の2倍
                sz答え = sz答え.Substring(0, sz答え.Length - i小数位桁 * 2) & "." & sz答え.Substring(sz答え.Length - i小数位桁 * 2)
            End If
            ' Extra decimals are cut, not rounded: "3.456" with int指定_小数位桁 = 2 becomes "3.45".
            ' With a limit of 0 the result keeps a bare point, as in "3.".
            If sz答え.IndexOf(".") > -1 Then
                If Split(sz答え, ".")(1).Length > int指定_小数位桁 Then
                    ' An empty integer part before the point is written as "0" so the result never
                    ' starts with the point.
                    If Split(sz答え, ".")(0) = "" Then
                        sz答え = "0." & Split(sz答え, ".")(1).Substring(0, int指定_小数位桁)
                    Else
                        sz答え = Split(sz答え, ".")(0) & "." & Split(sz答え, ".")(1).Substring(0, int指定_小数位桁)
                    End If
                End If
            End If
            ' Appending 1 to each sign character turns "", "+", "-" into 1, +1, -1, and their
            ' product tells whether exactly one operand was negative. A zero product can therefore
            ' come back as "-0".
            If CInt(strA & 1) * CInt(strB & 1) < 0 Then
                Return "-" & sz答え
            Else
                Return sz答え
            End If

        Catch ex As Exception
            Throw
        End Try
    End Function
    '''////////////////////////////////////////////////////////////////
    ''' <summary>
    ''' 単価変えた（桁数指定）乗算(内部処理)
    ''' </summary>
    ''' <param name="Lint被乗数"></param>
    ''' <param name="Lint乗数"></param>
    ''' <param name="int商"></param>
    ''' <returns></returns>
    '''    '''////////////////////////////////////////////////////////////////
    Private Function cal_乗算_Sub(Lint被乗数 As Long, Lint乗数 As Long, int商 As Integer, ByRef intあまり As Integer, str答え As String) As String
        ' Appends the integer quotient of one long-division step to str答え and returns the
        ' remainder through intあまり. int商 is passed by value, so only the return value and intあまり
        ' reach the caller.
        Try
            int商 = Lint被乗数 \ Lint乗数
            ' The remainder is stored into an Integer, so a remainder beyond Integer range raises
            ' an OverflowException instead of wrapping.
            intあまり = Lint被乗数 - int商 * Lint乗数
            str答え = str答え & int商.ToString
            Return str答え
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region
#Region "単価変えた（桁数指定）除算"
#Region "除算"
    '''////////////////////////////////////////////////////////////////
    ''' <summary>
    ''' 単価変えた（桁数指定）除算　⇒　小数位桁は被除数-除数
    ''' </summary>
    ''' <param name="str被除数"></param>
    ''' <param name="str除数"></param>
    ''' <param name="int桁数"></param>
    ''' <returns></returns>
    '''    '''////////////////////////////////////////////////////////////////
    Function cal_除算(str被除数 As String, str除数 As String, int桁数 As Integer) As String
        ' Divides two decimal strings by long division and returns at most int桁数 characters,
        ' counting the integer digits and the point. The result is cut, not rounded. Both operands
        ' are scaled by the same power of ten during alignment, so the quotient needs no point
        ' shift. Example: "10" ÷ "4" gives "2." then "2.5" and stops on remainder 0. "1" ÷ "3"
        ' with int桁数 = 5 gives "0.333". An exact integer such as "8" ÷ "2" ends with a bare point,
        ' as in "4.".
        Try
            Dim int小数位桁 As Integer = 0

            If str被除数 IsNot Nothing Then
                If str被除数.IndexOf(".") >= 0 Then
                    ' Trailing fraction zeros are trimmed only from strings longer than 8
                    ' characters that contain a point. The point stops TrimEnd, so integer zeros
                    ' survive: "1.50000000" becomes "1.5" and fewer digits must fit into the Long
                    ' below.
                    If str被除数.Length > 8 Then str被除数 = str被除数.TrimEnd("0"c)
                End If
            End If
            If str除数 IsNot Nothing Then
                If str除数.IndexOf(".") >= 0 Then
                    If str除数.Length > 8 Then str除数 = str除数.TrimEnd("0"c)
                End If
            End If

            Call cal_小数位と桁をそろえる(str被除数, str除数, int小数位桁)
            Dim sgA As Integer = 1
            Dim sgB As Integer = 1
            Dim int商 As Integer = 0
            ' Starting the remainder at -1 guarantees at least one pass through the loop, which
            ' produces the integer part and the point.
            Dim intあまり As Long = -1
            Dim str答え As String = ""
            str被除数 = Replace(str被除数, ".", "")
            str除数 = Replace(str除数, ".", "")

            ' The aligned strings keep their sign, so the Long values may be negative here. More
            ' digits than a Long holds raise an OverflowException, and a zero divisor later raises
            ' a DivideByZeroException at the integer division.
            Dim Lint被除数 As Long = CLng(str被除数)
            Dim Lint除数 As Long = CLng(str除数)

            ' Working on magnitudes keeps every quotient digit non-negative; the sign is put back
            ' as a single "-" at the end.
            If Lint被除数 < 0 Then
                sgA = -1
                Lint被除数 = Lint被除数 * sgA
            End If

            If Lint除数 < 0 Then
                sgB = -1
                Lint除数 = Lint除数 * sgB
            End If

            ' The first pass appends the whole integer quotient, which can be several digits.
            ' Every later pass appends exactly one digit, because the remainder times ten divided
            ' by the divisor is below ten.
            Do While str答え.Length < int桁数 And intあまり <> 0
                str答え = cal_除算_Sub(Lint被除数, Lint除数, int商, intあまり, str答え)
                ' The next dividend is the remainder shifted one decimal place, as in written long
                ' division.
                Lint被除数 = intあまり * 10
            Loop

            ' Only a negative numerator or denominator, not both, adds the minus sign. A zero
            ' numerator with a negative divisor gives "-0.".
            If sgA * sgB < 0 Then
                Return "-" & str答え
            Else
                Return str答え
            End If

        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region
#Region "除算サブ"
    ''' <summary>
    ''' One long-division step: the quotient digits of Lint被除数 \ Lint除数 are appended and the
    ''' remainder goes back through the ByRef intあまり.
    ''' </summary>
    Private Function cal_除算_Sub(Lint被除数 As Long, Lint除数 As Long, int商 As Integer, ByRef intあまり As Long, str答え As String) As String
        Try

            ' The quotient is stored into an Integer, so a first integer quotient beyond Integer
            ' range raises an OverflowException.
            int商 = Lint被除数 \ Lint除数
            intあまり = Lint被除数 - int商 * Lint除数
            str答え = str答え & int商.ToString
            ' The point is appended once, right after the first quotient, so everything that
            ' follows is a decimal digit.
            If str答え.IndexOf(".") = -1 Then
                str答え = str答え & "."
            End If
            Return str答え
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region
#End Region
#Region "単価変えた（桁数指定）足算"

    '''////////////////////////////////////////////////////////////////
    ''' <summary>
    ''' 単価変えた（桁数指定）足算
    ''' </summary>
    ''' <param name="str被加算"></param>
    ''' <param name="str加算"></param>
    ''' <returns></returns>
    '''    '''////////////////////////////////////////////////////////////////
    Function cal_足算(str被加算 As String, str加算 As String, int指定_小数位桁 As Integer) As String
        ' Adds two decimal strings column by column with a carry, then restores the point and cuts
        ' the fraction to int指定_小数位桁 without rounding. Alignment first gives both the same width
        ' and removes the point. Example: "9.5" + "0.5" aligns to 95 and 05: 5 + 5 writes 0 carry
        ' 1, then 9 + 0 + 1 writes 0 carry 1. The final carry makes "100", and that becomes
        ' "10.0".
        Try
            ' A "-" on one operand only subtracts the magnitudes; on both, the sum keeps the "-".
            If str被加算.StartsWith("-") <> str加算.StartsWith("-") Then
                ' -a + b is computed as b - a on magnitudes, so cal_減算 decides the sign of the
                ' result.
                If str被加算.StartsWith("-") Then Return cal_減算(str加算, str被加算.Substring(1), int指定_小数位桁)
                ' a + (-b) is computed as a - b on magnitudes.
                Return cal_減算(str被加算, str加算.Substring(1), int指定_小数位桁)
            End If
            ' Both operands now share a sign, so the sum of magnitudes takes "-" when they are
            ' negative. A "+" prefix passes through the digit work but is not written back.
            Dim str符号 As String = If(str被加算.StartsWith("-"), "-", "")
            Dim i小数位桁 As Integer

            Call cal_小数位と桁をそろえる(str被加算, str加算, i小数位桁)
            Dim str答え As String = ""
            Dim i繰上 As Integer = 0
            Dim i桁数 As Integer = 0
            Dim iA符号 As Integer = 0
            Dim iB符号 As Integer = 0

            ' i桁数 is the digit count without the sign; after alignment both operands have the same
            ' count. iA符号 and iB符号 skip a leading sign character when digits are indexed.
            If str被加算.Length > 0 Then
                If "+-".Contains(str被加算.Substring(0, 1)) Then
                    i桁数 = str被加算.Length - 1
                    iA符号 = 1
                Else
                    i桁数 = str被加算.Length
                End If
            End If
            If str加算.Length > 0 Then
                If "+-".Contains(str加算.Substring(0, 1)) Then
                    iB符号 = 1
                End If
            End If

            Dim iCnt01 As Integer = 0
            For iCnt01 = i桁数 - 1 To 0 Step -1
                ' cal_足算_Sub prepends the new digit to str答え through its ByRef parameter and also
                ' returns it, so the assignment keeps the same text.
                str答え = cal_足算_Sub(str答え, str被加算.Substring(iCnt01 + iA符号, 1), str加算.Substring(iCnt01 + iB符号, 1), i繰上)
            Next
            ' A carry out of the highest column becomes a new leading digit, making the result one
            ' character longer than the operands.
            If i繰上 > 0 Then
                str答え = i繰上.ToString.Trim & str答え
            End If
            '単価変えた（桁数指定）桁数をつける
            str答え = str答え.Substring(0, str答え.Length - i小数位桁) & "." & str答え.Substring(str答え.Length - i小数位桁)
            If str答え.IndexOf(".") > -1 Then
                If Split(str答え, ".")(1).Length > int指定_小数位桁 Then
                    ' Operands written like ".5" leave the integer part empty. It is filled with
                    ' "0" only when the fraction is actually cut, so ".5" + ".3" with enough
                    ' places returns ".8".
                    If Split(str答え, ".")(0) = "" Then
                        str答え = "0." & Split(str答え, ".")(1).Substring(0, int指定_小数位桁)
                    Else
                        str答え = Split(str答え, ".")(0) & "." & Split(str答え, ".")(1).Substring(0, int指定_小数位桁)
                    End If

                End If
            End If

            Return str符号 & str答え
        Catch ex As Exception
            Throw
        End Try
    End Function

    '''////////////////////////////////////////////////////////////////
    ''' <summary>
    ''' 単価変えた（桁数指定）足算
    ''' </summary>
    ''' <param name="strA"></param>
    ''' <param name="strB"></param>
    ''' <returns></returns>
    '''    '''////////////////////////////////////////////////////////////////
    Private Function cal_足算_Sub(ByRef str答え As String, strA As String, strB As String, ByRef int繰上 As Integer) As String
        Try

            ' Writes the low digit of the column sum in front of str答え. For 7 + 8 with carry 1 the
            ' sum is 16, so "6" is written and a carry of 1 moves on.
            str答え = ((CInt(strA) + CInt(strB) + int繰上) Mod 10).ToString.Trim & str答え
            ' The carry can only be 0 or 1, because the largest column sum is 9 + 9 + 1 = 19.
            int繰上 = (CInt(strA) + CInt(strB) + int繰上) \ 10

            Return str答え
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

#Region "単価変えた（桁数指定）減算"

    ''' <summary>
    ''' Subtracts two decimal strings column by column with borrowing, swapping the operands when
    ''' the first is smaller so the digit loop always takes the smaller from the larger. The result
    ''' keeps the leading zeros of the aligned width. Example: "9.5" − "12" aligns to 095 and 120,
    ''' swaps, computes 120 − 095 = 025 and returns "-02.5".
    ''' </summary>
    Function cal_減算(str被減算 As String, str減算 As String, int指定_小数位桁 As Integer) As String
        Try
            Dim str符号 As String = ""
            Dim i小数位桁 As Integer
            Call cal_小数位と桁をそろえる(str被減算, str減算, i小数位桁)
            ' After alignment both strings have the same length and only digits, so comparing them
            ' as text orders them by size. Equal values do not swap, giving an unsigned zero.
            If str被減算 < str減算 Then
                Dim szwk As String = str被減算
                str被減算 = str減算 : str減算 = szwk
                str符号 = "-"
            End If

            Dim str答え As String = ""
            Dim i繰上 As Integer = 0
            Dim i桁数 As Integer = 0
            Dim iA符号 As Integer = 0
            Dim iB符号 As Integer = 0

            If str被減算.Length > 0 Then
                If "+-".Contains(str被減算.Substring(0, 1)) Then
                    i桁数 = str被減算.Length - 1
                    iA符号 = 1
                Else
                    i桁数 = str被減算.Length
                End If
            End If
            If str減算.Length > 0 Then
                If "+-".Contains(str減算.Substring(0, 1)) Then
                    iB符号 = 1
                End If
            End If

            Dim iCnt01 As Integer = 0
            For iCnt01 = i桁数 - 1 To 0 Step -1
                ' Each column's digit is prepended, so the string builds from the right. The
                ' borrow flows to the next column on the left through the ByRef i繰上.
                str答え = cal_減算_Sub(str被減算.Substring(iCnt01 + iA符号, 1), str減算.Substring(iCnt01 + iB符号, 1), i繰上) & str答え
            Next

            '単価変えた（桁数指定）桁数をつける
            str答え = str答え.Substring(0, str答え.Length - i小数位桁) & "." & str答え.Substring(str答え.Length - i小数位桁)
            If str答え.IndexOf(".") > -1 Then
                If Split(str答え, ".")(1).Length > int指定_小数位桁 Then
                    If Split(str答え, ".")(0) = "" Then
                        str答え = "0." & Split(str答え, ".")(1).Substring(0, int指定_小数位桁)
                    Else
                        str答え = Split(str答え, ".")(0) & "." & Split(str答え, ".")(1).Substring(0, int指定_小数位桁)
                    End If

                End If
            End If

            Return str符号 & str答え
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' One column of subtraction with a borrow of 0 or -1. For 2 − 9 with borrow -1 the raw value
    ''' is -8, so 10 − 8 = "2" is written and the borrow stays -1.
    ''' </summary>
    Private Function cal_減算_Sub(strA As String, strB As String, ByRef int繰上 As Integer) As String
        Try
            Dim str答え As String = ""
            ' A negative column value means this column borrowed ten from the next column on the
            ' left.
            If ((CInt(strA) - CInt(strB) + int繰上)) < 0 Then
                str答え = (10 + (CInt(strA) - CInt(strB) + int繰上)).ToString
                int繰上 = -1
            Else
                str答え = (CInt(strA) - CInt(strB) + int繰上).ToString
                int繰上 = 0
            End If
            Return str答え
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region
#Region "小数位桁をそろえる"

    ''' <summary>
    ''' Pads two decimal strings to the same shape and removes the point. Afterwards both have the
    ''' same digit count and i小数位桁 holds the common fraction width. Example: "-1.5" and "23.25" give
    ''' "1.50" and "23.25", then "01.50" and "23.25", and finally "-0150" and "2325" with a width of
    ''' 2. A leading "+", "-" or space is set aside during the padding and put back at the end.
    ''' Always returns True.
    ''' </summary>
    Private Function cal_小数位と桁をそろえる(ByRef strA As String, ByRef strB As String, ByRef int小数位桁 As Integer) As Boolean
        Try
            Dim strAsgn As String = ""
            Dim strBsgn As String = ""
            ' Only the first character is tested, so a sign after leading spaces or a second sign
            ' stays in the digits.
            If strA.Length > 0 Then
                If "+ -".Contains(strA.Substring(0, 1)) Then
                    strAsgn = strA.Substring(0, 1)
                    strA = strA.Substring(1)
                End If
            End If
            If strB.Length > 0 Then
                If "+ -".Contains(strB.Substring(0, 1)) Then
                    strBsgn = strB.Substring(0, 1)
                    strB = strB.Substring(1)
                End If
            End If
            '単価変えた（桁数指定）小数位を合わせる
            Dim intWk小数位桁A As Integer = 0
            Dim intWk小数位桁B As Integer = 0
            If strA.IndexOf(".") >= 0 Then
                ' The fraction width is the number of characters after the point; "23.25" has 2.
                intWk小数位桁A = strA.Length - strA.IndexOf(".") - 1
            Else
                '２０１５．１１．２８追加　小数点が無い時には入れてあげないと次の処理でおちる。
                strA = strA & "."
            End If
            If strB.IndexOf(".") >= 0 Then
                intWk小数位桁B = strB.Length - strB.IndexOf(".") - 1
            Else
                '２０１５．１１．２８追加　小数点が無い時には入れてあげないと次の処理でおちる。
                strB = strB & "."
            End If
            '単価変えた（桁数指定）大きい方の小数位桁の小さい方を末尾に追加
            If intWk小数位桁A > intWk小数位桁B Then
                ' The shorter fraction gets trailing zeros, which keeps its value and lines the
                ' columns up.
                strB = strB & StrDup(intWk小数位桁A - intWk小数位桁B, "0")
                int小数位桁 = intWk小数位桁A
            Else
                strA = strA & StrDup(intWk小数位桁B - intWk小数位桁A, "0")
                int小数位桁 = intWk小数位桁B
            End If
            '小数位をそろえた後整数部をそろえる
            '単価変えた（桁数指定）大きい方の桁数の小さい方の桁数分を先頭に追加
            If strA.Length > strB.Length Then
                ' The integer parts are matched by left-padding the shorter whole string with
                ' zeros. Both fractions are already equal, so this only lengthens the integer
                ' part.
                strB = StrDup(strA.Length - strB.Length, "0") & strB
            End If
            If strB.Length > strA.Length Then
                strA = StrDup(strB.Length - strA.Length, "0") & strA
            End If

            '単価変えた（桁数指定）小数点削除
            strA = Replace(strA, ".", "")
            strB = Replace(strB, ".", "")
            ' The sign goes back in front of the zero-padded digits, so later code must skip one
            ' leading character when a sign is present.
            strA = strAsgn & strA
            strB = strBsgn & strB

            Return True
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region
#Region "端数処理"

    '''////////////////////////////////////////////////////////////////
    ''' <summary>
    '''単価変えた（桁数指定）小数位を処理方法にもとづき自動丸め
    ''' </summary>
    ''' <param name="str処理方法">
    ''' 処理方法　切り捨て・JIS四捨五入・切り上げ
    ''' </param>
    ''' <param name="strSuti"></param>
    '''  単価変えた（桁数指定）小数位を桁で丸める
    '''    '''////////////////////////////////////////////////////////////////
    Function cal_端数処理(str処理方法 As String, strSuti As String, int桁 As Integer) As String
        Try
            Dim strHaretu() As String
            strHaretu = Split(strSuti, ".")
            Dim ピッタリ値 As String = ""
            ' Without a fractional part there is nothing to round, so the ElseIf below returns the
            ' value as given.
            If int桁 >= 0 And strHaretu.Count > 1 Then
                If strHaretu(1).Trim <> "" Then
                    Dim strMoto小数部 = strHaretu(1)
                    ' The fraction is padded with zeros until the digit at index int桁 exists:
                    ' "1.2" at 2 places becomes "200", so the deciding digit is "0".
                    If strMoto小数部.Length < int桁 + 1 Then
                        strMoto小数部 = strMoto小数部 & StrDup(int桁 + 1 - strMoto小数部.Length, "0")
                    End If

                    ' Both the requested mode and each literal are lowercased and widened before
                    ' comparison, so half-width or full-width letters in either case select the
                    ' same branch.
                    Select Case StrConv(LCase(str処理方法), VbStrConv.Wide)
                        Case Is = StrConv(LCase("切り捨て"), VbStrConv.Wide)
                            ピッタリ値 = strHaretu(0) & "." & strMoto小数部.Substring(0, int桁)
                        Case Is = StrConv(LCase("JIS四捨五入"), VbStrConv.Wide)
                            '0。005　006　->　0,00
                            '0。015　016　->　0,02　
                            '0。025　026　->　0,02
                            '0。035　036　->　0,04
                            '0。045　046　->　0,04
                            '0。055　056　->　0,06
                            '0。065　066　->　0,06
                            '0。075　076　->　0,08
                            '0。085　086　->　0,08
                            ' At 0 digits the unit is 1 and the last digit of the whole part decides a 5.
                            ' The unit takes the value's sign, so a negative value moves away from 0.
                            Dim str単位 As String = If(strSuti.StartsWith("-"), "-", "") & If(int桁 = 0, "1", "0." & StrDup(int桁 - 1, "0") & "1")
                            ' Only the single digit right after the kept places is examined; later
                            ' digits do not matter. "0.0251" at 2 places sees "5" with an even "2"
                            ' before it and stays "0.02".
                            Select Case strMoto小数部.Substring(int桁, 1)
                                Case Is = "0"
                                    ピッタリ値 = strHaretu(0) & "." & strMoto小数部.Substring(0, int桁)
                                Case Is = "1"
                                    ピッタリ値 = strHaretu(0) & "." & strMoto小数部.Substring(0, int桁)
                                Case Is = "2"
                                    ピッタリ値 = strHaretu(0) & "." & strMoto小数部.Substring(0, int桁)
                                Case Is = "3"
                                    ピッタリ値 = strHaretu(0) & "." & strMoto小数部.Substring(0, int桁)
                                Case Is = "4"
                                    ピッタリ値 = strHaretu(0) & "." & strMoto小数部.Substring(0, int桁)
                                Case Is = "5"
                                    ' A deciding 5 rounds up only when the last kept digit is odd.
                                    ' "0.035" at 2 places has "3" before the 5, so one unit is
                                    ' added to give "0.045", then cut to "0.04". "0.025" has an
                                    ' even "2" and stays "0.02".
                                    If CInt(If(int桁 = 0, Right(strHaretu(0), 1), strMoto小数部.Substring(int桁 - 1, 1))) Mod 2 = 1 Then
                                        ピッタリ値 = cal_足算(strSuti, str単位, int桁)
                                    Else
                                        ピッタリ値 = strHaretu(0) & "." & strMoto小数部.Substring(0, int桁)
                                    End If
                                ' Adding one unit of the last kept place and then cutting through
                                ' cal_足算 drops the rest: "1.236" at 2 places becomes "1.246", then
                                ' "1.24".
                                Case Is = "6"
                                    ピッタリ値 = cal_足算(strSuti, str単位, int桁)
                                Case Is = "7"
                                    ピッタリ値 = cal_足算(strSuti, str単位, int桁)
                                Case Is = "8"
                                    ピッタリ値 = cal_足算(strSuti, str単位, int桁)
                                Case Is = "9"
                                    ピッタリ値 = cal_足算(strSuti, str単位, int桁)
                            End Select
                        ' Adds 9 in every cut place and then cuts: "1.2301" at 2 becomes
                        ' "1.2400", then "1.24", while "1.2300" becomes "1.2399", then "1.23". The 9s take
                        ' the value's sign, so "-1.2301" becomes "-1.24".
                        Case Is = StrConv(LCase("切り上げ"), VbStrConv.Wide)
                            ピッタリ値 = cal_足算(strSuti, If(strSuti.StartsWith("-"), "-", "") & "0." & StrDup(int桁, "0") & StrDup(strMoto小数部.Length - int桁, "9"), 31)
                            ' cal_足算 was called with 31 places, so the cut to int桁 happens here.
                            ' At 0 places the result keeps only the integer part and a bare point,
                            ' as in "1.2" becoming "2.".
                            strHaretu = Split(ピッタリ値, ".")
                            ピッタリ値 = strHaretu(0) & "." & strHaretu(1).Substring(0, int桁)
                        Case Else
                            ' The assignment followed by Exit Function returns this message text
                            ' as the result instead of a rounded value.
                            cal_端数処理 = "指定の処理は未作製です。どなたか必要になった時作成をお願いします。⇒" & str処理方法
                            Exit Function
                    End Select
                Else
                    ピッタリ値 = strSuti
                End If
            ElseIf int桁 >= 0 Then
                ピッタリ値 = strSuti
            Else
                ' A negative int桁, which would round into the integer part, also returns message
                ' text rather than raising an error.
                cal_端数処理 = "整数部の処理は未作製です。どなたか必要になった時作成をお願いします。"
                Exit Function
            End If
            Return ピッタリ値
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region


#Region "Windows和暦_西暦対応"

    ''' <summary>
    ''' Converts a date string to era notation made of a one-letter era code, the era year, the
    ''' month and the day, but only when the current culture formats the fixed sample date with
    ''' "ggyy" as the exact text in the check. Otherwise the input comes back unchanged. strWin日付書式
    ''' tells the caller which case applied: "西暦" normally, "和暦" when the check matched.
    ''' </summary>
    Function Windows和暦_西暦対応(ByRef strWin日付書式 As String, strMojiretu As String) As String
        Try
            ' The ByRef flag is reset first, so a caller reusing a variable never keeps a stale
            ' "和暦".
            strWin日付書式 = "西暦"
            ''Windows10　日付書式　和暦対応
            If CDate("2019/5/1").ToString("ggyy") = "令和2019" Then
                '令和対応の方
                strWin日付書式 = "和暦"
                ' The year test accepts only dates whose year is above 1000. Other years leave the
                ' string as it came; a string that is not a date raises an InvalidCastException
                ' from CDate, which the Catch rethrows.
                If Year(CDate(strMojiretu)) > 1000 Then
                    Dim intwyear = 2018
                    Dim strwgengo = "R"
                    ' Year, month and day are packed into one yyyymmdd integer so whole dates can
                    ' be compared with the era start values, checked from newest to oldest. Dates
                    ' before the oldest start keep the default letter "R" with era year 0.
                    Select Case Year(CDate(strMojiretu)) * 10000 + Month(CDate(strMojiretu)) * 100 + DateAndTime.Day(CDate(strMojiretu))
                        Case Is >= 20190501
                            strwgengo = "R"
                            intwyear = Year(CDate(strMojiretu)) - 2019 + 1
                        Case Is >= 19890108
                            strwgengo = "H"
                            intwyear = Year(CDate(strMojiretu)) - 1989 + 1
                        Case Is >= 19261225
                            strwgengo = "S"
                            intwyear = Year(CDate(strMojiretu)) - 1926 + 1
                        Case Else
                            intwyear = 0
                    End Select
                    ' The era year counts from 1 in each era's first year. Month and day are
                    ' written without zero padding.
                    strMojiretu = strwgengo & intwyear.ToString & "/" & Month(CDate(strMojiretu)) & "/" & DateAndTime.Day(CDate(strMojiretu))
                End If
            End If
            Return strMojiretu
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Formats a date string with strFormat and returns text. Format names handled in order: "日付型"
    ''' returns the normalized date, a format starting with g uses the Japanese calendar, and the
    ''' fiscal-year names give April-start years in era or Western form. Any other format goes to
    ''' DateTime.ToString. Input that is not a date after era normalization comes back unchanged.
    ''' </summary>
    Function Date_Time(strFormat As String, strMojiretu As String) As String
        Try

            Dim strWin日付書式 As String = ""
            ''Windows10　日付書式　和暦対応
            strMojiretu = Windows和暦_西暦対応(strWin日付書式, strMojiretu)
            Dim sks As New SybeNorData()
            ' A new CultureInfo gives its own writable DateTimeFormatInfo, so setting its Calendar
            ' below affects only this call.
            Dim dtFormat As System.Globalization.DateTimeFormatInfo = New System.Globalization.CultureInfo("ja-JP").DateTimeFormat
            ' The era normalization can turn the input into a form such as R2/4/1. If IsDate does
            ' not accept that form, the text is returned as it is.
            If IsDate(strMojiretu) = False Then
                Date_Time = strMojiretu
                Exit Function
            End If
            If strFormat = "日付型" Then
                Date_Time = strMojiretu
                Exit Function
            End If

            ' With the Japanese calendar, "gg" becomes the era name and "yy" the year within the
            ' era.
            If LCase(Left(strFormat, 1)) = "g" Then
                dtFormat.Calendar = New System.Globalization.JapaneseCalendar()
                Dim strTemp As String = CDate(strMojiretu).ToString(strFormat, dtFormat)
                ' The formatted text is passed to sks.skReplace with "01年" and "元年", the first era
                ' year being written as 元年 in Japanese.
                Date_Time = sks.skReplace(strTemp, "01年", "元年")
                Exit Function
            End If
            ' Fiscal years begin in April. A date from January to March belongs to the fiscal year
            ' that started in the previous calendar year.
            If strFormat.Contains("四月始和暦年度") Or strFormat.Contains("和暦年度") Then
                dtFormat.Calendar = New System.Globalization.JapaneseCalendar()
                ' Two fixed dates, each accepted in Western or era spelling, return fixed
                ' fiscal-year labels before any general rule is applied.
                If CDate(strMojiretu) = CDate("2019/04/02") _
                        OrElse CDate(strMojiretu) = CDate("平成31/04/02") Then
                    Date_Time = "令和1年度"
                    Exit Function
                End If
                If CDate(strMojiretu) = CDate("2019/04/10") _
                            OrElse CDate(strMojiretu) = CDate("平成31/04/10") Then
                    Date_Time = "平成31年度"
                    Exit Function
                End If
                ' Months above 3 (April to December) are in the fiscal year of their own calendar
                ' year.
                If Month(CDate(strMojiretu)) > 3 Then
                    ' Every April-to-December date in the year of the sample date, or the one
                    ' era-spelled date, returns the fixed label 令和元年度.
                    If Year(CDate(strMojiretu)) = Year(CDate("2019/04/01")) _
                                OrElse CDate(strMojiretu) = CDate("平成31/04/01") Then
                        Date_Time = "令和元年度"
                        Exit Function
                    End If
                    Date_Time = CDate(strMojiretu).ToString("ggyy'年'度", dtFormat)
                Else
                    ' In the "西暦" case the date is moved back one year with its day set to 1 and
                    ' formatted as an era year. The resulting text is passed to sks.skReplace with
                    ' "平成31年" and "令和元年".
                    If strWin日付書式 = "西暦" Then
                        Date_Time = sks.skReplace(DateSerial(Year(CDate(strMojiretu)) - 1, Month(CDate(strMojiretu)), 1).ToString("ggyy'年'度", dtFormat), "平成31年", "令和元年")
                        Exit Function
                    Else
                        ' In the "和暦" case, a January-to-March date whose year equals the year of
                        ' the sample date returns the fixed label 令和元年度.
                        If Year(CDate(strMojiretu)) = Year(CDate("2020/04/01")) _
                            OrElse Year(CDate(strMojiretu)) = Year(CDate("令和2/04/01")) Then
                            Date_Time = "令和元年度"
                            Exit Function
                        End If
                        ' The era name comes from the current culture's "gg" and the year from the
                        ' Japanese-calendar year minus one. So a January-to-March date in era year
                        ' 3 gives era year 2 followed by 年度.
                        Date_Time = CDate(strMojiretu).ToString("gg") & CInt(CDate(strMojiretu).ToString("yyyy", dtFormat) - 1).ToString & "年度"
                    End If
                End If
            Else
                ' The Western fiscal year uses the Gregorian calendar so "yyyy" is the four-digit
                ' calendar year; 年 and 度 are not format letters and appear as written.
                If strFormat.Contains("西暦年度") Then
                    dtFormat.Calendar = New System.Globalization.GregorianCalendar
                    If Month(CDate(strMojiretu)) > 3 Then
                        Date_Time = CDate(strMojiretu).ToString("yyyy年度", dtFormat)
                    Else
                        ' A January-to-March date gives the previous calendar year, so a February
                        ' date in 2024 gives "2023年度".
                        Date_Time = CInt(CDate(strMojiretu).ToString("yyyy", dtFormat) - 1).ToString & "年度"
                    End If
                Else
                    ' Any other format goes straight to DateTime.ToString with the current
                    ' culture, so a format string that DateTime rejects raises a FormatException
                    ' here.
                    Return CDate(strMojiretu).ToString(strFormat)
                End If
                Exit Function
            End If
            Exit Function
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Formats a value by three rules: a format containing 円 gives ja-JP currency with 円 after the
    ''' number, a format starting with D gives the integer part zero-padded to the given width, and
    ''' anything else is a composite format such as "{0:N2}" applied to Val of the value. Any
    ''' exception makes the result Nothing instead of propagating.
    ''' </summary>
    Public Function StrSuti(strFormat As String, objectSuti As Object) As String
        Try
            ' InStr returns a position, and any non-zero position counts as True here.
            If InStr(strFormat, "円") Then
                Dim cur As System.Globalization.NumberFormatInfo
                cur = New CultureInfo("ja-JP").NumberFormat
                cur.CurrencySymbol = "円"
                ' Positive pattern 1 places the symbol right after the number with no space, so
                ' 1234 becomes "1,234円".
                cur.CurrencyPositivePattern = 1
                StrSuti = CDec(objectSuti).ToString("C", cur)
                Exit Function
            Else
                ' "D" formats cut the fraction before padding, so 42.9 with "D5" gives "00042" and
                ' is never rounded.
                If UCase(Left(strFormat, 1)) = "D" Then
                    '0以外でけたを埋める。　小数位以下を切り捨てる
                    Dim strWkStr As String = ""
                    Dim strWkSuti As String = Trim(objectSuti.ToString)
                    '有効桁のみ返し
                    strWkSuti = Split(strWkSuti, ".")(0)
                    '先頭に符号が入っていた場合は符号を取得しておく
                    If IsNumeric(strWkSuti.Substring(0, 1)) = False Then
                        ' Any non-digit first character, not only "-", is kept aside as a prefix
                        ' and written back in front of the padded digits.
                        strWkStr = strWkSuti.Substring(0, 1)
                        strWkSuti = strWkSuti.Substring(1)
                    End If

                    Dim strOutMoji As String = ""
                    If strFormat.Length > 1 Then
                        ' The digits are left-padded with as many zeros as the width and then the
                        ' rightmost width characters are kept. 42 with "D5" gives "0000042", then
                        ' "00042". A value with more digits than the width loses its leading
                        ' digits: 123456 with "D3" gives "456".
                        strOutMoji = StrDup(CInt(strFormat.Substring(1)), "0") & strWkSuti
                        StrSuti = strWkStr & strOutMoji.Substring(strOutMoji.Length - CInt(strFormat.Substring(1)))
                    Else
                        strOutMoji = strWkSuti
                        StrSuti = strWkStr & strOutMoji
                    End If
                Else
                    ' Val reads the value as a number, so text that does not start with a number
                    ' becomes 0 instead of raising an error.
                    StrSuti = String.Format(strFormat, Val(objectSuti))
                End If
                Exit Function
            End If
        Catch ex As Exception
            ' Returning Nothing hides the exception from the caller, who only sees a missing
            ' result.
            StrSuti = Nothing
        End Try
    End Function
#Region "端数処理関数"
#Region "算定単位計算"
    '''////////////////////////////////////////////////////////////////
    ''' <summary>
    ''' 値形で数量を求める。
    ''' </summary>
    ''' <param name="G013"></param>
    ''' <param name="G014"></param>
    ''' <param name="HasY"></param>
    ''' <param name="YuuH"></param>
    ''' <param name="HasM"></param>
    ''' <param name="KurH"></param>
    ''' <param name="KurB"></param>
    ''' <param name="TanIci"></param>
    ''' <returns></returns>
    '''    '''////////////////////////////////////////////////////////////////
    Function Santeitani_Keisan(G013 As Decimal, G014 As Decimal, HasY As Decimal, YuuH As Decimal, HasM As Decimal, KurH As Integer, KurB As Integer, TanIci As Integer) As Decimal
        ' Derives a quantity from G014 / G013 and rounds it by a scheme packed into HasY. HasY \
        ' 10 picks a rounding group and the part below the tens (0, 0.5 or 0.9) picks truncating,
        ' rounding or rounding up. A zero G013 or G014 gives 0, and TanIci = 1 makes any ratio
        ' below 1 exactly 1. KurH = 1 sends each rounding through Kuraisage instead of the inline
        ' Int/Fix arithmetic or HasuSyori. YuuH is the significant-digit count for group 5, and
        ' HasM decides how negative ratios are treated.
        Try
            Dim JIS切り捨て As Decimal
            ' HasY = -1 is kept as the fraction itself, which later selects the
            ' two-significant-digit HasuSyori calls.
            If (HasY = -1) Then
                JIS切り捨て = HasY
            Else
                ' The operands of \ are converted to Long before dividing. So HasY = 30.5 gives
                ' group 3 and fraction 0.5, and HasY = 30.9 is converted to 31, still group 3,
                ' leaving 0.9.
                JIS切り捨て = HasY - ((HasY \ 10) * 10)
            End If

            Const SIKI_GENTANI_KEISAN As Integer = 0
            Const SIKI_GENKA_KEISAN As Integer = 1
            Dim fxzu_flg As Integer = 0
            Dim dWk数量 As Decimal

            'JIS定数のhasu_y1変数による設定の値は、
            '　　　　4～0　→　5.0
            '　　　　9～5　→　9.5
            Dim seisuuKetaGensan As Decimal
            Dim a As Decimal
            Dim gensan As Decimal
            Dim wk数量 As Decimal
            Dim fKurJis As Boolean
            Dim Shori As String = ""
            Dim decShori As Decimal
            seisuuKetaGensan = 0
            a = 0
            gensan = 0
            wk数量 = 0
            ' Shori is the mode name passed to HasuSyori. Any fraction other than 0, 0.5 and 0.9,
            ' including -1, is treated as 四捨五入.
            Select Case JIS切り捨て
                Case 0
                    Shori = "切り捨て"
                Case 0.5D
                    Shori = "四捨五入"
                Case 0.9D
                    Shori = "切り上げ"
                Case Else
                    Shori = "四捨五入"
            End Select

            dWk数量 = G014

            ' G013 is the divisor, so a zero there yields quantity 0 instead of a
            ' DivideByZeroException.
            If 0 = G013 Then
                dWk数量 = 0
            Else
                If 0 = G014 Then
                    dWk数量 = 0
                Else
                    ' a keeps the unrounded ratio and is read only in the SIKI_GENKA_KEISAN
                    ' branch.
                    a = G014 / G013
                    ' fKurJis is True only in group 5 with a positive YuuH when the ratio has no
                    ' more integer digits than YuuH. Group 5 then cuts the ratio to a whole number
                    ' instead of rounding to YuuH significant digits.
                    If HasY \ 10 <> 5 Then
                        fKurJis = False
                    Else
                        If YuuH = -1 Or YuuH = 0 Then
                            fKurJis = False
                        Else
                            If YuuH > 0 Then
                                ' The Decimal ratio is passed as text, and CalcSeisuuKeta counts
                                ' its digits before the point, so 1234.5 counts 4.
                                If CalcSeisuuKeta(G014 / G013) <= YuuH Then
                                    fKurJis = True
                                Else
                                    fKurJis = False
                                End If
                            Else
                                fKurJis = False
                            End If
                        End If

                    End If
                    Select Case fxzu_flg
                        Case SIKI_GENTANI_KEISAN
                            ' Any ratio below 1, negative ratios included, becomes exactly 1 when
                            ' TanIci = 1, before any rounding rule applies.
                            If (TanIci = 1) And ((G014 / G013) < 1) Then
                                dWk数量 = 1
                            Else
                                ' A negative ratio with HasM of 1 or more is rounded by Fix minus
                                ' the fraction, so the rounding moves away from zero. At scale 10,
                                ' -12.34 gives Fix(-123.4 - 0.5) = -123, which is -12.3.
                                If ((HasM >= 1) And ((G014 / G013) < 0)) Then
                                    decShori = JIS切り捨て
                                    ' HasM = 2 swaps the two directional modes for negatives: a
                                    ' truncating fraction of 0 acts as 0.9 and 0.9 acts as 0,
                                    ' while 0.5 is kept.
                                    If HasM = 2 Then
                                        If JIS切り捨て = 0 Then
                                            decShori = 0.9D
                                        Else
                                            If JIS切り捨て = 0.9 Then
                                                decShori = 0
                                            End If
                                        End If
                                    End If
                                    ' A fraction of -1 (HasY = -1) rounds to two significant
                                    ' digits. Shori is 四捨五入 in that case, so the mode becomes
                                    ' JIS四捨五入, which rounds ties to even.
                                    If decShori = -1 Then
                                        dWk数量 = HasuSyori("", "JIS" & Shori, 2, G014 / G013)
                                    Else
                                        ' Group 10 cuts to a whole number toward zero.
                                        If HasY \ 10 = 10 Then
                                            If (KurH = 1) Then
                                                dWk数量 = CDec(Kuraisage(G014 / G013, 0, 0))
                                            Else
                                                dWk数量 = HasuSyori("JIS切り捨て", 0, G014 / G013)
                                            End If
                                        Else
                                            If HasY \ 10 = 5 Then
                                                If fKurJis = False Then
                                                    ' seisuuKetaGensan is the power of ten that keeps
                                                    ' YuuH significant digits: YuuH - 1 minus the floor
                                                    ' of log10 of the ratio's size. For -12345 and YuuH
                                                    ' 3, log10 is about 4.09, giving 3 - 1 - 4 = -2 and
                                                    ' a scale of 0.01; Fix(-123.45 - 0.5) / 0.01 =
                                                    ' -12300.
                                                    seisuuKetaGensan = YuuH - 1 - Int(Val(Math.Log(Math.Abs(G014 / G013)) / Math.Log(10)))
                                                    ' Only a ratio with more integer digits than YuuH is
                                                    ' rounded this way. A shorter ratio is cut to a
                                                    ' whole number.
                                                    If seisuuKetaGensan < 0 Then
                                                        If KurH = 1 Then
                                                            dWk数量 = CDec(Kuraisage((G014 / G013), seisuuKetaGensan, decShori))
                                                        Else
                                                            gensan = Math.Pow(10, seisuuKetaGensan)
                                                            dWk数量 = Fix(((G014 / G013) * gensan) - decShori) / gensan
                                                        End If
                                                    Else
                                                        If (KurH = 1) Then
                                                            dWk数量 = CDec(Kuraisage((G014 / G013), 0, 0))
                                                        Else
                                                            dWk数量 = Fix(G014 / G013)
                                                        End If
                                                    End If
                                                Else
                                                    If (KurH = 1) Then
                                                        dWk数量 = CDec(Kuraisage((G014 / G013), 0, 0))
                                                    Else
                                                        dWk数量 = HasuSyori("JIS切り捨て", 0, G014 / G013)
                                                    End If
                                                End If
                                            Else
                                                ' Groups above 3 other than 5 and 10 keep four
                                                ' significant digits, using 3 minus the floor of
                                                ' log10.
                                                If HasY \ 10 > 3 Then
                                                    seisuuKetaGensan = 3 - Int(Val(Math.Log(Math.Abs(G014 / G013)) / Math.Log(10)))
                                                    If (KurH = 1) Then
                                                        dWk数量 = CDec(Kuraisage((G014 / G013), seisuuKetaGensan, decShori))
                                                    Else
                                                        gensan = Math.Pow(10, seisuuKetaGensan)
                                                        dWk数量 = Fix(((G014 / G013) * gensan) - decShori) / gensan
                                                    End If
                                                Else
                                                    ' Group 3 keeps three significant digits, using 2
                                                    ' minus the floor of log10.
                                                    If HasY \ 10 > 2 Then
                                                        seisuuKetaGensan = 2 - Int(Val(Math.Log(Math.Abs(G014 / G013)) / Math.Log(10)))
                                                        If (KurH = 1) Then
                                                            dWk数量 = CDec(Kuraisage((G014 / G013), seisuuKetaGensan, decShori))
                                                        Else
                                                            gensan = Math.Pow(10, seisuuKetaGensan)
                                                            dWk数量 = Fix(((G014 / G013) * gensan) - decShori) / gensan
                                                        End If
                                                    Else
                                                        ' Groups 1 and 2 keep four significant digits. Group
                                                        ' 0 falls to the Else and rounds to a whole number.
                                                        If HasY \ 10 > 0 Then
                                                            seisuuKetaGensan = 3 - Int(Val(Math.Log(Math.Abs(G014 / G013)) / Math.Log(10)))
                                                            If (KurH = 1) Then
                                                                dWk数量 = (Kuraisage((G014 / G013), seisuuKetaGensan, decShori))
                                                            Else
                                                                gensan = Math.Pow(10, seisuuKetaGensan)
                                                                dWk数量 = Fix(((G014 / G013) * gensan) - decShori) / gensan
                                                            End If
                                                            ' seisuuKetaGensan above 2 means the ratio is below
                                                            ' 10 in size. Group 2 then rounds again: Kuraisage
                                                            ' takes the four-digit result half away from zero to
                                                            ' two decimals, while the other path starts from the
                                                            ' raw ratio with HasuSyori at two significant
                                                            ' digits, ties to even.
                                                            If (HasY \ 10 > 1) And (seisuuKetaGensan > 2) Then
                                                                If (KurH = 1) Then
                                                                    dWk数量 = (Kuraisage(dWk数量, 2, 5 / 10))
                                                                Else
                                                                    dWk数量 = CDec(HasuSyori("", "JIS四捨五入", 2, G014 / G013))
                                                                End If
                                                            End If
                                                        Else
                                                            If (KurH = 1) Then
                                                                dWk数量 = CDec(Kuraisage((G014 / G013), 0, decShori))
                                                            Else
                                                                dWk数量 = Fix((G014 / G013) - decShori)
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                Else
                                    ' Non-negative ratios, and negative ones when HasM is 0, use
                                    ' Int plus the fraction. 0.5 rounds halves up and 0.9 rounds
                                    ' up anything above a tenth of a unit: at scale 10, 123.45
                                    ' gives Int(1234.5 + 0.9) / 10 = 123.5.
                                    If JIS切り捨て = -1 Then
                                        dWk数量 = CDec(HasuSyori("", Shori, 2, G014 / G013))
                                    Else
                                        If HasY \ 10 = 10 Then
                                            If (KurH = 1) Then
                                                dWk数量 = CDec(Kuraisage((G014 / G013), 0, 0))
                                            Else
                                                dWk数量 = HasuSyori("切り捨て", 0, G014 / G013)
                                            End If
                                        Else
                                            If HasY \ 10 = 5 Then
                                                If fKurJis = False Then
                                                    seisuuKetaGensan = YuuH - 1 - Int(Val(Math.Log(Math.Abs(G014 / G013)) / Math.Log(10)))
                                                    If seisuuKetaGensan < 0 Then
                                                        If (KurH = 1) Then
                                                            dWk数量 = CDec(Kuraisage((G014 / G013), seisuuKetaGensan, JIS切り捨て))
                                                        Else
                                                            gensan = Math.Pow(10, seisuuKetaGensan)
                                                            ' Int moves toward negative infinity, so on this
                                                            ' path a negative ratio with fraction 0 is rounded
                                                            ' downward rather than toward zero.
                                                            dWk数量 = Int(((G014 / G013) * gensan) + JIS切り捨て) / gensan
                                                        End If
                                                    Else
                                                        If (KurH = 1) Then
                                                            dWk数量 = CDec(Kuraisage((G014 / G013), 0, 0))
                                                        Else
                                                            dWk数量 = Int(G014 / G013)
                                                        End If
                                                    End If
                                                Else
                                                    If (KurH = 1) Then
                                                        dWk数量 = CDec(Kuraisage((G014 / G013), 0, 0))
                                                    Else
                                                        dWk数量 = HasuSyori("切り捨て", 0, G014 / G013)
                                                    End If
                                                End If
                                            Else
                                                If HasY \ 10 > 3 Then
                                                    seisuuKetaGensan = 3 - Int(Val(Math.Log(Math.Abs(G014 / G013)) / Math.Log(10)))
                                                    If (KurH = 1) Then
                                                        dWk数量 = CDec(Kuraisage((G014 / G013), seisuuKetaGensan, JIS切り捨て))
                                                    Else
                                                        gensan = Math.Pow(10, seisuuKetaGensan)
                                                        dWk数量 = Int(((G014 / G013) * gensan) + JIS切り捨て) / gensan
                                                    End If
                                                Else
                                                    If HasY \ 10 > 2 Then
                                                        seisuuKetaGensan = 2 - Int(Val(Math.Log(Math.Abs(G014 / G013)) / Math.Log(10)))
                                                        If (KurH = 1) Then
                                                            dWk数量 = CDec(Kuraisage((G014 / G013), seisuuKetaGensan, JIS切り捨て))
                                                        Else
                                                            ' Group 3 without Kuraisage passes the raw ratio to
                                                            ' HasuSyori at three significant digits in the Shori
                                                            ' mode.
                                                            dWk数量 = CDec(HasuSyori("", Shori, 3, G014 / G013))
                                                        End If
                                                    Else
                                                        If HasY \ 10 > 0 Then
                                                            seisuuKetaGensan = 3 - Int(Val(Math.Log(Math.Abs(G014 / G013)) / Math.Log(10)))
                                                            If (KurH = 1) Then
                                                                dWk数量 = (Kuraisage((G014 / G013), seisuuKetaGensan, JIS切り捨て))
                                                            Else
                                                                ' Groups 1 and 2 without Kuraisage pass the ratio to
                                                                ' HasuSyori at four significant digits.
                                                                dWk数量 = (HasuSyori("", Shori, 4, G014 / G013))
                                                            End If
                                                            ' As in the negative branch, group 2 re-rounds a
                                                            ' ratio below 10 to two decimals or two significant
                                                            ' digits, using plain 四捨五入 here.
                                                            If (HasY \ 10 > 1) And (seisuuKetaGensan > 2) Then
                                                                If (KurH = 1) Then
                                                                    dWk数量 = (Kuraisage(dWk数量, 2, 5 / 10))
                                                                Else
                                                                    dWk数量 = CDec(HasuSyori("", "四捨五入", 2, G014 / G013))
                                                                End If
                                                            End If
                                                        Else
                                                            If (KurH = 1) Then
                                                                dWk数量 = CDec(Kuraisage((G014 / G013), 0, JIS切り捨て))
                                                            Else
                                                                ' The three-argument HasuSyori with 0 places rounds
                                                                ' to a whole number in the Shori mode.
                                                                dWk数量 = CDec(HasuSyori(Shori, 0, G014 / G013))
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        ' The SIKI_GENKA_KEISAN branch first trims G014 to YuuH significant digits
                        ' with Int when YuuH is positive and the scale is below 1. Otherwise G014
                        ' keeps only its integer part, and with YuuH of -1 or 0 it is left as it
                        ' is. The ratio is then rounded like the main branch, with HasM = 1 as the
                        ' only switch for negatives.
                        Case SIKI_GENKA_KEISAN
                            If (YuuH <> -1 And YuuH <> 0) Then
                                If YuuH > 0 Then
                                    gensan = Math.Pow(10, YuuH - 1 - Int(Val(Math.Log(Math.Abs(G014)) / Math.Log(10))))
                                    If gensan > 0 And gensan < 1 Then
                                        G014 = Int(G014 * gensan) / gensan
                                    Else
                                        G014 = Int(G014)
                                    End If
                                Else
                                    G014 = Int(G014)
                                End If
                            End If
                            wk数量 = a - G014

                            If (TanIci = 1) And ((G014 / G013) < 1) Then
                                dWk数量 = 1
                            Else
                                If (HasM = 1) And ((G014 / G013) < 0) Then
                                    If JIS切り捨て = -1 Then
                                        ' A fraction of -1 rounds a negative ratio to two
                                        ' decimals, half away from zero: -1.235 gives Fix(-123.5 -
                                        ' 0.5) / 100 = -1.24.
                                        dWk数量 = Fix(((G014 / G013) * 100 - 0.5D)) / 100
                                    Else
                                        If HasY \ 10 > 2 Then
                                            gensan = Math.Pow(10, 2 - Int(Val(Math.Log(Math.Abs(G014 / G013)) / Math.Log(10))))
                                            dWk数量 = Fix(((G014 / G013) * gensan) - JIS切り捨て) / gensan
                                        Else
                                            If HasY \ 10 > 0 Then
                                                gensan = Math.Pow(10, 3 - Int(Val(Math.Log(Math.Abs(G014 / G013)) / Math.Log(10))))
                                                dWk数量 = Fix(((G014 / G013) * gensan) - JIS切り捨て) / gensan
                                                If (HasY \ 10 > 1 And gensan > 100) Then
                                                    dWk数量 = Fix((dWk数量 * 100) - 0.5D) / 100
                                                End If
                                            Else
                                                dWk数量 = Fix((G014 / G013) - JIS切り捨て)
                                            End If
                                        End If
                                    End If
                                Else

                                    If JIS切り捨て = -1 Then
                                        ' The matching non-negative rule adds 0.5 and takes Int:
                                        ' 1.235 gives Int(123.5 + 0.5) / 100 = 1.24.
                                        dWk数量 = Int(((G014 / G013) * 100) + 0.5D) / 100
                                    Else
                                        If HasY \ 10 > 2 Then
                                            gensan = Math.Pow(10, 2 - Int(Val(Math.Log(Math.Abs(G014 / G013)) / Math.Log(10))))
                                            dWk数量 = Int(((G014 / G013) * gensan) + JIS切り捨て) / gensan
                                        Else
                                            If HasY \ 10 > 0 Then
                                                gensan = Math.Pow(10, 3 - Int(Val(Math.Log(Math.Abs(G014 / G013)) / Math.Log(10))))
                                                dWk数量 = Int(((G014 / G013) * gensan) + JIS切り捨て) / gensan
                                                ' As in the main branch, a scale above 100 (a ratio
                                                ' below 10) is rounded again to two decimals.
                                                If (HasY \ 10 > 1 And gensan > 100) Then
                                                    dWk数量 = Int((dWk数量 * 100) + 0.5D) / 100
                                                End If
                                            Else
                                                dWk数量 = Int((G014 / G013) + JIS切り捨て)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                    End Select
                End If
            End If
            Return dWk数量
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

    '''////////////////////////////////////////////////////////////////
    ''' <summary>
    ''' 端数処理_丸め桁の１つ下の端数を“０”から“９”の１０種類の数字の“０”から“４”まで（半数未満）が切り捨、“５”から“９”まで（半数以上）が切り上　⇒　五捨五超入只四捨五入と同じ
    ''' </summary>
    ''' <param name="dValue"></param>
    ''' <param name="iDigits"></param>
    ''' <param name="Has"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' 面積、容量、重量等は扱い得る数が制限される。
    ''' 　　　１．２４９８→１．２　半数未満
    ''' 　　　１．２５９８→１．３　半数以上
    ''' </remarks>
    ''' '''////////////////////////////////////////////////////////////////
    Function Kuraisage(dValue As Double, iDigits As Integer, Has As Decimal) As Double
        ' Picks the rounding by the fraction code also used in HasY: 0.9 rounds up, 0 cuts and 0.5
        ' rounds half away from zero. iDigits is the count of decimals kept, and a negative count
        ' rounds tens, hundreds and so on. Any other code returns Nothing, which a Double receives
        ' as 0.
        Select Case Has
            Case 0.9D : Return ToRoundUp(dValue, iDigits)
            Case 0 : Return ToRoundDown(dValue, iDigits)
            Case 0.5D : Return ToHalfAdjust(dValue, iDigits)
            Case Else : Return Nothing
        End Select
    End Function

    '''////////////////////////////////////////////////////////////////
    ''' <summary>
    ''' 端数処理_切り上げ
    ''' </summary>
    ''' <param name="dValue"></param>
    ''' <param name="iDigits"></param>
    ''' <returns></returns>
    ''' '''////////////////////////////////////////////////////////////////
    Function ToRoundUp(dValue As Double, iDigits As Integer) As Double
        ' The value is scaled in Decimal, not Double. CDec rounds the Double to about 15
        ' significant digits, so 1.1 scaled by 100 is exactly 110 rather than 110.00000000000001.
        Dim dCoef As Decimal = CDec(System.Math.Pow(10, iDigits))
        ' The part below the kept digit is the scaled value minus its Fix; its sign tells the
        ' direction, and zero means the value is already exact.
        Dim i端数 As Double = (CDbl(CDec(dValue) * dCoef) - Fix(CDec(dValue) * dCoef))
        If 0 < i端数 Then
            Return (Int(CDec(dValue) * dCoef) + 1) / dCoef
        ElseIf 0 > i端数 Then
            ' A negative remainder moves away from zero: -1.231 at 2 decimals scales to -123.1,
            ' Fix gives -123, minus 1 is -124, so the result is -1.24. A positive 1.231 likewise
            ' gives 1.24.
            Return (Fix(CDec(dValue) * dCoef) - 1) / dCoef
        Else
            Return dValue
        End If
    End Function
    '''////////////////////////////////////////////////////////////////
    ''' <summary>
    ''' 端数処理_切り捨て
    ''' </summary>
    ''' <param name="dValue"></param>
    ''' <param name="iDigits"></param>
    ''' <returns></returns>
    ''' '''////////////////////////////////////////////////////////////////
    Function ToRoundDown(dValue As Double, iDigits As Integer) As Double
        ' Cuts toward zero: a positive value uses Int and a negative one Fix, so -1.239 at 2
        ' decimals gives -1.23 and 1.239 gives 1.23.
        Dim dCoef As Decimal = CDec(System.Math.Pow(10, iDigits))
        Dim i端数 As Double = CDbl(CDec(dValue) * dCoef) - Fix(CDec(dValue) * dCoef)
        If 0 < i端数 Then
            Return Int(CDec(dValue) * dCoef) / dCoef
        ElseIf 0 > i端数 Then
            Return Fix(CDec(dValue) * dCoef) / dCoef
        Else
            Return dValue
        End If
    End Function
    '''////////////////////////////////////////////////////////////////
    ''' <summary>
    ''' 端数処理_四捨五入
    ''' </summary>
    ''' <param name="dValue"></param>
    ''' <param name="iDigits"></param>
    ''' <returns></returns>
    ''' '''////////////////////////////////////////////////////////////////
    Function ToHalfAdjust(dValue As Double, iDigits As Integer) As Double
        ' Rounds half away from zero with Decimal scaling.
        Dim dCoef As Decimal = CDec(System.Math.Pow(10, iDigits))
        '２０１５．５．８端数処理を修正
        If dValue > 0 Then
            ' 2.345 at 2 decimals scales to 234.5; adding 0.5 gives 235, so the result is 2.35.
            Return Int(CDec(dValue) * dCoef + 0.5D) / dCoef
        Else
            ' Zero and negatives take this path: -2.345 gives Fix(-234.5 - 0.5) = -235, which is
            ' -2.35, and 0 gives Fix(-0.5) = 0.
            Return Fix(CDec(dValue) * dCoef - 0.5D) / dCoef
        End If
    End Function
#End Region


#Region "端数処理計算"
    '''////////////////////////////////////////////////////////////////
    ''' <summary>
    ''' 端数処理計算
    ''' </summary>
    ''' <param name="strMode">
    ''' 有効桁⇒有効数字による桁数による丸め
    ''' </param>
    ''' <param name="dec丸め桁"></param>
    ''' <param name="dec端数処理"></param>
    ''' <param name="HasM"></param>
    ''' <param name="decAtai"></param>
    ''' <returns></returns>
    '''    '''////////////////////////////////////////////////////////////////
    Function Hsusyori_Keisan(strMode As String, dec丸め桁 As Decimal, dec端数処理 As Decimal, HasM As Decimal, decAtai As Decimal) As Decimal
        ' Rounds decAtai either to dec丸め桁 decimal places ("位止め") or to dec丸め桁 significant digits
        ' ("有効桁"). dec端数処理 is a fraction code: 0.5 rounds, 0.9 rounds up, 0 cuts. Any other mode
        ' name returns 0. An unmatched code leaves the mode name empty, which HasuSyori answers
        ' with its message text rather than a number.
        Try
            Dim strShori As String = ""
            ' Negative values with HasM = 0 skip the mode names and use Int of the scaled value
            ' plus the fraction. -1.234 at 2 decimals with 0.5 gives Int(-123.4 + 0.5) =
            ' Int(-122.9) = -123, which is -1.23.
            If (HasM = 0) And (decAtai < 0) Then
                Return (Int(decAtai * (10 ^ dec丸め桁) + dec端数処理)) / (10 ^ dec丸め桁)
            Else

                Select Case (dec端数処理)
                    Case 0.5D
                        strShori = "四捨五入"
                    Case 0.9D
                        strShori = "切り上げ"
                    Case 0
                        strShori = "切り捨て"
                    Case Else
                        strShori = ""
                End Select
                ' The names choose the HasuSyori overload: 有効桁 counts significant digits and 位止め
                ' counts decimal places.
                Select Case strMode
                    Case "有効桁"
                        Return HasuSyori("", strShori, dec丸め桁, decAtai)
                    Case "位止め"
                        Return HasuSyori(strShori, dec丸め桁, decAtai)
                    Case Else
                        Return 0
                End Select
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region
#Region "数量端数処理計算"
    ''' <summary>
    ''' Derives a quantity as decKingaku / decTanka and rounds it, by default 四捨五入 at 4 decimals. A
    ''' zero decTanka gives 0 instead of dividing. With intKyousei = 1, strHasuuSyori names the rule
    ''' through Alias_Kansuu, and an unknown name keeps the defaults.
    ''' </summary>
    Function SuuryouHsusyori_Keisan(intKyousei As Integer, strHasuuSyori As String, decTanka As Decimal, decKingaku As Decimal) As Decimal
        Try
            Dim strSyori As String
            Dim intketa As Integer
            Dim dec数量 As Decimal
            Dim blnKurisage As Boolean

            strSyori = "四捨五入"
            intketa = 4
            If decTanka = 0 Then
                dec数量 = 0
            Else
                dec数量 = decKingaku / decTanka
            End If

            If intKyousei = 1 Then
                ' A leading ※ turns on the widening loop below and is removed before the name is
                ' looked up. An empty strHasuuSyori raises an ArgumentOutOfRangeException at
                ' Substring when intKyousei is 1.
                If strHasuuSyori.Substring(0, 1) = "※" Then
                    blnKurisage = True
                    strHasuuSyori = strHasuuSyori.Substring(1)
                End If
                Alias_Kansuu(strHasuuSyori, strSyori, intketa)
            End If

            If blnKurisage = True Then
                ' While rounding gives zero, one more decimal is allowed, up to 4, so a small
                ' quantity is not rounded away. "※小数第１位切り捨て" with 0.03 tries 0, then 1 decimal
                ' (both 0), then 2 decimals and returns 0.03.
                Do While HasuSyori(strSyori, intketa, dec数量) = 0 And intketa < 4
                    intketa = intketa + 1
                Loop
            End If
            Return HasuSyori(strSyori, intketa, dec数量)
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region
#Region "単価端数処理計算"
    Function TankaHsusyori_Keisan(strHasuuSyori As String, decTanka As Decimal,
        Optional ByVal strA006 As String = "",
        Optional ByVal intSyuukei As Integer = 0,
        Optional ByVal strKiso_Zairyou As String = "",
        Optional ByVal strKiso_Roumu As String = "",
        Optional ByVal strKiso_Keihi As String = "",
        Optional ByVal strKiso_Sonryou As String = "",
        Optional ByVal strKiso_Sijyou As String = "",
        Optional ByVal strKiso_Jikkou As String = "",
        Optional ByVal strSonryou As String = "",
        Optional ByVal strKiso_IkkatuKubun As String = ""
        ) As Decimal
        ' Rounds a unit price by a named rule, by default 四捨五入 at 2 decimals.
        Try
            Dim strSyori As String
            Dim intketa As Integer
            strSyori = "四捨五入"
            intketa = 2

            If strKiso_IkkatuKubun.Length <> 0 Then
                Select Case strA006
                    Case "D"
                        Select Case intSyuukei
                            Case 0

                            Case 1

                            Case 2

                            Case 3

                            Case 4

                            Case 5

                        End Select
                    Case "H"
                End Select
            End If

            ' decTanka goes along so the rule that depends on price size can choose its decimals;
            ' an unmatched name keeps 四捨五入 at 2.
            Alias_Kansuu(strHasuuSyori, strSyori, intketa, decTanka)
            Return HasuSyori(strSyori, intketa, decTanka)
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region
#Region "別名関数"
    Function Alias_Kansuu(strHasuuSyori As String, ByRef strSyori As String, ByRef intketa As Integer, Optional decTanka As Decimal = 0) As Boolean
        ' Turns a Japanese rounding-rule name into a HasuSyori mode and decimal count. "小数第N位"
        ' names round at the Nth decimal and so keep N − 1 decimals. Names for amounts below 十円 to
        ' 万円 give -1 to -4, which rounds to tens up to ten-thousands. Names not listed leave
        ' strSyori and intketa as the caller set them, and the function always returns True.
        Try
            Select Case strHasuuSyori
                Case Is = "小数第１位四捨五入"
                    strSyori = "四捨五入"
                    intketa = 0
                Case Is = "小数第１位切り上げ"
                    strSyori = "切り上げ"
                    intketa = 0
                Case Is = "小数第１位切り捨て"
                    strSyori = "切り捨て"
                    intketa = 0
                Case Is = "小数第２位四捨五入"
                    strSyori = "四捨五入"
                    intketa = 1
                Case Is = "小数第２位切り上げ"
                    strSyori = "切り上げ"
                    intketa = 1
                Case Is = "小数第２位切り捨て"
                    strSyori = "切り捨て"
                    intketa = 1
                Case Is = "小数第３位四捨五入"
                    strSyori = "四捨五入"
                    intketa = 2
                Case Is = "小数第３位切り上げ"
                    strSyori = "切り上げ"
                    intketa = 2
                Case Is = "小数第３位切り捨て"
                    strSyori = "切り捨て"
                    intketa = 2
                Case Is = "小数第４位四捨五入"
                    strSyori = "四捨五入"
                    intketa = 3
                Case Is = "小数第４位切り上げ"
                    strSyori = "切り上げ"
                    intketa = 3
                Case Is = "小数第４位切り捨て"
                    strSyori = "切り捨て"
                    intketa = 3
                ' A negative count rounds left of the point: with -1, 1234 scales to 123.4 in
                ' HasuSyori, rounds to 123 and comes back as 1230.
                Case Is = "十円未満四捨五入"
                    strSyori = "四捨五入"
                    '２０１６．１０．１５ intketaが-1が正しい
                    intketa = -1
                Case Is = "十円未満切り上げ"
                    strSyori = "切り上げ"
                    intketa = -1
                Case Is = "十円未満切り捨て"
                    strSyori = "切り捨て"
                    intketa = -1
                Case Is = "百円未満四捨五入"
                    strSyori = "四捨五入"
                    intketa = -2
                Case Is = "百円未満切り上げ"
                    strSyori = "切り上げ"
                    intketa = -2
                Case Is = "百円未満切り捨て"
                    strSyori = "切り捨て"
                    intketa = -2
                Case Is = "千円未満四捨五入"
                    strSyori = "四捨五入"
                    intketa = -3
                Case Is = "千円未満切り上げ"
                    strSyori = "切り上げ"
                    intketa = -3
                Case Is = "千円未満切り捨て"
                    strSyori = "切り捨て"
                    intketa = -3
                Case Is = "万円未満四捨五入"
                    strSyori = "四捨五入"
                    intketa = -4
                Case Is = "万円未満切り上げ"
                    strSyori = "切り上げ"
                    intketa = -4
                Case Is = "万円未満切り捨て"
                    strSyori = "切り捨て"
                    intketa = -4
                Case Is = "港湾_数量"
                    strSyori = "四捨五入"
                    intketa = 2
                ' This rule depends on the price: 100 or more keeps 0 decimals, anything below
                ' keeps 1, both cutting.
                Case Is = "百円以上小数第１位切り捨て・百円未満小数第２位切り捨て"
                    If (decTanka >= 100) Then
                        strSyori = "切り捨て"
                        intketa = 0
                    Else
                        strSyori = "切り捨て"
                        intketa = 1
                    End If
            End Select
            Return True
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region
#Region "端数処理初期値"
    '
    Sub Hasuusyori_Syokiti(dicKeisan As Dictionary(Of String, String), ByRef decH有効桁 As Decimal, ByRef decH端数処理 As Decimal, ByRef decHマイナス端数処理 As Decimal, ByRef decM丸め桁 As Decimal, ByRef decM端数処理 As Decimal, ByRef decT端数処理 As Decimal)
        ' Copies the known calculation settings from dicKeisan into the ByRef variables. The keys
        ' keisan_2 to keisan_7 fill the M, H and T values. All other keys, including keisan_1 and
        ' keisan_8 to keisan_21, are ignored, and a missing key leaves the caller's value
        ' unchanged.
        Try
            For Each en As KeyValuePair(Of String, String) In dicKeisan
                ' Keys are lowercased first, so "KEISAN_2" and "keisan_2" both match. A value that
                ' CDec cannot read raises an InvalidCastException.
                Select Case (LCase(en.Key))
                    Case "keisan_1"

                    Case "keisan_2"
                        decM丸め桁 = CDec(en.Value)
                    Case "keisan_3"
                        decM端数処理 = CDec(en.Value)
                    Case "keisan_4"
                        decH端数処理 = CDec(en.Value)
                    Case "keisan_5"
                        decH有効桁 = CDec(en.Value)
                    Case "keisan_6"
                        decHマイナス端数処理 = CDec(en.Value)
                    Case "keisan_7"
                        decT端数処理 = CDec(en.Value)
                    Case "keisan_8"

                    Case "keisan_9"

                    Case "keisan_10"

                    Case "keisan_11"

                    Case "keisan_12"

                    Case "keisan_13"

                    Case "keisan_14"

                    Case "keisan_15"

                    Case "keisan_16"

                    Case "keisan_17"

                    Case "keisan_18"

                    Case "keisan_19"

                    Case "keisan_20"

                    Case "keisan_21"

                End Select

            Next

        Catch ex As Exception
            Throw
        End Try

    End Sub
#End Region
#Region "端数処理"
    Function HasuSyori(strSyori As String, intketa As Integer, objectSuti As Object) As Object
        ' Rounds to intketa decimal places by moving the point, rounding to a whole number by mode
        ' and moving it back. The value is scaled in its own type before Val, so Decimal 1.005 at
        ' 2 decimals becomes exactly 100.5 and 四捨五入 gives 1.01. The whole-number step works on
        ' Double, so the value comes back as a boxed Double. An unknown mode returns message text.
        Try
            '----------------------------------------------------------------------------------------------------
            '							有効な小数位以下調整
            objectSuti = CTypeDynamic(objectSuti * 10 ^ (intketa), objectSuti.GetType())
            '----------------------------------------------------------------------------------------------------
            '							各種処理方法による整数値への変換処理
            '----------------------------------------------------------------------------------------------------
            Select Case LCase(StrConv(strSyori, VbStrConv.Wide))
                Case Is = LCase(StrConv("四捨五入", VbStrConv.Wide))
                    ' 四捨五入 rounds halves away from zero: 0.125 at 2 decimals gives 13, which is
                    ' 0.13.
                    objectSuti = Math.Round(Val(objectSuti), 0, MidpointRounding.AwayFromZero)
                ' JIS四捨五入 rounds halves to the even neighbour: 0.125 at 2 decimals gives 12, which
                ' is 0.12, and 0.135 gives 0.14.
                Case Is = LCase(StrConv("JIS四捨五入", VbStrConv.Wide))
                    'JISの方法！
                    '-------------------------------------------------
                    objectSuti = Math.Round(Val(objectSuti), 0, MidpointRounding.ToEven)
                Case Is = LCase(StrConv("切り捨て", VbStrConv.Wide))
                    ' 切り捨て and 切り上げ use Floor and Ceiling, so they go toward negative and positive
                    ' infinity: -1.25 at 1 decimal cuts to -1.3.
                    objectSuti = Math.Floor(Val(objectSuti))
                Case Is = LCase(StrConv("切り上げ", VbStrConv.Wide))
                    objectSuti = Math.Ceiling(Val(objectSuti))
                ' The JIS forms work on the size and put the sign back, so they go toward and away
                ' from zero: -1.25 at 1 decimal gives -1.2 here.
                Case Is = LCase(StrConv("JIS切り捨て", VbStrConv.Wide))
                    objectSuti = Math.Floor(Math.Abs(Val(objectSuti))) * Math.Sign(Val(objectSuti))
                Case Is = LCase(StrConv("JIS切り上げ", VbStrConv.Wide))
                    objectSuti = Math.Ceiling(Math.Abs(Val(objectSuti))) * Math.Sign(Val(objectSuti))
                Case Is = LCase(StrConv("abs", VbStrConv.Wide))
                    objectSuti = Math.Abs(Val(objectSuti))
                ' This name is compared as written against the lowercased, widened request. The
                ' rule rounds the scaled value to the nearest half unit through Hasu_二捨三入七捨八入.
                Case Is = "二捨三入、七捨八入"
                    '-----------------------------------------------------------------------
                    ' ２０１１／４／１２
                    '-----------------------------------------------------------------------
                    objectSuti = Hasu_二捨三入七捨八入(Val(objectSuti))
                ' Unknown names return this message as the result, so callers that convert the
                ' result to a number will fail on it.
                Case Else
                    HasuSyori = "処理のキーワードが正しくありません。⇒" & strSyori
                    Exit Function
            End Select

            '----------------------------------------------------------------------------------------------------
            '							小数位以下桁数を元に戻す
            '----------------------------------------------------------------------------------------------------
            Return CTypeDynamic(objectSuti / 10 ^ (intketa), objectSuti.GetType())

        Catch
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Pads a number for fixed-width columns. The integer part with thousands separators is
    ''' right-aligned in intAtaiLength characters, and the fraction is padded with spaces to
    ''' intRightSpaces characters so points line up. Text that is not numeric comes back unchanged.
    ''' intSpace is the count of spaces placed in front before cutting and should be at least
    ''' intAtaiLength.
    ''' </summary>
    Public Function SyosyKetaHyoji(strAtai As String, intSpace As Integer, intAtaiLength As Integer, intRightSpaces As Integer) As String
        If IsNumeric(strAtai) Then
            If CDbl(strAtai) = 0 Then
                ' Zero is written as a single "0" followed by intRightSpaces + 1 spaces, blank
                ' where the point and decimals would be.
                strAtai = Right(Space(intSpace) & "0", intAtaiLength) & Space(intRightSpaces + 1)
            Else
                Dim strSyosy As String = ""
                For i = 1 To intRightSpaces
                    strSyosy += "#"
                Next
                ' One "#" per decimal drops trailing zeros in Format. 1234.5 with two places gives
                ' "1,234.5", which with intAtaiLength 8 becomes "   1,234" & "." & "5 ".
                strAtai = Format(CDec(strAtai), "#,###." & strSyosy)
                If Split(strAtai, ".").Count > 1 And intRightSpaces > 0 Then
                    ' Format writes values below 1 without a leading digit, as ".5" or "-.5", so
                    ' "0" or "-0" is put in front.
                    If Split(strAtai, ".")(0) = "" Then
                        strAtai = Right(Space(intSpace) & "0", intAtaiLength) & "." & (Split(strAtai, ".")(1) & Space(intRightSpaces)).Substring(0, intRightSpaces)
                    ElseIf Split(strAtai, ".")(0) = "-" Then
                        strAtai = Right(Space(intSpace) & "-0", intAtaiLength) & "." & (Split(strAtai, ".")(1) & Space(intRightSpaces)).Substring(0, intRightSpaces)
                    Else
                        strAtai = Right(Space(intSpace) & Split(strAtai, ".")(0), intAtaiLength) & "." & (Split(strAtai, ".")(1) & Space(intRightSpaces)).Substring(0, intRightSpaces)
                    End If
                Else
                    ' With no decimals kept, or a value that formats with no fraction, the point
                    ' is replaced by a space so the width matches rows that have one.
                    If Split(strAtai, ".")(0) = "" Then
                        strAtai = Right(Space(intSpace) & "0", intAtaiLength) & Space(intRightSpaces + 1)
                    ElseIf Split(strAtai, ".")(0) = "-" Then
                        strAtai = Right(Space(intSpace) & "-0", intAtaiLength) & Space(intRightSpaces + 1)
                    Else
                        strAtai = Right(Space(intSpace) & Split(strAtai, ".")(0), intAtaiLength) & Space(intRightSpaces + 1)
                    End If
                End If
            End If
        End If

        Return strAtai
    End Function

    Function HasuSyori(strMode As String, strSyori As String, intYuukou As Integer, objectSuti As Object) As Object
        ' Rounds to intYuukou significant digits by turning that count into a decimal position and
        ' calling the positional HasuSyori. strMode is passed through unchanged. For 123.456 with
        ' 4 digits, the point is at character 4, so intketa = 4 - 4 + 1 = 1 and the result is
        ' 123.5.
        Try
            Dim intketa As Integer = 0
            '----------------------------------------------------------------------------------------------------
            '							有効な小数位以下桁数を求める
            If Val(objectSuti) < 0 Then
                '----------------------------------------------------------------------------------------------------
                If InStr(CStr(Val(objectSuti)), ".") > 0 Then
                    ' The minus sign shifts the point one character right, which the extra +1
                    ' makes up for.
                    intketa = intYuukou - InStr(CStr(Val(objectSuti)), ".") + 2
                Else
                    ' Integers longer than intYuukou get a negative position, so 123456 with 2
                    ' digits gives intketa -4 and rounds to 120000. Shorter integers keep position
                    ' 0.
                    If Len(CStr(Val(objectSuti))) - 1 > intYuukou Then
                        intketa = 0 - (Len(CStr(Val(objectSuti))) - 1 - intYuukou)
                    End If
                End If
            Else
                '----------------------------------------------------------------------------------------------------
                If InStr(CStr(Val(objectSuti)), ".") > 0 Then
                    ' For positive numbers with a point, intYuukou minus the count of integer
                    ' digits gives the decimals to keep.
                    intketa = intYuukou - InStr(CStr(Val(objectSuti)), ".") + 1
                Else
                    If Len(CStr(Val(objectSuti))) > intYuukou Then
                        intketa = 0 - (Len(CStr(Val(objectSuti))) - intYuukou)
                    End If
                End If
            End If
            ' Below 1 the zeros after the point are not significant: 0.05 with 2 gives intketa 3.
            If Fix(Val(objectSuti)) = 0 AndAlso InStr(CStr(Val(objectSuti)), ".") > 0 Then
                ' The zeros right after the point are counted and added to intYuukou. -0.00123
                ' with 2 digits has two such zeros, so intketa becomes 4 and 四捨五入 gives -0.0012.
                Dim str小数部 As String = Mid(CStr(Val(objectSuti)), InStr(CStr(Val(objectSuti)), ".") + 1)
                intketa = intYuukou + str小数部.Length - str小数部.TrimStart("0"c).Length
            End If
            '----------------------------------------------------------------------------------------------------
            Return HasuSyori(strSyori, intketa, objectSuti)
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Counts the characters up to the last non-zero character in the value's Decimal text, then
    ''' subtracts every point and minus sign. So "-12.30" gives 5 - 2 = 3, "1200" gives 2, and
    ''' "0.05" gives 4 - 1 = 3, because zeros before the first non-zero digit are counted. Text that
    ''' is not numeric gives 0.
    ''' </summary>
    Function CalcYukoketa(strSuti As String) As Integer
        Dim intYukoketa As Integer = 0  '有効数字
        Dim intWkyokoketa As Integer = 0 '有効数字計算用
        Dim decSuti As Decimal = 0      '数値型

        '===============================================================
        '数値確認
        '===============================================================
        If IsNumeric(strSuti) Then
            decSuti = CDec(strSuti)
        Else
            Return 0
        End If
        '===============================================================
        For i01 As Integer = 0 To decSuti.ToString.Length - 1
            ' The last non-zero character wins, so trailing zeros, after the point or in the
            ' integer part, never add to the count.
            If decSuti.ToString.Substring(i01, 1) <> "0" Then intYukoketa = i01 + 1

            If decSuti.ToString.Substring(i01, 1) = "." Then intWkyokoketa += 1
            If decSuti.ToString.Substring(i01, 1) = "-" Then intWkyokoketa += 1
        Next i01

        Return intYukoketa - intWkyokoketa
    End Function
    ''' <summary>
    ''' Counts the digits before the point in the value's Decimal text, skipping the minus sign:
    ''' "-123.45" gives 3 and "0.5" gives 1 for its leading zero. Text that is not numeric gives 0.
    ''' </summary>
    Function CalcSeisuuKeta(strSuti As String) As Integer
        Try
            Dim intSeisuuKeta As Integer = 0    '整数部桁数

            Dim decSuti As Decimal = 0      '数値型
            '===============================================================
            '数値確認
            '===============================================================
            If IsNumeric(strSuti) Then
                decSuti = CDec(strSuti)
            Else
                Return 0
            End If
            '===============================================================

            For i01 As Integer = 0 To decSuti.ToString.Length - 1
                If decSuti.ToString.Substring(i01, 1) = "." Then
                    Exit For
                End If

                ' Only the characters 0 to 9 are counted, so the minus sign and anything else
                ' before the point are skipped.
                If "0123456789".IndexOf(decSuti.ToString.Substring(i01, 1)) >= 0 Then
                    intSeisuuKeta += 1
                End If
            Next i01

            Return intSeisuuKeta
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region


    ''' <summary>
    ''' Reads the list of forbidden characters from strPath as Shift_JIS text. Returns True as soon
    ''' as any character of strTxt appears anywhere in that text. The whole file counts, its line
    ''' breaks included, so a CR or LF in strTxt matches a file of several lines. An empty file
    ''' gives False, and a missing file raises an exception.
    ''' </summary>
    Function ProhibitCheck(strTxt As String, strPath As String) As Boolean
        Try
            Dim agSta As Long
            Dim strMozi As String
            Dim strInputText As String
            ProhibitCheck = False
            strInputText = Nothing

            '禁則文字読込
            Using stf As New StreamReader(strPath, System.Text.Encoding.GetEncoding("shift_jis"))
                ' The file is read again on every call; nothing is cached between checks.
                strInputText = stf.ReadToEnd()
            End Using
            '禁則文字チェック
            If Len(strInputText) > 0 Then
                ' Mid is 1-based, so the loop runs from 1 to the length, one character per step.
                For agSta = 1 To Len(strTxt)
                    strMozi = Mid(strTxt, agSta, 1)
                    If InStr(strInputText, strMozi) > 0 Then
                        ProhibitCheck = True
                        Exit For
                    End If
                Next agSta
            End If
            Return ProhibitCheck
        Catch
            Throw
        End Try

    End Function
#Region "Tag内文字置換"
    ''' <summary>
    ''' Replaces each tag in strMojiretu that matches strOrg with a CRLF. strOrg must start with
    ''' "&lt;" and end with "&gt;"; its spaces are removed first. While scanning, only characters
    ''' that occur in strOrg's inner text are collected, after lowercasing, so "&lt;br&gt;" also
    ''' matches "&lt;BR&gt;" and "&lt;b r&gt;". strOrg's inner text must be in lowercase to match
    ''' anything.
    ''' </summary>
    Function Tag_MojiChikan(strMojiretu As String, strOrg As String, strDest As String) As String
        '=================================================================
        ' 置換元文字列から"<>"を取り除く
        '=================================================================
        Dim OutStr As String = strMojiretu '出力文字列
        Dim WkStr As String = ""
        Dim stPos As Integer = 0
        Dim i As Integer = 1

        ' Removing spaces from strOrg lets a pattern written as "< br >" work like "<br>".
        strOrg = Replace(strOrg, " ", "")

        ' A pattern not wrapped in angle brackets stops in an attached debugger; scanning then
        ' goes on with the pattern as given.
        If Left(strOrg, 1) <> "<" Or Right(strOrg, 1) <> ">" Then
            Debugger.Break()
        End If
        Do While i <= Len(OutStr)
            '====================================================================================================
            ' スタート位置探索
            '====================================================================================================
            If Mid(OutStr, i, 1) = Left(strOrg, 1) Then
                ' A new "<" restarts the collected text and remembers where the possible tag
                ' begins.
                WkStr = Left(strOrg, 1)
                stPos = i
            End If
            '====================================================================================================
            ' 終了位置探索
            '====================================================================================================
            If stPos > 0 Then
                ' The inner-text test uses InStr on the pattern, so any collected character that
                ' occurs anywhere in it is kept, whatever its order; "<rb>" collects "<rb", which
                ' does not equal "<br" and is left alone.
                If InStr(Mid(strOrg, 2, Len(strOrg) - 2), LCase(Mid(OutStr, i, 1))) <> 0 Then
                    WkStr = WkStr & LCase(Mid(OutStr, i, 1))
                End If
            End If
            If Mid(OutStr, i, 1) = Right(strOrg, 1) Then
                ' The collected text includes the opening "<" but not ">", so it is compared with
                ' the pattern minus its last character.
                If WkStr = Left(strOrg, Len(strOrg) - 1) Then
                    ' The tag from its "<" through this ">" becomes one CRLF, so the string gets
                    ' shorter and the scan has to go back.
                    OutStr = Mid(OutStr, 1, stPos - 1) & vbCrLf & Mid(OutStr, i + 1)
                End If
                WkStr = ""
                If stPos > 0 Then
                    ' Scanning resumes just after the replaced tag's start position, which now
                    ' holds the LF of the inserted CRLF, so text after the tag is still examined.
                    i = stPos + 1
                Else
                    i += 1
                End If
                stPos = 0
            Else
                i += 1
            End If
        Loop

        Return OutStr
    End Function


    ''' <summary>
    ''' Replaces each character of strKinshiMoji with the character at the same place in
    ''' strChikanMoji, in order, changing the ByRef strMojiretu as well as returning it. The
    ''' replacements run one after another, so a replacement character that appears later in
    ''' strKinshiMoji is replaced again.
    ''' </summary>
    Function XmlKinshiMojiChikan(ByRef strMojiretu As String, strKinshiMoji As String, strChikanMoji As String) As String
        ' Unequal lengths only show a message box and the loop still runs. When strChikanMoji is
        ' shorter, Mid returns "" beyond its end, so the remaining forbidden characters are
        ' deleted.
        If strKinshiMoji.Length <> strChikanMoji.Length Then
            MessageBox.Show(" strKinshiMoji.Length <> strChikanMoji.Length 文字列の長さは等しくなければなりません。")
        End If
        For i = 1 To strKinshiMoji.Length
            ' Replace finds text exactly, so upper and lower case letters are separate entries.
            strMojiretu = Replace(strMojiretu, Mid(strKinshiMoji, i, 1), Mid(strChikanMoji, i, 1))
        Next
        Return strMojiretu
    End Function
    ''' <summary>
    ''' The fixed set turns comma, semicolon, colon, equals sign, backslash and slash into the
    ''' full-width characters given, the backslash becoming ￥, and changes the ByRef argument in
    ''' place.
    ''' </summary>
    Function XmlKinshiMojiChikan(ByRef strMojiretu As String) As String
        Dim strKinshiMoji As String = ",;:=\/"
        Dim strChikanMoji As String = "，；：＝￥／"
        XmlKinshiMojiChikan(strMojiretu, strKinshiMoji, strChikanMoji)
        Return strMojiretu
    End Function

#End Region
#Region "Function"
    ''' <summary>
    ''' Aggregates the first intHikisu entries of strHikisu by name: "max" and "min" compare as
    ''' text, as dates or by Val depending on strType; "ave" and "sum" add Val of every entry. An
    ''' unknown name returns "".
    ''' </summary>
    Function Function_Syukei(strSyori As String, ByRef strHikisu() As String, intHikisu As Integer, Optional strType As String = "文字") As String
        Dim i As Integer
        Dim strWork As String = ""
        Function_Syukei = ""
        Select Case strSyori
            Case Is = "max"
                For i = 0 To intHikisu - 1
                    Select Case strType
                        Case Is = "文字"
                            ' An empty work string means no value yet, so an empty entry is never
                            ' chosen and the next entry is taken without comparison.
                            If Len(strWork) = 0 Then
                                strWork = strHikisu(i)
                            Else
                                If strHikisu(i) > strWork Then
                                    strWork = strHikisu(i)
                                End If
                            End If
                        Case Is = "日付"
                            If Len(strWork) = 0 Then
                                strWork = strHikisu(i)
                            Else
                                If CDate(strHikisu(i)) > CDate(strWork) Then
                                    strWork = strHikisu(i)
                                End If
                            End If
                        Case Else
                            If Len(strWork) = 0 Then
                                strWork = strHikisu(i)
                            Else
                                If Val(strHikisu(i)) > Val(strWork) Then
                                    strWork = strHikisu(i)
                                End If
                            End If
                    End Select
                Next
                If Len(strWork) > 0 Then
                    Function_Syukei = strWork
                End If
            Case Is = "min"
                For i = 0 To intHikisu - 1
                    Select Case strType
                        Case Is = "文字"
                            If Len(strWork) = 0 Then
                                strWork = strHikisu(i)
                            Else
                                If strHikisu(i) < strWork Then
                                    strWork = strHikisu(i)
                                End If
                            End If
                        Case Is = "日付"
                            If Len(strWork) = 0 Then
                                strWork = strHikisu(i)
                            Else
                                If CDate(strHikisu(i)) < CDate(strWork) Then
                                    strWork = strHikisu(i)
                                End If
                            End If
                        Case Else
                            If Len(strWork) = 0 Then
                                strWork = strHikisu(i)
                            Else
                                If Val(strHikisu(i)) < Val(strWork) Then
                                    strWork = strHikisu(i)
                                End If
                            End If
                    End Select
                Next
                If Len(strWork) > 0 Then
                    Function_Syukei = strWork
                End If
            ' The running total is kept as general-format text between additions, so each step
            ' reads it back with Val.
            Case Is = "ave"
                For i = 0 To intHikisu - 1
                    strWork = Format(Val(strWork) + Val(strHikisu(i)), "")
                Next
                ' The total is divided by intHikisu. With 0 entries this is 0 / 0 as a Double,
                ' which formats as NaN instead of raising an error.
                Function_Syukei = Format(Val(strWork) / intHikisu, "")
            Case Is = "sum"
                For i = 0 To intHikisu - 1
                    strWork = Format(Val(strWork) + Val(strHikisu(i)), "")
                Next
                Function_Syukei = Format(strWork, "")
        End Select
    End Function

    ''' <summary>
    ''' Extracts month, day or year from the first entry as text, or with "歩掛年月日" gives the date
    ''' shifted for an April-start year. An unknown name returns "".
    ''' </summary>
    Function Function_Date(strSyori As String, ByRef strHikisu() As String, intHikisu As Integer) As String
        Dim strWork As String = ""

        Select Case strSyori
            Case "month"
                strWork = Format(Month(strHikisu(0)), "")
            Case "day"
                strWork = Format(DateAndTime.Day(strHikisu(0)), "")
            Case "year"
                strWork = Format(Year(strHikisu(0)), "")
            Case "歩掛年月日"
                ' A January-to-March date moves back one year and is written as yyyy/MM/dd; April
                ' onward is written unchanged. DateSerial rolls an invalid day forward, so
                ' February 29 moved to a year without it becomes March 1.
                If Month(strHikisu(0)) <= 3 Then
                    strWork = Format(DateSerial(Year(strHikisu(0)) - 1, Month(strHikisu(0)), DateAndTime.Day(strHikisu(0))), "yyyy/MM/dd")
                Else
                    strWork = Format(CDate(strHikisu(0)), "yyyy/MM/dd")
                End If
        End Select
        Return strWork
    End Function

    ''' <summary>
    ''' Runs a classic VB string function by its name on the text entries and returns the result as
    ''' text. An unknown name returns "". The entries needed by each name must exist in strHikisu,
    ''' or indexing fails.
    ''' </summary>
    Function Function_String(strSyori As String, ByRef strHikisu() As String, intHikisu As Integer) As String
        Dim intPos1 As Integer
        Dim intPos2 As Integer
        Dim strWork As String = ""

        Select Case strSyori
            Case Is = "format$"
                Select Case intHikisu
                    Case 1
                        ' The third and fourth entries, passed as numbers, are VB6.Format's
                        ' first-day-of-week and first-week-of-year settings.
                        strWork = VB6.Format(strHikisu(0))
                    Case 2
                        strWork = VB6.Format(strHikisu(0), strHikisu(1))
                    Case 3
                        strWork = VB6.Format(strHikisu(0), strHikisu(1), Val(strHikisu(2)))
                    Case 4
                        strWork = VB6.Format(strHikisu(0), strHikisu(1), Val(strHikisu(2)), Val(strHikisu(3)))
                End Select
            Case Is = "instr"
                ' Entry 0 is the 1-based start position. A start of 0 or less returns "0" instead
                ' of raising the error that InStr would raise.
                If Val(strHikisu(0)) > 0 Then
                    strWork = InStr(CInt(Val(strHikisu(0))), strHikisu(1), strHikisu(2))
                Else
                    strWork = "0"
                End If
            Case Is = "lcase$"
                strWork = LCase(strHikisu(0))
            Case Is = "left$"
                ' A negative length returns the whole text, while Right below has no such guard
                ' and raises an ArgumentException on a negative length.
                If Val(strHikisu(1)) < 0 Then
                    strWork = strHikisu(0)
                Else
                    strWork = Left(strHikisu(0), Val(strHikisu(1)))
                End If
            Case Is = "ltrim$"
                strWork = LTrim(strHikisu(0))
            Case Is = "mid$"
                Select Case intHikisu
                    Case 2
                        If Val(strHikisu(1)) < 1 Then
                            strWork = strHikisu(0)
                        Else
                            strWork = Mid(strHikisu(0), Val(strHikisu(1)))
                        End If
                    Case 3
                        If Val(strHikisu(1)) < 1 Or Val(strHikisu(2)) < 0 Then
                            strWork = strHikisu(0)
                        Else
                            strWork = Mid(strHikisu(0), Val(strHikisu(1)), Val(strHikisu(2)))
                        End If
                End Select
            Case Is = "right$"
                strWork = Right(strHikisu(0), Val(strHikisu(1)))
            Case Is = "rtrim$"
                strWork = RTrim(strHikisu(0))
            Case Is = "trim$"
                strWork = Trim(strHikisu(0))
            Case Is = "ucase$"
                strWork = UCase(strHikisu(0))
            Case Is = "val"
                strWork = Format(Val(strHikisu(0)), "")
            Case Is = "len"
                strWork = Format(Len(strHikisu(0)), "")
            Case Is = "str$"
                ' Str puts a leading space in front of non-negative numbers, so 5 becomes " 5".
                strWork = Str(Val(strHikisu(0)))
            '取り消し("文字列","消したい文字列","消したい文字列まで")
            Case Is = "取り消し"
                ' Removes every span that starts with entry 1 and ends with the next entry 2 after
                ' it. With no entry 2, or none after the start, everything from entry 1 to the end
                ' is cut. "ab[x]cd[y]e" with "[" and "]" becomes "abcd[y]e", then "abcde".
                If Len(strHikisu(0)) > 0 Then
                    strWork = strHikisu(0)
                    If Len(strHikisu(1)) > 0 Then
                        While InStr(strWork, strHikisu(1))
                            ' Each pass searches from the beginning again, and the loop ends when
                            ' entry 1 no longer occurs.
                            intPos1 = InStr(strWork, strHikisu(1))
                            If Len(strHikisu(2)) = 0 Then
                                intPos2 = 0
                            Else
                                intPos2 = InStr(Mid(strWork, intPos1), strHikisu(2))
                            End If
                            If intPos2 = 0 Then   '次が無い場合
                                strWork = Left(strWork, intPos1 - 1)
                                Exit While
                            Else
                                ' intPos2 counts from the start of entry 1, so skipping Len(entry
                                ' 2) characters past intPos1 and then intPos2 - 1 more lands just
                                ' after the closing entry 2.
                                strWork = Left(strWork, intPos1 - 1) & Mid(Mid(strWork, Len(strHikisu(2)) + intPos1), intPos2)
                            End If
                        End While
                    End If
                End If
        End Select

        Return strWork
    End Function

    ''' <summary>
    ''' Runs a math function by name on Val of the entries and returns general-format text. It also
    ''' handles significant-digit rounding and range checks. An unknown name returns "".
    ''' </summary>
    Function Function_Calculation(strSyori As String, ByRef strHikisu() As String, intHikisu As Integer) As String
        Dim strWork As String = ""

        Select Case strSyori
            Case Is = "abs"
                strWork = Format(System.Math.Abs(Val(strHikisu(0))), "")
            Case Is = "atn"
                strWork = Format(System.Math.Atan(Val(strHikisu(0))), "")
            Case Is = "cos"
                strWork = Format(System.Math.Cos(Val(strHikisu(0))), "")
            Case Is = "exp"
                strWork = Format(System.Math.Exp(Val(strHikisu(0))), "")
            Case Is = "fix"
                strWork = Format(Fix(Val(strHikisu(0))), "")
            Case Is = "int"
                ' Int takes the floor, so -1.5 gives -2, while "fix" above gives -1.
                strWork = Format(Int(Format(Val(strHikisu(0)), "")), "")
            Case Is = "log"
                ' A value of zero or below returns "0" instead of the NaN or negative infinity
                ' that Math.Log gives.
                If Val(strHikisu(0)) > 0 Then
                    strWork = Format(System.Math.Log(Val(strHikisu(0))), "")
                Else
                    strWork = "0"
                End If
            Case Is = "rnd"
                ' Rnd repeats the same number for a given negative argument and returns the
                ' previous number for 0. The absolute value keeps the text positive.
                strWork = Format(System.Math.Abs(Rnd(CSng(strHikisu(0)))), "")
            Case Is = "sgn"
                strWork = Format(System.Math.Sign(Val(strHikisu(0))), "")
            Case Is = "sin"
                strWork = Format(System.Math.Sin(Val(strHikisu(0))), "")
            Case Is = "sqr"
                strWork = Format(System.Math.Sqrt(Val(strHikisu(0))), "")
            Case Is = "tan"
                strWork = Format(System.Math.Tan(Val(strHikisu(0))), "")
            ' Entries: 0 the value, 1 the count of significant digits, 2 the mode name, 3 an
            ' optional "小数位処理" flag. An invalid mode or flag shows a message box and falls back to
            ' 四捨五入 and no flag. A count of 0 or less returns "".
            Case Is = "有効桁"
                If Len(strHikisu(3)) > 0 Then
                    Select Case strHikisu(3)
                        Case Is = "小数位処理"
                        Case Else
                            Beep()
                            MsgBox("関数 " & strSyori & "は小数位処理が不正です。", MsgBoxStyle.Information, "確認")
                            strHikisu(3) = ""
                    End Select
                End If
                ' The mode name becomes the fraction added before Int: 0.9 rounds up, 0.0 cuts,
                ' 0.5 rounds. The converted value is written back into the ByRef array.
                If Len(strHikisu(2)) > 0 Then
                    Select Case strHikisu(2)
                        Case Is = "切り上げ"
                            strHikisu(2) = "0.9"
                        Case Is = "切り捨て"
                            strHikisu(2) = "0.0"
                        Case Is = "四捨五入"
                            strHikisu(2) = "0.5"
                        Case Else
                            Beep()
                            MsgBox("関数 " & strSyori & "は端数処理が不正です。", MsgBoxStyle.Information, "確認")
                            strHikisu(2) = "0.5"
                    End Select
                Else
                    strHikisu(2) = "0.5"
                End If
                If Val(strHikisu(1)) > 0 Then
                    If Val(strHikisu(0)) <> 0 Then
                        ' With the flag set and a value below 10 to the power of the digit count,
                        ' the value is simply rounded to a whole number by adding the fraction and
                        ' taking Int.
                        If Len(strHikisu(3)) > 0 And Val(strHikisu(0)) < 10 ^ Val(strHikisu(1)) Then
                            strWork = Format(Int(Format((Val(strHikisu(0)) + Val(strHikisu(2))), "")), "")
                        Else
                            ' The scale keeps the requested significant digits and is written into
                            ' entry 3 of the caller's array. 1234.5 with 2 digits gives 10^(2 - 1
                            ' - 3) = 0.01, then Int(12.345 + 0.5) / 0.01 = 1200.
                            strHikisu(3) = Format(10 ^ (Val(strHikisu(1)) - 1 - Int(Val(Math.Log(Val(Math.Abs(Val(strHikisu(0))))) / Math.Log(10)))), "")
                            strWork = _
                                Format(Int(Format((Val(strHikisu(0)) * Val(strHikisu(3)) + Val(strHikisu(2))), "")) / Val(strHikisu(3)), "")
                        End If
                    Else
                        strWork = "0"
                    End If
                End If
            ' Clamps entry 0 between entry 2 (lower) and entry 1 (upper), skipping an empty limit.
            ' The lower check runs last, so it wins when the limits cross.
            Case Is = "上下限ﾁｪｯｸ"
                strWork = strHikisu(0)
                If Len(strHikisu(1)) > 0 Then
                    If Val(strHikisu(0)) > Val(strHikisu(1)) Then
                        strWork = strHikisu(1)
                    End If
                End If
                If Len(strHikisu(2)) > 0 Then
                    If Val(strHikisu(0)) < Val(strHikisu(2)) Then
                        strWork = strHikisu(2)
                    End If
                End If
            ' Returns entry 3 normally, entry 4 when entry 0 is above the upper limit in entry 1,
            ' and entry 5 when it is below the lower limit in entry 2. strHikisu needs six
            ' entries.
            Case Is = "上下限ﾁｪｯｸ出力"
                strWork = strHikisu(3)
                If Len(strHikisu(1)) > 0 Then
                    If Val(strHikisu(0)) > Val(strHikisu(1)) Then
                        strWork = strHikisu(4)
                    End If
                End If
                If Len(strHikisu(2)) > 0 Then
                    If Val(strHikisu(0)) < Val(strHikisu(2)) Then
                        strWork = strHikisu(5)
                    End If
                End If
        End Select

        Return strWork
    End Function

    ''' <summary>
    ''' Rounds a value to the nearest half unit by its first decimal: 0 to 2 go down to the whole
    ''' number, 3 to 7 go to .5, and 8 or 9 go up to the next whole number. The sign is applied to
    ''' the size, so 1.27 gives 1.0, 1.34 gives 1.5, 1.82 gives 2.0 and -1.34 gives -1.5. Inside
    ''' HasuSyori the value is already scaled, so intketa decides which decimal acts as the first.
    ''' </summary>
    Private Function Hasu_二捨三入七捨八入(value As Double) As Double
        Dim wkNum As Double = value * 10
        ' Only the first decimal digit of the size is used; 1.29 has a first decimal of 2 and goes
        ' down to 1.
        Dim hasu As Double = Int(Math.Abs(value * 10)) Mod 10

        ' Below 3 the value is cut toward zero, using Int of the size and putting the sign back.
        If hasu < 3 Then
            If (value < 0) Then
                wkNum = -Int(-value)
            Else
                wkNum = Int(value)
            End If
        ElseIf hasu < 8 Then
            ' From 3 to 7 the value becomes the whole part plus one half, keeping its sign.
            If (value < 0) Then
                wkNum = -(Int(-value) + 0.5)
            Else
                wkNum = Int(value) + 0.5
            End If
        ElseIf hasu < 10 Then
            If (value < 0) Then
                wkNum = -Int(-value + 1)
            Else
                wkNum = Int(value + 1)
            End If
        Else
            wkNum = value
        End If
        Return wkNum
    End Function
#End Region

End Class
End Namespace
