' Stand-in for DAO's definitions (part of the DAO stand-in, see Engine.vb): a TableDef is a SQLite
' table, its fields the table's columns, its indexes the table's indexes (stored as
' "table.index"), a QueryDef a view. Objects not yet appended live in memory.
Namespace Microsoft.Office.Interop.Access.Dao

    Public Class TableDefs
        Inherits DaoCollection(Of TableDef)
        Friend Sub New()
            MyBase.New(Function(t) t.Name)
        End Sub
    End Class

    Public Class Fields
        Inherits DaoCollection(Of Field)
        Friend Sub New()
            MyBase.New(Function(f) f.Name)
        End Sub
    End Class

    Public Class Indexes
        Inherits DaoCollection(Of Index)
        Friend Sub New()
            MyBase.New(Function(i) i.Name)
        End Sub
    End Class

    Public Class Properties
        Inherits DaoCollection(Of [Property])
        Friend Sub New()
            MyBase.New(Function(p) p.Name)
        End Sub
    End Class

    Public Class QueryDefs
        Inherits DaoCollection(Of QueryDef)
        Friend Sub New()
            MyBase.New(Function(q) q.Name)
        End Sub
    End Class

    Public Class [Property]
        Private _value As Object
        Friend Owner As String
        Friend Db As Database

        Friend Sub New(ByVal name As String, ByVal value As Object)
            Me.Name = name
            _value = value
        End Sub

        Public ReadOnly Property Name As String

        Public Property Value As Object
            Get
                Return _value
            End Get
            Set(value As Object)
                If Db IsNot Nothing Then Db.SetMeta(Owner, Name, value)
                _value = value
            End Set
        End Property
    End Class

    Public Class TableDef
        Private _name As String
        Friend Db As Database
        Private ReadOnly _fields As New Fields
        Private ReadOnly _indexes As New Indexes
        Private ReadOnly _properties As New Properties

        Friend Sub New(ByVal name As String, ByVal db As Database)
            _name = name
            Me.Db = db
        End Sub

        ''' <summary>
        ''' Attributes and SourceTableName are kept but never used, and a non-empty Connect makes
        ''' appending fail. So this stub can't make linked tables, which DAO makes from the Connect
        ''' string and source table.
        ''' </summary>
        Public Property Attributes As Object
        Public Property SourceTableName As Object
        Public Property Connect As Object

        Public Property Name As String
            Get
                Return _name
            End Get
            Set(value As String)
                If Db IsNot Nothing Then
                    Dim stored As List(Of Index) = Indexes.ToList()
                    Dim prefix As String = _name & "."
                    Db.Run("ALTER TABLE " & Database.Quote(_name) & " RENAME TO " & Database.Quote(value))
                    Db.MoveMeta(_name, value)
                    _name = value
                    ' The indexes this class named after the table are named again.
                    For Each idx As Index In stored
                        If idx.SqlName.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) Then
                            Db.Run("DROP INDEX " & Database.Quote(idx.SqlName))
                            CreateSqlIndex(idx)
                        End If
                    Next
                End If
                _name = value
            End Set
        End Property

        Public ReadOnly Property Fields As Fields
            Get
                If Db Is Nothing Then Return _fields
                Dim list As New Fields
                list.Loader = Function() Db.Rows("PRAGMA table_info(" & Database.Quote(_name) & ")").Select(Function(r) StoredField(r))
                list.OnAppend = Sub(f)
                                    Db.Run("ALTER TABLE " & Database.Quote(_name) & " ADD COLUMN " & ColumnSql(f))
                                    SaveField(f)
                                End Sub
                list.OnDelete = Sub(f)
                                    Db.Run("ALTER TABLE " & Database.Quote(_name) & " DROP COLUMN " & Database.Quote(f.Name))
                                    Db.MoveMeta(f.Owner, Nothing)
                                End Sub
                list.Refresh()
                Return list
            End Get
        End Property

        Public ReadOnly Property Indexes As Indexes
            Get
                If Db Is Nothing Then Return _indexes
                Dim list As New Indexes
                list.Loader = Function() Db.Rows("PRAGMA index_list(" & Database.Quote(_name) & ")").Select(Function(r) StoredIndex(CStr(r(1)), CLng(r(2)) <> 0, CStr(r(3))))
                list.OnAppend = Sub(i) CreateSqlIndex(i)
                list.OnDelete = Sub(i)
                                    Db.Run("DROP INDEX " & Database.Quote(i.SqlName))
                                    Db.MoveMeta(_name & "|I|" & i.Name, Nothing)
                                End Sub
                list.Refresh()
                Return list
            End Get
        End Property

        Public ReadOnly Property Properties As Properties
            Get
                Return If(Db Is Nothing, _properties, Db.Meta(_name))
            End Get
        End Property

        Public Function CreateField(Optional ByVal Name As Object = Nothing, Optional ByVal Type As Object = Nothing, Optional ByVal Size As Object = Nothing) As Field
            Dim fieldType As Short = If(Type Is Nothing OrElse Type Is System.Type.Missing, DataTypeEnum.dbText, CShort(Type))
            Dim fieldSize As Integer
            Values.ParseType(Values.TypeName(fieldType, If(Size Is Nothing OrElse Size Is System.Type.Missing, 0, CInt(Size))), Nothing, fieldSize)
            Return New Field(If(TypeOf Name Is String, CStr(Name), ""), fieldType, fieldSize)
        End Function

        Public Function CreateIndex(Optional ByVal Name As Object = Nothing) As Index
            Return New Index With {.Name = If(TypeOf Name Is String, CStr(Name), "")}
        End Function

        Public Function CreateProperty(Optional ByVal Name As Object = Nothing, Optional ByVal Type As Object = Nothing, Optional ByVal Value As Object = Nothing, Optional ByVal DDL As Object = Nothing) As [Property]
            ' Type and DDL are ignored here. In DAO, Type sets the property's data type, and DDL
            ' keeps users without rights from changing it.
            Return New [Property](CStr(Name), If(Value Is System.Type.Missing, Nothing, Value))
        End Function

        ''' <summary>
        ''' Appending to TableDefs: creates the table with its fields, indexes and properties.
        ''' </summary>
        Friend Sub Attach(ByVal target As Database)
            If _fields.Count = 0 Then Throw DBEngine.Fail(3264, "No field defined--cannot append TableDef or Index.")
            If Connect IsNot Nothing AndAlso CStr(Connect) <> "" Then Throw DBEngine.Fail(3170, "Could not find installable ISAM.")
            target.Run("CREATE TABLE " & Database.Quote(_name) & " (" & String.Join(", ", _fields.Select(Function(f) ColumnSql(f))) & ")")
            Db = target
            For Each f As Field In _fields
                SaveField(f)
            Next
            For Each i As Index In _indexes
                CreateSqlIndex(i)
            Next
            For Each p As [Property] In _properties
                Db.SetMeta(_name, p.Name, p.Value)
            Next
        End Sub

        Friend Sub Drop()
            Db.Run("DROP TABLE " & Database.Quote(_name))
            Db.MoveMeta(_name, Nothing)
        End Sub

        Private Shared Function ColumnSql(ByVal f As Field) As String
            Dim sql As String = Database.Quote(f.Name) & " " & Values.TypeName(f.Type, f.Size)
            Dim dv As String = If(f.DefaultValue Is Nothing, "", CStr(f.DefaultValue))
            ' A default that isn't numeric is written as quoted text. So an expression such as
            ' Now() is stored as that literal text, where Access would evaluate it.
            If dv <> "" Then sql &= " DEFAULT " & If(IsNumeric(dv), dv, "'" & dv.Trim(""""c).Replace("'", "''") & "'")
            Return sql
        End Function

        Private Sub SaveField(ByVal f As Field)
            f.Table = Me
            Db.SetMeta(f.Owner, "Required", f.Required)
            Db.SetMeta(f.Owner, "AllowZeroLength", f.AllowZeroLength)
            For Each p As [Property] In f.OwnProperties
                Db.SetMeta(f.Owner, p.Name, p.Value)
            Next
        End Sub

        Private Function StoredField(ByVal info As Object()) As Field
            Dim size As Integer
            Dim type As Short = Values.ParseType(Convert.ToString(info(2)), Nothing, size)
            Dim f As New Field(CStr(info(1)), type, size) With {.Table = Me}
            If info(4) IsNot DBNull.Value Then f.DefaultValue = CStr(info(4)).Trim("'"c)
            f.LoadMeta(CBool(Db.GetMeta(f.Owner, "Required", False)), CBool(Db.GetMeta(f.Owner, "AllowZeroLength", True)))
            Return f
        End Function

        Private Function StoredIndex(ByVal sqlName As String, ByVal unique As Boolean, ByVal origin As String) As Index
            Dim name As String = If(origin = "pk", "PrimaryKey", If(sqlName.StartsWith(_name & ".", StringComparison.OrdinalIgnoreCase), sqlName.Substring(_name.Length + 1), sqlName))
            Dim owner As String = _name & "|I|" & name
            Dim idx As New Index With {.Name = name, .Unique = unique, .Primary = origin = "pk" OrElse CBool(Db.GetMeta(owner, "Primary", False)),
                .Required = CBool(Db.GetMeta(owner, "Required", False)), .IgnoreNulls = CBool(Db.GetMeta(owner, "IgnoreNulls", False)), .SqlName = sqlName}
            For Each r As Object() In Db.Rows("PRAGMA index_info(" & Database.Quote(sqlName) & ")")
                idx.Fields.Items.Add(New Field(CStr(r(2)), DataTypeEnum.dbText, 0))
            Next
            Return idx
        End Function

        Private Sub CreateSqlIndex(ByVal i As Index)
            If i.Fields.Count = 0 Then Throw DBEngine.Fail(3264, "No field defined--cannot append TableDef or Index.")
            i.SqlName = _name & "." & i.Name
            Db.Run("CREATE " & If(i.Unique OrElse i.Primary, "UNIQUE ", "") & "INDEX " & Database.Quote(i.SqlName) & " ON " & Database.Quote(_name) &
                   " (" & String.Join(", ", i.Fields.Select(Function(f) Database.Quote(f.Name))) & ")")
            Dim owner As String = _name & "|I|" & i.Name
            Db.SetMeta(owner, "Primary", i.Primary)
            ' Required and IgnoreNulls are only kept as metadata, and the SQLite index enforces
            ' neither. In Jet, a Required index refuses Null in its fields.
            Db.SetMeta(owner, "Required", i.Required)
            Db.SetMeta(owner, "IgnoreNulls", i.IgnoreNulls)
        End Sub
    End Class

    Public Class Field
        Private _name As String
        Private _size As Integer
        Private _required As Boolean
        Private _allowZeroLength As Boolean
        Private ReadOnly _properties As New Properties
        Friend Table As TableDef
        Friend Recordset As Recordset
        Friend Ordinal As Integer

        Friend Sub New(ByVal name As String, ByVal type As Short, ByVal size As Integer)
            _name = name
            Me.Type = type
            _size = size
        End Sub

        ''' <summary>
        ''' Type can't be set in this stub. In DAO, it can be set until the field is appended.
        ''' </summary>
        Public ReadOnly Property Type As Short
        ''' <summary>
        ''' Setting DefaultValue on a field that is already in a table changes nothing in the file.
        ''' In DAO, it changes the table's default.
        ''' </summary>
        Public Property DefaultValue As Object

        Friend ReadOnly Property Owner As String
            Get
                Return Table.Name & "|F|" & _name
            End Get
        End Property

        Friend ReadOnly Property OwnProperties As Properties
            Get
                Return _properties
            End Get
        End Property

        Friend Sub LoadMeta(ByVal required As Boolean, ByVal allowZeroLength As Boolean)
            _required = required
            _allowZeroLength = allowZeroLength
        End Sub

        Public Property Name As String
            Get
                Return _name
            End Get
            Set(value As String)
                If Recordset IsNot Nothing Then Throw DBEngine.Fail(3219, "Invalid operation.")
                If Table IsNot Nothing Then
                    Table.Db.Run("ALTER TABLE " & Database.Quote(Table.Name) & " RENAME COLUMN " & Database.Quote(_name) & " TO " & Database.Quote(value))
                    Table.Db.MoveMeta(Owner, Table.Name & "|F|" & value)
                End If
                _name = value
            End Set
        End Property

        Public Property Size As Integer
            Get
                Return _size
            End Get
            Set(value As Integer)
                If Table IsNot Nothing OrElse Recordset IsNot Nothing Then Throw DBEngine.Fail(3219, "Invalid operation.")
                _size = value
            End Set
        End Property

        Public Property Required As Boolean
            Get
                Return _required
            End Get
            Set(value As Boolean)
                If Table IsNot Nothing Then Table.Db.SetMeta(Owner, "Required", value)
                _required = value
            End Set
        End Property

        Public Property AllowZeroLength As Boolean
            Get
                Return _allowZeroLength
            End Get
            Set(value As Boolean)
                If Table IsNot Nothing Then Table.Db.SetMeta(Owner, "AllowZeroLength", value)
                _allowZeroLength = value
            End Set
        End Property

        Public ReadOnly Property Properties As Properties
            Get
                Return If(Table Is Nothing, _properties, Table.Db.Meta(Owner))
            End Get
        End Property

        Public Function CreateProperty(Optional ByVal Name As Object = Nothing, Optional ByVal Type As Object = Nothing, Optional ByVal Value As Object = Nothing, Optional ByVal DDL As Object = Nothing) As [Property]
            Return New [Property](CStr(Name), If(Value Is System.Type.Missing, Nothing, Value))
        End Function

        Public Property Value As Object
            Get
                If Recordset Is Nothing Then Throw DBEngine.Fail(3219, "Invalid operation.")
                Return Recordset.GetValue(Ordinal)
            End Get
            Set(value As Object)
                If Recordset Is Nothing Then Throw DBEngine.Fail(3219, "Invalid operation.")
                Recordset.SetValue(Ordinal, value)
            End Set
        End Property

        ''' <summary>
        ''' The length of the current record's value: characters of text, bytes of binary data.
        ''' </summary>
        Public ReadOnly Property FieldSize As Integer
            Get
                Dim v As Object = Value
                If TypeOf v Is Byte() Then Return CType(v, Byte()).Length
                Return If(v Is DBNull.Value, 0, Len(CStr(v)))
            End Get
        End Property
    End Class

    Public Class Index
        Private _name As String
        Private _primary As Boolean
        Private _required As Boolean
        Private _unique As Boolean
        Private _ignoreNulls As Boolean
        Private ReadOnly _fields As New Fields
        ''' <summary>
        ''' The index's name in the file once it is appended; its properties can't change then.
        ''' </summary>
        Friend SqlName As String

        Private Sub Change()
            If SqlName IsNot Nothing Then Throw DBEngine.Fail(3219, "Invalid operation.")
        End Sub

        Public Property Name As String
            Get
                Return _name
            End Get
            Set(value As String)
                Change()
                _name = value
            End Set
        End Property

        Public Property Primary As Boolean
            Get
                Return _primary
            End Get
            Set(value As Boolean)
                Change()
                _primary = value
            End Set
        End Property

        Public Property Required As Boolean
            Get
                Return _required
            End Get
            Set(value As Boolean)
                Change()
                _required = value
            End Set
        End Property

        Public Property Unique As Boolean
            Get
                Return _unique
            End Get
            Set(value As Boolean)
                Change()
                _unique = value
            End Set
        End Property

        Public Property IgnoreNulls As Boolean
            Get
                Return _ignoreNulls
            End Get
            Set(value As Boolean)
                Change()
                _ignoreNulls = value
            End Set
        End Property

        Public ReadOnly Property Fields As Fields
            Get
                Return _fields
            End Get
        End Property

        Public Function CreateField(Optional ByVal Name As Object = Nothing, Optional ByVal Type As Object = Nothing, Optional ByVal Size As Object = Nothing) As Field
            Return New Field(If(TypeOf Name Is String, CStr(Name), ""), DataTypeEnum.dbText, 0)
        End Function
    End Class

    Public Class QueryDef
        Private ReadOnly _db As Database

        Friend Sub New(ByVal db As Database, ByVal name As String)
            _db = db
            Me.Name = name
        End Sub

        Public ReadOnly Property Name As String

        Public Function OpenRecordset(Optional ByVal Type As Object = Nothing, Optional ByVal Options As Object = Nothing, Optional ByVal LockEdit As Object = Nothing) As Recordset
            Return _db.OpenRecordset(Name, Type, Options, LockEdit)
        End Function
    End Class

End Namespace
