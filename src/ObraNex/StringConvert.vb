' Converts Japanese text between full-width and half-width forms with StrConv, either whole
' strings or only the runs a regular expression selects. The Match overloads of Zenkaku and
' Hankaku let them serve as MatchEvaluator targets. Each Henkan method passes every matched run to
' one of them and leaves unmatched text untouched. Every String entry point returns an empty
' string for Nothing.
Namespace ObraNex
Public Class StringConvert
    ''' <summary>
    ''' 半角の文字列を全角に変換する
    ''' </summary>
    ''' <param name="TargetMoji">変換するの半角文字列</param>
    ''' <returns>変換された全角文字列</returns>
    Public Function Zenkaku(TargetMoji As String) As String
        If TargetMoji Is Nothing Then
            Return ""
        End If
        ' Any backslash left after the wide conversion becomes the full-width yen sign ￥.
        Return StrConv(TargetMoji, VbStrConv.Wide).Replace("\", "￥")
    End Function
    ''' <summary>
    ''' 半角の文字列を全角に変換する(正規表現変換用)
    ''' </summary>
    ''' <param name="regmatch">正規表現Match文字列</param>
    ''' <returns>変換された全角文字列</returns>
    Public Function Zenkaku(regmatch As System.Text.RegularExpressions.Match) As String
        ' Match.ToString returns the matched text, so each regex run goes straight to the string
        ' overload.
        Return Me.Zenkaku(regmatch.ToString)
    End Function
    ''' <summary>
    ''' 全角の文字列を半角に変換する
    ''' </summary>
    ''' <param name="TargetMoji">変換するの全角文字列</param>
    ''' <returns>変換された半角文字列</returns>
    Public Function Hankaku(TargetMoji As String) As String
        If TargetMoji Is Nothing Then
            Return ""
        End If
        Return StrConv(TargetMoji, VbStrConv.Narrow)
    End Function
    ''' <summary>
    ''' 全角の文字列を半角に変換する(正規表現変換用)
    ''' </summary>
    ''' <param name="regmatch">正規表現Match文字列</param>
    ''' <returns>変換された半角文字列</returns>
    Public Function Hankaku(regmatch As System.Text.RegularExpressions.Match) As String
        Return Me.Hankaku(regmatch.ToString)
    End Function

    ''' <summary>
    ''' 英数・記号・-を半角に変換する
    ''' </summary>
    ''' <param name="TargetMoji">変換する文字列</param>
    ''' <returns>変換された文字列</returns>
    Public Function EisuHankakuHenkan(TargetMoji As String) As String
        If TargetMoji Is Nothing Then
            Return ""
        End If
        Dim ReturnMoji As String
        ' The class covers full-width hyphen-minus, full-width period, digits and letters; for
        ' example "ＡＢ－１２ab" becomes "AB-12ab".
        ReturnMoji = _
            System.Text.RegularExpressions.Regex.Replace( _
                TargetMoji, _
                "[－．０-９ａ-ｚＡ-Ｚ]+", New System.Text.RegularExpressions.MatchEvaluator(AddressOf Hankaku))
        Return ReturnMoji
    End Function
    ''' <summary>
    ''' 英数・記号・-を全角に変換する
    ''' </summary>
    ''' <param name="TargetMoji">変換する文字列</param>
    ''' <returns>変換された文字列</returns>
    Public Function EisuZenkakuHenkan(TargetMoji As String) As String
        If TargetMoji Is Nothing Then
            Return ""
        End If
        Dim ReturnMoji As String
        ' The leading - in the class is literal; for example "No.5" becomes "Ｎｏ．５".
        ReturnMoji = _
            System.Text.RegularExpressions.Regex.Replace( _
                TargetMoji, _
                "[-.0-9a-zA-Z]+", New System.Text.RegularExpressions.MatchEvaluator(AddressOf Zenkaku))
        Return ReturnMoji
    End Function
    ''' <summary>
    ''' カナを全角に変換する
    ''' </summary>
    ''' <param name="TargetMoji">変換する文字列</param>
    ''' <returns>変換された文字列</returns>
    Public Function KanaZenkakuHenkan(TargetMoji As String) As String
        If TargetMoji Is Nothing Then
            Return ""
        End If
        Dim ReturnMoji As String
        ' ｦ through ﾟ spans the half-width katakana block, including the voiced and semi-voiced
        ' marks; for example "ｱｲ" becomes "アイ".
        ReturnMoji = _
            System.Text.RegularExpressions.Regex.Replace( _
                TargetMoji, _
                "[ｦ-ﾟ]+", New System.Text.RegularExpressions.MatchEvaluator(AddressOf Zenkaku))
        Return ReturnMoji
    End Function
    ''' <summary>
    ''' カナを半角に変換する
    ''' </summary>
    ''' <param name="TargetMoji">変換する文字列</param>
    ''' <returns>変換された文字列</returns>
    Public Function KanaHankakuHenkan(TargetMoji As String) As String
        If TargetMoji Is Nothing Then
            Return ""
        End If
        Dim ReturnMoji As String
        ' The class is ァ through ヴ plus ー. ヵ and ヶ sit above ヴ, so they are left as they are; for
        ' example "アイー" becomes "ｱｲｰ".
        ReturnMoji = _
            System.Text.RegularExpressions.Regex.Replace( _
                TargetMoji, _
                "[ァ-ヴー]+", New System.Text.RegularExpressions.MatchEvaluator(AddressOf Hankaku))
        Return ReturnMoji
    End Function

    ''' <summary>
    ''' カナ以外を半角に変換する
    ''' </summary>
    ''' <param name="TargetMoji">変換する文字列</param>
    ''' <returns>変換された文字列</returns>
    Public Function KanaIgaiHankakuHenkan(TargetMoji As String) As String
        If TargetMoji Is Nothing Then
            Return ""
        End If
        Dim ReturnMoji As String
        ' The negated class sends every run outside that katakana set through Hankaku; for example
        ' "Ａ１アイ" becomes "A1アイ".
        ReturnMoji = _
            System.Text.RegularExpressions.Regex.Replace( _
                TargetMoji, _
                    "[^ァ-ヴー]+", New System.Text.RegularExpressions.MatchEvaluator(AddressOf Hankaku))
        Return ReturnMoji
    End Function

End Class
End Namespace
