Imports System.Collections.Generic
Imports Xunit

''' <summary>
''' Checks the Global.Dictionary helper on nested Dictionary(Of String, Object) trees and on
''' conversions to and from other dictionary types.
''' </summary>
Public Class DictionaryTests

    Private ReadOnly _helper As New Global.Dictionary

    ''' <summary>
    ''' Builds a new three-level tree on each call (B holds C and D, and D holds E), so a test can
    ''' change one copy and compare it with a fresh one.
    ''' </summary>
    Private Shared Function Sample() As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object) From {
            {"A", "x"},
            {"N", 12},
            {"B", New Dictionary(Of String, Object) From {{"C", "y"}, {"D", New Dictionary(Of String, Object) From {{"E", "z"}}}}}}
    End Function

    <Fact>
    Public Sub JsonComesBackWithNestedDictionaries()
        ' JSON brings numbers back as Long and objects back as nested dictionaries, and DicCompare
        ' still finds the result equal to the source.
        Dim json As String = _helper.JsonSerialize(Sample())
        Dim back As Dictionary(Of String, Object) = _helper.JsonDeserialize(json)
        Assert.Equal("x", back("A"))
        Assert.Equal(12L, back("N"))
        Dim nested = Assert.IsType(Of Dictionary(Of String, Object))(back("B"))
        Assert.IsType(Of Dictionary(Of String, Object))(nested("D"))
        Assert.True(_helper.DicCompare(Sample(), back))
        ' Assert.Throws needs exactly Exception, so bad JSON raises the base type.
        Assert.Throws(Of Exception)(Function() _helper.JsonDeserialize("{not json"))
    End Sub

    <Fact>
    Public Sub SerializedTextComesBackInBothFormats()
        Dim text As String = ""
        ' -1 selects the tagged text format, [区分n]key[,n]value at depth n; a nested dictionary
        ' writes [Dic] and continues at depth n+1.
        Assert.True(_helper.dicserialize(-1, Sample(), text))
        Assert.Equal("[区分1]A[,1]x[区分1]N[,1]12[区分1]B[,1][Dic][区分2]C[,2]y[区分2]D[,2][Dic][区分3]E[,3]z", text)
        Dim back As New Dictionary(Of String, Object)
        ' Values read from the tagged text come back as strings, so N is "12", not 12.
        Assert.True(_helper.dicserializeReverce(0, back, text))
        Assert.Equal("12", back("N"))
        Assert.Equal("z", CType(CType(back("B"), Dictionary(Of String, Object))("D"), Dictionary(Of String, Object))("E"))

        Dim json As String = ""
        ' 0 selects JSON, and DicCompare finds the JSON string and the tagged string equal.
        Assert.True(_helper.dicserialize(0, Sample(), json))
        Assert.True(_helper.DicCompare(json, text))
        Dim fromJson As New Dictionary(Of String, Object)
        Assert.True(_helper.dicserializeReverce(0, fromJson, json))
        Assert.Equal("y", CType(fromJson("B"), Dictionary(Of String, Object))("C"))
        ' Level 1 fails on this JSON: with the explicit markers it throws, and with the defaults
        ' it returns False.
        Assert.Throws(Of Exception)(Function() _helper.dicserializeReverce(1, fromJson, json, ",", "区分", "Dic"))
        Assert.False(_helper.dicserializeReverce(1, fromJson, json))
    End Sub

    <Fact>
    Public Sub ComparisonsFollowTheirRules()
        Dim other = Sample()
        ' Spaces around a value don't count as a difference, but a changed nested value, a missing
        ' key or a different value in tagged text does.
        other("A") = " x "
        Assert.True(_helper.DicCompare(Sample(), other))
        CType(other("B"), Dictionary(Of String, Object))("C") = "changed"
        Assert.False(_helper.DicCompare(Sample(), other))
        other.Remove("B")
        Assert.False(_helper.DicCompare(Sample(), other))
        Assert.False(_helper.DicCompare("[区分1]A[,1]x", "[区分1]A[,1]y"))
        ' A date against other text, or a dictionary against text, under one key is a difference.
        Assert.False(_helper.DicCompare(New Dictionary(Of String, Object) From {{"D", "2020/01/01"}}, New Dictionary(Of String, Object) From {{"D", "abc"}}))
        other = Sample()
        other("B") = "text"
        Assert.False(_helper.DicCompare(Sample(), other))

        ' After trimming, a missing key counts as equal to an empty value, so B "" matches its
        ' absence, but a missing C does not match "3".
        Assert.True(Global.Dictionary.DicCompareNoKeyIsSpace(New Dictionary(Of String, String) From {{"A", "1"}, {"B", ""}}, New Dictionary(Of String, String) From {{"A", " 1 "}}))
        Assert.False(Global.Dictionary.DicCompareNoKeyIsSpace(New Dictionary(Of String, String) From {{"A", "1"}}, New Dictionary(Of String, String) From {{"A", "1"}, {"C", "3"}}))
    End Sub

    <Fact>
    Public Sub ReverseMergesTheNamedBranch()
        Dim text As String = ""
        _helper.dicserialize(-1, Sample(), text)
        Dim target As New Dictionary(Of String, Object) From {{"C", "old"}, {"Q", "kept"}}
        ' DicReverse finds branch B, trimming the name, and merges it into target: C is
        ' overwritten, D is added, Q is kept and top-level A is left out.
        Assert.True(_helper.DicReverse(" B ", text, target))
        Assert.Equal("y", target("C"))
        Assert.Equal("kept", target("Q"))
        Assert.True(target.ContainsKey("D"))
        Assert.False(target.ContainsKey("A"))
    End Sub

    <Fact>
    Public Sub PathsReachNestedValues()
        Dim message As String = ""
        ' Keys are split on commas and trimmed, with [,] standing for a literal comma inside a
        ' key; an empty segment or a missing key returns "" along with a message, and the message
        ' stays "" on success.
        Assert.Equal("z", _helper.valueGet2(Sample(), "B, D, E", message))
        Assert.Equal("", message)
        Dim commaKeys As New Dictionary(Of String, Object) From {{"a,b", New Dictionary(Of String, Object) From {{"c", "v"}}}}
        Assert.Equal("v", _helper.valueGet2(commaKeys, "a,b[,]c", message))
        Assert.Equal("", _helper.valueGet2(Sample(), "B,,E", message))
        Assert.Equal("キーワードに空白は認められません。", message)
        Assert.Equal("", _helper.valueGet2(Sample(), "B,X", message))
        Assert.Equal("設定が不正です。キーに対する値がありません。➡ X", message)
        Assert.Equal("", _helper.valueGet2(Sample(), "B,", message))
        Assert.Equal("キーワードに空白は認められません。", message)
    End Sub

    <Fact>
    Public Sub CopiesReplaceTheTargetAndNewNestedInstances()
        Dim copy As New Dictionary(Of String, Object) From {{"old", 1}}
        Dim source = Sample()
        ' dicCopy clears the target and builds new nested dictionaries, so the copy and the source
        ' share no nested instance.
        Assert.True(_helper.dicCopy(copy, source))
        Assert.False(copy.ContainsKey("old"))
        Assert.NotSame(source("B"), copy("B"))
        Assert.True(_helper.DicCompare(source, copy))

        Dim ints As New Dictionary(Of Integer, String) From {{9, "gone"}}
        ' Integer, String and Decimal keys with String values are copied the same way, and each
        ' replaces what its target held.
        Assert.True(_helper.dicCopy(ints, New Dictionary(Of Integer, String) From {{1, "a"}}))
        Assert.Equal({1}, ints.Keys.ToArray())
        Dim strings As New Dictionary(Of String, String)
        Assert.True(_helper.dicCopy(strings, New Dictionary(Of String, String) From {{"k", "v"}}))
        Assert.Equal("v", strings("k"))
        Dim decimals As New Dictionary(Of Decimal, String)
        Assert.True(_helper.dicCopy(decimals, New Dictionary(Of Decimal, String) From {{1.5D, "d"}}))
        Assert.Equal("d", decimals(1.5D))
    End Sub

    <Fact>
    Public Sub ValuesAreSetAndReadByType()
        Dim values As New Dictionary(Of String, Object)
        ' A second ValueSet replaces the value, an Object dictionary accepts any type, and a
        ' String into a Decimal dictionary throws rather than converting.
        _helper.ValueSet(values, "S", "text")
        _helper.ValueSet(values, "S", "again")
        _helper.ValueSet(values, "I", 5)
        _helper.ValueSet(values, "L", 7L)
        _helper.ValueSet(values, "D", #2024-01-02#)
        _helper.ValueSet(values, "O", 3)
        _helper.ValueSet(values, "O", "any type")
        Dim decimals As New Dictionary(Of String, Decimal)
        _helper.ValueSet(decimals, "M", 1.25D)
        Assert.Throws(Of Exception)(Sub() _helper.ValueSet(decimals, "M", "1"))

        Assert.Equal("again", _helper.ValueGet(values, "S", "default"))
        Assert.Equal("default", _helper.ValueGet(values, "none", "default"))
        Assert.Equal(1.25D, _helper.ValueGet(decimals, "M", 0D))
        Assert.Equal("again", _helper.ValueGet(values, "S", GetType(String), Nothing))
        Assert.Equal(5, _helper.ValueGet(values, "I", GetType(Integer), Nothing))
        ' The typed ValueGet returns the given default when the stored value isn't of that type,
        ' gives a fixed fallback for a missing Date or Double, and widens Integer 5 to Decimal.
        Assert.Equal(9, _helper.ValueGet(values, "S", GetType(Integer), 9))
        Assert.Equal(7L, _helper.ValueGet(values, "L", GetType(Long), Nothing))
        Assert.Equal(#2024-01-02#, _helper.ValueGet(values, "D", GetType(Date), Nothing))
        Assert.Equal(#1900-01-01#, _helper.ValueGet(values, "none", GetType(Date), Nothing))
        Assert.Equal(5D, _helper.ValueGet(values, "I", GetType(Decimal), Nothing))
        Assert.Equal(0, _helper.ValueGet(values, "none", GetType(Double), Nothing))
        Dim number As Integer
        ' ValueGetSub puts the default into the ByRef target when the stored type doesn't match.
        _helper.ValueGetSub(values, "S", number, 3)
        Assert.Equal(3, number)
        Dim text As String = Nothing
        _helper.ValueGetSub(values, "I", text, "none")
        Assert.Equal("none", text)

        Dim missing As String = ""
        ' Keys are split on ";" with empty pieces skipped, and each missing key is added to
        ' missing followed by ";".
        Assert.True(_helper.KeysExistCheck(values, "S;;I;", missing))
        Assert.False(_helper.KeysExistCheck(values, "S;X;Y", missing))
        Assert.Equal("X;Y;", missing)
    End Sub

    Public Class Arguments
        Public Name As String
        Public Property Count As Integer
    End Class

    <Fact>
    Public Sub ArgumentsMatchTheTypesMembers()
        ' Each public field and property of the type must be present with an exactly matching
        ' type; extra keys are ignored, while a Long for Count or a missing Count fails.
        Assert.True(_helper.ArgumentCheck(New Dictionary(Of String, Object) From {{"Name", "n"}, {"Count", 1}, {"Extra", 0}}, GetType(Arguments)))
        Assert.False(_helper.ArgumentCheck(New Dictionary(Of String, Object) From {{"Name", "n"}, {"Count", 1L}}, GetType(Arguments)))
        Assert.False(_helper.ArgumentCheck(New Dictionary(Of String, Object) From {{"Name", "n"}}, GetType(Arguments)))
    End Sub

    <Fact>
    Public Sub CodesSortByTheirNumbersAndTheGivenOrder()
        ' Letter runs and number runs are split apart, with numbers padded to 12 digits and joined
        ' by _, and the second argument padded to five digits at the end; AB12-3 gives AB, 12, -
        ' and 3.
        Assert.Equal("AB_000000000012_-_000000000003_00007", _helper.CodeNoNukidashi("AB12-3", 7, 0))
        ' A third argument of 2 turns the 12 in X12 into 120, and an empty code leaves only the
        ' padded number.
        Assert.Equal("X_000000000120_00001", _helper.CodeNoNukidashi("X12", 1, 2))
        Assert.Equal("00002", _helper.CodeNoNukidashi("", 2, 0))

        Dim list As New Dictionary(Of Decimal, String) From {
            {1, "コード=B10;"}, {2, "コード=A2;"}, {3, "コード=B9;"}, {4, "コード=A10;"}, {5, "名称=none;"}}
        Dim sorted As New Dictionary(Of Decimal, String)
        ' B codes come first in numeric order (B9 before B10), then the entry without コード=, then
        ' the rest (A2, A10).
        Assert.True(_helper.CodeSort("B", sorted, list))
        Assert.Equal({3D, 1D, 5D, 2D, 4D}, sorted.Keys.ToArray())
    End Sub

    <Fact>
    Public Sub ConvertsToAndFromOtherDictionaries()
        ' The Scripting dictionary keeps the insertion order A, N, B, and converting back leaves N
        ' a number.
        Dim scripting As Scripting.Dictionary = _helper.ConvertToScriptingDictionary(Sample())
        Assert.Equal({"A", "N", "B"}, CType(scripting.Keys(), Object()).Cast(Of String)().ToArray())
        Dim back = _helper.ConvertFromScriptingDictionary(scripting)
        Assert.Equal(12, back("N"))
        Dim mixed As New Scripting.Dictionary
        mixed.Add(1, "a")
        mixed.Add("1", "b")
        ' 1 and "1" are distinct Scripting keys but collide in the converted dictionary, so
        ' ArgumentException is thrown.
        Assert.Throws(Of ArgumentException)(Function() _helper.ConvertFromScriptingDictionary(mixed))

        ' The OrderedDictionary is indexed by position, so entry 0 holds A's value.
        Dim ordered = _helper.Convert_To_OrderedDictionary_From_GenericDictionary(Sample())
        Assert.Equal("x", ordered(0))
        Assert.True(_helper.DicCompare(Sample(), _helper.Convert_To_GenericDictionary_From_OrderedDictionary(ordered)))
    End Sub

End Class
