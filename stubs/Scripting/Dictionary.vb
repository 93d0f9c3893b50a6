' Stand-in for the COM Scripting runtime's Dictionary (New, Add, Item, Keys), which can't be had
' here. Keys keep the order they were added in.
Imports System.Collections.Specialized

Namespace Scripting

    Public Class Dictionary

        Private ReadOnly _items As New OrderedDictionary

        Public Sub Add(ByVal Key As Object, ByVal Item As Object)
            _items.Add(Key, Item)
        End Sub

        Default Public ReadOnly Property Item(ByVal Key As Object) As Object
            Get
                Return _items(Key)
            End Get
        End Property

        Public Function Keys() As Object
            Dim result(_items.Count - 1) As Object
            _items.Keys.CopyTo(result, 0)
            Return result
        End Function

    End Class

End Namespace
