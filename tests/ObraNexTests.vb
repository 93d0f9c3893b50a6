Imports System.Diagnostics
Imports System.IO
Imports Xunit

''' <summary>
''' Checks the ObraNex calculator. It does arithmetic on decimal text, applies rounding rules named
''' in Japanese to text, Double and Decimal values, and converts units. It also formats dates,
''' Japanese eras and fiscal years, counts and aligns digits, checks and replaces text, and runs
''' formula functions over text arguments. Unknown method names come back as a message string or an
''' empty or zero result rather than an exception. Several methods also rewrite their ByRef or array
''' arguments.
''' </summary>
Public Class ObraNexTests

    ''' <summary>
    ''' xUnit creates a new class instance for each fact, so each test gets its own calculator.
    ''' </summary>
    Private ReadOnly _calc As New ObraNex.ObraNex

    <Fact>
    Public Sub AddsDecimalStrings()
        ' The last argument is the number of decimal places kept in the text: 999.99 + 0.11 =
        ' 1000.10, shown as "1000.1" with one place.
        Assert.Equal("3.75", _calc.cal_足算("1.25", "2.5", 2))
        Assert.Equal("1000.1", _calc.cal_足算("999.99", "0.11", 1))
        ' With zero places the result still ends in a decimal point: 12 + 30 gives "42.".
        Assert.Equal("42.", _calc.cal_足算("12", "30", 0))
        Assert.Equal("-3.75", _calc.cal_足算("-1.25", "-2.5", 2))
        ' Mixed signs are handled: 1.5 + (-0.25) gives 1.25.
        Assert.Equal("1.25", _calc.cal_足算("1.5", "-0.25", 2))
    End Sub

    <Fact>
    Public Sub SubtractsMultipliesAndDividesDecimalStrings()
        Assert.Equal("-1.25", _calc.cal_減算("1.25", "2.5", 2))
        Assert.Equal("0.01", _calc.cal_減算("1.00", "0.99", 2))
        Assert.Equal("3.125", _calc.cal_乗算("1.25", "2.5", 3))
        Assert.Equal("-6.", _calc.cal_乗算("-2", "3", 0))
        ' Division is compared as a Decimal because only its value is pinned, not its exact text.
        Assert.Equal(6D, CDec(_calc.cal_除算("1.5", "0.25", 3)))
    End Sub

    <Fact>
    Public Sub DecimalTextIsRoundedByMethod()
        Assert.Equal("1.23", _calc.cal_端数処理("切り捨て", "1.239", 2))
        Assert.Equal("1.24", _calc.cal_端数処理("切り上げ", "1.231", 2))
        ' 切り上げ only rounds up when a nonzero digit lies past the kept places: "1.230" stays 1.23,
        ' while "1.2301" becomes 1.24.
        Assert.Equal("1.23", _calc.cal_端数処理("切り上げ", "1.230", 2))
        Assert.Equal("1.24", _calc.cal_端数処理("切り上げ", "1.2301", 2))
        ' JIS四捨五入 rounds halves to the even neighbour, and its name is matched without regard to
        ' case: 0.015 and 0.025 both give 0.02, and 2.5 gives "2." while 3.5 gives "4.".
        Assert.Equal("0.02", _calc.cal_端数処理("jis四捨五入", "0.015", 2))
        Assert.Equal("0.02", _calc.cal_端数処理("JIS四捨五入", "0.025", 2))
        Assert.Equal("0.03", _calc.cal_端数処理("JIS四捨五入", "0.026", 2))
        Assert.Equal("-0.03", _calc.cal_端数処理("JIS四捨五入", "-0.026", 2))
        ' On negative values 切り上げ moves away from zero: -1.231 becomes -1.24.
        Assert.Equal("-1.24", _calc.cal_端数処理("切り上げ", "-1.231", 2))
        Assert.Equal({"3.", "2.", "4."}, {"2.6", "2.5", "3.5"}.Select(Function(v) _calc.cal_端数処理("JIS四捨五入", v, 0)).ToArray())
        ' A value with no decimal point comes back unchanged rather than padded to two places.
        Assert.Equal("12", _calc.cal_端数処理("切り捨て", "12", 2))
        ' An unknown method and a negative digit count each return a Japanese message string
        ' instead of throwing.
        Assert.StartsWith("指定の処理は未作製です", _calc.cal_端数処理("unknown", "1.5", 0))
        Assert.StartsWith("整数部の処理は未作製です", _calc.cal_端数処理("切り捨て", "1.5", -1))
    End Sub

    <Fact>
    Public Sub UnitsConvertBetweenListedPairs()
        Dim value As String = ""
        ' The first argument is the target unit and the fourth the source, with full-width and
        ' case differences ignored: 150 ｃｍ gives 1.5 m, and 2 t gives 2000 KG.
        Assert.True(_calc.単位変換(value, "m", "150", "ｃｍ"))
        Assert.Equal("1.5", value)
        Assert.True(_calc.単位変換(value, "KG", "2", "t"))
        Assert.Equal("2000", value)
        ' Converting a unit to itself, or converting non-numeric text, returns False.
        Assert.False(_calc.単位変換(value, "m", "1", "m"))
        Assert.False(_calc.単位変換(value, "m", "abc", "cm"))
    End Sub

    <Fact>
    Public Sub DatesAndNumbersAreFormatted()
        Dim kind As String = ""
        Dim text As String = _calc.Windows和暦_西暦対応(kind, "2020/4/1")
        ' The output follows the machine's calendar setting, so either the Western form or the era
        ' form "R2" is accepted.
        Assert.True(kind = "西暦" AndAlso text = "2020/4/1" OrElse kind = "和暦" AndAlso text = "R2/4/1")
        Assert.Equal("2020年度", _calc.Date_Time("西暦年度", "2020/04/01"))
        ' Fiscal years begin in April, so 2020/02/10 falls in fiscal 2019.
        Assert.Equal("2019年度", _calc.Date_Time("西暦年度", "2020/02/10"))
        Assert.Equal("令和元年", _calc.Date_Time("ggyy年", "2019/06/01"))
        ' Text that cannot be parsed as a date is returned unchanged.
        Assert.Equal("not a date", _calc.Date_Time("yyyy", "not a date"))
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' The era forms need the ja-JP culture; the Finally block restores the thread's previous
        ' culture so later code is unaffected.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("ja-JP")
        Try
            Assert.Equal("令和02年度", _calc.Date_Time("和暦年度", "2020/04/01"))
            Assert.Equal("平成29年度", _calc.Date_Time("和暦年度", "2018/03/31"))
            Dim value As String = "2020/02/10"
            ' 日付文字列 rewrites value in place: 2020/02/10 belongs to fiscal 2019, which is the first
            ' Reiwa year and is shown as 元年度.
            Assert.True(New ObraNex.SybeNorData().日付文字列("和暦年度", value))
            Assert.Equal("令和元年度", value)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try

        Assert.Equal("1,234円", _calc.StrSuti("円", 1234))
        ' D5 pads after the sign and keeps only the last five digits of a longer number (1234567
        ' gives "34567"). It truncates 123.9 to 123. A composite format rounds the text "1234.5"
        ' to "1,235", and empty input yields Nothing.
        Assert.Equal("00042", _calc.StrSuti("D5", 42))
        Assert.Equal("-00042", _calc.StrSuti("D5", -42))
        Assert.Equal("34567", _calc.StrSuti("D5", 1234567))
        Assert.Equal("00123", _calc.StrSuti("D5", 123.9))
        Assert.Equal("1,235", _calc.StrSuti("{0:#,0}", "1234.5"))
        Assert.Null(_calc.StrSuti("D5", ""))
    End Sub

    <Fact>
    Public Sub DoublesAreRoundedByMethod()
        ' ToRoundUp moves away from zero at the given place, but a value already on that place,
        ' such as 1.5 or 1.1, is not pushed up by binary representation error.
        Assert.Equal(1.24, _calc.ToRoundUp(1.231, 2))
        Assert.Equal(-1.24, _calc.ToRoundUp(-1.231, 2))
        Assert.Equal(1.5, _calc.ToRoundUp(1.5, 1))
        Assert.Equal(1.1, _calc.ToRoundUp(1.1, 2))
        Assert.Equal(0.29, _calc.ToRoundDown(0.29, 2))
        ' ToHalfAdjust gives 1.01 for 1.005 despite its inexact binary form, and rounds halves
        ' away from zero: 2.5 gives 3 and -2.5 gives -3.
        Assert.Equal(1.01, _calc.ToHalfAdjust(1.005, 2))
        ' ToRoundDown truncates toward zero on both signs.
        Assert.Equal(-1.23, _calc.ToRoundDown(-1.239, 2))
        Assert.Equal(1.23, _calc.ToRoundDown(1.239, 2))
        Assert.Equal(3.0, _calc.ToHalfAdjust(2.5, 0))
        Assert.Equal(-3.0, _calc.ToHalfAdjust(-2.5, 0))
        ' The third argument of Kuraisage sets how far the fraction is lifted before cutting: 0.9
        ' turns 1.231 into 1.24, 0 truncates 1.239 to 1.23, and 0.5 turns 1.235 into 1.24.
        Assert.Equal(1.24, _calc.Kuraisage(1.231, 2, 0.9D))
        Assert.Equal(1.23, _calc.Kuraisage(1.239, 2, 0D))
        Assert.Equal(1.24, _calc.Kuraisage(1.235, 2, 0.5D))
        Assert.Equal(0.0, _calc.Kuraisage(1.235, 2, 0.3D))
    End Sub

    <Fact>
    Public Sub FractionRulesApplyByNameAndDigits()
        ' 位止め with 0.5 rounds by magnitude on negatives (-1.234 gives -1.23, -1.236 gives -1.24),
        ' while 0.9 lifts 1.231 to 1.24. 有効桁 keeps four significant digits of 123.456, giving
        ' 123.5, and any other name returns 0.
        Assert.Equal(-1.23D, _calc.Hsusyori_Keisan("位止め", 2, 0.5D, 0, -1.234D))
        Assert.Equal(-1.24D, _calc.Hsusyori_Keisan("位止め", 2, 0.5D, 0, -1.236D))
        Assert.Equal(1.24D, _calc.Hsusyori_Keisan("位止め", 2, 0.9D, 1, 1.231D))
        Assert.Equal(123.5D, _calc.Hsusyori_Keisan("有効桁", 4, 0.5D, 1, 123.456D))
        Assert.Equal(0D, _calc.Hsusyori_Keisan("other", 4, 0.5D, 1, 123.456D))
        ' A zero third argument gives 0 instead of a division error; dividing 1 by 3 gives 0.3333.
        Assert.Equal(0D, _calc.SuuryouHsusyori_Keisan(0, "", 0D, 100D))
        Assert.Equal(0.3333D, _calc.SuuryouHsusyori_Keisan(0, "", 3D, 1D))
        ' With an empty rule the price 12.345 rounds to 12.35; named rules truncate at the second
        ' decimal place or round up to the next ten yen (1231 gives 1240).
        Assert.Equal(12.35D, _calc.TankaHsusyori_Keisan("", 12.345D))
        Assert.Equal(12.3D, _calc.TankaHsusyori_Keisan("小数第２位切り捨て", 12.345D))
        Assert.Equal(1240D, _calc.TankaHsusyori_Keisan("十円未満切り上げ", 1231D))

        Dim method As String = "x"
        Dim digits As Integer = 9
        ' Alias_Kansuu resolves a rule name into a method and a digit count through its ByRef
        ' arguments, and the amount 150 selects the branch for one hundred yen or more.
        Assert.True(_calc.Alias_Kansuu("百円以上小数第１位切り捨て・百円未満小数第２位切り捨て", method, digits, 150D))
        Assert.Equal(("切り捨て", 0), (method, digits))
        Assert.True(_calc.Alias_Kansuu("万円未満四捨五入", method, digits))
        Assert.Equal(("四捨五入", -4), (method, digits))
        ' An unknown rule still returns True and leaves both outputs as they were.
        Assert.True(_calc.Alias_Kansuu("no such rule", method, digits))
        Assert.Equal(("四捨五入", -4), (method, digits))

        ' Dictionary keys are matched regardless of case. h有効桁 keeps the 7 it came in with because
        ' no key targets it, while KEISAN_2, keisan_4 and keisan_7 fill m丸め, h端数 and t端数.
        Dim h有効桁 As Decimal = 7, h端数 As Decimal, hマイナス As Decimal, m丸め As Decimal, m端数 As Decimal, t端数 As Decimal
        _calc.Hasuusyori_Syokiti(New Dictionary(Of String, String) From {{"KEISAN_2", "3"}, {"keisan_4", "0.9"}, {"keisan_7", "0.5"}}, h有効桁, h端数, hマイナス, m丸め, m端数, t端数)
        Assert.Equal((7D, 0.9D, 0D, 3D, 0D, 0.5D), (h有効桁, h端数, hマイナス, m丸め, m端数, t端数))
    End Sub

    <Fact>
    Public Sub QuantitiesAreDividedAndRoundedByMode()
        ' A zero in either of the first two arguments gives 0.
        Assert.Equal(0D, _calc.Santeitani_Keisan(0D, 5D, 40.5D, 0, 0, 0, 0, 0))
        Assert.Equal(0D, _calc.Santeitani_Keisan(5D, 0D, 40.5D, 0, 0, 0, 0, 0))
        Assert.Equal(1D, _calc.Santeitani_Keisan(10D, 5D, 40.5D, 0, 0, 0, 0, 1))
        ' The third argument selects the rounding: 40.5 keeps two places (12.3456 gives 12.35) and
        ' 30.5 keeps one (12.3). With 50.5 and a fourth argument of 3, 12345.6 gives 12300 and
        ' 123.45 gives 123.
        Assert.Equal(12.35D, _calc.Santeitani_Keisan(1D, 12.3456D, 40.5D, 0, 0, 0, 0, 0))
        Assert.Equal(-12.35D, _calc.Santeitani_Keisan(1D, -12.3456D, 40.5D, 0, 1, 0, 0, 0))
        Assert.Equal(12.3D, _calc.Santeitani_Keisan(1D, 12.3456D, 30.5D, 0, 0, 0, 0, 0))
        Assert.Equal(12300D, _calc.Santeitani_Keisan(1D, 12345.6D, 50.5D, 3, 0, 0, 0, 0))
        Assert.Equal(12D, _calc.Santeitani_Keisan(1D, 12.34D, 50.5D, 4, 0, 0, 0, 0))
        Assert.Equal(12D, _calc.Santeitani_Keisan(1D, 12.5D, 100D, 0, 0, 0, 0, 0))
        ' With 100 as the third argument, 12.5 gives 12, and setting the sixth argument to 1 does
        ' not change that result.
        Assert.Equal(_calc.Santeitani_Keisan(1D, 12.5D, 100D, 0, 0, 1, 0, 0), _calc.Santeitani_Keisan(1D, 12.5D, 100D, 0, 0, 0, 0, 0))
        Assert.Equal(123D, _calc.Santeitani_Keisan(1D, 123.45D, 50.5D, 3, 0, 0, 0, 0))
    End Sub

    <Fact>
    Public Sub HasuSyoriRoundsAtDigitsOrSignificantDigits()
        ' A negative digit count rounds to the left of the point: -1 turns 1234 into 1230.
        Assert.Equal(1230.0, _calc.HasuSyori("四捨五入", -1, 1234.0))
        Assert.Equal(0.38, _calc.HasuSyori("四捨五入", 2, 0.375))
        ' Plain 切り捨て and 切り上げ move toward negative and positive infinity respectively, while the
        ' JIS variants move toward and away from zero: -1.234 gives -1.24 plain but -1.23 JIS.
        Assert.Equal(-1.24, _calc.HasuSyori("切り捨て", 2, -1.234))
        Assert.Equal(-1.23, _calc.HasuSyori("JIS切り捨て", 2, -1.234))
        Assert.Equal(-1.23, _calc.HasuSyori("切り上げ", 2, -1.231))
        Assert.Equal(-1.24, _calc.HasuSyori("JIS切り上げ", 2, -1.231))
        ' The result snaps to halves of the kept place, judged by the next digit: 2 or less drops
        ' (1.27 gives 1.0), 3 to 7 gives the half (1.23 gives 1.25, -1.3 gives -1.5), and 8 or
        ' more rounds up (1.8 gives 2.0).
        Assert.Equal(1.25, _calc.HasuSyori("二捨三入、七捨八入", 1, 1.23))
        Assert.Equal(1.0, _calc.HasuSyori("二捨三入、七捨八入", 0, 1.27))
        Assert.Equal(-1.5, _calc.HasuSyori("二捨三入、七捨八入", 0, -1.3))
        Assert.Equal(2.0, _calc.HasuSyori("二捨三入、七捨八入", 0, 1.8))
        ' An unknown method returns a String message rather than a number.
        Assert.IsType(Of String)(_calc.HasuSyori("unknown", 0, 1.5))
        ' This overload counts significant digits, whatever the magnitude or sign: 123.456 to four
        ' gives 123.5, 12345 to two gives 12000, and 0.0456 to two gives 0.046.
        Assert.Equal(123.5, _calc.HasuSyori("", "四捨五入", 4, 123.456))
        Assert.Equal(12000.0, _calc.HasuSyori("", "四捨五入", 2, 12345.0))
        Assert.Equal(-12000.0, _calc.HasuSyori("", "四捨五入", 2, -12345.0))
        Assert.Equal(0.046, _calc.HasuSyori("", "四捨五入", 2, 0.0456))
        Assert.Equal(-0.046, _calc.HasuSyori("", "四捨五入", 2, -0.0456))
    End Sub

    <Fact>
    Public Sub DigitsAreCountedAndAligned()
        ' The number is grouped with commas and padded so its decimals line up in the given
        ' widths. Text that is not numeric is returned as is, and zero leaves the decimal columns
        ' blank.
        Assert.Equal("   1,234.5 ", _calc.SyosyKetaHyoji("1234.5", 10, 8, 2))
        Assert.Equal("abc", _calc.SyosyKetaHyoji("abc", 10, 8, 2))
        Assert.Equal("       0   ", _calc.SyosyKetaHyoji("0", 10, 8, 2))
        ' Significant digits ignore the sign and trailing zeros of whole numbers ("1200" has 2),
        ' and non-numeric text gives 0; CalcSeisuuKeta counts integer digits without the sign.
        Assert.Equal(4, _calc.CalcYukoketa("12.34"))
        Assert.Equal(2, _calc.CalcYukoketa("1200"))
        Assert.Equal(3, _calc.CalcYukoketa("0.05"))
        Assert.Equal(2, _calc.CalcYukoketa("-1.5"))
        Assert.Equal(0, _calc.CalcYukoketa("x"))
        Assert.Equal(3, _calc.CalcSeisuuKeta("-123.45"))
        Assert.Equal(0, _calc.CalcSeisuuKeta("x"))
    End Sub

    <Fact>
    Public Sub TextIsCheckedAndReplaced()
        Dim file As String = Path.GetTempFileName()
        ' The file passed to ProhibitCheck holds the forbidden characters in Shift_JIS, and the
        ' check is True as soon as the text contains any of them.
        IO.File.WriteAllBytes(file, Text.Encoding.GetEncoding("shift_jis").GetBytes("＃＄"))
        Assert.True(_calc.ProhibitCheck("ab＄", file))
        Assert.False(_calc.ProhibitCheck("abc", file))
        ' Tag matching ignores case and spaces inside the brackets, so both break tags become CRLF
        ' while "<p>" is left alone.
        Assert.Equal("a" & vbCrLf & "b" & vbCrLf & "c<p>", _calc.Tag_MojiChikan("a<BR>b< br >c<p>", "<br>", ""))
        Dim xml As String = "a,b=c/d"
        ' XmlKinshiMojiChikan also rewrites its argument, turning ",", "=" and "/" into full-width
        ' forms; given two strings, it maps characters by position, "a" to "x" and "c" to "z".
        Assert.Equal("a，b＝c／d", _calc.XmlKinshiMojiChikan(xml))
        Assert.Equal("a，b＝c／d", xml)
        xml = "abc"
        Assert.Equal("xbz", _calc.XmlKinshiMojiChikan(xml, "ac", "xz"))
    End Sub

    <Fact>
    Public Sub FormulaFunctionsWorkOnTextArguments()
        ' Without a type, values are compared as text, so "9" beats "10"; "数値" compares numbers
        ' and "日付" dates. The count argument limits how many items are read, so the minimum of the
        ' first two is "10". An unknown function gives "".
        Assert.Equal("9", _calc.Function_Syukei("max", {"10", "9", "2"}, 3))
        Assert.Equal("10", _calc.Function_Syukei("max", {"10", "9", "2"}, 3, "数値"))
        Assert.Equal("", _calc.Function_Syukei("unknown", {"1"}, 1))
        Assert.Equal("10", _calc.Function_Syukei("min", {"10", "9", "2"}, 2))
        Assert.Equal("2", _calc.Function_Syukei("min", {"10", "9", "2"}, 3, "数値"))
        Assert.Equal("7", _calc.Function_Syukei("ave", {"10", "9", "2"}, 3))
        Assert.Equal("21.5", _calc.Function_Syukei("sum", {"10", "9.5", "2"}, 3))
        Dim dates As String() = {"2020/01/02", "2020/12/31", "2020/06/15"}
        Assert.Equal({"2020/12/31", "2020/01/02"}, {_calc.Function_Syukei("max", dates, 3, "日付"), _calc.Function_Syukei("min", dates, 3, "日付")})
        Assert.Equal("2", _calc.Function_Date("month", {"2020/02/15"}, 1))
        ' 2020/02/15 moves back a year, 2020/02/29 becomes 2019/03/01 because 2019 has no 29
        ' February, and July dates are unchanged.
        Assert.Equal("2019/02/15", _calc.Function_Date("歩掛年月日", {"2020/02/15"}, 1))
        Assert.Equal("2019/03/01", _calc.Function_Date("歩掛年月日", {"2020/02/29"}, 1))
        Assert.Equal("2020/07/15", _calc.Function_Date("歩掛年月日", {"2020/07/15"}, 1))
        Assert.Equal("15", _calc.Function_Date("day", {"2020/02/15"}, 1))
        Assert.Equal("1,234.50", _calc.Function_String("format$", {"1234.5", "#,##0.00"}, 2))
        ' The first instr argument is a 1-based start position: from 4 the next "c" is at 6, and a
        ' start of 0 returns "0".
        Assert.Equal("3", _calc.Function_String("instr", {"1", "abcabc", "c"}, 3))
        Assert.Equal("6", _calc.Function_String("instr", {"4", "abcabc", "c"}, 3))
        Assert.Equal("0", _calc.Function_String("instr", {"0", "abcabc", "c"}, 3))
        Assert.Equal("bc", _calc.Function_String("mid$", {"abcd", "2", "2"}, 3))
        ' 取り消し removes each span between the two markers; with an empty end marker, everything
        ' from the start marker onward is dropped.
        Assert.Equal("abc", _calc.Function_String("取り消し", {"a[x]b[y]c", "[", "]"}, 3))
        Assert.Equal("abc", _calc.Function_String("取り消し", {"abc#def", "#", ""}, 3))
        Assert.Equal("2.5", _calc.Function_Calculation("abs", {"-2.5"}, 1))
        Dim arguments As String() = {"12345", "3", "四捨五入", ""}
        ' 有効桁 writes back into the caller's array, replacing its third and fourth entries with
        ' "0.5" and "0.01", and rounds 12345 to three significant digits, giving 12300.
        Assert.Equal("12300", _calc.Function_Calculation("有効桁", arguments, 4))
        Assert.Equal({"0.5", "0.01"}, {arguments(2), arguments(3)})
        Assert.Equal("12", _calc.Function_Calculation("有効桁", {"12.34", "3", "切り捨て", "小数位処理"}, 4))
        ' A digit count of zero returns an empty string.
        Assert.Equal("", _calc.Function_Calculation("有効桁", {"12.34", "0", "", ""}, 4))
        Assert.Equal("4", _calc.Function_Calculation("上下限ﾁｪｯｸ", {"3.5", "3", "4"}, 3))
        ' Arguments are value, upper bound, lower bound, then the outputs for inside, above and
        ' below: 5 gives "in" and 11 gives "above".
        Assert.Equal("in", _calc.Function_Calculation("上下限ﾁｪｯｸ出力", {"5", "10", "1", "in", "above", "below"}, 6))
        Assert.Equal("above", _calc.Function_Calculation("上下限ﾁｪｯｸ出力", {"11", "10", "1", "in", "above", "below"}, 6))
    End Sub

    <Fact>
    Public Sub PythonScriptDoesDecimalArithmetic()
        ' The folder gets a copy of hello.py from the test output directory and a symbolic link
        ' named Python.exe to the python3 interpreter, so cal_Python finds both by those names
        ' there.
        Dim folder As String = Path.Combine(Path.GetTempPath(), "py" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(folder)
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "hello.py"), folder & "hello.py")
        Dim which As New ProcessStartInfo("python3", "-c ""import sys; print(sys.executable)""") With {.RedirectStandardOutput = True, .UseShellExecute = False}
        Dim python As String = Process.Start(which).StandardOutput.ReadToEnd().Trim()
        Process.Start("ln", "-s " & python & " " & folder & "Python.exe").WaitForExit()
        ' Python does the decimal work: 1/3 gives 0.333 to three places and 1.005 rounds to 1.01
        ' exactly, while dividing by zero returns "-1".
        Assert.Equal("0.333", _calc.cal_Python("1", "3", "/", 3, folder))
        Assert.Equal("1.01", _calc.cal_Python("1.005", "0", "+", 2, folder))
        Assert.Equal("-1", _calc.cal_Python("1", "0", "/", 2, folder))
    End Sub

End Class
