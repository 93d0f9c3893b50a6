''' <summary>
''' ディクショナリ類（Genericキー,バリュー)＜文字列,オブジェクト＞と含む
'''  クラス内メソッドでは、同等には「連想配列」を表現しています。
''' 関数の戻り値は基本的に、成功=True 失敗=Falseになります。
''' </summary>
'''
Public Class Dictionary
    'スキル文字列の操作関数
    Private skData As New ObraNex.SybeNorData

    ''' <summary>
    ''' Jsonで要素記述されたモノ（メンバー変数)をDictionary(System.Collections.Generic.Dictionary(Of String, Object)に変換
    ''' Dictionary(System.Collections.Generic.Dictionary(Of String, Object)内に、通常の値以外に
    '''  Dictionary(System.Collections.Generic.Dictionary(Of String, Object))を含む場合も対応
    ''' </summary>
    ''' <param name="str文字列">Json文字列</param>
    ''' <returns>ディクショナリ(System.Collections.Generic.Dictionary(Of String, Object) Object)</returns>
    Public Function JsonDeserialize(str文字列 As String) As System.Collections.Generic.Dictionary(Of String, Object)
        Try

            ' The text goes through skData.skReplace with the [J改行] marker and vbCrLf before
            ' parsing. This mirrors the call that dicserialize makes at level 0 with those two
            ' arguments the other way round. That lets a string produced there be read back here.
            str文字列 = skData.skReplace(str文字列, "[J改行]", vbCrLf)
            'JsonDecerialize後にsystem.Ojbectとして扱うと、ジェネレータの値と子要素）はJTokenとして変換されてしまう
            '   JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(str文字列)関数は、
            '　 一時Dictionaryに変換し（ここでjtokenが発生)、
            '　一時変数からDictionaryに複写
            '   ここでsystem.Object化する
            Return JsonDeserialize_sub(Newtonsoft.Json.JsonConvert.DeserializeObject(Of System.Collections.Generic.Dictionary(Of String, Object))(str文字列))
        Catch ex As Exception
            ' Every failure is rethrown as one Exception type with the original as its inner
            ' exception. This covers a Newtonsoft parse error, a Nothing input, or a failure in
            ' the recursive pass.
            Throw New Exception("Json文字列のディクショナリ変換エラー　JsonDicDeserialize", ex)
        End Try

    End Function

    '再帰呼び出し用
    Private Function JsonDeserialize_sub(dic_元 As System.Collections.Generic.Dictionary(Of String, Object)) As System.Collections.Generic.Dictionary(Of String, Object)


        ' Newtonsoft leaves nested JSON objects as JObject values, whose ToString gives JSON text.
        ' This pass finds those values by their leading "{", parses each one again and swaps it
        ' for a real Dictionary(Of String, Object). JSON arrays start with "[" and stay as they
        ' were parsed. A plain string value that happens to begin with "{" is parsed as well. If
        ' it is not valid JSON, the whole call fails through the Catch.
        Try
            Dim dicret = New System.Collections.Generic.Dictionary(Of String, Object)

            ' The copy gives dicret every key of dic_元 first, so the loop below only has to
            ' overwrite the entries that need converting. Values that are Dictionary(Of String,
            ' Object) are copied one level deeper, and all other values are carried over as they
            ' are.
            dicCopy(dicret, dic_元)
            ' The loop reads dic_元 and writes only into dicret, so replacing values never changes
            ' the collection being enumerated.
            For Each item As KeyValuePair(Of String, Object) In dic_元
                Dim str値文字列 As String = ""
                ' A JSON null gives Nothing here. It becomes the empty string, so it can never
                ' match the "{" test and stays Nothing in dicret.
                If IsNothing(item.Value) Then
                    str値文字列 = ""
                Else
                    ' If ToString itself throws, the value is treated like an empty one and left
                    ' unconverted instead of failing the whole dictionary.
                    Try
                        str値文字列 = item.Value.ToString
                    Catch ex As Exception
                        str値文字列 = ""
                    End Try
                End If
                '値の部分が{と前置してJson形式であれば、Dictionary(Of String, Object)形式に変換する
                If str値文字列.TrimStart.StartsWith("{") Then

                    Dim dic値 As System.Collections.Generic.Dictionary(Of String, Object)
                    ' The nested text is parsed on its own. Its children may again be JObject
                    ' values, so the recursion below repeats the conversion at every depth.
                    dic値 = Newtonsoft.Json.JsonConvert.DeserializeObject(Of System.Collections.Generic.Dictionary(Of String, Object))(str値文字列)
                    Dim dic値2 = JsonDeserialize_sub(dic値)
                    ' The key already exists from dicCopy, so the indexer replaces the JObject
                    ' with the converted dictionary instead of throwing on a duplicate.
                    dicret(item.Key) = JsonDeserialize_sub(dic値2)
                End If
            Next

            ' The result is always a new dictionary, and dic_元 is never modified.
            Return dicret
        Catch ex As Exception
            ' The wrapped message names this routine, so a failure in a nested level can be told
            ' apart from the outer parse in JsonDeserialize.
            Throw New Exception("Json文字列のディクショナリ変換エラー　JsonDeserialize_sub", ex)
        End Try

    End Function
    ''' <summary>
    ''' Dictionaryのカンマで区切られた階層キーが存在してれば、その値を返す
    ''' </summary>
    ''' <param name="dic親">対象Dictionary</param>
    ''' <param name="strKeyWord">キー構造（"A,B"）</param>
    ''' <param name="strMes">エラー時メッセージ</param>
    ''' <returns>値（文字列）</returns>
    Public Function valueGet2(dic親 As System.Collections.Generic.Dictionary(Of String, Object), strKeyWord As String, ByRef strMes As String) As String

        ' The path is walked one level per call. Each pass through the loop body returns, so only
        ' the first segment is looked at here and the rest is handed to a recursive call. For
        ' example, {"A": {"B": "x"}} with "A,B" finds A as a dictionary, recurses with "B" and
        ' returns "x". Errors never throw. They set strMes and return "", so callers must check
        ' strMes to tell a failure from an empty value.
        Try
            Dim strsp = ","
            Dim strKeys() As String
            Dim strKeySeparator = ""

            ' When the path contains "[,]", that marker becomes the separator and plain commas
            ' stay inside keys. For example, "A,1[,]B" gives the keys "A,1" and "B". A Nothing or
            ' blank path skips this test, and Split then yields a single empty segment.
            If Not String.IsNullOrWhiteSpace(strKeyWord) AndAlso strKeyWord.Contains("[,]") Then
                'カンマ自体がキーにする場合とるあえず
                strKeys = Split(strKeyWord, "[,]")
                strKeySeparator = "[,]"
            Else
                strKeys = Split(strKeyWord, strsp)
                strKeySeparator = strsp
            End If
            For i As Integer = 0 To strKeys.Count - 1
                ' Each segment is trimmed, so "A, B" finds "B". The remainder passed on keeps its
                ' spaces and is trimmed again one level down.
                Dim strKey階層 As String = strKeys(i).Trim
                ' An empty segment stops the walk. For "A,,B", key A is found, the remainder ",B"
                ' is passed on, and the next level meets an empty first segment and reports it
                ' here.
                If String.IsNullOrWhiteSpace(strKey階層) Then
                    'キーワードに空白は認められません。
                    strMes = "キーワードに空白は認められません。"
                    Return ""
                End If

                'キーに対する値否かどうか
                If Not dic親.ContainsKey(strKey階層) Then
                    '設定が不正です。キーに対する値がありません
                    strMes = "設定が不正です。キーに対する値がありません。➡ " & strKey階層
                    ' A missing key ends the walk at the level where it was missed. The message
                    ' names only that segment, not the full path.
                    Return ""
                Else
                    '値がディクショナリ(Dictionary(Of String, Object))か、そうでないかをを判断
                    If TypeOf dic親.Item(strKey階層) Is System.Collections.Generic.Dictionary(Of String, Object) Then

                        ' The remainder is everything after the first separator in this level's
                        ' path, so "A,B,C" sends "B,C" down when A holds a dictionary. For "A,"
                        ' the remainder is empty, and the next level reports the blank-key
                        ' message.
                        Dim strKeyWord_ As String = ""
                        ' A path with no separator ends at this dictionary, like one ending in ",".
                        If strKeyWord.IndexOf(strKeySeparator) < 0 OrElse (strKeyWord.IndexOf(strKeySeparator) + strKeySeparator.Length) > strKeyWord.Length Then
                            '最後の「,」以降に文字列がありません。
                            strMes = "最後の「,」以降に文字列がありません。"
                            ' This return sets strMes so the caller knows the path stopped at a
                            ' dictionary and no leaf was found.
                            Return ""
                        Else
                            ' The separator length is added so that a "[,]" separator drops all
                            ' three characters and not just the comma.
                            strKeyWord_ = strKeyWord.Substring(strKeyWord.IndexOf(strKeySeparator) + strKeySeparator.Length)
                        End If

                        '再帰呼し出し
                        Return valueGet2(dic親.Item(strKey階層), strKeyWord_, strMes)
                    Else
                        '値がディクショナリ(Dictionary(Of String, Object))でないなら、値を返す
                        If dic親(strKey階層) Is Nothing Then
                            ' A Nothing leaf returns "" and leaves strMes as the caller passed it.
                            ' A null value therefore looks the same as an empty string.
                            Return ""
                        Else
                            ' A non-dictionary value is returned even if the path has more
                            ' segments. For example, "A,B" where A holds "x" returns "x" and
                            ' ignores B.
                            Return dic親(strKey階層).ToString
                        End If
                    End If
                End If
            Next

            ' This fallback runs only when Split yields no segments, because every path through
            ' the loop body returns.
            strMes = "正常に値を返せませんでした。"
            Return ""
        Catch ex As Exception
            ' Any exception, for example from a Nothing dictionary, is turned into its message
            ' plus an empty result instead of being rethrown.
            strMes = ex.Message
            Return ""
        End Try
    End Function

#Region "ディクショナリ複写"

    ''' <summary>
    ''' ディクショナリをコピー（ディクショナリ作成なし）
    ''' (キー値(Integer),値（strint))
    ''' </summary>
    ''' <param name="DicDest">コピー先ディクショナリ</param>
    ''' <param name="dicOrg">コピー元ディクショナリ</param>
    ''' <returns>True:正常 False:異常</returns>
    ''' <remarks></remarks>
    Public Function dicCopy(ByRef DicDest As System.Collections.Generic.Dictionary(Of Integer, String), dicOrg As System.Collections.Generic.Dictionary(Of Integer, String)) As Boolean
        ' The destination is cleared first, so afterwards it holds exactly the source entries. A
        ' Nothing source leaves it empty. Failures throw instead of returning False, so True is
        ' the only value returned.
        Try
            ' Clearing an existing instance keeps every other reference to DicDest pointing at the
            ' copied data. A Nothing destination fails here and is wrapped below.
            DicDest.Clear()
            If Not dicOrg Is Nothing Then
                For Each item As KeyValuePair(Of Integer, String) In dicOrg
                    DicDest.Add(item.Key, item.Value)
                Next
            End If
            Return True
        Catch ex As Exception
            Throw New Exception("ディクショナリ複写エラー", ex)
        End Try
    End Function

    ''' <summary>
    ''' ディクショナリをコピー（ディクショナリ作成なし）
    '''  ( キー値?,値?(Object)（インスタンスを含む）) 
    ''' </summary>
    ''' <param name="DicDest">コピー先ディクショナリ</param>
    ''' <param name="dicOrg">コピー元ディクショナリ</param>
    ''' <returns>True:正常 False:異常</returns>
    Public Function dicCopy(ByRef DicDest As Dictionary(Of String, Object), dicOrg As Dictionary(Of String, Object)) As Boolean
        ' This copy is deep for nested Dictionary(Of String, Object) values, since each level gets
        ' its own new dictionary. Every other value, including lists, arrays and JSON tokens, is
        ' shared by reference with the source.
        Try
            ' A Nothing destination skips the Clear. It only fails when the source has an entry
            ' and the first Add is attempted.
            If IsNothing(DicDest) = False Then
                DicDest.Clear()
            End If

            If Not dicOrg Is Nothing Then
                For Each item As KeyValuePair(Of String, Object) In dicOrg
                    If TypeOf item.Value Is Dictionary(Of String, Object) Then
                        'ディクショナリ（Dictionary(Of String, Object)の値を持つ場合
                        Dim dic内Dic As New Dictionary(Of String, Object)
                        ' The value's run-time type is Dictionary(Of String, Object), so the
                        ' recursive copy fills the fresh dic内Dic. Each nesting level costs one
                        ' call.
                        dicCopy(dic内Dic, item.Value)
                        DicDest.Add(item.Key, dic内Dic)
                    Else
                        '値型の場合
                        DicDest.Add(item.Key, item.Value)
                    End If

                Next
            End If
            ' Errors throw instead of returning False, so callers only ever see True.
            Return True
        Catch ex As Exception
            Throw New Exception("ディクショナリ複写エラー", ex)
        End Try
    End Function

    ''' <summary>
    ''' ディクショナリをコピー （ディクショナリ作成なし）
    ''' (キー値(string),値（string)) 
    ''' </summary>
    ''' <param name="DicDest">コピー先ディクショナリ</param>
    ''' <param name="dicOrg">コピー元ディクショナリ</param>
    ''' <returns>True:正常 False:異常</returns>
    ''' <remarks></remarks>
    Public Function dicCopy(ByRef DicDest As System.Collections.Generic.Dictionary(Of String, String), dicOrg As System.Collections.Generic.Dictionary(Of String, String)) As Boolean
        ' The same clear-then-add copy is used for string-to-string dictionaries. Strings are
        ' immutable, so sharing them gives an independent copy.
        Try
            ' A Nothing destination throws here, and the error is wrapped with the common
            ' copy-error message.
            DicDest.Clear()
            If Not dicOrg Is Nothing Then
                For Each item As KeyValuePair(Of String, String) In dicOrg
                    DicDest.Add(item.Key, item.Value)
                Next
            End If
            Return True
        Catch ex As Exception
            Throw New Exception("ディクショナリ複写エラー", ex)
        End Try
    End Function

    ''' <summary>
    ''' ディクショナリをコピー （ディクショナリ作成なし）
    ''' (キー値(decimal),値（string))
    ''' </summary>
    ''' <param name="DicDest">コピー先ディクショナリ</param>
    ''' <param name="dicOrg">コピー元ディクショナリ</param>
    ''' <returns>True:正常 False:異常</returns>
    ''' <remarks></remarks>
    Public Function dicCopy(ByRef DicDest As System.Collections.Generic.Dictionary(Of Decimal, String), dicOrg As System.Collections.Generic.Dictionary(Of Decimal, String)) As Boolean
        ' The same clear-then-add copy is used for Decimal keys. Keys keep their exact Decimal
        ' value, scale included.
        Try
            ' Because the destination is cleared first, passing the same dictionary as both
            ' arguments leaves it empty.
            DicDest.Clear()
            If Not dicOrg Is Nothing Then
                For Each item As KeyValuePair(Of Decimal, String) In dicOrg
                    DicDest.Add(item.Key, item.Value)
                Next
            End If
            Return True
        Catch ex As Exception
            Throw New Exception("ディクショナリ複写エラー", ex)
        End Try
    End Function

#End Region

#Region "ディクショナリ比較"
    ''' <summary>
    ''' ディクショナリの文字列形式(カーマ、タブ、などの区切り文字で区切られ [サブキー]１１_計２２_計 のような形式)の比較
    ''' カンマテェックを含む
    ''' シリアライズ済みディクショナリをディクショナリに戻して比較
    ''' </summary>
    ''' <param name="strシリアライズ文字列1">シリアライズ済みディクショナリ1</param>
    ''' <param name="strシリアライズ文字列2">シリアライズ済みディクショナリ2</param>
    ''' <returns></returns>
    Public Function DicCompare(strシリアライズ文字列1 As String, strシリアライズ文字列2 As String) As Boolean
        Try

            If strシリアライズ文字列1.Trim <> strシリアライズ文字列1.Trim Then
                Return True
            End If

            ' Both strings are restored with the default delimiters ",", "区分" and "Dic". A string
            ' that starts with "{" is read as JSON instead, so a JSON form and a delimited form
            ' can be compared with each other.
            Dim dic1 As New Dictionary(Of String, Object)
            dicserializeReverce(0, dic1, strシリアライズ文字列1)
            Dim dic2 As New Dictionary(Of String, Object)
            dicserializeReverce(0, dic2, strシリアライズ文字列2)

            ' After restoring, the strings are compared as dictionaries. Values from the delimited
            ' form are all strings, so the comparison is on their text.
            Return DicCompare(dic1, dic2)
        Catch ex As Exception
            Throw New Exception("シリアライズした文字列によるディクショナリ比較エラー", ex)
        End Try
    End Function
    ''' <summary>
    ''' ディクショナリの比較 （Dictionary(Of String, Object)で比較
    ''' </summary>
    ''' <param name="dic1"></param>
    ''' <param name="dic2"></param>
    ''' <returns></returns>
    Public Function DicCompare(dic1 As System.Collections.Generic.Dictionary(Of String, Object), dic2 As System.Collections.Generic.Dictionary(Of String, Object)) As Boolean

        Try
            ' Equal counts plus every key of dic1 being present in dic2 means the two key sets are
            ' the same, so dic2 never needs a separate pass.
            If dic1.Count <> dic2.Count Then
                Return False
            End If

            ' The loop returns False at the first difference, so the order of the checks below
            ' decides which mismatch stops it.
            For Each Item As KeyValuePair(Of String, Object) In dic1
                If Not dic2.ContainsKey(Item.Key) Then
                    Return False
                End If
                ' Nested dictionaries are compared recursively. The value in dic2 must also be a
                ' dictionary, or the entry counts as different.
                If TypeOf (Item.Value) Is Dictionary(Of String, Object) Then
                    Dim dictmp1 As New Dictionary(Of String, Object)
                    Dim dictmp2 As New Dictionary(Of String, Object)
                    dictmp1 = Item.Value
                    ' Something other than a dictionary in dic2 under this key is a difference.
                    If Not TypeOf dic2(Item.Key) Is Dictionary(Of String, Object) Then
                        Return False
                    End If
                    dictmp2 = dic2(Item.Key)
                    If dictmp1.Count <> dictmp2.Count Then
                        Return False
                    Else
                        If DicCompare(dictmp1, dictmp2) = False Then
                            Return False
                        End If
                    End If
                ElseIf IsDate(Item.Value) Then
                    '日付として解釈できる場合は日付として比較する(dic2の値が日付でなければ不一致)
                    If IsDate(dic2(Item.Key)) AndAlso CDate(Item.Value) = CDate(dic2(Item.Key)) Then
                    Else
                        Return False
                    End If
                Else
                    ' Everything else is compared as trimmed text. Nothing and "" are equal, " 5"
                    ' equals "5", and the Integer 1 equals the string "1".
                    Dim str比較対象1 As String = ""
                    Dim str比較対象2 As String = ""
                    If Not Item.Value Is Nothing Then
                        str比較対象1 = Item.Value.ToString
                    End If
                    If Not dic2(Item.Key) Is Nothing Then
                        str比較対象2 = dic2(Item.Key).ToString
                    End If
                    If Trim(str比較対象1) <> Trim(str比較対象2) Then
                        Return False
                    End If
                End If

            Next
            Return True
        Catch ex As Exception
            Throw New Exception("ディクショナリ比較エラー", ex)
        End Try
    End Function
    ''' <summary>
    ''' The one-way check runs in both directions, so neither dictionary's extra keys escape notice.
    ''' For example, {"a":"", "b":"x"} and {"b":" x "} are equal: a has a blank value and counts as
    ''' absent, and b matches after trimming.
    ''' </summary>
    Shared Function DicCompareNoKeyIsSpace(dic1 As Dictionary(Of String, String), dic2 As Dictionary(Of String, String)) As Boolean


        ' The first direction can only see keys of dic1. The second catches non-blank values that
        ' exist only in dic2.
        If DicCompareNoKeyIsSpaceOneWay(dic1, dic2) = False Then
            Return False
        End If

        Return DicCompareNoKeyIsSpaceOneWay(dic2, dic1)
    End Function

    ''' <summary>
    ''' 値が空白の要素はキーが無いものと同等とみなして、片方向にディクショナリを比較する
    ''' </summary>
    ''' <param name="baseDic">基本とするディクショナリ</param>
    ''' <param name="targetDic">比較対象とするディクショナリ</param>
    ''' <returns></returns>
    Private Shared Function DicCompareNoKeyIsSpaceOneWay(baseDic As Dictionary(Of String, String), targetDic As Dictionary(Of String, String)) As Boolean

        ' 基本となるディクショナリを比較対象のディクショナリ
        For Each Item As String In baseDic.Keys


            ' Values are read by key while enumerating Keys, which is safe because neither
            ' dictionary is changed here.
            Dim value As String = baseDic.Item(Item)

            ' Key existence is checked once and reused, since both branches below need it.
            Dim bln比較先のキー存在 = targetDic.ContainsKey(Item)

            'キーを比較

            If String.IsNullOrWhiteSpace(value) Then
                'キーに対する値がない場合、比較先にキーが存在しないか、比較先のキーに対する値がない場合は一致とする
                If bln比較先のキー存在 = False OrElse String.IsNullOrWhiteSpace(targetDic.Item(Item)) Then

                Else
                    ' A blank base value only fails when the target holds real text under the same
                    ' key.
                    Return False
                End If
            Else

                'キーに対する値がある場合

                '比較するキーが存在してない場合、異常と判定する
                If bln比較先のキー存在 = False Then
                    ' A base value with text needs the same key on the other side. Absence is only
                    ' forgiven for blank values.
                    Return False
                End If

                Dim target As String = targetDic.Item(Item)


                ' VB's Trim turns Nothing into an empty string, so a Nothing target never equals a
                ' non-blank base value, and surrounding spaces are ignored.
                If Trim(value) <> Trim(target) Then
                    Return False
                End If
            End If

        Next
        Return True
    End Function

#End Region

#Region "ディクショナリへの設定"
    ''' <summary>
    ''' ディクショナリへの値の設定(Dictionary(Of String, Decimal)で設定)
    ''' </summary>
    ''' <param name="dic">対し設定対象ディクショナリ(Dictionary(Of String, Decimal)</param>
    ''' <param name="strKey">キー値</param>
    ''' <param name="objValue">キーに対する値</param>
    ''' <remarks></remarks>
    Public Sub ValueSet(ByRef dic As Dictionary(Of String, Decimal), strKey As String, objValue As Object)
        ' For an existing key, the type names of the stored value and objValue must match exactly.
        ' For example, stored 1.5 and objValue 2 (an Integer) give "Decimal" against "Int32" and
        ' throw. For a new key, Add converts objValue to Decimal at run time, so an Integer or
        ' numeric string is accepted there. A Nothing objValue fails on GetType for an existing
        ' key.
        Try
            If dic.ContainsKey(strKey) Then
                'ディクショナリにキーが存在するばあい
                If dic.Item(strKey).GetType().Name = objValue.GetType().Name Then
                    '値の型が一致するなら、値を更新する
                    dic(strKey) = objValue
                Else
                    Throw New ArgumentException(String.Format(
                                    "キー:{0}のセットしたい値（型：{1}）と元の値（型：{2}）との型が一致していません",
                                    strKey,
                                    objValue.GetType().Name,
                                    dic.Item(strKey).GetType().Name))
                End If
            Else
                ' The conversion to Decimal happens here. Text that cannot be read as a number
                ' throws and is wrapped below.
                dic.Add(strKey, objValue)
            End If
        Catch ex As Exception
            Throw New Exception("ディクショナリ値セットエラー", ex)
        End Try

    End Sub
    ''' <summary>
    ''' ディクショナリへの値の設定(Dictionary(Of String, Int32)で設定)
    ''' </summary>
    ''' <param name="dic">対し設定対象ディクショナリ(Dictionary(Of String, Int32)</param>
    ''' <param name="strKey">キー値</param>
    ''' <param name="objValue">キーに対する値</param>
    ''' <remarks></remarks>
    Public Sub ValueSet(ByRef dic As Dictionary(Of String, Int32), strKey As String, objValue As Object)
        ' The same exact-type rule is applied to Int32 values. Stored 1 and objValue 1L give
        ' "Int32" against "Int64" and throw, while a new key accepts anything convertible to
        ' Integer.
        Try
            If dic.ContainsKey(strKey) Then
                'ディクショナリにキーが存在するばあい
                If dic.Item(strKey).GetType().Name = objValue.GetType().Name Then
                    '値の型が一致するなら、値を更新する
                    dic(strKey) = objValue
                Else
                    Throw New ArgumentException(String.Format(
                                    "キー:{0}のセットしたい値（型：{1}）と元の値（型：{2}）との型が一致していません",
                                    strKey,
                                    objValue.GetType().Name,
                                    dic.Item(strKey).GetType().Name))
                End If
            Else
                ' Conversion to Int32 happens at Add, so a fractional value is rounded and an
                ' out-of-range value throws.
                dic.Add(strKey, objValue)
            End If
        Catch ex As Exception
            Throw New Exception("ディクショナリ値セットエラー", ex)
        End Try

    End Sub
    ''' <summary>
    ''' ディクショナリへの値の設定(Dictionary(Of String, String)で設定)
    ''' </summary>
    ''' <param name="dic">対し設定対象ディクショナリ(Dictionary(Of String, String)</param>
    ''' <param name="strKey">キー値</param>
    ''' <param name="objValue">キーに対する値</param>
    ''' <remarks></remarks>
    Public Sub ValueSet(ByRef dic As Dictionary(Of String, String), strKey As String, objValue As Object)
        ' The same exact-type rule is applied to string values. Only a String objValue can replace
        ' an existing entry, and a stored Nothing fails on GetType and is wrapped.
        Try
            If dic.ContainsKey(strKey) Then
                'ディクショナリにキーが存在するばあい
                If dic.Item(strKey).GetType().Name = objValue.GetType().Name Then
                    '値の型が一致するなら、値を更新する
                    dic(strKey) = objValue
                Else
                    Throw New ArgumentException(String.Format(
                                    "キー:{0}のセットしたい値（型：{1}）と元の値（型：{2}）との型が一致していません",
                                    strKey,
                                    objValue.GetType().Name,
                                    dic.Item(strKey).GetType().Name))
                End If
            Else
                ' Add converts objValue to String at run time, so a number is stored as its text
                ' for a new key.
                dic.Add(strKey, objValue)
            End If
        Catch ex As Exception
            Throw New Exception("ディクショナリ値セットエラー", ex)
        End Try

    End Sub
    ''' <summary>
    ''' ディクショナリへの値の設定(Dictionary(Of String, Object)で設定)
    ''' </summary>
    ''' <param name="dic">対し設定対象ディクショナリ(Dictionary(Of String, Object)</param>
    ''' <param name="strKey">キー値</param>
    ''' <param name="objValue">キーに対する値</param>
    ''' <remarks></remarks>
    Public Sub ValueSet(ByRef dic As Dictionary(Of String, Object), strKey As String, objValue As Object)
        ' The Object overload never checks types. Whether the stored value is Nothing or not, it
        ' is overwritten, and a missing key is added.
        Try
            If dic.ContainsKey(strKey) Then
                'ディクショナリにキーが存在するばあい
                If dic(strKey) Is Nothing Then
                    '値の中身がない場合はとりあえずセット
                    dic(strKey) = objValue
                Else
                    dic(strKey) = objValue
                End If
            Else
                dic.Add(strKey, objValue)
            End If
        Catch ex As Exception
            ' A Nothing dictionary or Nothing key is the only likely failure here, and it is
            ' wrapped with the common message.
            Throw New Exception("ディクショナリ値セットエラー", ex)
        End Try
    End Sub

#End Region

#Region "Scripting.Dictionaryクラス対応"


    ''' <summary>
    ''' ScriptingDictionaryをDictionary(Of String, Object)形式変換(キー値(String)、キー値対応値(Object))
    ''' </summary>
    ''' <param name="sdic">ScriptingDictionaryクラス</param>
    ''' <returns>Dictionary(Of String, Object)形式ディクショナリ</returns>
    ''' <remarks></remarks>
    Public Function ConvertFromScriptingDictionary(sdic As Scripting.Dictionary) As System.Collections.Generic.Dictionary(Of String, Object)
        ' Keys are turned into strings, so a Scripting.Dictionary holding both 1 and "1" produces
        ' a duplicate and the Add throws. Values are stored as they are, and nested
        ' Scripting.Dictionary values are not converted.
        Dim gdic As New System.Collections.Generic.Dictionary(Of String, Object)
        Dim objkey
        Try
            For Each objkey In sdic.Keys
                gdic.Add(objkey.ToString, sdic.Item(objkey))
            Next
        Catch ex As Exception
            ' Failures are rethrown unchanged, so a partly filled gdic is never returned.
            Throw
        End Try

        Return gdic
    End Function

    ''' <summary>
    ''' System.Collections.Generic.Dictionary(Of String, Object)をScriptingDictionaryへ変換
    ''' </summary>
    ''' <param name="gdic">変換元Dictionary(Of String, Object)</param>
    ''' <returns>ScriptingDictionaryクラス</returns>
    ''' <remarks></remarks>
    Public Function ConvertToScriptingDictionary(gdic As System.Collections.Generic.Dictionary(Of String, Object)) As Scripting.Dictionary
        ' Only the top level is converted. A nested generic dictionary is stored as the same .NET
        ' object inside the Scripting.Dictionary.
        Dim sdic As New Scripting.Dictionary
        Try
            For Each Item As KeyValuePair(Of String, Object) In gdic
                '挿入するキー時の型はString、値はObject型であることに注意
                sdic.Add(Item.Key, Item.Value)
            Next
        Catch ex As Exception
            Throw
        End Try

        Return sdic
    End Function

    ''' <summary>
    ''' Dictionary(Of String, Object)をSystem.Collections.Specialized.OrderedDictionaryへ変換
    ''' </summary>
    ''' <param name="gdic">変換するDictionary(Of String, Object)クラス</param>
    ''' <returns>変換後OrderedDictionaryクラス</returns>
    ''' <remarks></remarks>
    Public Function Convert_To_OrderedDictionary_From_GenericDictionary(gdic As System.Collections.Generic.Dictionary(Of String, Object)) As System.Collections.Specialized.OrderedDictionary
        ' The OrderedDictionary records the order in which the generic Dictionary is enumerated,
        ' and that order is not defined by the library.
        Dim odic As New System.Collections.Specialized.OrderedDictionary
        Try
            For Each Item As KeyValuePair(Of String, Object) In gdic
                odic.Add(Item.Key, Item.Value)
            Next
        Catch ex As Exception
            Throw
        End Try

        Return odic
    End Function
    ''' <summary>
    ''' System.Collections.Specialized.OrderedDictionaryをDictionary(Of String, Object)へ変換
    ''' </summary>
    ''' <param name="odic">変換するOrderedDictionaryクラス</param>
    ''' <returns>変換後Dictionary(Of String, Object)</returns>
    ''' <remarks></remarks>
    Public Function Convert_To_GenericDictionary_From_OrderedDictionary(odic As System.Collections.Specialized.OrderedDictionary) As System.Collections.Generic.Dictionary(Of String, Object)
        Dim gdic As New Dictionary(Of String, Object)
        Try
            ' Each entry is read through the non-generic enumerator. Key and Value are resolved at
            ' run time on the returned entry, and keys are converted to String by Add. A key 1 and
            ' a key "1" would collide there and throw.
            Dim it As System.Collections.IDictionaryEnumerator = odic.GetEnumerator()
            While it.MoveNext()
                Dim obj As Object = it.Current
                gdic.Add(obj.Key, obj.Value)
            End While
        Catch ex As Exception
            Throw
        End Try

        Return gdic
    End Function

#End Region
#Region "dictionaryの値を取得する"

    ''' <summary>
    ''' Dictionary(Of String, Object)のキー値に対する値を（object）で返す
    ''' </summary>
    ''' <param name="dic">Dictionary(Of String, Object)</param>
    ''' <param name="strKey">キー（文字列）</param>
    ''' <returns>キー値が存在しない場合または値がNothingの場合、DefaultValue値</returns>
    Public Function ValueGet(dic As System.Collections.Generic.Dictionary(Of String, Object), strKey As String, DefaultValue As Object) As Object
        ' The stored value is returned unless the key is missing or the value is Nothing, and in
        ' both of those cases DefaultValue is returned. A Nothing dictionary throws.
        Dim dicValue As Object = DefaultValue
        Try
            If dic.ContainsKey(strKey) Then
                dicValue = dic(strKey)
                If dicValue Is Nothing Then
                    dicValue = DefaultValue
                End If
            End If

            Return dicValue
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Dictionary(Of String, Decimal)のキー値に対する値を（object）で返す
    ''' </summary>
    ''' <param name="dic">Dictionary(Of String, Decimal)</param>
    ''' <param name="strKey">キー（文字列）</param>
    ''' <returns>キー値が存在しない場合、DefaultValue値</returns>
    Public Function ValueGet(dic As System.Collections.Generic.Dictionary(Of String, Decimal), strKey As String, DefaultValue As Object) As Object
        ' Decimal values are never Nothing once boxed, so only a missing key gives DefaultValue. A
        ' stored 0 is returned as 0.
        Dim dicValue As Object = DefaultValue
        Try
            If dic.ContainsKey(strKey) Then
                dicValue = dic(strKey)
                If dicValue Is Nothing Then
                    dicValue = DefaultValue
                End If
            End If

            Return dicValue
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Dictionary(Of String, String)のキー値に対する値を（object）で返す
    ''' </summary>
    ''' <param name="dic">Dictionary(Of String, String)</param>
    ''' <param name="strKey">キー（文字列）</param>
    ''' <returns>キー値が存在しない場合または値がNothingの場合、DefaultValue値</returns>
    Public Function ValueGet(dic As System.Collections.Generic.Dictionary(Of String, String), strKey As String, DefaultValue As Object) As Object
        ' A Nothing string falls back to DefaultValue, but an empty string "" is returned as it
        ' is.
        Dim dicValue As Object = DefaultValue
        Try
            If dic.ContainsKey(strKey) Then
                dicValue = dic(strKey)
                If dicValue Is Nothing Then
                    dicValue = DefaultValue
                End If
            End If

            Return dicValue
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Dictionary(Of String, Int32)のキー値に対する値を（object）で返す
    ''' </summary>
    ''' <param name="dic">Dictionary(Of String, Int32)</param>
    ''' <param name="strKey">キー（文字列）</param>
    ''' <returns>キー値が存在しない場合、DefaultValue値</returns>
    Public Function ValueGet(dic As System.Collections.Generic.Dictionary(Of String, Int32), strKey As String, DefaultValue As Object) As Object
        ' Int32 values are never Nothing once boxed, so a stored 0 is returned and only a missing
        ' key gives DefaultValue.
        Dim dicValue As Object = DefaultValue
        Try
            If dic.ContainsKey(strKey) Then
                dicValue = dic(strKey)
                If dicValue Is Nothing Then
                    dicValue = DefaultValue
                End If
            End If

            Return dicValue
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Dictionary(Of String, Object)のキー値に対する値を取得（object）(型指定)
    ''' </summary>
    ''' <param name="dic">対象Dictionary(Of String, Object)</param>
    ''' <param name="strKey">キー（文字列）</param>
    ''' <param name="typValue">取得される値の型</param>
    ''' <param name="DefaultValue">キー値がないときのデフォルト値（任意)</param>
    ''' <returns>キー存在時に値、キー存在しない場合、デフォルト値（省略時　型に応じた初期値)</returns>
    Public Function ValueGet(dic As System.Collections.Generic.Dictionary(Of String, Object), strKey As String, typValue As Type, DefaultValue As Object) As Object
        ' The branch is chosen by Type.Name alone. For example, GetType(Int32).Name is "Int32", so
        ' any type with that simple name takes this path. String, Int32, Int64 and Date go through
        ' ValueGetSub, which only accepts a stored value of the matching type and otherwise
        ' returns the default.
        Dim objValue As Object = DefaultValue
        Dim strRet As String
        strRet = ""
        Try
            Select Case typValue.Name
                Case GetType(String).Name
                    ' Comparing with Nothing through = treats "" and 0 as Nothing, so an explicit
                    ' empty default also ends up as "".
                    If DefaultValue = Nothing Then
                        DefaultValue = ""
                    End If
                    ValueGetSub(dic, strKey, strRet, CStr(DefaultValue))
                    Return strRet
                Case GetType(Int32).Name
                    Dim intRet As Int32
                    If DefaultValue = Nothing Then
                        DefaultValue = 0
                    End If
                    ' ValueGetSub accepts only a stored Integer. Integers that Newtonsoft.Json
                    ' reads into Object come back as Long, so JSON-derived values give the default
                    ' here but are accepted by the Int64 branch.
                    ValueGetSub(dic, strKey, intRet, CInt(DefaultValue))
                    Return intRet
                Case GetType(Int64).Name
                    Dim intRet As Int64
                    If DefaultValue = Nothing Then
                        DefaultValue = 0
                    End If
                    ValueGetSub(dic, strKey, intRet, CLng(DefaultValue))
                    Return intRet
                Case GetType(Date).Name
                    Dim datRet As Date
                    If DefaultValue = Nothing Then
                        DefaultValue = #1/1/1900#
                    End If
                    ValueGetSub(dic, strKey, datRet, CDate(DefaultValue))
                    Return datRet
                Case GetType(Decimal).Name
                    ' This branch and the Single, Double and Boolean branches ignore DefaultValue.
                    ' A missing key, Nothing or a value equal to zero returns the literal 0, boxed
                    ' as Integer, while other values go through CType. Text that cannot be
                    ' converted throws.
                    If dic.ContainsKey(strKey) Then
                        objValue = dic(strKey)
                        If objValue = Nothing Then
                            Return 0
                        Else
                            Return CType(objValue, Decimal)
                        End If
                    Else
                        Return 0
                    End If
                Case GetType(Single).Name
                    If dic.ContainsKey(strKey) Then
                        objValue = dic(strKey)
                        If objValue = Nothing Then
                            Return 0
                        Else
                            Return CType(objValue, Single)
                        End If
                    Else
                        Return 0
                    End If
                Case GetType(Double).Name
                    If dic.ContainsKey(strKey) Then
                        objValue = dic(strKey)
                        If objValue = Nothing Then
                            Return 0
                        Else
                            Return CType(objValue, Double)
                        End If
                    Else
                        Return 0
                    End If
                ' The stored False and a missing key both return False. A string such as "true" is
                ' converted by CType.
                Case GetType(Boolean).Name
                    If dic.ContainsKey(strKey) Then
                        objValue = dic(strKey)
                        If objValue = Nothing Then
                            Return False
                        Else
                            Return CType(objValue, Boolean)
                        End If
                    Else
                        Return False
                    End If
                Case Else
                    ' For any other type, the stored value is returned as it is, with no
                    ' conversion. Without the key, DefaultValue is returned even when it is
                    ' Nothing.
                    If dic.ContainsKey(strKey) Then
                        objValue = dic(strKey)
                    End If
                    Return objValue
            End Select

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Dictionary(Of String, Object)のキー（string）値に対する値(Int32)を返す
    ''' </summary>
    ''' <param name="dic">対象ディクショナリ(Dictionary(Of String, Object)型</param>
    ''' <param name="strKey">対象ディクショナリのキー</param>
    ''' <param name="Ret">キーがある場合の値、キーがない場合、Nothing（省略時）　またはデフォルト値DefaultValueが入る</param>
    ''' <param name="DefaultValue">省略時にNothing　指定時、キーがない場合の出力値</param>
    Public Sub ValueGetSub(dic As System.Collections.Generic.Dictionary(Of String, Object), strKey As String, ByRef Ret As Integer, Optional DefaultValue As Integer = Nothing)
        ' Ret is set to the default first, so it is defined on every path. The omitted default is
        ' 0. Only a boxed Integer is copied, so Long, Decimal or the string "5" leave the default.
        Ret = DefaultValue
        Try
            If dic.ContainsKey(strKey) Then
                'ディクショナリにキーが存在するばあい
                If TypeOf (dic(strKey)) Is Integer Then
                    Ret = CInt(dic(strKey))
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Dictionary(Of String, Object)のキー値に対する値を返す
    ''' </summary>
    ''' <param name="dic">対象ディクショナリ(Dictionary(Of String, Object)型</param>
    ''' <param name="strKey">対象ディクショナリのキー</param>
    ''' <param name="Ret">キーがある場合の値、キーがない場合、Nothing（省略時）　またはデフォルト値DefaultValueが入る</param>
    ''' <param name="DefaultValue">省略時にNothing　指定時、キーがない場合の出力値(object)</param>
    Public Sub ValueGetSub(dic As System.Collections.Generic.Dictionary(Of String, Object), strKey As String, ByRef Ret As Int64, Optional ByVal DefaultValue As Int64 = Nothing)
        ' This overload accepts both Integer and Long and widens them with CLng, which makes it
        ' the one that reads integers deserialized from JSON.
        Ret = DefaultValue
        Try
            If dic.ContainsKey(strKey) Then
                'ディクショナリにキーが存在するばあい
                If TypeOf (dic(strKey)) Is Integer OrElse TypeOf (dic(strKey)) Is Long Then
                    Ret = CLng(dic(strKey))
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Dictionary(Of String, Object)のキー（string）値に対する値(datetime)を返す
    ''' </summary>
    ''' <param name="dic">対象ディクショナリ(Dictionary(Of String, Object)型</param>
    ''' <param name="strkey">対象ディクショナリのキー</param>
    ''' <param name="Ret">キーがある場合の値、キーがない場合、Nothing（省略時）　またはデフォルト値DefaultValueが入る</param>
    ''' <param name="DefaultValue">省略時に1900/01/01　指定時、キーがない場合の出力値</param>
    Public Sub ValueGetSub(dic As System.Collections.Generic.Dictionary(Of String, Object), strkey As String, ByRef Ret As Date, Optional ByVal DefaultValue As Date = #1/1/1900#)
        ' Only a stored Date is copied. A date held as text leaves the default in Ret.
        Ret = DefaultValue
        Try
            If dic.ContainsKey(strkey) Then
                'ディクショナリにキーが存在するばあい
                If TypeOf (dic(strkey)) Is Date Then
                    Ret = CDate(dic(strkey))
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Dictionary(Of String, Object)のキー（string）値に対する値(String)を返す
    ''' </summary>
    ''' <param name="dic">対象ディクショナリ(Dictionary(Of String, Object)型</param>
    ''' <param name="strkey">対象ディクショナリのキー</param>
    ''' <param name="Ret">キーがある場合の値、キーがない場合、Nothing（省略時）　またはデフォルト値DefaultValueが入る</param>
    ''' <param name="DefaultValue">省略時に空文字　指定時、キーがない場合の出力値</param>
    Public Sub ValueGetSub(dic As System.Collections.Generic.Dictionary(Of String, Object), strkey As String, ByRef Ret As String, Optional ByVal DefaultValue As String = "")
        ' Only a stored String is copied, so a number such as 5 under the key leaves the default
        ' "" in place.
        Ret = DefaultValue
        Try
            If dic.ContainsKey(strkey) Then
                'ディクショナリにキーが存在するばあい
                If TypeOf (dic(strkey)) Is String Then
                    Ret = dic(strkey).ToString
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Dictionary(Of String, Object)に指定キーが存在するか検索
    ''' </summary>
    ''' <param name="dic">検索するDictionary(Of String, Object)</param>
    ''' <param name="Keys">検索キー（セミコロンで複数指定)</param>
    ''' <param name="NotExistKeys">キー検索されなかったキーが、セミコロンで区切られて返る。</param>
    ''' <returns>True:全キー存在したもの、False:１キー以上存在しなかったもの</returns>
    ''' <remarks></remarks>
    Public Function KeysExistCheck(dic As System.Collections.Generic.Dictionary(Of String, Object), Keys As String, ByRef NotExistKeys As String) As Boolean
        ' Keys are split on ";" and empty segments are skipped, so "a;;b;" checks a and b.
        ' Segments are not trimmed, so " a" looks for a key with a leading space.
        Dim rtn As Boolean = True
        Try
            NotExistKeys = ""
            Dim strary As String() = Keys.Split(";"c)
            For Each key As String In strary
                If key.Length > 0 Then
                    If Not dic.ContainsKey(key) Then
                        '検索キーが存在しない場合
                        NotExistKeys &= key & ";"
                        rtn = False
                    End If
                End If
            Next

            Return rtn
        Catch ex As Exception
            Throw New Exception("Dictionaryキー検索エラー", ex)
        End Try
    End Function
#End Region
#Region "Dictionary関連関数・サブ"

    ''' <summary>
    ''' データ型のメンバーと、ディクショナリを見比べ、ディクショナリの要素がデータ型の要素として存在しているか、データ型は一致しているか　をチェック
    ''' </summary>
    ''' <param name="dic">Json文字列()をディクショナリにDeserializeしたもの</param>
    ''' <param name="Type">DeserializeしたjsonをTypeにしたもの</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' つまりディクショナリの要素がデータ型に存在していれば、Json文字列をDeserializeする際にデータ型の要素は
    ''' 初期値にいつでもなる。
    ''' </remarks>
    Public Function ArgumentCheck(dic As System.Collections.Generic.Dictionary(Of String, Object), Type As System.Type) As Boolean
        Try
            ' GetMembers returns public members, and only fields and properties are checked. Every
            ' one of them needs a key of the same name in dic, while extra keys in dic are
            ' ignored.
            Dim Items As Reflection.MemberInfo() = Type.GetMembers()
            For inti As Integer = 0 To Items.Length - 1
                Select Case Items(inti).MemberType
                    Case Reflection.MemberTypes.Field, Reflection.MemberTypes.Property
                        If dic.ContainsKey(Items(inti).Name) Then
                            ' The member's text must contain the value's run-time type name
                            ' followed by a space. A field declared As Integer reads like "Int32
                            ' Count", so the value 5 passes and a Long from JSON fails. A Nothing
                            ' value fails on GetType and is wrapped.
                            If Not Items(inti).ToString.Contains(dic(Items(inti).Name).GetType().Name & " ") Then
                                Return False
                            End If
                        Else
                            Return False
                        End If
                End Select
            Next
            Return True
        Catch ex As Exception
            Throw New Exception("引数Dictionaryキー検索エラー、データ型エラー", ex)
        End Try
    End Function

    ''' <summary>
    ''' 0から初めてコードを昇順（タブオプション）
    ''' </summary>
    ''' <param name="strKey">コードのタブ情報</param>
    ''' <param name="dicItiranW">並べ替え後ディクショナリ</param>
    ''' <param name="dicItiran">並替対象ディクショナリ</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' コードタブの情報に"[数値]"を含んでいる場合、それを優先する。
    ''' </remarks>
    Public Function CodeSort(strKey As String, ByRef dicItiranW As System.Collections.Generic.Dictionary(Of Decimal, String), dicItiran As System.Collections.Generic.Dictionary(Of Decimal, String)) As Boolean

        ' The records of dicItiran are written into dicItiranW in a sorted order, and the sort is
        ' carried only by the order of the Add calls. Each "_"-separated part of strKey picks the
        ' records whose code contains it, and that group is placed first. All other records
        ' follow. Inside each group, the order comes from the key strings built by
        ' CodeNoNukidashi.
        Try

            Dim skMath As New ObraNex.ObraNex
            Dim dicKey As New SortedDictionary(Of String, Integer)
            Dim dicKeyRows全等の場合 As New SortedDictionary(Of String, Integer)
            '元のディクショナリからキー昇順並び替え後のディクショナリ保持用ディクショナリ
            Dim dicitiranCopy As New System.Collections.Generic.Dictionary(Of Decimal, String)
            Dim intMaxLength As Integer = 0
            'Codeの数値の部分を取り出した場合の最高桁数
            Dim intCodeNoNukidasi最大桁数 As Integer = -1

            ' dicItiranW is rebuilt from empty. dicitiranCopy starts with every record, and each
            ' priority match is removed, so what remains is the group that goes last.
            dicItiranW.Clear()
            Me.dicCopy(dicitiranCopy, dicItiran)
            ' Full-width spaces are removed from the priority text through skReplace before
            ' splitting, so they cannot split or pad the codes.
            strKey = skData.skReplace(strKey, "　", "")
            'タブ情報は「_」区切りで、並んだ順に優先される
            For Each item As String In Split(strKey, "_")
                If String.IsNullOrWhiteSpace(item) = False Then
                    intCodeNoNukidasi最大桁数 = -1
                    ' A digit count is taken from "[n]" only when the part has exactly one "[" and
                    ' one "]" after that. For "AB[3]", the width is 3 and "AB" is what codes must
                    ' contain.
                    If Split(StrConv(item, vbNarrow), "[").Count = 2 Then
                        Dim str数値 As String = Split(StrConv(item, vbNarrow), "[")(1)
                        If Split(str数値, "]").Count = 2 AndAlso IsNumeric(Split(str数値, "]")(0)) Then
                            '"["が複数存在する場合（台数を含むコード時などに発生）は上記判定で対象外となる
                            intCodeNoNukidasi最大桁数 = CInt(Split(str数値, "]")(0))
                        End If
                    End If
                    'ディクショナリキーを初期化
                    dicKey.Clear()
                    dicKeyRows全等の場合.Clear()
                    'データ型からコード部分をキーとして抽出
                    For Each item2 As KeyValuePair(Of Decimal, String) In dicItiran
                        ' The code is read from the record text with PrmGet under "コード", and
                        ' full-width and half-width spaces are removed before matching.
                        Dim strCode As String = skData.skReplace(skData.PrmGet(item2.Value, "コード"), "　", "")
                        strCode = skData.skReplace(strCode, " ", "")
                        ' Matching is by substring, so one record can match several parts. The
                        ' ContainsKey check before adding to dicItiranW keeps it in the first
                        ' group it matched.
                        If Not strCode Is Nothing AndAlso strCode.Contains(Split(item.Trim, "[")(0)) Then
                            '対象コードレコードの場合
                            dicitiranCopy.Remove(item2.Key)
                            'コード数値抽出
                            strCode = CodeNoNukidashi(strCode, item2.Key, intCodeNoNukidasi最大桁数)
                            If intMaxLength < strCode.Length Then
                                intMaxLength = strCode.Length
                            End If

                            ' CodeNoNukidashi ends each key with the record key, so two records
                            ' with the same code still give different keys and this Add does not
                            ' meet a duplicate.
                            dicKey.Add(strCode, item2.Key)

                        End If
                    Next
                    For Each kv2 As KeyValuePair(Of String, Integer) In dicKey
                        Dim strPrefix As String = ""
                        ' The prefix drops the record-key part after the last "_". It is then
                        ' padded with spaces to intMaxLength, the longest full key so far, and the
                        ' "_" plus record-key suffix is added again. Every code part therefore has
                        ' the same width.
                        If kv2.Key.LastIndexOf("_") > -1 Then
                            strPrefix = kv2.Key.Substring(0, kv2.Key.LastIndexOf("_"))
                        Else
                            strPrefix = kv2.Key
                        End If
                        '同じコードがある場合、Key(コード)重複をさけるため後の文字列を追加
                        dicKeyRows全等の場合.Add((strPrefix & Space(intMaxLength)).Substring(0, intMaxLength) & "_" & skMath.StrSuti("D5", CObj(kv2.Value)), kv2.Value)
                    Next
                    ' dicKeyRows全等の場合 is a SortedDictionary, so this loop adds records in
                    ' key-string order. Records already placed by an earlier part are skipped.
                    For Each kv As KeyValuePair(Of String, Integer) In dicKeyRows全等の場合
                        If dicItiranW.ContainsKey(kv.Value) = False Then
                            dicItiranW.Add(kv.Value, dicItiran(kv.Value))
                        End If
                    Next
                End If
            Next
            'コード優先順の抽出後の残りについてコード作成
            dicKey.Clear()
            intCodeNoNukidasi最大桁数 = -1

            ' The remaining records use a digit count only when strKey is a single part with one
            ' "[n]". Otherwise their numbers are not padded.
            If StrConv(strKey, vbNarrow).IndexOf("_") = -1 AndAlso Split(StrConv(strKey, vbNarrow), "[").Count = 2 Then
                Dim str数値 As String = Split(StrConv(strKey, vbNarrow), "[")(1)
                If Split(str数値, "]").Count = 2 AndAlso IsNumeric(Split(str数値, "]")(0)) Then
                    '優先指定コードのコード最低桁数指定
                    intCodeNoNukidasi最大桁数 = CInt(Split(str数値, "]")(0))
                End If
            End If
            ' The leftover group is keyed in the same way. The width kept from the priority passes
            ' can only grow here.
            For Each kv As KeyValuePair(Of Decimal, String) In dicitiranCopy
                Dim strCode As String = skData.skReplace(skData.PrmGet(kv.Value, "コード"), "　", "")
                strCode = skData.skReplace(strCode, " ", "")
                ' A record with no code yields a key made only of its record-key text, so it sorts
                ' by that text.
                If strCode Is Nothing Then strCode = ""
                'コード数値抽出
                strCode = CodeNoNukidashi(strCode, kv.Key, intCodeNoNukidasi最大桁数)
                If intMaxLength < strCode.Length Then
                    intMaxLength = strCode.Length
                End If
                dicKey.Add(strCode, kv.Key)
            Next
            For Each kv2 As KeyValuePair(Of String, Integer) In dicKey
                Dim strPrefix As String = ""
                If kv2.Key.LastIndexOf("_") > -1 Then
                    strPrefix = kv2.Key.Substring(0, kv2.Key.LastIndexOf("_"))
                Else
                    strPrefix = kv2.Key
                End If
                dicKeyRows全等の場合.Add((strPrefix & Space(intMaxLength)).Substring(0, intMaxLength) & "_" & skMath.StrSuti("D5", CObj(kv2.Value)), kv2.Value)
            Next
            ' dicKeyRows全等の場合 was not cleared after the last priority part. Its earlier entries
            ' are already in dicItiranW and are skipped here, so only the leftover records are
            ' added.
            For Each kv As KeyValuePair(Of String, Integer) In dicKeyRows全等の場合
                If dicItiranW.ContainsKey(kv.Value) = False Then

                    dicItiranW.Add(kv.Value, dicItiran(kv.Value))
                End If
            Next
            Return True
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' コード数値部分の切り出し
    ''' </summary>
    ''' <param name="strCode">コード部分文字列</param>
    ''' <param name="intRecKey">レコードキー</param>
    ''' <param name="int桁数">優先指定桁数</param>
    ''' <returns></returns>
    Public Function CodeNoNukidashi(strCode As String, intRecKey As Integer, int桁数 As Integer) As String

        Try

            Dim skMath As New ObraNex.ObraNex
            Dim strtmp As String = ""
            Dim str数値部分 As String = ""
            ' Digits are gathered into runs. Each run becomes "_" + StrSuti("D12", run) + "_" in
            ' place, and other characters are kept as they are. For example, "AB12-3" with record
            ' key 7 and no width becomes "AB_" + D12 of 12 + "_-_" + D12 of 3 + "_" + D5 of 7.
            For inti As Integer = 0 To strCode.Length - 1
                If IsNumeric(strCode.Substring(inti, 1)) Then
                    '数値のため保存
                    str数値部分 = str数値部分 & strCode.Substring(inti, 1)
                Else
                    If str数値部分.Length > 0 Then
                        '数値保存変数に値が設定されていた場合、追加
                        If Not String.IsNullOrWhiteSpace(strtmp) Then
                            '空でないなら_を付ける
                            strtmp &= "_"
                        End If
                        ' With a width given, zeros are appended from the run's length up to the
                        ' width inclusive. For example, with width 4, the run 12 gets zeros for 2,
                        ' 3 and 4 and becomes 12000, and the run 5 becomes 50000.
                        If int桁数 > 0 Then
                            '桁数指定ある場合、数値の後ろに0を付加する
                            For inti2 As Integer = str数値部分.Length To int桁数
                                str数値部分 &= "0"
                            Next
                        End If
                        '数値部分（_数値）追加
                        strtmp = strtmp & skMath.StrSuti("D12", str数値部分) & "_"
                        '数値一旦保存を初期化
                        str数値部分 = ""
                    End If
                    '数値以外（-や.,など含む）

                    strtmp = strtmp & strCode.Substring(inti, 1)
                End If
            Next
            '部品コードに数値を含む場合
            If Not String.IsNullOrWhiteSpace(str数値部分) AndAlso IsNumeric(str数値部分) Then
                '数値データ退避できている場合
                If Not String.IsNullOrWhiteSpace(strtmp) Then
                    '空でないなら_を付ける
                    strtmp = strtmp & "_"
                End If
                If int桁数 > 0 Then
                    For inti2 As Integer = str数値部分.Length To int桁数
                        str数値部分 = str数値部分 & "0"
                    Next
                End If

                strtmp = strtmp & skMath.StrSuti("D12", str数値部分) & "_"
            ElseIf Not String.IsNullOrWhiteSpace(strtmp) Then

                '数値なく終わっている場合、_を付加する
                strtmp = strtmp & "_"
            End If

            'コード切り出し値_レコードキー(5桁)
            strtmp = strtmp & skMath.StrSuti("D5", CObj(intRecKey))

            Return strtmp
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' ディクショナリのタブで区切られたキー("区画1	コード1"と"コード")に対する値をディクショナリに纏める
    ''' </summary>
    ''' <param name="strKey">キー（タブや、任意区切り文字）</param>
    ''' <param name="strPrm">各値をシリアライズしたもの</param>
    ''' <param name="dic">返り値、結果をDictionary(Of String, Object)に格納する</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' ディクショナリをタブで繋がれたシリアライズした戻すときに使用。
    ''' コード一覧中情報（コード区分	ＣＫ１	ＣＫ２	ＣＫ３	ＣＫ４	名称	名称2	名称3	名称4	処理略称 …）と同等のキーの一覧を作成している
    ''' </remarks>
    Public Function DicReverse(strKey As String, strPrm As String, ByRef dic As System.Collections.Generic.Dictionary(Of String, Object)) As Boolean

        ' The merged values are those of one top-level key of the restored string. Every entry
        ' stored under strKey in strPrm is copied into dic, overwriting keys it already has, and a
        ' Nothing dic is created first. Any failure returns False instead of throwing. Entries
        ' merged before the failure stay in dic.
        Try
            Dim dicTmp As New System.Collections.Generic.Dictionary(Of String, Object)

            If IsNothing(dic) Then
                dic = New System.Collections.Generic.Dictionary(Of String, Object)
            End If
            'dic内の各アイテムはString（PLU等)かDictionaryの判定
            dicserializeReverce(0, dicTmp, strPrm)

            For Each Item As KeyValuePair(Of String, Object) In dicTmp
                Dim dicTmp2 As New Dictionary(Of String, Object)
                If Not TypeOf (Item.Value) Is String Then
                    ' The cast to a dictionary happens before the key test. A top-level value that
                    ' is neither String nor Dictionary, such as a Long from JSON, makes the whole
                    ' call return False even when its key is not strKey.
                    dicTmp2 = dicTmp(Item.Key)
                    ' The key is compared with strKey trimmed, so surrounding spaces in the
                    ' argument are ignored but spaces inside the stored key still count.
                    If Item.Key = Trim(strKey) Then
                        For Each Item2 As KeyValuePair(Of String, Object) In dicTmp2
                            If dic.ContainsKey(Item2.Key) Then
                                dic(Item2.Key) = Item2.Value
                            Else
                                dic.Add(Item2.Key, Item2.Value)
                            End If
                        Next
                    End If
                End If
            Next
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

#End Region
#Region "シリアライズ"
    ''' <summary>
    ''' ディクショナリのシリアライズ
    ''' </summary>
    ''' <param name="intKaiso">コ-ド階層数</param>
    ''' <param name="dic">シリアライズするDictionary(Of String, Object)</param>
    ''' <param name="strPrm">シリアライズした文字列</param>
    ''' <param name="strDelimita1">階層表示区切り(("," ）回層文字列例"[区分1]")</param>
    ''' <param name="strDelimita2">項目結合区切り(("\t" タブ文字）</param>
    ''' <param name="strDicKeyword">ディクショナリキーワード</param>
    ''' <returns>True：正常 False：異常</returns>
    ''' <remarks></remarks>

    Public Function dicserialize(intKaiso As Integer, dic As System.Collections.Generic.Dictionary(Of String, Object), ByRef strPrm As String,
                                 strDelimita1 As String, strDelimita2 As String, strDicKeyword As String) As Boolean
        Try
            ' Level 0 means JSON. The indented JSON has its line breaks replaced through skReplace
            ' by the [J改行] marker, which JsonDeserialize turns back before parsing.
            If intKaiso = 0 Then
                strPrm = Newtonsoft.Json.JsonConvert.SerializeObject(dic, Newtonsoft.Json.Formatting.Indented)
                'Jsonは改行を含み扱いずらいため、[J改行]に置き換える.
                '後に[J改行]→vbcrlfにしてからJsonデシリアライズする。
                strPrm = skData.skReplace(strPrm, vbCrLf, "[J改行]")

            Else
                ' -1 asks for the delimited form starting at level 1, because 0 is reserved for
                ' JSON. A positive n starts the numbering at n+1, since the sub increments first.
                If intKaiso = -1 Then
                    intKaiso = 0
                End If
                ' strPrm is reset because the sub only appends. If the sub fails, strPrm keeps
                ' whatever text was built before the failure.
                strPrm = ""
                dicserialize_sub(intKaiso, dic, strPrm, strDelimita1, strDelimita2, strDicKeyword)
            End If

            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Dictionary(Of String, Object)のシリアライズ。Dictionary内にDictionary(Of String, Object）が
    ''' 含まれていても対応。dic内Dictionaryであることをしめすためのキーワードを含める
    ''' </summary>
    ''' <param name="intKaiso">階層</param>
    ''' <param name="dic">対象シリアライズ対象Dictionary(Of String, Object)</param>
    ''' <param name="strPrmAll">シリアライズ文字列</param>
    ''' <param name="strDelimita1">階層表示区切り</param>
    ''' <param name="strDelimita2">項目結合区切り</param>
    ''' <param name="strDicKeyword">Dictionary(Of String, Object)内にDictionary(Of String, Object)を含む場合区切りキーワード 例[keyword]</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function dicserialize_sub(intKaiso As Integer, dic As System.Collections.Generic.Dictionary(Of String, Object), ByRef strPrmAll As String,
                                      strDelimita1 As String, strDelimita2 As String, strDicKeyword As String
                                      ) As Boolean
        ' Each entry is written as "[" + item delimiter + level + "]" + key + "[" + level
        ' delimiter + level + "]" + value. With the defaults, {"a":"x","b":{"c":"y"}} at level 1
        ' becomes "[区分1]a[,1]x[区分1]b[,1][Dic][区分2]c[,2]y". Entries follow the dictionary's
        ' enumeration order.
        Try
            If dic Is Nothing Then
                Return True
            Else
                ' intKaiso is passed by value, so this increment only affects this call. Sibling
                ' entries share one level, and each nested call numbers one deeper.
                intKaiso = intKaiso + 1
                Dim strDelimita_in As String = "[" & strDelimita1 & Trim(CStr(intKaiso)) & "]"
                Dim strPrm As String = ""
                For Each Item As KeyValuePair(Of String, Object) In dic
                    strPrm = "[" & strDelimita2 & Trim(CStr(intKaiso)) & "]"
                    ' Strings are tested first, so numeric-looking text such as "007" keeps its
                    ' exact characters instead of going through CStr.
                    If TypeOf Item.Value Is String Then
                        strPrm &= (Item.Key & strDelimita_in) & Item.Value
                    ElseIf TypeOf Item.Value Is Date Then
                        strPrm = strPrm & Item.Key & strDelimita_in & Item.Value.ToString
                    ElseIf IsNumeric(Item.Value) Then
                        strPrm = strPrm & Item.Key & strDelimita_in & CStr(Item.Value)
                    Else
                        ' A Nothing value also lands here. It writes the [Dic] marker, and the
                        ' recursive call returns at once, so Nothing serializes like an empty
                        ' nested dictionary. A value of any other type fails the conversion to
                        ' Dictionary, and the Catch turns that into False.
                        strPrm = strPrm & Item.Key & strDelimita_in & "[" & strDicKeyword & "]"
                        ' The nested text is appended to this entry's strPrm, so it sits right
                        ' after its [Dic] marker before the entry is added to strPrmAll.
                        dicserialize_sub(intKaiso, Item.Value, strPrm, strDelimita1, strDelimita2, strDicKeyword)
                    End If
                    strPrmAll = strPrmAll & strPrm
                Next
                Return True
            End If

        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' ディクショナリのシリアライズ
    ''' カンマ、タブ、などの区切り文字で区切られ [サブキー]１１_計２２_計 のような形式
    ''' カンマテェックを含む
    ''' </summary>
    ''' <param name="dic">シリアライズするDictionary(Of String, Object)</param>
    ''' <param name="strPrm">シリアライズした文字列</param>
    ''' <param name="intKaiso">コ-ド階層数</param>
    ''' <returns>True：正常 False：異常</returns>
    ''' <remarks></remarks>
    Public Function dicserialize(intKaiso As Integer, dic As System.Collections.Generic.Dictionary(Of String, Object), ByRef strPrm As String) As Boolean
        ' Defaults are ",", "区分" and "Dic". The Boolean returned by the six-argument call is
        ' discarded, so this returns True unless that call throws.
        Try
            strPrm = ""
            dicserialize(intKaiso, dic, strPrm, ",", "区分", "Dic")
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' ディクショナリの再シリアライズ。基本[]で囲まれた部分をキー、キーに対する値にディクショナリに逆変換する
    ''' </summary>
    ''' <param name="intKaiso">対象とする階層</param>
    ''' <param name="dic">元に戻したディクショナリ返り値</param>
    ''' <param name="strPrm">シリアライズ済み文字列</param>
    ''' <param name="strDelimita1">階層区切り文字列</param>
    ''' <param name="strDelimita2">項目結合区分文字列</param>
    ''' <param name="strDicKeyword">Dictionaryの場合に付与するキーワード</param>
    ''' <returns>シリアライズ済み文字列をDictionary(Of String, Object型)に戻す</returns>
    ''' <remarks>
    ''' 区切り文字で区切られた中に、[区分?]文字列の部分を切り出し、キーにして、 [区分?]までの文字列を値とする
    ''' 隣接する項目文字列と、[区分?]が連結される
    ''' </remarks>
    Public Function dicserializeReverce(intKaiso As Integer, ByRef dic As System.Collections.Generic.Dictionary(Of String, Object), strPrm As String, strDelimita1 As String, strDelimita2 As String, strDicKeyword As String) As Boolean
        Try
            ' A leading "{" means JSON, which is only accepted at level 0, and dic is replaced by
            ' the parsed dictionary. Anything else is split on this level's item marker and
            ' rebuilt with every value as a string.
            If strPrm.TrimStart.StartsWith("{") Then
                If intKaiso <> 0 Then
                    Throw New ApplicationException("intKaiso=0 以外でJosn形式でシリアライズされた文字列をDictinaryに戻せません。 intKaiso=" & intKaiso)
                End If
                dic = JsonDeserialize(strPrm)
                Return True
            Else
                intKaiso = intKaiso + 1
                ' Splitting the example "[区分1]a[,1]x[区分1]b[,1][Dic][区分2]c[,2]y" on "[区分1]" gives
                ' "", "a[,1]x" and "b[,1][Dic][区分2]c[,2]y". Pieces without the key marker, such as
                ' the leading "", are skipped.
                Dim astrPrm As String() = Split(strPrm, "[" & strDelimita2 & Trim(CStr(intKaiso)) & "]")
                For Each item As String In astrPrm

                    If item.Contains("[" & strDelimita1 & Trim(CStr(intKaiso)) & "]") Then
                        Dim strKey As String = "[" & strDelimita1 & Trim(CStr(intKaiso)) & "]"
                        ' The value must start with "[Dic]" and be longer than it. For
                        ' "[Dic][区分2]c[,2]y", the rest is restored one level down as {"c":"y"}. A
                        ' bare "[Dic]", which comes from an empty or Nothing nested dictionary,
                        ' fails the length test and becomes "".
                        If Split(item, strKey)(1).Length > ("[" & strDicKeyword & "]").Length AndAlso Split(item, strKey)(1).Substring(0, ("[" & strDicKeyword & "]").Length) = "[" & strDicKeyword & "]" Then
                            'Split(item,strkey)(1)　は[区分2]について調べる が[区分20]を誤認識しないためにするための対策
                            Dim dic_sub As New System.Collections.Generic.Dictionary(Of String, Object)
                            dicserializeReverce(intKaiso, dic_sub, Split(item, strKey)(1).Substring(("[" & strDicKeyword & "]").Length), strDelimita1, strDelimita2, strDicKeyword)
                            ' Nested dictionaries are added without a duplicate check, so a
                            ' repeated key throws and is wrapped below. Plain values keep the
                            ' first occurrence.
                            dic.Add(Split(item, strKey)(0), dic_sub)
                        Else
                            If Not dic.ContainsKey(Split(item, strKey)(0)) Then
                                ' Only the text between the first and second key marker in a piece
                                ' is kept. It is passed through skReplace with the [Dic] marker
                                ' and an empty string.
                                dic.Add(Split(item, strKey)(0), skData.skReplace(Split(item, strKey)(1), "[" & strDicKeyword & "]", ""))
                            End If
                        End If

                    End If
                Next
                Return True
            End If

        Catch ex As Exception
            Throw New Exception("dicserializeReverce　シリアライズした文字列Dictionaryに戻せませんでした。", ex)
        End Try


    End Function


    ''' <summary>
    ''' The output is the same indented JSON that dicserialize writes at level 0, but without the
    ''' [J改行] substitution, so the line breaks stay as they are.
    ''' </summary>
    Public Function JsonSerialize(dic As Dictionary(Of String, Object)) As String
        Try
            'Json文字列　シリアライズ
            Return Newtonsoft.Json.JsonConvert.SerializeObject(dic, Newtonsoft.Json.Formatting.Indented)

        Catch ex As Exception
            Throw New Exception("JsonSerialize シリアライズに失敗しました。", ex)
        End Try

    End Function
    ''' <summary>
    ''' The wrapper uses ",", "区分" and "Dic" and turns any exception into False. dic may already
    ''' hold the entries restored before the failure.
    ''' </summary>
    Public Function dicserializeReverce(intKaiso As Integer, ByRef dic As System.Collections.Generic.Dictionary(Of String, Object), strPrm As String) As Boolean
        Try
            dicserializeReverce(intKaiso, dic, strPrm, ",", "区分", "Dic")
            Return True

        Catch ex As Exception
            Return False
        End Try

    End Function
#End Region

End Class
