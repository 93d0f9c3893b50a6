' Converts and tests text for the rest of the program: file-name characters, Japanese-era year and
' date text, kana and Latin letters, unit notation, "key=value;" parameter strings, and
' bracket-tagged records. The parameter readers all funnel into PrmGet_KeySplit, while the PrmSet
' overloads build a dictionary of new pairs and merge it into an existing string through the
' three-argument core. The ParameterCenter methods share one record shape: a head text followed by
' "[name]value" segments. ParameterCenter属性名配列 takes the names from the first record,
' ParameterCenter値取出 expands a record into "name<TAB>value" rows, the range check filters rows by
' start and end dates, and ParameterCenter_値取得 reads its inputs from a caller's dictionary and
' writes its results back into that same dictionary. skReplace is the null-tolerant replace that
' most members use.
Option Strict Off

Imports System.Windows.Forms

Namespace ObraNex
''' <summary>
''' Declares no fields, so each instance member works only on its arguments, and the Shared members
''' need no instance.
''' </summary>
Public Class SybeNorData

    ''' <summary>
    ''' Replaces each of the nine characters listed in str禁則文字 with its full-width form through
    ''' StrConv Wide, so "a/b:c" becomes "a／b：c" and the characters stay readable instead of being
    ''' removed. On any exception the caller gets a message string in place of a file name.
    ''' </summary>
    Public Function ファイル名禁則文字処理(ByVal strFileName As String) As String
        Try

            Dim str禁則文字 As String
            Dim ary禁則文字() As String
            str禁則文字 = "< > ? [ ] : | * /"
            ' The list holds single spaces only, so Split yields exactly nine one-character tokens
            ' and no empty token.
            ary禁則文字 = Split(str禁則文字, " ")
            For Each s As String In ary禁則文字
                strFileName = skReplace(strFileName, s, StrConv(s, VbStrConv.Wide))
            Next
            Return strFileName

        Catch ex As Exception
            strFileName = "ファイル名禁則文字処＿に失敗しました。"
            Return strFileName
        End Try

    End Function
    ''' <summary>
    ''' Only Show makes RemoveFileNameInvalidChars open its dialog; NoMessage is that method's
    ''' default.
    ''' </summary>
    Public Enum ShowMessageBox
        Show = -1
        NoMessage = 0
    End Enum

    ''' <summary>
    ''' strKata is the requested format name and strAtai is rewritten in place through ByRef. Every
    ''' path that does not throw returns True, so the return value carries no success information.
    ''' The 年度 branch turns era years into dates and the other branch formats parseable dates. A
    ''' format name ending in "２" receives blank placeholder text instead of "".
    ''' </summary>
    Public Function 日付文字列(ByVal strKata As String, ByRef strAtai As String) As Boolean
        Try

            Dim Objnengou As New ObraNex
            ' Null or blank input becomes "" so that the later Trim, Contains and skReplace calls
            ' always have a string.
            If String.IsNullOrWhiteSpace(strAtai) Then
                strAtai = ""
            End If
            If strKata.Contains("年度") AndAlso Not String.IsNullOrWhiteSpace(strAtai) Then
                ' The value must be more than two characters after trimming and must end in "年度"
                ' or "年", for example "R2年度", before it is treated as an era year.
                If strAtai.Trim.Length > 2 Then
                    If strAtai.Trim.Substring(strAtai.Trim.Length - 2, 2) = "年度" OrElse strAtai.Trim.Substring(strAtai.Trim.Length - 1, 1) = "年" Then
                        ' The value is narrowed and uppercased before the test, so "Ｈ３１年度" matches
                        ' "H31年度". Contains looks for the value anywhere in the list text, so a
                        ' value that is only part of an entry also matches.
                        If "平成31年度 平成31年 H31年度 H31年".Contains(StrConv(StrConv(strAtai.Trim, VbStrConv.Narrow, 0), VbStrConv.Uppercase, 0)) Then
                            ' The value becomes a fixed date string that contains no "年". The two
                            ' replacements that follow leave it unchanged, and it goes straight to
                            ' Date_Time. Each of the three era cases sets a different fixed day.
                            strAtai = "2019/04/10"
                        ElseIf "令和1年度 令和1年 R1年度 R1年　令和01年度 令和01年 R01年度 R01年".Contains(StrConv(StrConv(strAtai.Trim, VbStrConv.Narrow, 0), VbStrConv.Uppercase, 0)) Then
                            strAtai = "2019/04/02"
                        ElseIf "令和元年度 令和元年 R元年度 R元年".Contains(StrConv(StrConv(strAtai.Trim, VbStrConv.Narrow, 0), VbStrConv.Uppercase, 0)) Then
                            strAtai = "2019/04/01"
                        End If
                        ' Any other era year is rewritten in two steps to April 1 of that year:
                        ' "R2年度" becomes "R2年" and then "R2年4月1日". The first step keeps "年度" from
                        ' turning into "年4月1日度".
                        strAtai = skReplace(strAtai, "年度", "年")
                        strAtai = skReplace(strAtai, "年", "年4月1日")
                        strAtai = Objnengou.Date_Time(strKata, strAtai)
                        Return True
                    End If

                End If
                ' Reached when the value is too short or ends in neither "年度" nor "年". A parseable
                ' value is formatted with strKata itself as the format.
                If IsDate(strAtai) Then
                    strAtai = Objnengou.Date_Time(strKata, strAtai)
                ElseIf strKata.Substring(strKata.Length - 1, 1) = "２" Then
                    strAtai = "　年度"
                Else
                    strAtai = ""
                End If
                Return True


            Else
                ' The era's first year written as "元" is changed to "1" before IsDate is applied.
                ' In this branch strKata must not be empty, or the last-character test further
                ' down throws.
                strAtai = skReplace(strAtai, "元年", "1年")
                If IsDate(strAtai) Then

                    ' 和暦年月日 is tested before 和暦年月 because the shorter name is contained in the
                    ' longer one. Reversing the order would format full dates without the day. A
                    ' parseable value that matches none of the three names is left as it was.
                    If strKata.Contains("和暦年月日") Then
                        strAtai = Objnengou.Date_Time("ggyy年MM月dd日", strAtai)

                    ElseIf strKata.Contains("和暦年月") Then
                        strAtai = Objnengou.Date_Time("ggyy年MM月", strAtai)

                    ElseIf strKata.Contains("西暦年月") Then
                        strAtai = Objnengou.Date_Time("yyyy年MM月", strAtai)

                    End If
                ElseIf strKata.Substring(strKata.Length - 1, 1) = "２" Then
                    ' 年月日 is tested first for the same containment reason. The placeholders use
                    ' full-width spaces where the numbers would go.
                    If strKata.Contains("年月日") Then
                        strAtai = "　年　月　日"

                    ElseIf strKata.Contains("年月") Then
                        strAtai = "　年　月"

                    End If
                Else
                    strAtai = ""
                End If
                Return True
            End If


        Catch ex As Exception
            Throw ex

        End Try

    End Function
    ''' <summary>
    ''' Returns each run of katakana found in InputText. A full-width run starts with ァ–ヴ and may
    ''' continue with katakana, "ー", "―" or "－". A half-width run starts with ｦ–ﾝ and may continue
    ''' with ｦ–ﾟ or "-". For example, "東京タワーとｶﾀｶﾅ" gives {"タワー", "ｶﾀｶﾅ"}. Null or blank input
    ''' returns an empty array, and ModeDistinct drops repeated runs.
    ''' </summary>
    Public Function GetKatakana(ByVal InputText As String, ByVal ModeDistinct As Boolean) As String()

        Dim mList As List(Of String)
        mList = New List(Of String)
        Try
            If String.IsNullOrWhiteSpace(InputText) Then
                Return New String() {}
            End If
            Dim mPattern As String = "[ァ-ヴ][ァ-ヴー―－]*|[ｦ-ﾝ][ｦ-ﾟ-]*"


            Dim mMatchCollection As System.Text.RegularExpressions.MatchCollection
            mMatchCollection = System.Text.RegularExpressions.Regex.Matches(InputText, mPattern)
            For Each mObj As Object In mMatchCollection
                mList.Add(mObj.ToString())
            Next
            If ModeDistinct Then
                Return mList.Distinct().ToArray()
            Else
                Return mList.ToArray()
            End If
        Catch ex As Exception
            Throw

        Finally
            ' ToArray has already copied the matches into a new array, so clearing the list here
            ' does not affect what the caller receives.
            If mList IsNot Nothing Then
                mList.Clear()
                mList = Nothing
            End If
        End Try


    End Function
    ''' <summary>
    ''' Makes unit notation uniform. Single-character unit symbols are first spelled out in
    ''' full-width letters. The whole text is then widened and lowercased, so "KG", "ｋｇ" and "㎏" all
    ''' end as "ｋｇ". Nothing returns "".
    ''' </summary>
    Public Function MojiSeiri_Itigenka_単位(ByVal str文字列 As String) As String

        Try

            If IsNothing(str文字列) Then
                Return ""

            End If

            str文字列 = skReplace(str文字列, "㎝", "ｃｍ")
            str文字列 = skReplace(str文字列, "㎏", "ｋｇ")
            str文字列 = skReplace(str文字列, "㎜", "ｍｍ")
            str文字列 = skReplace(str文字列, "㎡", "ｍ２")
            str文字列 = skReplace(str文字列, "㎥", "ｍ３")
            str文字列 = skReplace(str文字列, "㎞", "ｋｍ")
            str文字列 = skReplace(str文字列, "㎢", "ｋｍ２")
            str文字列 = skReplace(str文字列, "㎦", "ｋｍ３")
            str文字列 = skReplace(str文字列, "㍑", "ｌ")
            str文字列 = skReplace(str文字列, "㌢", "ｃｍ")
            str文字列 = skReplace(str文字列, "㍍", "ｍ")
            ' Widening before the "リットル" replacement turns half-width "ﾘｯﾄﾙ" into "リットル", so both
            ' forms become "ｌ". Lowercasing after widening also catches full-width capitals.
            str文字列 = StrConv(str文字列, VbStrConv.Wide, 0)
            str文字列 = StrConv(str文字列, VbStrConv.Lowercase, 0)

            str文字列 = skReplace(str文字列, "リットル", "ｌ")

            '温度記号°の変換
            str文字列 = System.Text.RegularExpressions.Regex.Replace(str文字列, "(\d)゜", "$1°")

            '管径記号 徐排弁†準拠工事のΦ000mm×000
            'ベークのΦ000mm×400mm
            str文字列 = System.Text.RegularExpressions.Regex.Replace(str文字列, "φ(\d+)ｍｍｘ(\d+)", "φ$1ｍｍ×$2")
            ' Both patterns above are written in the widened, lowercased form the text has by
            ' then. .NET \d also matches full-width digits, so "２５゜" becomes "２５°" and
            ' "Φ100mmx200" becomes "φ１００ｍｍ×２００".
            Return str文字列


        Catch ex As Exception
            Throw

        End Try

    End Function
    ''' <summary>
    ''' The range U+3041–U+309F includes the sound marks U+3099–U+309C and the iteration marks.
    ''' strChr lists extra characters to accept as hiragana, for example "ー"; when it is empty only
    ''' the range is tested.
    ''' </summary>
    Public Function IsHiragana(ByVal c As Char, Optional ByVal strChr As String = "") As Boolean
        'ひらがな判別

        If &H3041 <= AscW(c) AndAlso AscW(c) <= &H309F Then
            ' ぁ（U+3041）～ゟ（U+309F）
            Return True
        End If
        For i As Integer = 0 To strChr.Length - 1
            If strChr.Substring(i, 1) = c Then
                Return True
            End If
        Next

        Return False
    End Function


    ''' <summary>
    ''' The four ranges are the Katakana block, its phonetic extensions, the sound marks
    ''' U+3099–U+309C and half-width katakana. The sound marks therefore count as both hiragana and
    ''' katakana. strChr adds extra characters, as it does in IsHiragana.
    ''' </summary>
    Public Function IsKatakana(ByVal c As Char, Optional ByVal strChr As String = "") As Boolean

        If &H30A0 <= AscW(c) AndAlso AscW(c) <= &H30FF _
            OrElse _
            &H31F0 <= AscW(c) AndAlso AscW(c) <= &H31FF _
            OrElse _
            &H3099 <= AscW(c) AndAlso AscW(c) <= &H309C _
            OrElse _
            &HFF65 <= AscW(c) AndAlso AscW(c) <= &HFF9F Then
            Return True

        End If
        For i As Integer = 0 To strChr.Length - 1
            If strChr.Substring(i, 1) = c Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Under Option Strict Off the Char is passed to IsMatch as a one-character string. True means
    ''' an ASCII or a full-width Latin letter.
    ''' </summary>
    Public Function Isアルファベット(ByVal c As Char) As Boolean
        If System.Text.RegularExpressions.Regex.IsMatch(c, "^[a-zA-Z]+$") Then
            Return True
        ElseIf System.Text.RegularExpressions.Regex.IsMatch(c, "^[ａ-ｚＡ-Ｚ]+$") Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Escapes the characters that delimit parameter strings into bracketed words, so "a=b;c"
    ''' becomes "a[イコール]b[セミコロン]c". vbCrLf is replaced before vbLf so that a CRLF pair becomes one
    ''' token. The argument is untyped and converted with CStr.
    ''' </summary>
    Public Function KeywordHenkanToWord(strMojiretu) As String
        '言葉をキーワードに変換

        If strMojiretu Is Nothing Then
            Return ("")
        End If

        Dim str As String = CStr(strMojiretu).Replace(vbCrLf, "[改行]").Replace(vbLf, "[改行]").Replace(";", "[セミコロン]").Replace("=", "[イコール]").Replace(",", "[カンマ]").Replace(vbTab, "[タブ]")
        Return str

    End Function
    ''' <summary>
    ''' Reverses KeywordHenkanToWord. It also accepts the "[イコ－ル]" spelling and the half-width and
    ''' full-width forms of every token, such as "[ｾﾐｺﾛﾝ]" and "［改行］". Each "[改行]" becomes vbCrLf,
    ''' so a bare LF escaped by KeywordHenkanToWord comes back as CRLF.
    ''' </summary>
    Public Function KeywordHenkanToKey(strMojiretu) As String
        'キーワードを言葉に変換

        If strMojiretu Is Nothing Then
            Return ("")
        End If
        Dim str As String
        str = strMojiretu

        str = str.Replace("[改行]", vbCrLf).Replace("[セミコロン]", ";").Replace("[イコール]", "=").Replace("[イコ－ル]", "=").Replace("[カンマ]", ",").Replace("[タブ]", vbTab)

        str = str.Replace(StrConv("[改行]", VbStrConv.Narrow, 0), vbCrLf).Replace(StrConv("[セミコロン]", VbStrConv.Narrow, 0), ";").Replace(StrConv("[イコール]", VbStrConv.Narrow, 0), "=").Replace(StrConv("[イコ－ル]", VbStrConv.Narrow, 0), "=").Replace(StrConv("[カンマ]", VbStrConv.Narrow, 0), ",").Replace(StrConv("[タブ]", VbStrConv.Narrow, 0), vbTab)
        str = str.Replace(StrConv("[改行]", VbStrConv.Wide, 0), vbCrLf).Replace(StrConv("[セミコロン]", VbStrConv.Wide, 0), ";").Replace(StrConv("[イコール]", VbStrConv.Wide, 0), "=").Replace(StrConv("[イコ－ル]", VbStrConv.Wide, 0), "=").Replace(StrConv("[カンマ]", VbStrConv.Wide, 0), ",").Replace(StrConv("[タブ]", VbStrConv.Wide, 0), vbTab)
        Return str

    End Function
    ''' <summary>
    ''' With the default list, full-width "［", "］", "（", "）" and "｜" become their half-width forms,
    ''' so "項目［A］" becomes "項目[A]".
    ''' </summary>
    Public Function Delimita_Keyword_Nrrow(ByVal strMojiretu As String) As String
        If strMojiretu Is Nothing Then
            Return ("")
        End If

        Dim strKeyword As String = "[,],(,),|"

        strKeyword = Delimita_Keyword_Nrrow(strMojiretu, strKeyword)

        Return strKeyword
    End Function
    ''' <summary>
    ''' Each comma-separated entry is trimmed and its full-width form is replaced by its half-width
    ''' form. Because the list is split on commas, a comma itself cannot be listed.
    ''' </summary>
    Public Function Delimita_Keyword_Nrrow(ByVal strMojiretu As String, ByVal strKeyword As String) As String

        If strMojiretu Is Nothing Then
            Return ("")
        End If

        Dim k As String
        For Each k In Split(strKeyword, ",")

            strMojiretu = Replace(strMojiretu, StrConv(k.Trim, VbStrConv.Wide, 0), StrConv(k.Trim, VbStrConv.Narrow, 0))

        Next
        Return strMojiretu

    End Function
    ''' <summary>
    ''' Doubles each single quote, so "it's" becomes "it''s". A Nothing argument throws.
    ''' </summary>
    Public Function SQL文字列エスケープ(SQL文 As String) As String
        '文字列中にシングルクォーテーションが含まれている場合、その部分をエスケープする
        '保存するときに'があるとエラーになるので、2度連続ならOK
        SQL文 = SQL文.Replace("'", "''")


        Return SQL文
    End Function
    ''' <summary>
    ''' Removes a comma, half-width or full-width through the Narrow test, only when the characters
    ''' on both sides are numeric. The first and last characters are always kept. For example,
    ''' "1,234,5a,b" becomes "12345a,b". "" gives "" and a one-character string is returned as is.
    ''' </summary>
    Public Function 数値の中のカンマを取る(ByVal str文字列 As String) As String
        '数値の中のカンマを取る
        Dim str戻り値 As String = ""
        If str文字列.Length > 0 Then str戻り値 = str文字列.Substring(0, 1)
        ' The loop covers positions 1 to Length-2, so both neighbours of each tested character
        ' exist. The two ends are copied separately before and after the loop.
        For lngcntr As Integer = 1 To str文字列.Length - 2
            If (StrConv(str文字列.Substring(lngcntr, 1), VbStrConv.Narrow) = ",") _
            AndAlso (IsNumeric(str文字列.Substring(lngcntr - 1, 1)) And IsNumeric(str文字列.Substring(lngcntr + 1, 1))) _
            Then
                'なにもしない
            Else
                str戻り値 &= str文字列.Substring(lngcntr, 1)
            End If
        Next
        If str文字列.Length > 1 Then
            str戻り値 &= str文字列.Substring(str文字列.Length - 1, 1)
        End If
        str文字列 = str戻り値
        Return str文字列

    End Function

    Public Function skSplit(ByVal strmojiretu As String, ByVal strDelimita As String) As String()
        Try
            Return Split(strmojiretu, strDelimita)


        Catch ex As Exception
            Throw ex

        End Try
    End Function
    ''' <summary>
    ''' Unlike String.Replace, which throws on a null or empty search string, a Nothing or empty
    ''' strA here returns the source unchanged, and a Nothing source returns "". The match is
    ''' case-sensitive, and a Nothing strB removes each match.
    ''' </summary>
    Public Function skReplace(ByVal str元 As String, ByVal strA As String, ByVal strB As String) As String

        Try
            If str元 Is Nothing Then
                Return ""
            End If


            Dim str先 As String
            If IsNothing(strA) Then
                Return str元
            End If

            If strA.Length = 0 Then
                Return str元
            End If

            str先 = str元.Replace(strA, strB)
            If str先 Is Nothing Then
                Return ""
            End If
            Return str先


        Catch ex As Exception
            Throw ex

        End Try
    End Function
    ''' <summary>
    ''' Uses ";" as the pair delimiter.
    ''' </summary>
    Public Function PrmGet(ByVal strMoijiretu As String, ByVal strPrmKey As String) As String
        Return PrmGet(strMoijiretu, strPrmKey, ";")
    End Function
    ''' <summary>
    ''' If PrmGet_KeySplit throws, this overload returns the exception text. The four-argument
    ''' overload returns "" instead.
    ''' </summary>
    Public Function PrmGet(ByVal strMoijiretu As String, ByVal strPrmKey As String, ByVal strdelmita As String) As String

        Try
            Return PrmGet_KeySplit(strMoijiretu, strPrmKey, strdelmita)
        Catch ex As Exception
            Return ex.ToString
        End Try

    End Function
    Public Function PrmGet(ByVal strMoijiretu As String, ByVal strPrmKey As String, ByVal strdelmita As String, ByVal blnCompareMethodBinary As Boolean) As String

        Try
            Return PrmGet_KeySplit(strMoijiretu, strPrmKey, strdelmita, blnCompareMethodBinary)
        Catch ex As Exception
            Return ""
        End Try

    End Function
    ''' <summary>
    ''' A self-check that runs PrmGet_KeySplit on fixed samples and breaks into the debugger on a
    ''' mismatch. The samples cover an exact key, a half-width or full-width space before "=", and a
    ''' final pair that has no value.
    ''' </summary>
    Private Function PrmGet_KeySplit_Test(ByVal strMoijiretu As String, ByVal strPrmKey As String, ByVal strdelmita As String) As String
        Dim strTestText As String


        strTestText = ""
        strMoijiretu = ""
        strPrmKey = ""
        strdelmita = ";"
        strPrmKey = "表示設定"
        strMoijiretu = "表示設定=みなと町,みなと町水道課;条件自動設定=1;条件クリア設定=1;"
        strTestText = PrmGet_KeySplit(strMoijiretu, strPrmKey, strdelmita)
        If strTestText <> "みなと町,みなと町水道課" Then
            System.Diagnostics.Debugger.Break()
        End If

        strMoijiretu = "表示設定 =みなと町,みなと町水道課;条件自動設定　=1;条件クリア設定=1;"
        strTestText = PrmGet_KeySplit(strMoijiretu, strPrmKey, strdelmita)
        If strTestText <> "みなと町,みなと町水道課" Then
            System.Diagnostics.Debugger.Break()
        End If

        strPrmKey = "条件自動設定"
        strMoijiretu = "表示設定 =みなと町,みなと町水道課;条件自動設定　=1;条件クリア設定=1;"
        strTestText = PrmGet_KeySplit(strMoijiretu, strPrmKey, strdelmita)
        If strTestText <> "1" Then
            System.Diagnostics.Debugger.Break()
        End If

        strMoijiretu = "表示設定 =みなと町,みなと町水道課;条件自動設定　="
        strTestText = PrmGet_KeySplit(strMoijiretu, strPrmKey, strdelmita)
        If strTestText <> "" Then
            System.Diagnostics.Debugger.Break()
        End If
        Return ""
    End Function
    ''' <summary>
    ''' Phase one wraps the text in delimiters and splits it on delimiter+key+"=" with
    ''' vbTextCompare, which ignores case. For example, ";表示設定=A,B;条件=1;;" split on ";表示設定=" gives
    ''' {"", "A,B;条件=1;;"}, which is then cut at the first ";" to give "A,B". The leading delimiter
    ''' ensures the key matches only at the start of a pair.
    ''' </summary>
    Private Function PrmGet_KeySplit(ByVal strMoijiretu As String, ByVal strPrmKey As String, ByVal strdelmita As String) As String
        '基本関数（汎用版）
        'パラメータ文字列(strMoijiretu)からキー名(strPrmkey)の値を返す
        'パラメータ文字列に 区切り文字(strdelmita)を含む場合　キー名および値の"前後の"　スペースを除いたキー名が一致すれば成功
        'パラメータ文字列に 区切り文字(strdelmita)を含まない場合 キー名および値の"前後の"　スペースを除いたキー名が一致すれば成功なのと
        '全角スペースで区切られていると半角の区切り文字もキーの前方にいるとして許容して成功
        Try
            ' In VB string comparison Nothing equals "", so a Nothing key also gets this message
            ' text rather than "".
            If strPrmKey = "" Then
                Return "キーの指定がありません。nullです。"
            End If

            If String.IsNullOrEmpty(strMoijiretu) Then
                Return ""
            End If

            Dim strAtai As String
            Dim strary As String()
            strAtai = ""

            ' Only leading spaces are removed, so a first key that has leading spaces can still
            ' match.
            strMoijiretu = strdelmita & strMoijiretu.TrimStart() & strdelmita
            Dim strKeyStart As String
            strKeyStart = strdelmita & strPrmKey.Trim & "="
            strary = Split(strMoijiretu, strKeyStart, , vbTextCompare)

            If strary.Length >= 2 Then
                strAtai = strary(1)
                Dim startIndex As Integer
                startIndex = strAtai.IndexOf(strdelmita)
                If startIndex <> -1 Then
                    strAtai = strAtai.Substring(0, startIndex)
                End If

            End If

            ' A blank phase-one value, as in "key=;", falls through to phase two.
            If Not String.IsNullOrWhiteSpace(strAtai) Then
                Return strAtai

            End If


            ' Phase two handles a key followed by a half-width or full-width space before "=". At
            ' each marker, the last delimiter-separated piece before it is trimmed and compared
            ' case-sensitively with the key. The value is then trimmed up to the next delimiter.
            ' If a second marker matches after a value was found, the result is reset to "" and
            ' the loop ends.
            Dim i As Integer = -1

            Do While strMoijiretu.IndexOf(" =", i + 1) > -1 OrElse strMoijiretu.IndexOf("　=", i + 1) > -1

                ' The nearer marker is taken, so a later half-width one does not skip a full-width one.
                If strMoijiretu.IndexOf(" =", i + 1) > -1 AndAlso (strMoijiretu.IndexOf("　=", i + 1) = -1 OrElse strMoijiretu.IndexOf(" =", i + 1) < strMoijiretu.IndexOf("　=", i + 1)) Then
                    i = strMoijiretu.IndexOf(" =", i + 1) + 2
                Else
                    i = strMoijiretu.IndexOf("　=", i + 1) + 2

                End If
                Dim strAtais As String = ""

                ' Here i is never beyond the end of the text, and when i equals Length, Substring
                ' returns "".
                If strMoijiretu.Length >= i Then
                    strAtais = strMoijiretu.Substring(i)
                End If
                Dim str As String()
                str = Split(strMoijiretu.Substring(0, i - 2), strdelmita)

                If str(str.Count - 1).Trim = strPrmKey Then
                    If strAtais.IndexOf(strdelmita) > -1 Then
                        strAtais = strAtais.Substring(0, strAtais.IndexOf(strdelmita))
                    End If
                    If Not String.IsNullOrWhiteSpace(strAtai) Then
                        strAtai = ""
                        Exit Do
                    End If

                    strAtai = strAtais.Trim

                End If
            Loop

            Return strAtai
        Catch ex As Exception
            Return ex.ToString
        End Try

    End Function


    ''' <summary>
    ''' In binary mode this is phase one with a case-sensitive Split, and a missing key returns ""
    ''' without any fallback. Text mode compares trimmed names after widening and ignoring case, so
    ''' "ｋｅｙ" matches "KEY". It returns everything after the first "=" untrimmed, so "a= x=y" gives
    ''' " x=y". If no name matches, it falls back to the three-argument version.
    ''' </summary>
    Private Function PrmGet_KeySplit(ByVal strMoijiretu As String, ByVal strPrmKey As String, ByVal strdelmita As String, ByVal blnCompareMethodBinary As Boolean) As String
        Try
            If strPrmKey = "" OrElse strPrmKey Is Nothing Then
                Return ""
            End If

            If String.IsNullOrEmpty(strMoijiretu) Then
                Return ""
            End If
            Dim strAtai As String
            strAtai = ""
            If blnCompareMethodBinary Then
                strMoijiretu = strdelmita & strMoijiretu.TrimStart() & strdelmita
                Dim strKeyStart As String
                strKeyStart = strdelmita & strPrmKey.Trim & "="
                Dim strary() As String
                strary = Split(strMoijiretu, strKeyStart)
                If strary.Length >= 2 Then
                    strAtai = strary(1)
                Else
                    Return ""
                End If
                Dim startIndex As Integer
                startIndex = strAtai.IndexOf(strdelmita)
                If startIndex <> -1 Then
                    strAtai = strAtai.Substring(0, startIndex)
                End If

            Else
                strAtai = ""
                Dim data() As String = Split(strMoijiretu, strdelmita)

                strPrmKey = strPrmKey.Trim
                Dim sline() As String
                For Each a1 In data
                    sline = a1.Split("=")
                    If String.Equals(StrConv(strPrmKey, VbStrConv.Wide), StrConv(sline(0).Trim, VbStrConv.Wide), StringComparison.CurrentCultureIgnoreCase) AndAlso sline.Length >= 2 Then
                        strAtai = a1.Substring(sline(0).Length + 1)
                        Return strAtai
                    End If
                Next

                strAtai = PrmGet_KeySplit(strMoijiretu, strPrmKey, strdelmita)

            End If

            Return strAtai
        Catch ex As Exception
            Return ex.ToString

        End Try

    End Function

    ''' <summary>
    ''' Blank pieces are skipped. A piece without a value delimiter gets the value "", and key and
    ''' value are both trimmed. A piece with two or more value delimiters throws. The first
    ''' occurrence of a key wins and key comparison is case-sensitive, so "a=1; b = 2;a=3;c" gives
    ''' a→1, b→2, c→"".
    ''' </summary>
    Public Shared Function PrmToDictionary(ByVal parameters As String) As Dictionary(Of String, String)
        Return PrmToDictionary(parameters, ";", "=")
    End Function

    Public Shared Function PrmToDictionary(ByVal parameters As String, ByVal parameterDelimiter As String, ByVal valueDelimiter As String) As Dictionary(Of String, String)

        ' パラメータ文字列からディクショナリを生成する
        Dim dic As New Dictionary(Of String, String)

        ' 文字列を区切り文字で分割し、それぞれのパラメータを処理する
        Dim parameterArray As String() = Split(parameters, parameterDelimiter)

        For Each param As String In parameterArray
            If Not String.IsNullOrWhiteSpace(param) Then

                ' パラメータをキーと値に分割し、ディクショナリに追加する
                Dim keyValueArray As String() = Split(param, valueDelimiter)
                If keyValueArray.Count = 1 Then
                    Dim key As String = Trim(keyValueArray(0))
                    If Not dic.ContainsKey(key) Then
                        dic.Add(key, "")
                    End If

                ElseIf keyValueArray.Count = 2 Then
                    Dim key As String = Trim(keyValueArray(0))
                    Dim value As String = Trim(keyValueArray(1))
                    If Not dic.ContainsKey(key) Then
                        dic.Add(key, value)
                    End If

                Else
                    Throw New ArgumentException("Invalid parameter format: " & param)
                End If

            End If
        Next

        Return dic
    End Function
    Public Shared Function DictionaryToPrm(ByVal dic As Dictionary(Of String, String)) As String

        Return DictionaryToPrm(dic, ";", "=")
    End Function
    ''' <summary>
    ''' Joins "key=value" pairs with no trailing delimiter and no escaping. A value that contains
    ''' either delimiter will not split back the same way in PrmToDictionary.
    ''' </summary>
    Public Shared Function DictionaryToPrm(ByVal dic As Dictionary(Of String, String), ByVal parameterDelimiter As String, ByVal valueDelimiter As String) As String

        ' パラメータ文字列を生成する
        Dim listItems As New List(Of String)
        For Each kvp As KeyValuePair(Of String, String) In dic
            listItems.Add(kvp.Key & valueDelimiter & kvp.Value)
        Next

        Return String.Join(parameterDelimiter, listItems)

    End Function

    ''' <summary>
    ''' Pieces without "=" show a message box and are skipped. For a piece with several "=", only
    ''' the text between the first and second "=" becomes the value. Keys are not trimmed, and a
    ''' repeated key makes Dictionary.Add throw.
    ''' </summary>
    Public Function PrmSet(ByVal strMoijiretu As String, ByVal strAtai As String) As String
        Dim dicFlag As New Dictionary(Of String, String)

        Dim ary As String() = Split(strAtai, ";")

        For Each b As String In ary
            If Not String.IsNullOrWhiteSpace(b) Then
                If Split(b, "=").Count < 2 Then
                    MessageBox.Show("PrmSet　[=]  がありません" & b)
                Else
                    dicFlag.Add(Split(b, "=")(0), Split(b, "=")(1))

                End If
            End If
        Next

        Return PrmSet(strMoijiretu, dicFlag, ";")
    End Function
    ''' <summary>
    ''' Every non-blank piece goes into the dictionary, so a trailing or doubled delimiter adds
    ''' nothing. The key is trimmed and the value is everything after the first "=". A piece without
    ''' "=" gets the whole piece as both key and value, and a repeated key throws.
    ''' </summary>
    Public Function PrmSet(ByVal strMoijiretu As String, ByVal strAtai As String, ByVal strDelimita As String) As String
        Dim dicFlag As New Dictionary(Of String, String)

        Dim ary As String() = Split(strAtai, strDelimita)

        For Each b As String In ary
            If Not String.IsNullOrWhiteSpace(b) Then
                ' Mid from InStr+1 keeps everything after the first "=", so "a=b=c" stores "b=c"
                ' where the two-argument overload would store "b".
                dicFlag.Add(Trim(Split(b, "=")(0)), Mid(b, InStr(b, "=") + 1))
            End If
        Next


        Return PrmSet(strMoijiretu, dicFlag, strDelimita)
    End Function

    Public Function PrmSet(ByVal strMoijiretu As String, ByVal dicFlag As Dictionary(Of String, String)) As String
        Return PrmSet(strMoijiretu, dicFlag, ";")
    End Function

    ''' <summary>
    ''' Appends the delimiter unless the text, with trailing spaces ignored, already ends with it.
    ''' "a=1" has LastIndexOf -1, and 3 &gt; 0, so it becomes "a=1;". "a=1;" gives 4 &gt; 4, false,
    ''' so it is unchanged, and "" is also left unchanged.
    ''' </summary>
    Public Function PrmSet_Delimita付加(ByVal strMoijiretu As String, Optional strDelimita As String = ";") As String
        If strMoijiretu.TrimEnd.Length > strMoijiretu.TrimEnd.LastIndexOf(strDelimita) + strDelimita.Length Then
            strMoijiretu = strMoijiretu & strDelimita
        End If

        Return strMoijiretu

    End Function

    ''' <summary>
    ''' For each key, the first piece whose name before "=" matches case-insensitively gets the new
    ''' value. That piece keeps its own spelling of the name but loses the spaces around it. Pieces
    ''' that are "=" alone or have no "=" are never matched. A trailing delimiter stays as an empty
    ''' piece, so adding b=2 to "a=1;" gives "a=1;;b=2".
    ''' </summary>
    Public Function PrmSet(ByVal strMoijiretu As String, ByVal dicFlag As Dictionary(Of String, String), ByVal strdelmita As String) As String
        Dim str = Split(strMoijiretu, strdelmita)

        For Each a In dicFlag.Keys.ToArray
            Dim i As Integer
            Dim strNama As String

            ' When the loop finishes without Exit For, VB leaves i at UBound+1, and the test below
            ' relies on that value to mean the key is missing.
            For i = 0 To UBound(str)
                If Not String.IsNullOrWhiteSpace(str(i)) Then
                    If Not str(i).Trim = "=" AndAlso str(i).IndexOf("=") >= 0 Then
                        strNama = str(i).Substring(0, str(i).IndexOf("=")).Trim
                        If LCase(a.Trim) = LCase(strNama.Trim) Then
                            str(i) = str(i).Substring(0, str(i).IndexOf("=")).Trim & "=" & dicFlag(a)
                            Exit For
                        End If
                    End If
                End If
            Next

            '同一キーがない場合
            If i > str.Count - 1 Then
                '追加項目
                If Not (str.Count = 1 And str(0) = "") Then
                    ' An empty existing string splits into the single element "", and the new pair
                    ' takes that slot, so the result has no leading delimiter.
                    ReDim Preserve str(str.Count)
                End If
                str(str.Count - 1) = a.Trim & "=" & dicFlag(a)
            End If

        Next

        Return Join(str, strdelmita)

    End Function


    Public Function keyVlue文字列比較(ByVal strA As String, ByVal strB As String) As Boolean
        Try
            Return keyVlue文字列比較(strA, strB, ";")


        Catch ex As Exception
            Throw ex

        End Try
    End Function
    ''' <summary>
    ''' Pairs are taken from A, then from B, and only pieces with exactly one "=" supply keys. Each
    ''' key's PrmGet value, trimmed, must be the same in both strings. A key present on one side
    ''' only compares its value with "". Pair order does not matter, so "a=1;b=2" and "b=2;a=1"
    ''' compare True.
    ''' </summary>
    Public Function keyVlue文字列比較(ByVal strA As String, ByVal strB As String, strDelimita As String) As Boolean
        Try

            '文字列Aに文字列bkeyと同じkey の　Valueが含まれていること
            Dim flg As Boolean = True

            Dim keyA() As String = Split(strA, strDelimita)


            For Each a In keyA
                If Split(a, "=").Count = 2 Then
                    Dim k As String = Split(a, "=")(0)
                    If PrmGet(strB, k, strDelimita).Trim <> PrmGet(strA, k, strDelimita).Trim Then
                        flg = False
                        Exit For
                    End If
                End If
            Next

            If flg = True Then
                Dim keyb() As String = Split(strB, strDelimita)
                For Each a In keyb
                    If Split(a, "=").Count = 2 Then
                        Dim k As String = Split(a, "=")(0)
                        If PrmGet(strB, k, strDelimita).Trim <> PrmGet(strA, k, strDelimita).Trim Then
                            flg = False
                            Exit For
                        End If
                    End If
                Next
            End If

            Return flg

        Catch ex As Exception
            Throw ex

        End Try

    End Function
    ''' <summary>
    ''' Looks up strKey and then strKey2 one level down in the Dictionary(Of String, Object) filled
    ''' by dicserializeReverce from strPrm. A Nothing, missing or non-dictionary value at either
    ''' level returns "". A nested dictionary is passed to dicserialize along with the function's
    ''' own return variable. Any other value is returned as text.
    ''' </summary>
    Public Function Get_dicserializeValue(ByVal strPrm As String, ByVal strKey As String, ByVal strKey2 As String) As String
        Dim oBJdic As New Dictionary
        Dim sdicReverce As New Dictionary(Of String, Object)

        Try
            If oBJdic.dicserializeReverce(0, sdicReverce, strPrm) = False Then
                'データの復元処理に失敗しました。
                Throw New Exception("データの復元処理に失敗しました。")
            End If

            If sdicReverce.ContainsKey(strKey) Then
                If sdicReverce(strKey) Is Nothing Then
                    Return ""
                ElseIf TypeOf sdicReverce(strKey) Is Dictionary(Of String, Object) Then
                    Dim sdicReverce2 = CType(sdicReverce(strKey), Dictionary(Of String, Object))
                    If sdicReverce2.ContainsKey(strKey2) Then
                        If sdicReverce2(strKey2) Is Nothing Then
                            Return ""
                        ElseIf TypeOf sdicReverce2(strKey2) Is Dictionary(Of String, Object) Then
                            If oBJdic.dicserialize(0, CType(sdicReverce2(strKey2), Dictionary(Of String, Object)), Get_dicserializeValue) = False Then
                                Return ""

                            End If
                        ElseIf TypeOf sdicReverce(strKey) Is String Then
                            Get_dicserializeValue = String.Copy(CStr(sdicReverce2(strKey2)))
                        Else
                            Get_dicserializeValue = sdicReverce2(strKey2).ToString
                        End If
                    Else
                        Return ""
                    End If

                Else
                    Return ""
                End If
            Else
                Return ""
            End If
            Return Get_dicserializeValue

        Catch ex As Exception
            Throw
        Finally
            ' Runs on success and on failure alike, emptying the restored dictionary and dropping
            ' both references.
            sdicReverce.Clear()
            sdicReverce = Nothing
            oBJdic = Nothing

        End Try

    End Function
    ''' <summary>
    ''' Names come from the first record only. Each record is expanded into "name&lt;TAB&gt;value"
    ''' rows joined by CRLF, then the records are joined with "[行]" and split back, giving one
    ''' element per record. Nothing or an empty array returns an empty array.
    ''' </summary>
    Public Function ParameterCenter_PrmGet(ByVal strParameterArray() As String) As String()
        '設計変換で最初の一個を除いたパラメータセンターに変換

        'Rec_行　を　項目Array(項目名から作成)配列の形のデータにする
        If strParameterArray Is Nothing Then
            Return New String() {}
        End If
        If strParameterArray.Count = 0 Then
            Return New String() {}
        End If
        Dim 属性名配列 As String() = ParameterCenter属性名配列(strParameterArray(0))
        Dim strPrmKey As String = ""

        For Each a In strParameterArray

            If Not String.IsNullOrWhiteSpace(strPrmKey) Then
                strPrmKey &= "[行]"
            End If
            strPrmKey &= Join(ParameterCenter値取出(a, 属性名配列), vbCrLf)

        Next
        Return Split(strPrmKey, "[行]")


    End Function

    ''' <summary>
    ''' Applies the update only when the record's date range covers str歩掛年月日. Otherwise it returns
    ''' "", which replaces the record instead of leaving it unchanged.
    ''' </summary>
    Public Function ParameterCenter値更新(ByVal str歩掛年月日 As String, ByVal strRec_行 As String, ByVal str項目名Array() As String, ByVal str項目名 As String, ByVal str項目値 As String) As String
        Dim strValueArray As String()

        strValueArray = ParameterCenter値取出(strRec_行, str項目名Array)
        If ParameterCenter値取出_有効範囲判定(str歩掛年月日, strValueArray) = True Then
            Return ParameterCenter値更新(strRec_行, str項目名Array, str項目名, str項目値)

        Else
            Return ""

        End If

    End Function
    ''' <summary>
    ''' Returns "" when the record is outside the date range, so the caller cannot tell this apart
    ''' from a missing item.
    ''' </summary>
    Public Function ParameterCenter値取出(ByVal str歩掛年月日 As String, ByVal strRec_行 As String, ByVal str項目名Array() As String, ByVal str項目名 As String) As String
        Dim strValueArray As String()

        strValueArray = ParameterCenter値取出(strRec_行, str項目名Array)
        If ParameterCenter値取出_有効範囲判定(str歩掛年月日, strValueArray) = True Then
            Return ParameterCenter値取出(strRec_行, str項目名Array, str項目名)


        Else
            Return ""

        End If
    End Function
    Public Function ParameterCenter値取出(ByVal str歩掛年月日 As String, ByVal strRec_行 As String, ByVal str項目名Array() As String) As String()
        Dim strValueArray As String()

        strValueArray = ParameterCenter値取出(strRec_行, str項目名Array)
        If ParameterCenter値取出_有効範囲判定(str歩掛年月日, strValueArray) = True Then
            Return strValueArray


        Else
            Return New String() {""}

        End If

    End Function
    ''' <summary>
    ''' A non-date str歩掛年月 disables the filter and returns True. Only rows with exactly one tab are
    ''' read. A 開始年月日 later than the date, or a 終了年月日 earlier than it, gives False, and equal dates
    ''' count as inside. For example, with start 2020/04/01 and end 2021/03/31, the date 2021/03/31
    ''' is in range and 2021/04/01 is not.
    ''' </summary>
    Public Function ParameterCenter値取出_有効範囲判定(ByVal str歩掛年月 As String, ByVal str値Array() As String) As Boolean
        '日付は完全一致は有効とする
        'falseは期間外

        Try
            Dim str項目名 As String
            If Not IsDate(str歩掛年月) Then
                Return True
            End If

            For Each strRec_行 As String In str値Array
                If Split(strRec_行, vbTab).Count = 2 Then
                    str項目名 = Split(strRec_行, vbTab)(0).Trim
                    If str項目名 = "開始年月日" Then
                        If IsDate(Split(strRec_行, vbTab)(1)) AndAlso IsDate(str歩掛年月) AndAlso IsDate(Split(strRec_行, vbTab)(1)) Then
                            If CDate(Split(strRec_行, vbTab)(1)) > CDate(str歩掛年月) Then
                                Return False
                            End If
                        End If
                    ElseIf str項目名 = "終了年月日" Then
                        If IsDate(Split(strRec_行, vbTab)(1)) AndAlso IsDate(str歩掛年月) AndAlso IsDate(Split(strRec_行, vbTab)(1)) AndAlso CDate(Split(strRec_行, vbTab)(1)) < CDate(str歩掛年月) Then
                            Return False
                        End If

                    End If

                End If
            Next
            Return True

        Catch ex As Exception
            Return False

        End Try

    End Function
    ''' <summary>
    ''' Expands the record, replaces the value of the first row whose trimmed name equals str項目名,
    ''' and rebuilds the record. The first row must be the "-項目名-" head, because its value starts
    ''' the result and the loop begins at row 1. For example, with names {"-項目名-","単価","数量"},
    ''' setting 数量 to 8 in "鉄筋[単価]100[数量]5" gives "鉄筋[単価]100[数量]8". An unknown name returns the
    ''' record unchanged.
    ''' </summary>
    Public Function ParameterCenter値更新(ByVal strRec_行 As String, ByVal str項目名Array() As String, ByVal str項目名 As String, ByVal str項目値 As String) As String

        Try
            '  strRec_行　を　項目Array(項目名から作成)配列の形にする → 値の変更 → strRec_行への値を更新して返す

            Dim str項目設定Array As String()
            str項目設定Array = ParameterCenter値取出(strRec_行, str項目名Array)

            For lngcntr As Integer = 1 To str項目設定Array.Count - 1
                If Split(str項目設定Array(lngcntr), vbTab).Count > 1 Then
                    If Split(str項目設定Array(lngcntr), vbTab)(0).Trim = str項目名.Trim Then
                        str項目設定Array(lngcntr) = str項目名.Trim & vbTab & str項目値
                        Dim strRec_行2 As String = Split(str項目設定Array(0), vbTab)(1)
                        For lngcntr2 As Integer = 1 To str項目設定Array.Count - 1
                            strRec_行2 &= "[" & Split(str項目設定Array(lngcntr2), vbTab)(0) & "]" & Split(str項目設定Array(lngcntr2), vbTab)(1)
                        Next

                        Return strRec_行2
                    End If
                End If
            Next
            Return strRec_行
        Catch ex As Exception
            Return "Err" & vbTab & "文字列の展開に失敗しました"

        End Try
    End Function
    Public Function ParameterCenter値取出(ByVal strRec_行 As String, ByVal str項目名Array() As String, ByVal str項目名 As String) As String

        Try
            ' Both the requested name and each row name are uppercased and widened, so "abc",
            ' "ABC" and "ＡＢＣ" are treated as the same name.
            str項目名 = StrConv(StrConv(str項目名.Trim, VbStrConv.Uppercase, 0), VbStrConv.Wide, 0)
            Dim str項目設定Array As String() = ParameterCenter値取出(strRec_行, str項目名Array)

            For Each strParam As String In str項目設定Array
                If Split(strParam, vbTab).Count > 1 AndAlso StrConv(StrConv(Split(strParam, vbTab)(0).Trim, VbStrConv.Uppercase, 0), VbStrConv.Wide, 0) = str項目名 Then
                    Return Split(strParam, vbTab)(1)

                End If
            Next
            Return ""

        Catch ex As Exception
            Return "Err" & vbTab & "文字列の展開に失敗しました"

        End Try

    End Function
    ''' <summary>
    ''' This is the core parser that the other ParameterCenter methods use. The "-項目名-" head takes
    ''' the text before the first "[". Any other name takes the text after its first "[name]", up to
    ''' the nearest following tag of any listed name. Names missing from the record produce no row.
    ''' For example, "鉄筋[単価]100[数量]5" gives "-項目名-&lt;TAB&gt;鉄筋", "単価&lt;TAB&gt;100" and
    ''' "数量&lt;TAB&gt;5".
    ''' </summary>
    Public Function ParameterCenter値取出(ByVal strRec_行 As String, ByVal str項目名Array() As String) As String()

        Try
            '  strRec_行　を　項目Array(項目名から作成)配列の形にする

            Dim 処理文字 As String
            処理文字 = ""



            strRec_行 = Replace(strRec_行, "[-項目名-]", "")

            For Each str項目名 As String In str項目名Array

                Dim index項目名 As Integer = -1
                Dim strKey As String = str項目名
                Dim str値 As String = ""
                If str項目名 = "-項目名-" Then


                    str値 = Split(strRec_行, "[")(0)
                Else
                    If strRec_行.IndexOf("[" & str項目名 & "]") = -1 Then
                        str値 = ""
                        Continue For
                    End If
                    Dim str残り As String
                    str残り = Split(strRec_行, "[" & str項目名 & "]")(1)

                    ' Starting at the remainder's length means that when no listed tag follows,
                    ' the value runs to the end. A "[" that does not open a listed tag stays
                    ' inside the value.
                    index項目名 = str残り.Length
                    For Each str項目名a As String In str項目名Array
                        Dim ibase As Integer
                        ibase = str残り.IndexOf("[" & str項目名a & "]")

                        If ibase > -1 AndAlso ibase < index項目名 Then
                            index項目名 = ibase

                        End If
                    Next
                    If index項目名 = -1 Then
                        str値 = str残り

                    Else

                        str値 = str残り.Substring(0, index項目名)
                    End If
                End If

                If Not String.IsNullOrWhiteSpace(処理文字) Then
                    処理文字 &= vbCrLf
                End If

                処理文字 &= strKey & vbTab & str値
            Next
            Return Split(処理文字, vbCrLf)
        Catch ex As Exception
            Return Split("Err" & vbTab & "文字列の展開に失敗しました", vbCrLf)

        End Try

    End Function
    ''' <summary>
    ''' Reads 対象文字列 (records separated by "|"), 取得項目 (names separated by "[,]", empty meaning every
    ''' name) and 歩掛年月 from gdicprm. The dictionary is then cleared and refilled with 戻配列, a
    ''' rows-by-columns array of in-range records, plus 取得項目, 行数 and 項目数. 行数 holds the last row
    ''' index, so three matching records give 2 and none give -1. On failure the keys are reset to
    ''' empty values and the exception is rethrown.
    ''' </summary>
    Public Function ParameterCenter_値取得(ByRef gdicprm As Dictionary(Of String, Object))

        Try
            Dim oDic As New Dictionary

            Dim str対象文字列 As String
            str対象文字列 = oDic.ValueGet(gdicprm, "対象文字列", "")
            Dim str取得項目 As String
            str取得項目 = oDic.ValueGet(gdicprm, "取得項目", "")
            Dim str歩掛年月 As String
            str歩掛年月 = oDic.ValueGet(gdicprm, "歩掛年月", "")
            Dim ary対象文字列 As String()

            ary対象文字列 = Split(str対象文字列, "|")

            Dim strProperty() As String

            ' Names are taken from the first record only, so every record is read with the first
            ' record's tags.
            strProperty = ParameterCenter属性名配列(ary対象文字列(0))

            If String.IsNullOrWhiteSpace(str取得項目) Then
                str取得項目 = Join(strProperty, "[,]")
            End If

            ' Sized for every record; only rows within the date range are filled, and those are
            ' copied into ary戻配列 below.
            Dim strary(ary対象文字列.Count - 1, Split(str取得項目, "[,]").Count - 1) As String

            Dim intRow As Integer = -1
            For lngCntr As Integer = 0 To ary対象文字列.Count - 1
                ' Narrowing full-width brackets first lets tags such as "［単価］" match the "[name]"
                ' searches. Keyword tokens are then turned back into their characters.
                Dim str値 As String = Delimita_Keyword_Nrrow(ary対象文字列(lngCntr))
                str値 = KeywordHenkanToKey(str値)


                Dim ary値() As String = ParameterCenter値取出(str値, strProperty)

                If Not IsDate(str歩掛年月) OrElse ParameterCenter値取出_有効範囲判定(str歩掛年月, ary値) Then

                    intRow = intRow + 1
                    For lngCntr2 As Integer = 0 To Split(str取得項目, "[,]").Count - 1

                        ' A requested name that is absent from the record leaves "" in that cell.
                        Dim str値単 As String = ParameterCenter値取出(str値, strProperty, Split(str取得項目, "[,]")(lngCntr2))
                        strary(intRow, lngCntr2) = str値単

                    Next
                End If
            Next

            ' With no matching record intRow is -1, and the bound -1 gives a zero-length first
            ' dimension instead of an error.
            Dim ary戻配列(intRow, Split(str取得項目, "[,]").Count - 1) As String
            For lngRow As Integer = 0 To intRow
                For lngColumn As Integer = 0 To Split(str取得項目, "[,]").Count - 1
                    ary戻配列(lngRow, lngColumn) = strary(lngRow, lngColumn)
                Next
            Next

            gdicprm.Clear()
            gdicprm.Add("戻配列", ary戻配列)
            gdicprm.Add("取得項目", str取得項目)
            gdicprm.Add("行数", intRow)
            gdicprm.Add("項目数", Split(str取得項目, "[,]").Count)

            Return True


        Catch ex As Exception
            gdicprm.Clear()
            gdicprm.Add("戻配列", New Object() {})
            gdicprm.Add("取得項目", "")
            gdicprm.Add("行数", 0)
            gdicprm.Add("項目数", 0)
            Throw ex

        End Try
    End Function
    ''' <summary>
    ''' Only the text before the first "|" is read. "[-項目名-]" is removed, full-width brackets are
    ''' mapped to half-width, and the text is split on "[". The head piece has no "]" and yields
    ''' "-項目名-", and each later piece contributes its text before "]". For example, "鉄筋[単価]100[数量]5"
    ''' gives {"-項目名-","単価","数量"}.
    ''' </summary>
    Public Function ParameterCenter属性名配列(ByVal strParameterAll As String) As String()
        Dim str設定項目() As String

        str設定項目 = Split(Replace(Replace(Replace(Split(strParameterAll, "|")(0), "[-項目名-]", ""), "［", "["), "］", "]"), "[")

        Dim str処理項目名 As String
        str処理項目名 = ""
        For Each str項目 In str設定項目
            '項目名[データ型]
            Dim index As Integer = str項目.IndexOf("]")
            If index < 0 Then
                str処理項目名 = "-項目名-"
            Else
                If Not String.IsNullOrWhiteSpace(str処理項目名) Then
                    str処理項目名 = str処理項目名 & vbTab
                End If


                str処理項目名 = str処理項目名 & str項目.Substring(0, index)

            End If

        Next

        Return Split(str処理項目名, vbTab)

    End Function
    ''' <summary>
    ''' Uses the first "|"-separated item that starts with キー名+"[", and returns the value after
    ''' "[属性名]" up to the next "[". A [表示する] value containing ":" after its first character becomes
    ''' "True" if it equals one of the ";"-separated entries in 条件式, and "False" otherwise. For
    ''' example, "x:1" with 条件式 "x:1;y:2" gives "True". Errors and no match return "".
    ''' </summary>
    Public Function parameterCenter_ValueGet(ByVal parameterSenter項目文字列 As String, ByVal キー名 As String, ByVal 属性名 As String, ByVal 条件式 As String) As String
        Try
            Dim str As String() = Split(parameterSenter項目文字列, "|")
            For Each 項目 As String In str
                If 項目.StartsWith(キー名 & "[") Then
                    Dim 属性名1 As String = "[" & 属性名 & "]"
                    Dim starting As Integer = 項目.IndexOf(属性名1)
                    If starting > 0 Then
                        Dim ending As Integer = 項目.IndexOf("[", starting + 1)
                        Dim str属性値 As String
                        If ending > 0 Then
                            str属性値 = 項目.Substring(starting + 属性名1.Length, ending - starting - 属性名1.Length)
                        Else
                            str属性値 = 項目.Substring(starting + 属性名1.Length)
                        End If
                        If 属性名1 = "[表示する]" AndAlso str属性値.IndexOf(":") > 0 Then
                            Dim str条件式配列 As String()
                            str条件式配列 = 条件式.Split(";")

                            For Each 文字 As String In str条件式配列
                                If str属性値 = 文字 Then
                                    str属性値 = "True"
                                    Exit For
                                End If
                            Next
                            If str属性値 <> "True" Then
                                str属性値 = "False"

                            End If
                        End If
                        Return str属性値
                    End If

                End If
            Next


        Catch ex As Exception

        End Try
        Return ""

    End Function
    ''' <summary>
    ''' Replaces each tag shaped like strOrg, such as "&lt;menu&gt;", with a CRLF. After a "&lt;",
    ''' only characters that appear in the pattern's inner text are collected, compared in
    ''' lowercase, and the others are ignored. So "a&lt;Me nu&gt;b" becomes "a"+CRLF+"b". The inner
    ''' part of the pattern must be lowercase to match anything.
    ''' </summary>
    Public Shared Function SK_MojiChikan(ByVal strMojiretu As String, ByVal strOrg As String, ByVal strDest As String) As String

        SK_MojiChikan = strMojiretu
        Dim strIchigen As String
        Dim intIchi As Integer
        Dim lngcntr As Integer
        lngcntr = 1

        strIchigen = ""
        intIchi = 0
        'ヒトマス空いているが▼　に　<>　とかついてくるため
        strOrg = Replace(strOrg, " ", "")

        If Left(strOrg, 1) <> "<" Or Right(strOrg, 1) <> ">" Then
            System.Diagnostics.Debugger.Break()
        End If
        Do While lngcntr <= Len(strMojiretu)
            If Mid(strMojiretu, lngcntr, 1) = Left(strOrg, 1) Then '開始文字列検索開始
                strIchigen = Left(strOrg, 1) '開始文字列検索検索開始後、検索結果を strIchigen　に戻す
                intIchi = lngcntr
            End If
            If intIchi > 0 Then
                If InStr(Mid(strOrg, 2, Len(strOrg) - 2), LCase(Mid(strMojiretu, lngcntr, 1))) <> 0 Then
                    strIchigen = strIchigen & LCase(Mid(strMojiretu, lngcntr, 1))
                End If
            End If
            If Mid(strMojiretu, lngcntr, 1) = Right(strOrg, 1) Then '終了文字列検索
                If strIchigen = Left(strOrg, Len(strOrg) - 1) Then
                    '<menu>　の時
                    strMojiretu = Mid(strMojiretu, 1, intIchi - 1) & vbCrLf & Mid(strMojiretu, lngcntr + 1)
                End If
                strIchigen = ""
                If intIchi > 0 Then
                    ' Scanning resumes just after the "<", so the text that moved up after a
                    ' replacement, and any "<" inside a rejected tag, is examined again.
                    lngcntr = intIchi + 1 'ここがLLoopが必要な理由です。なし(Do while lngcntr <= Len(strMojiretu)へ行きます。)
                    intIchi = 0
                Else
                    lngcntr = lngcntr + 1
                End If
            Else
                lngcntr = lngcntr + 1
            End If
        Loop

        Return strMojiretu
    End Function

    ''' <summary>
    ''' Returns the num-th token, counting from 1. The appended delimiter gives the last token an
    ''' end. For strtok("a,b,c", ",", 2), temp is "a,b,c,", the delimiters are found at 2 and then
    ''' 4, and Mid(temp, 3, 1) gives "b". A num past the last token, or num 0, returns "".
    ''' </summary>
    Public Function strtok(ByVal temp2 As String, ByVal Delimita As String, ByVal num As Integer) As String
        Dim iCount As Integer
        Dim iNextCount As Integer
        Dim temp As String
        Dim rtn As String
        Dim pos As Integer

        temp = temp2 & Delimita

        For pos = 1 To num


            iNextCount = iCount
            iCount = InStr(iNextCount + 1, temp, Delimita)


            If iCount = 0 And iNextCount > 0 Then
                Return ""
            End If


        Next pos

        If iCount = 0 Then
            rtn = temp.Substring(Len(temp) - iNextCount)
        Else
            rtn = Mid(temp, iNextCount + 1, iCount - iNextCount - 1)
        End If
        strtok = rtn
    End Function

    ''' <summary>
    ''' Counts the delimiters plus one: "a,b,c" gives 3, and "" gives 1 because the first InStr
    ''' already returns 0.
    ''' </summary>
    Public Function toknum(ByVal temp2 As String, ByVal Delimita As String) As Integer
        Dim iCount As Integer
        Dim num As Integer
        Dim iNextCount As Integer

        iNextCount = 1
        num = 0
        iCount = 1
        Do While iCount <> 0
            iCount = InStr(iNextCount, temp2, Delimita)
            iNextCount = iCount + 1
            num = num + 1
        Loop

        toknum = num
    End Function
    '取り消し処理（例：<取り消し>    </取り消し>　間の文字列を取り消し処理）する
    Public Function 取り消し(ByVal str処理対象文字 As String, ByVal 開始文字 As String, ByVal 終了文字 As String) As String
        If str処理対象文字 = "" Then
            Return str処理対象文字
        End If
        For i As Integer = 1 To CountChar(str処理対象文字, 開始文字)
            str処理対象文字 = 取り消し_sub(str処理対象文字, 開始文字, 終了文字)
        Next

        Return str処理対象文字

    End Function
    Private Function 取り消し_sub(ByVal str処理対象文字 As String, ByVal 開始文字 As String, ByVal 終了文字 As String)
        Dim intStart As Integer
        Dim intEnd As Integer

        intStart = str処理対象文字.IndexOf(開始文字)
        If intStart < 0 Then
            Return str処理対象文字
        End If
        ' The end marker is searched for from just after the start, so a span is never shorter
        ' than one character before its end marker.
        intEnd = str処理対象文字.IndexOf(終了文字, intStart + 1)

        If intStart >= 0 And intEnd >= 0 Then
            ' The span runs from 開始文字 through the whole of 終了文字; with "(" and ")",
            ' "a(b)c" becomes "ac". An unmatched start leaves the text unchanged.
            Return str処理対象文字.Remove(intStart, intEnd + 終了文字.Length - intStart)
        Else
            Return str処理対象文字
        End If
    End Function
    Private Function CountChar(ByVal s As String, ByVal c As Char) As Integer
        'Replace関数を使用して'cが除かれた文字列との長さの差を数える
        Return s.Length - s.Replace(c.ToString(), "").Length
    End Function

    ''' <summary>
    ''' Removes every character that IO.Path.GetInvalidFileNameChars reports, unlike ファイル名禁則文字処理,
    ''' which widens characters instead of removing them. The characters found are listed in the
    ''' dialog only when ShowMessageBox.Show is passed. A Nothing name is returned as Nothing
    ''' through the catch.
    ''' </summary>
    Public Function RemoveFileNameInvalidChars(ByVal strFileName As String, Optional ByVal ShowMessageBox As ShowMessageBox = ShowMessageBox.NoMessage) As String
        Try

            '禁止文字の配列
            Dim invalidStr As Char() = IO.Path.GetInvalidFileNameChars()

            Dim strInvalidChars As String =
                New String(invalidStr)

            Dim strMessText As String = ""
            For Each strInvalidChar As Char In invalidStr
                If strFileName.Contains(strInvalidChar) Then
                    strMessText &= "「" & strInvalidChar & "」"
                End If
            Next

            If strMessText <> "" Then
                If ShowMessageBox = ShowMessageBox.Show Then
                    MessageBox.Show("ファイル名として使用できない文字" & strMessText & "が含まれています。" & vbCr & vbCr & "使用できない文字を削除します。", "確認", MessageBoxButtons.OK)
                End If
                ' All invalid characters go into one escaped character class, so a single Replace
                ' pass removes every one of them.
                Dim pattern As String = String.Format("[{0}]", System.Text.RegularExpressions.Regex.Escape(strInvalidChars))
                strFileName = System.Text.RegularExpressions.Regex.Replace(strFileName, pattern, "")

            End If

        Catch ex As Exception
            Return strFileName
        End Try
        Return strFileName
    End Function

    ''' <summary>
    ''' Shared and needing no instance, this returns True only for ASCII or full-width capitals.
    ''' Lowercase letters and every other script return False.
    ''' </summary>
    Public Shared Function IsUpperLatin(c As Char) As Boolean
        ' A-Z（U+0041～U+005A）若しくはＡ-Ｚ（U+FF21～U+FF3A）
        Return (&H41 <= AscW(c) _
                            AndAlso AscW(c) <= &H5A) _
        OrElse (&HFF21 <= AscW(c) _
                            AndAlso AscW(c) <= &HFF3A)
    End Function


End Class
End Namespace
