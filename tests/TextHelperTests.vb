Imports System.Collections.Generic
Imports Xunit

Public Class TextHelperTests

    ''' <summary>
    ''' Both helpers hold no per-test setup; xUnit builds a new instance of this class for every
    ''' test, so nothing carries over between tests.
    ''' </summary>
    Private ReadOnly _convert As New ObraNex.StringConvert
    Private ReadOnly _data As New ObraNex.SybeNorData

    <Fact>
    Public Sub WidthsAndKanaConvert()
        ' The Eisu variants below convert only letters and digits and leave kana as given, while
        ' the Kana variants convert only kana and leave letters alone.
        Assert.Equal("ＡＢ１２カ", _convert.Zenkaku("AB12ｶ"))
        Assert.Equal("AB12ｶ", _convert.Hankaku("ＡＢ１２カ"))
        Assert.Equal("AB12カ", _convert.EisuHankakuHenkan("ＡＢ１２カ"))
        Assert.Equal("ＡＢ１２ｶ", _convert.EisuZenkakuHenkan("AB12ｶ"))
        Assert.Equal("ガA", _convert.KanaZenkakuHenkan("ｶﾞA"))
        Assert.Equal("ｶﾞＡ", _convert.KanaHankakuHenkan("ガＡ"))
        Assert.Equal("カA", _convert.KanaIgaiHankakuHenkan("カＡ"))
        ' Zenkaku and Hankaku are passed as the MatchEvaluator, so each converts only the matched
        ' digit run and leaves the surrounding letters in their own width.
        Assert.Equal("x１２y", Text.RegularExpressions.Regex.Replace("x12y", "\d+", AddressOf _convert.Zenkaku))
        Assert.Equal("ｘ12ｙ", Text.RegularExpressions.Regex.Replace("ｘ１２ｙ", "[０-９]+", AddressOf _convert.Hankaku))
        ' CStr makes the call pick the String overload rather than the one used as an evaluator
        ' above; Nothing comes back as an empty string.
        Assert.Equal("", _convert.Zenkaku(CStr(Nothing)))
    End Sub

    <Fact>
    Public Sub CharactersAreClassified()
        Assert.True(_data.IsHiragana("あ"c))
        Assert.False(_data.IsHiragana("ア"c))
        Assert.True(_data.IsKatakana("ア"c))
        Assert.False(_data.IsKatakana("a"c))
        Assert.True(_data.Isアルファベット("z"c))
        Assert.False(_data.Isアルファベット("1"c))
        Assert.True(ObraNex.SybeNorData.IsUpperLatin("Q"c))
        Assert.False(ObraNex.SybeNorData.IsUpperLatin("q"c))
    End Sub

    <Fact>
    Public Sub TextHelpersSplitReplaceAndEscape()
        ' Each single quote is doubled, so the text can sit inside a quoted SQL literal.
        Assert.Equal("it''s", _data.SQL文字列エスケープ("it's"))
        Assert.Equal("1234567円", _data.数値の中のカンマを取る("1,234,567円"))
        ' A comma is removed only when it sits between digits; a leading comma with no digit
        ' before it is kept.
        Assert.Equal(",5", _data.数値の中のカンマを取る(",5"))
        ' A trailing delimiter gives a final empty element, so "a;b;" splits into three parts.
        Assert.Equal({"a", "b", ""}, _data.skSplit("a;b;", ";"))
        Assert.Equal("axc", _data.skReplace("abc", "b", "x"))
        Assert.Equal("abc", _data.skReplace("abc", "", "x"))
        Assert.Equal("", _data.skReplace(Nothing, "a", "x"))
        ' strtok counts fields from 1, so index 2 of "a,b,c" is "b"; toknum counts the trailing
        ' empty field as well, so "a," has 2.
        Assert.Equal("b", _data.strtok("a,b,c", ",", 2))
        Assert.Equal(3, _data.toknum("a,b,c", ","))
        Assert.Equal(2, _data.toknum("a,", ","))
        ' 取り消し removes everything from the opening marker through the closing one; when no closing
        ' marker follows, the text stays as it is.
        Assert.Equal("ac", _data.取り消し("a(b)c", "(", ")"))
        Assert.Equal("a(bc", _data.取り消し("a(bc", "(", ")"))
        Assert.Equal("abcdef", _data.取り消し("abc<取り消し>xyz</取り消し>def", "<取り消し>", "</取り消し>"))
        ' The slash and the NUL character are dropped and the rest is joined; NoMessage keeps the
        ' call from showing a dialog.
        Assert.Equal("abc.txt", _data.RemoveFileNameInvalidChars("a/b" & ChrW(0) & "c.txt", ObraNex.SybeNorData.ShowMessageBox.NoMessage))
    End Sub

    <Fact>
    Public Sub KeywordsAndDelimitersAreEncoded()
        Dim word As String = "a=b;c" & vbCrLf & "d"
        ' Encoding replaces the parameter separators so the word can be stored as a value in a
        ' key=value; string, and decoding gives back the same text, line break included.
        Dim encoded As String = _data.KeywordHenkanToWord(word)
        Assert.DoesNotContain(";", encoded)
        Assert.DoesNotContain("=", encoded)
        Assert.Equal(word, _data.KeywordHenkanToKey(encoded))
        Assert.Equal("a;b", _data.KeywordHenkanToKey("a[ｾﾐｺﾛﾝ]b"))
        ' Full-width brackets and the bar become ASCII; the second argument limits this to the
        ' listed pairs, with [,] as their separator, so ［］ is converted but （） is not.
        Assert.Equal("[x](y)|", _data.Delimita_Keyword_Nrrow("［x］（y）｜"))
        Assert.Equal("[x]（y）", _data.Delimita_Keyword_Nrrow("［x］（y）", "[,]"))
        Assert.Equal("a／b", _data.ファイル名禁則文字処理("a/b"))
    End Sub

    <Fact>
    Public Sub ParametersAreReadAndWritten()
        ' Spaces around keys are trimmed, so " B " is found as "B".
        Dim prm As String = "A=1; B =two;C=3;"
        Assert.Equal("two", _data.PrmGet(prm, "B"))
        Assert.Equal("", _data.PrmGet(prm, "X"))
        Assert.Equal("3", _data.PrmGet("A=1,C=3", "C", ","))
        ' Empty entries are skipped, and a key with no = gets an empty value; DictionaryToPrm
        ' writes "B=" for it and adds no trailing delimiter.
        Dim dic = ObraNex.SybeNorData.PrmToDictionary(" A = 1 ;B;;")
        Assert.Equal("1", dic("A"))
        Assert.Equal("", dic("B"))
        Assert.Equal("A=1;B=", ObraNex.SybeNorData.DictionaryToPrm(dic))
        Dim pairs = ObraNex.SybeNorData.PrmToDictionary("x:1|y:2", "|", ":")
        Assert.Equal("2", pairs("y"))
        Assert.Equal("x:1|y:2", ObraNex.SybeNorData.DictionaryToPrm(pairs, "|", ":"))
        Assert.ThrowsAny(Of Exception)(Function() ObraNex.SybeNorData.PrmToDictionary("a=b=c"))
        ' PrmSet overwrites the keys given in the second string and keeps the others.
        Assert.Equal("1", _data.PrmGet(_data.PrmSet("A=0;B=2;", "A=1;"), "A"))
        Assert.Equal("2", _data.PrmGet(_data.PrmSet("A=0;B=2;", "A=1;"), "B"))
        Assert.Equal("A=0;", _data.PrmSet_Delimita付加("A=0"))
        Assert.Equal("A=0;", _data.PrmSet_Delimita付加("A=0;"))
        ' The comparison ignores pair order but not values.
        Assert.True(_data.keyVlue文字列比較("A=1;B=2;", "B=2;A=1;"))
        Assert.False(_data.keyVlue文字列比較("A=1;B=2;", "A=1;B=3;"))
        Assert.True(_data.keyVlue文字列比較("A=1,B=2", "B=2,A=1", ","))
        Assert.False(_data.keyVlue文字列比較("A=1,B=2", "B=3,A=1", ","))

        ' The key is matched without regard to case, and the stored spelling "B" is kept in the
        ' result.
        Assert.Equal("a=1;B=5", _data.PrmSet("a=1;B=2", New Dictionary(Of String, String) From {{"b", "5"}}))
        Assert.Equal("a=1|c=x=y", _data.PrmSet("a=1", "c=x=y", "|"))
        Assert.Equal("k=v", _data.PrmSet("", New Dictionary(Of String, String) From {{"k", "v"}}, ";"))
        Assert.Equal("1", _data.PrmGet("Key=1;", "key", ";", False))
        Assert.Equal("1=2", _data.PrmGet("式=1=2;", "式"))
        ' A full-width space before = is trimmed like an ASCII one.
        Assert.Equal("1", _data.PrmGet("a　=1;b =2", "a"))
        ' Empty entries in the new pairs are dropped rather than written as blank pairs.
        Assert.Equal("a=1;b=2", _data.PrmSet("a=1", "b=2;;", ";"))
    End Sub

    <Fact>
    Public Sub KanaRunsUnitsAndDatesAreTidied()
        ' Each run of full- or half-width katakana is returned in order; passing True drops
        ' repeated runs.
        Assert.Equal({"カタカナ", "ｶﾀｶﾅ", "カタカナ"}, _data.GetKatakana("あカタカナとｶﾀｶﾅとカタカナ", False))
        Assert.Equal({"カタカナ", "ｶﾀｶﾅ"}, _data.GetKatakana("あカタカナとｶﾀｶﾅとカタカナ", True))
        Assert.Empty(_data.GetKatakana(" ", False))
        ' Symbols and spelled-out units become short full-width forms, and x between numbers
        ' becomes ×.
        Assert.Equal("１０ｃｍ　２ｌ　φ１００ｍｍ×２００", _data.MojiSeiri_Itigenka_単位("10㎝ 2リットル φ100mmx200"))
        Assert.Equal("", _data.MojiSeiri_Itigenka_単位(Nothing))

        Dim value As String = "2020/5/1"
        ' The string is passed ByRef and rewritten in place; the Boolean result reports success.
        Assert.True(_data.日付文字列("西暦年月", value))
        Assert.Equal("2020年05月", value)
        value = "2020/5/1"
        _data.日付文字列("和暦年月日", value)
        ' The year 2020 is Reiwa 2 and is written with two digits, as are month and day.
        Assert.Equal("令和02年05月01日", value)
        value = "2020/04/01"
        _data.日付文字列("西暦年度", value)
        Assert.Equal("2020年度", value)
        value = "2020年度"
        _data.日付文字列("西暦年度", value)
        Assert.Equal("2020年度", value)
        ' Leading spaces are tolerated, and a value already in 年度 form is left unchanged.
        value = " 2020/04/01"
        _data.日付文字列("西暦年度", value)
        Assert.Equal("2020年度", value)
        value = " 1 "
        _data.日付文字列("西暦年度", value)
        Assert.Equal("", value)
        value = "not a date"
        ' The ２ formats put full-width spaces in place of the numbers when parsing fails, while
        ' the plain format gives an empty string.
        _data.日付文字列("和暦年月日２", value)
        Assert.Equal("　年　月　日", value)
        value = "x"
        _data.日付文字列("和暦年度２", value)
        Assert.Equal("　年度", value)
        value = "x"
        _data.日付文字列("和暦年月", value)
        Assert.Equal("", value)
        ' The tag is matched without regard to case and becomes a CrLf; the empty third argument
        ' is passed on as is.
        Assert.Equal("a" & vbCrLf & "b", ObraNex.SybeNorData.SK_MojiChikan("a<MENU>b", "<menu>", ""))
    End Sub

    <Fact>
    Public Sub ParameterCenterRecordsAreReadAndUpdated()
        ' Names come from the bracketed labels in the first record before |, with "-項目名-" for the
        ' leading item name.
        Dim names As String() = _data.ParameterCenter属性名配列("鋼管[径]100[長]5|other")
        Assert.Equal({"-項目名-", "径", "長"}, names)
        Assert.Equal({"-項目名-" & vbTab & "鋼管", "径" & vbTab & "100", "長" & vbTab & "5"}, _data.ParameterCenter値取出("鋼管[径]100[長]5", names))
        Assert.Equal("100", _data.ParameterCenter値取出("鋼管[径]100[長]5", names, "径"))
        Assert.Equal("", _data.ParameterCenter値取出("鋼管[径]100[長]5", names, "幅"))
        Assert.Equal("鋼管[径]150[長]5", _data.ParameterCenter値更新("鋼管[径]100[長]5", names, "径", "150"))
        ' Updating an attribute the record lacks returns the record unchanged.
        Assert.Equal("鋼管[径]100[長]5", _data.ParameterCenter値更新("鋼管[径]100[長]5", names, "幅", "1"))

        Dim dated As String = "管[開始年月日]2020/04/01[終了年月日]2021/03/31[径]50"
        Dim datedNames As String() = _data.ParameterCenter属性名配列(dated)
        ' The end date counts as inside the range, and an unparseable date is not rejected.
        Assert.True(_data.ParameterCenter値取出_有効範囲判定("2021/03/31", _data.ParameterCenter値取出(dated, datedNames)))
        Assert.False(_data.ParameterCenter値取出_有効範囲判定("2021/04/01", _data.ParameterCenter値取出(dated, datedNames)))
        Assert.True(_data.ParameterCenter値取出_有効範囲判定("not a date", _data.ParameterCenter値取出(dated, datedNames)))
        ' With a date first, a value is returned only when that date falls in the record's range;
        ' otherwise the result is "" or {""}, and an update gives "".
        Assert.Equal("50", _data.ParameterCenter値取出("2020/10/01", dated, datedNames, "径"))
        Assert.Equal("", _data.ParameterCenter値取出("2019/10/01", dated, datedNames, "径"))
        Assert.Equal({""}, _data.ParameterCenter値取出("2019/10/01", dated, datedNames))
        Assert.Equal("管[開始年月日]2020/04/01[終了年月日]2021/03/31[径]60", _data.ParameterCenter値更新("2020/10/01", dated, datedNames, "径", "60"))
        Assert.Equal("", _data.ParameterCenter値更新("2022/10/01", dated, datedNames, "径", "60"))

        ' Each record becomes its name–value lines joined by CrLf.
        Dim records As String() = _data.ParameterCenter_PrmGet({"鋼管[径]100[長]5", "鋼板[径]7"})
        Assert.Equal(2, records.Length)
        Assert.Equal("-項目名-" & vbTab & "鋼板" & vbCrLf & "径" & vbTab & "7", records(1))

        ' The dictionary carries both inputs and outputs: 行数, 項目数 and 戻配列 are written back into
        ' it.
        Dim prm As New Dictionary(Of String, Object) From {
            {"対象文字列", "鋼管[開始年月日]2020/04/01[径]100|鋼板[開始年月日]2022/04/01[径]［7］|鉄[径]8"},
            {"取得項目", "-項目名-[,]径"}, {"歩掛年月", "2021/01/01"}}
        Assert.True(_data.ParameterCenter_値取得(prm))
        ' The record starting in 2022 is after 歩掛年月 and is left out, while the one with no dates
        ' is kept; 行数 reads 1 for two rows, the last row index.
        Assert.Equal(1, prm("行数"))
        Assert.Equal(2, prm("項目数"))
        Dim rows As String(,) = prm("戻配列")
        Assert.Equal({"鋼管", "100", "鉄", "8"}, {rows(0, 0), rows(0, 1), rows(1, 0), rows(1, 1)})

        ' With candidates given, the result is "True" or "False" for whether the stored value is
        ' one of them; with none, the raw value comes back.
        Assert.Equal("True", _data.parameterCenter_ValueGet("管[表示する]種別:A[幅]3|板[表示する]x", "管", "表示する", "種別:A;種別:B"))
        Assert.Equal("False", _data.parameterCenter_ValueGet("管[表示する]種別:C", "管", "表示する", "種別:A;種別:B"))
        Assert.Equal("3", _data.parameterCenter_ValueGet("管[表示する]種別:A[幅]3", "管", "幅", ""))
        Assert.Equal("", _data.parameterCenter_ValueGet("管[幅]3", "板", "幅", ""))
    End Sub

    <Fact>
    Public Sub SerializedValuesAreReadByTwoKeys()
        Dim text As String = ""
        Dim helper As New Global.Dictionary
        ' The nested dictionaries are written into text, which is passed ByRef.
        helper.dicserialize(-1, New Dictionary(Of String, Object) From {
            {"A", New Dictionary(Of String, Object) From {{"B", "v"}, {"C", New Dictionary(Of String, Object) From {{"D", "w"}}}}}, {"E", "plain"}}, text)
        ' The lookup goes two levels deep, and a missing inner key or a plain outer value gives
        ' "".
        Assert.Equal("v", _data.Get_dicserializeValue(text, "A", "B"))
        Assert.Equal("", _data.Get_dicserializeValue(text, "A", "X"))
        Assert.Equal("", _data.Get_dicserializeValue(text, "E", "B"))
        Dim nested As New Dictionary(Of String, Object)
        ' A nested dictionary comes back as serialized text that dicserializeReverce can read
        ' again.
        helper.dicserializeReverce(0, nested, _data.Get_dicserializeValue(text, "A", "C"))
        Assert.Equal("w", nested("D"))
    End Sub

End Class
