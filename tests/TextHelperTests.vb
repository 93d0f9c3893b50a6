Imports Xunit

Public Class TextHelperTests

    Private ReadOnly _convert As New ObraNex.StringConvert
    Private ReadOnly _data As New ObraNex.SybeNorData

    <Fact>
    Public Sub WidthsAndKanaConvert()
        Assert.Equal("ＡＢ１２カ", _convert.Zenkaku("AB12ｶ"))
        Assert.Equal("AB12ｶ", _convert.Hankaku("ＡＢ１２カ"))
        Assert.Equal("AB12カ", _convert.EisuHankakuHenkan("ＡＢ１２カ"))
        Assert.Equal("ＡＢ１２ｶ", _convert.EisuZenkakuHenkan("AB12ｶ"))
        Assert.Equal("ガA", _convert.KanaZenkakuHenkan("ｶﾞA"))
        Assert.Equal("ｶﾞＡ", _convert.KanaHankakuHenkan("ガＡ"))
        Assert.Equal("カA", _convert.KanaIgaiHankakuHenkan("カＡ"))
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
        Assert.Equal("it''s", _data.SQL文字列エスケープ("it's"))
        Assert.Equal("1234567円", _data.数値の中のカンマを取る("1,234,567円"))
        Assert.Equal(",5", _data.数値の中のカンマを取る(",5"))
        Assert.Equal({"a", "b", ""}, _data.skSplit("a;b;", ";"))
        Assert.Equal("axc", _data.skReplace("abc", "b", "x"))
        Assert.Equal("abc", _data.skReplace("abc", "", "x"))
        Assert.Equal("", _data.skReplace(Nothing, "a", "x"))
        Assert.Equal("b", _data.strtok("a,b,c", ",", 2))
        Assert.Equal(3, _data.toknum("a,b,c", ","))
        Assert.Equal(2, _data.toknum("a,", ","))
        Assert.Equal("ac", _data.取り消し("a(b)c", "(", ")"))
        Assert.Equal("a(bc", _data.取り消し("a(bc", "(", ")"))
        Assert.Equal("abc.txt", _data.RemoveFileNameInvalidChars("a/b" & ChrW(0) & "c.txt", ObraNex.SybeNorData.ShowMessageBox.NoMessage))
    End Sub

    <Fact>
    Public Sub KeywordsAndDelimitersAreEncoded()
        Dim word As String = "a=b;c" & vbCrLf & "d"
        Dim encoded As String = _data.KeywordHenkanToWord(word)
        Assert.DoesNotContain(";", encoded)
        Assert.DoesNotContain("=", encoded)
        Assert.Equal(word, _data.KeywordHenkanToKey(encoded))
        Assert.Equal("a;b", _data.KeywordHenkanToKey("a[ｾﾐｺﾛﾝ]b"))
        Assert.Equal("[x](y)|", _data.Delimita_Keyword_Nrrow("［x］（y）｜"))
        Assert.Equal("[x]（y）", _data.Delimita_Keyword_Nrrow("［x］（y）", "[,]"))
        Assert.Equal("a／b", _data.ファイル名禁則文字処理("a/b"))
    End Sub

    <Fact>
    Public Sub ParametersAreReadAndWritten()
        Dim prm As String = "A=1; B =two;C=3;"
        Assert.Equal("two", _data.PrmGet(prm, "B"))
        Assert.Equal("", _data.PrmGet(prm, "X"))
        Assert.Equal("3", _data.PrmGet("A=1,C=3", "C", ","))
        Dim dic = ObraNex.SybeNorData.PrmToDictionary(" A = 1 ;B;;")
        Assert.Equal("1", dic("A"))
        Assert.Equal("", dic("B"))
        Assert.Equal("A=1;B=", ObraNex.SybeNorData.DictionaryToPrm(dic))
        Assert.Equal("1", _data.PrmGet(_data.PrmSet("A=0;B=2;", "A=1;"), "A"))
        Assert.Equal("2", _data.PrmGet(_data.PrmSet("A=0;B=2;", "A=1;"), "B"))
        Assert.Equal("A=0;", _data.PrmSet_Delimita付加("A=0"))
        Assert.Equal("A=0;", _data.PrmSet_Delimita付加("A=0;"))
        Assert.True(_data.keyVlue文字列比較("A=1;B=2;", "B=2;A=1;"))
        Assert.False(_data.keyVlue文字列比較("A=1;B=2;", "A=1;B=3;"))
    End Sub

End Class
