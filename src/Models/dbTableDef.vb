' Holds a table's definition as plain settable properties, with a constructor that fills both name
' properties from one argument.
Namespace Models
''' <summary>
''' データベースのテーブル定義クラス
''' Access連携用
''' </summary>
Public Class dbTableDef
    Public Property Name As String

    Public Property TABME_NAME As String

    Public Property Attributes() As Object

    Public Property SourceTableName() As String

    Public Property Connect() As String

    Public Property Type() As Integer

    Public Property Size() As Integer

    Public Sub New()

    End Sub

    ''' <param name="argName">　テーブル名</param>
    Public Sub New(argName As String)
        ' Both name properties start out equal here, while the parameterless constructor leaves
        ' them Nothing.
        Me.TABME_NAME = argName
        Me.Name = argName
    End Sub

End Class

End Namespace
