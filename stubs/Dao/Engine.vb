' Stand-in for the Access database engine's DAO library, which can't be had here. It hands the
' work on to SQLite: a database is a SQLite file, and its tables, columns, indexes and views are
' the table definitions, fields, indexes and queries. What SQLite has no place for (properties,
' Required, AllowZeroLength, the index flags) is kept in the file's table __dao_meta.
' A connect string's password is accepted and not checked.
Imports System.Globalization
Imports System.IO
Imports System.Runtime.InteropServices
Imports Microsoft.Data.Sqlite

Namespace Microsoft.Office.Interop.Access.Dao

    ''' <summary>
    ''' The real enum also has dbOpenDynamic, for ODBCDirect workspaces, which is missing here.
    ''' </summary>
    Public Enum RecordsetTypeEnum
        dbOpenTable = 1
        dbOpenDynaset = 2
        dbOpenSnapshot = 4
        dbOpenForwardOnly = 8
    End Enum

    ''' <summary>
    ''' Several members of the real enum, such as dbChar, dbNumeric, dbFloat and dbTime, are missing
    ''' here, so code that names them won't compile against this stub.
    ''' </summary>
    Public Enum DataTypeEnum
        dbBoolean = 1
        dbByte = 2
        dbInteger = 3
        dbLong = 4
        dbCurrency = 5
        dbSingle = 6
        dbDouble = 7
        dbDate = 8
        dbBinary = 9
        dbText = 10
        dbLongBinary = 11
        dbMemo = 12
        dbGUID = 15
        dbBigInt = 16
        dbDecimal = 20
    End Enum

    ''' <summary>
    ''' Only the Jet type is given; the real enum also has dbUseODBC.
    ''' </summary>
    Public Enum WorkspaceTypeEnum
        dbUseJet = 2
    End Enum

    ''' <summary>
    ''' A collection of DAO objects: items by position or name, For Each over a copy (so closing
    ''' while walking is safe), and Append/Delete/Refresh where the owner hands on the work.
    ''' </summary>
    Public Class DaoCollection(Of T)
        Implements IEnumerable(Of T)

        Friend ReadOnly Items As New List(Of T)
        Private ReadOnly _nameOf As Func(Of T, String)
        Friend Loader As Func(Of IEnumerable(Of T))
        Friend OnAppend As Action(Of T)
        Friend OnDelete As Action(Of T)

        Friend Sub New(ByVal getName As Func(Of T, String))
            _nameOf = getName
        End Sub

        Default Public ReadOnly Property Item(ByVal Index As Object) As T
            Get
                If TypeOf Index Is String Then
                    For Each it As T In Items
                        If String.Equals(_nameOf(it), CStr(Index), StringComparison.OrdinalIgnoreCase) Then Return it
                    Next
                ElseIf CInt(Index) >= 0 AndAlso CInt(Index) < Items.Count Then
                    Return Items(CInt(Index))
                End If
                Throw DBEngine.Fail(3265, "Item not found in this collection.")
            End Get
        End Property

        Public ReadOnly Property Count As Short
            Get
                Return CShort(Items.Count)
            End Get
        End Property

        Public Sub Append(ByVal [Object] As T)
            For Each it As T In Items
                If String.Equals(_nameOf(it), _nameOf([Object]), StringComparison.OrdinalIgnoreCase) Then
                    Throw DBEngine.Fail(3367, "Cannot append. An object with that name already exists in the collection.")
                End If
            Next
            If OnAppend IsNot Nothing Then OnAppend([Object])
            Items.Add([Object])
        End Sub

        Public Sub Delete(ByVal Name As String)
            Dim it As T = Item(Name)
            If OnDelete IsNot Nothing Then OnDelete(it)
            Items.Remove(it)
        End Sub

        Public Sub Refresh()
            If Loader Is Nothing Then Return
            Items.Clear()
            Items.AddRange(Loader())
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return New List(Of T)(Items).GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    ''' <summary>
    ''' Only Number is kept; the real DAO Error also carries Description, Source, HelpFile and
    ''' HelpContext.
    ''' </summary>
    Public Class [Error]
        Public Property Number As Integer
    End Class

    Public Class Errors
        Inherits DaoCollection(Of [Error])
        Friend Sub New()
            MyBase.New(Function(e) e.Number.ToString())
        End Sub
    End Class

    Public Class Workspaces
        Inherits DaoCollection(Of Workspace)
        Friend Sub New()
            MyBase.New(Function(w) w.Name)
        End Sub
    End Class

    Public Class Databases
        Inherits DaoCollection(Of Database)
        Friend Sub New()
            MyBase.New(Function(d) d.Name)
        End Sub
    End Class

    ''' <summary>
    ''' Only Name is kept; the real Container also has Documents, Owner, Permissions and other
    ''' members.
    ''' </summary>
    Public Class Container
        Public Property Name As String
    End Class

    Public Class Containers
        Inherits DaoCollection(Of Container)
        Friend Sub New()
            MyBase.New(Function(c) c.Name)
        End Sub
    End Class

    ''' <summary>
    ''' The engine. Like the real one it is one per process: its Errors and SystemDB are shared.
    ''' </summary>
    Public Class DBEngine
        Private Shared ReadOnly _errors As New Errors
        Private Shared _systemDB As String = ""
        ''' <summary>
        ''' Each DBEngine starts with an empty Workspaces, whereas the real engine makes a default
        ''' workspace that is there as Workspaces(0).
        ''' </summary>
        Private ReadOnly _workspaces As New Workspaces

        Public Property SystemDB As String
            Get
                Return _systemDB
            End Get
            Set(value As String)
                _systemDB = value
            End Set
        End Property

        Public ReadOnly Property Errors As Errors
            Get
                Return _errors
            End Get
        End Property

        Public ReadOnly Property Workspaces As Workspaces
            Get
                Return _workspaces
            End Get
        End Property

        ''' <summary>
        ''' Records the error in Errors and gives the exception to throw: a COMException whose
        ''' HRESULT carries the DAO error number, as the real library's errors do.
        ''' </summary>
        Friend Shared Function Fail(ByVal number As Integer, ByVal description As String) As COMException
            SyncLock _errors
                _errors.Items.Clear()
                _errors.Items.Add(New [Error] With {.Number = number})
            End SyncLock
            Return New COMException(description, &H800A0000 Or number)
        End Function

        Friend Shared Function Fail(ByVal ex As SqliteException) As COMException
            Dim number As Integer = 3000
            If ex.Message.Contains("no such table") Then number = 3078
            If ex.Message.Contains("UNIQUE constraint") Then number = 3022
            If ex.Message.Contains("already exists") Then number = 3010
            If ex.Message.Contains("syntax error") Then number = 3075
            Return Fail(number, ex.Message)
        End Function

        Public Function CreateWorkspace(ByVal Name As String, ByVal UserName As String, ByVal Password As String, Optional ByVal UseType As Object = Nothing) As Workspace
            ' UserName, Password and UseType are ignored; the real method logs the user on with
            ' them against the workgroup file named by SystemDB.
            Return New Workspace With {.Name = Name, .Engine = Me}
        End Function

        ''' <summary>
        ''' Copies the database compacted into a new file (SQLite's VACUUM INTO).
        ''' </summary>
        Public Sub CompactDatabase(ByVal SrcName As String, ByVal DstName As String, Optional ByVal DstLocale As Object = Nothing, Optional ByVal Options As Object = Nothing, Optional ByVal SrcLocale As Object = Nothing)
            ' DstLocale, Options and SrcLocale are ignored; the real method uses them for the
            ' collating order, encryption and the file format version.
            If File.Exists(DstName) Then Throw Fail(3204, "Database already exists.")
            Dim db As Database = Database.Open(SrcName, True)
            Try
                db.Run("VACUUM INTO @p0", DstName)
            Finally
                db.Close()
            End Try
        End Sub
    End Class

    Public Class Workspace
        Public Property Name As String
        Friend Engine As DBEngine
        Private ReadOnly _databases As New Databases
        Private _inTransaction As Boolean

        Public ReadOnly Property Databases As Databases
            Get
                Return _databases
            End Get
        End Property

        Public Function CreateDatabase(ByVal Name As String, ByVal Locale As String, Optional ByVal Options As Object = Nothing) As Database
            ' Locale and Options are ignored; the real method takes the collating order and an
            ' optional password from Locale, and encryption and file version from Options.
            If File.Exists(Name) Then Throw DBEngine.Fail(3204, "Database already exists.")
            Return Add(Database.Open(Name, False, True))
        End Function

        Public Function OpenDatabase(ByVal Name As String, Optional ByVal Options As Object = Nothing, Optional ByVal [ReadOnly] As Object = Nothing, Optional ByVal Connect As Object = Nothing) As Database
            ' Options is ignored, so the file is never opened for exclusive use, as the real
            ' method opens it when Options is True.
            Dim isReadOnly As Boolean = [ReadOnly] IsNot Nothing AndAlso [ReadOnly] IsNot Type.Missing AndAlso CBool([ReadOnly])
            Return Add(Database.Open(Name, isReadOnly))
        End Function

        Private Function Add(ByVal db As Database) As Database
            db.Workspace = Me
            _databases.Items.Add(db)
            If _inTransaction Then db.Run("BEGIN")
            Return db
        End Function

        ''' <summary>
        ''' Transactions don't nest here: a second BeginTrans runs BEGIN again, which SQLite
        ''' refuses, surfacing as error 3000, while the real workspace allows several nested levels.
        ''' </summary>
        Public Sub BeginTrans()
            For Each db As Database In _databases
                db.Run("BEGIN")
            Next
            _inTransaction = True
        End Sub

        Public Sub CommitTrans()
            EndTransaction("COMMIT")
        End Sub

        Public Sub Rollback()
            EndTransaction("ROLLBACK")
        End Sub

        Private Sub EndTransaction(ByVal sql As String)
            If Not _inTransaction Then Throw DBEngine.Fail(3034, "You tried to commit or rollback a transaction without first beginning a transaction.")
            For Each db As Database In _databases
                db.Run(sql)
            Next
            _inTransaction = False
        End Sub

        ''' <summary>
        ''' Closes its databases and leaves the engine's Workspaces, so the name can be used again.
        ''' </summary>
        Public Sub Close()
            For Each db As Database In _databases
                db.Close()
            Next
            Engine.Workspaces.Items.Remove(Me)
        End Sub
    End Class

    Public Class Database
        Public ReadOnly Property Name As String
        Friend Workspace As Workspace
        Friend ReadOnly Connection As SqliteConnection
        Friend ReadOnly IsReadOnly As Boolean
        Private ReadOnly _recordsets As New Recordsets

        Private Sub New(ByVal path As String, ByVal connection As SqliteConnection, ByVal isReadOnly As Boolean)
            Name = path
            Me.Connection = connection
            Me.IsReadOnly = isReadOnly
        End Sub

        Friend Shared Function Open(ByVal path As String, ByVal isReadOnly As Boolean, Optional ByVal create As Boolean = False) As Database
            If Not create AndAlso Not File.Exists(path) Then Throw DBEngine.Fail(3024, "Could not find file '" & path & "'.")
            Dim builder As New SqliteConnectionStringBuilder With {.DataSource = path, .Pooling = False,
                .Mode = If(create, SqliteOpenMode.ReadWriteCreate, If(isReadOnly, SqliteOpenMode.ReadOnly, SqliteOpenMode.ReadWrite))}
            Dim connection As New SqliteConnection(builder.ToString())
            Try
                connection.Open()
                Dim db As New Database(path, connection, isReadOnly)
                If Not isReadOnly Then db.Run("CREATE TABLE IF NOT EXISTS __dao_meta (owner TEXT, name TEXT, value, PRIMARY KEY (owner, name))")
                Return db
            Catch ex As SqliteException
                connection.Dispose()
                Throw DBEngine.Fail(ex)
            End Try
        End Function

        Public ReadOnly Property Recordsets As Recordsets
            Get
                Return _recordsets
            End Get
        End Property

        Public ReadOnly Property Containers As Containers
            Get
                Dim list As New Containers
                For Each name As String In {"Databases", "Tables", "Relationships"}
                    list.Items.Add(New Container With {.Name = name})
                Next
                Return list
            End Get
        End Property

        Public ReadOnly Property TableDefs As TableDefs
            Get
                Dim defs As New TableDefs
                defs.Loader = Function() ObjectNames("table").Select(Function(n) New TableDef(n, Me))
                defs.OnAppend = Sub(td) td.Attach(Me)
                defs.OnDelete = Sub(td) td.Drop()
                defs.Refresh()
                Return defs
            End Get
        End Property

        Public ReadOnly Property QueryDefs As QueryDefs
            Get
                Dim defs As New QueryDefs
                defs.Loader = Function() ObjectNames("view").Select(Function(n) New QueryDef(Me, n))
                defs.OnDelete = Sub(q) Run("DROP VIEW " & Quote(q.Name))
                defs.Refresh()
                Return defs
            End Get
        End Property

        Public Function CreateTableDef(Optional ByVal Name As Object = Nothing, Optional ByVal Attributes As Object = Nothing, Optional ByVal SourceTableName As Object = Nothing, Optional ByVal Connect As Object = Nothing) As TableDef
            ' Attributes, SourceTableName and Connect are ignored, so no linked table can be made
            ' as the real method makes one.
            Return New TableDef(If(TypeOf Name Is String, CStr(Name), ""), Nothing)
        End Function

        ''' <summary>
        ''' A named query is stored at once as a view.
        ''' </summary>
        Public Function CreateQueryDef(Optional ByVal Name As Object = Nothing, Optional ByVal SQLText As Object = Nothing) As QueryDef
            Dim queryName As String = If(TypeOf Name Is String, CStr(Name), "")
            ' With no name, SQLText is dropped and the QueryDef gets only the database and an
            ' empty name, while the real method makes a temporary QueryDef holding the SQL.
            If queryName <> "" Then Run("CREATE VIEW " & Quote(queryName) & " AS " & CStr(SQLText))
            Return New QueryDef(Me, queryName)
        End Function

        ''' <summary>
        ''' The number of records the last Execute changed.
        ''' </summary>
        Public ReadOnly Property RecordsAffected As Integer

        Public Sub Execute(ByVal Query As String, Optional ByVal Options As Object = Nothing)
            ' Query is always run as SQL text and Options such as dbFailOnError are ignored, so
            ' every SQLite error throws and a stored action query's name is not run as the real
            ' method would run it.
            _RecordsAffected = Run(Query)
        End Sub

        ''' <summary>
        ''' A table opens as a table-type recordset unless another type is asked for; a query or
        ''' SQL as a dynaset, which can be updated when it reads one table.
        ''' </summary>
        Public Function OpenRecordset(ByVal Name As String, Optional ByVal Type As Object = Nothing, Optional ByVal Options As Object = Nothing, Optional ByVal LockEdit As Object = Nothing) As Recordset
            ' Options and LockEdit are ignored; the real method uses them for read-only,
            ' append-only and locking choices.
            Dim kind As Integer = If(Type Is Nothing OrElse Type Is System.Type.Missing, 0, CInt(Type))
            Dim rs As Recordset
            If ObjectNames("table").Contains(Name, StringComparer.OrdinalIgnoreCase) Then
                rs = New Recordset(Me, Name, If(kind = 0, RecordsetTypeEnum.dbOpenTable, kind), Name, "SELECT rowid, * FROM " & Quote(Name) & " ORDER BY rowid")
            ElseIf ObjectNames("view").Contains(Name, StringComparer.OrdinalIgnoreCase) Then
                rs = New Recordset(Me, Name, If(kind = 0, RecordsetTypeEnum.dbOpenDynaset, kind), Nothing, "SELECT * FROM " & Quote(Name))
            Else
                Dim m = Text.RegularExpressions.Regex.Match(Name, "^\s*SELECT\s+(?!DISTINCT\s)(.+?)\s+FROM\s+(\[[^\]]+\]|""[^""]+""|\w+)\s*(?:(?:WHERE|ORDER\s+BY)\s.*)?;?\s*$",
                                                          Text.RegularExpressions.RegexOptions.IgnoreCase Or Text.RegularExpressions.RegexOptions.Singleline)
                If m.Success AndAlso Not Text.RegularExpressions.Regex.IsMatch(Name, "\b(JOIN|GROUP\s+BY|UNION)\b", Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                    Dim sql As String = Name.Substring(0, m.Groups(1).Index) & "rowid, " & Name.Substring(m.Groups(1).Index)
                    rs = New Recordset(Me, Name, If(kind = 0, RecordsetTypeEnum.dbOpenDynaset, kind), m.Groups(2).Value.Trim("["c, "]"c, """"c), sql)
                Else
                    rs = New Recordset(Me, Name, If(kind = 0, RecordsetTypeEnum.dbOpenDynaset, kind), Nothing, Name)
                End If
            End If
            _recordsets.Items.Add(rs)
            Return rs
        End Function

        Public Sub Close()
            For Each rs As Recordset In _recordsets
                rs.Close()
            Next
            If Workspace IsNot Nothing Then Workspace.Databases.Items.Remove(Me)
            Connection.Dispose()
        End Sub

        Friend Shared Function Quote(ByVal name As String) As String
            Return """" & name.Replace("""", """""") & """"
        End Function

        Friend Function Command(ByVal sql As String, ByVal ParamArray values() As Object) As SqliteCommand
            Dim cmd As SqliteCommand = Connection.CreateCommand()
            cmd.CommandText = sql
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
            Next
            Return cmd
        End Function

        Friend Function Run(ByVal sql As String, ByVal ParamArray values() As Object) As Integer
            Try
                Using cmd As SqliteCommand = Command(sql, values)
                    Return cmd.ExecuteNonQuery()
                End Using
            Catch ex As SqliteException
                Throw DBEngine.Fail(ex)
            End Try
        End Function

        Friend Function Rows(ByVal sql As String, ByVal ParamArray values() As Object) As List(Of Object())
            Dim result As New List(Of Object())
            Try
                Using cmd As SqliteCommand = Command(sql, values), reader As SqliteDataReader = cmd.ExecuteReader()
                    While reader.Read()
                        Dim row(reader.FieldCount - 1) As Object
                        reader.GetValues(row)
                        result.Add(row)
                    End While
                End Using
            Catch ex As SqliteException
                Throw DBEngine.Fail(ex)
            End Try
            Return result
        End Function

        Private Function ObjectNames(ByVal type As String) As List(Of String)
            ' Only user objects are listed; the real TableDefs also holds the MSys system tables.
            Return Rows("SELECT name FROM sqlite_master WHERE type = @p0 AND name NOT LIKE 'sqlite\_%' ESCAPE '\' AND name <> '__dao_meta' ORDER BY name", type) _
                .Select(Function(r) CStr(r(0))).ToList()
        End Function

        ''' <summary>
        ''' The stored properties of one object ("T|table", "F|table|field", "I|table|index").
        ''' </summary>
        Friend Function Meta(ByVal owner As String) As Properties
            Dim props As New Properties
            ' A database opened read-only shows no stored properties here and GetMeta gives the
            ' default, whereas the real library still reads an object's properties from a
            ' read-only file.
            If Not IsReadOnly Then
                props.Loader = Function() Rows("SELECT name, value FROM __dao_meta WHERE owner = @p0 ORDER BY rowid", owner) _
                    .Select(Function(r) New [Property](CStr(r(0)), r(1)) With {.Owner = owner, .Db = Me})
                props.OnAppend = Sub(p)
                                     p.Owner = owner
                                     p.Db = Me
                                     SetMeta(owner, p.Name, p.Value)
                                 End Sub
                props.OnDelete = Sub(p) Run("DELETE FROM __dao_meta WHERE owner = @p0 AND name = @p1", owner, p.Name)
                props.Refresh()
            End If
            Return props
        End Function

        Friend Function GetMeta(ByVal owner As String, ByVal name As String, ByVal [default] As Object) As Object
            If IsReadOnly Then Return [default]
            Dim found = Rows("SELECT value FROM __dao_meta WHERE owner = @p0 AND name = @p1", owner, name)
            Return If(found.Count = 0, [default], found(0)(0))
        End Function

        Friend Sub SetMeta(ByVal owner As String, ByVal name As String, ByVal value As Object)
            Run("INSERT OR REPLACE INTO __dao_meta (owner, name, value) VALUES (@p0, @p1, @p2)", owner, name, If(value Is Type.Missing, Nothing, value))
        End Sub

        ''' <summary>
        ''' Moves the stored properties of an object and of everything below it to a new owner
        ''' name, or drops them when newOwner is Nothing.
        ''' </summary>
        Friend Sub MoveMeta(ByVal owner As String, ByVal newOwner As String)
            If newOwner Is Nothing Then
                Run("DELETE FROM __dao_meta WHERE owner = @p0 OR substr(owner, 1, length(@p0) + 1) = @p0 || '|'", owner)
            Else
                Run("UPDATE __dao_meta SET owner = @p1 || substr(owner, length(@p0) + 1) WHERE owner = @p0 OR substr(owner, 1, length(@p0) + 1) = @p0 || '|'", owner, newOwner)
            End If
        End Sub
    End Class

    Public Class Recordsets
        Inherits DaoCollection(Of Recordset)
        Friend Sub New()
            MyBase.New(Function(r) r.Name)
        End Sub
    End Class

    ''' <summary>
    ''' Turns values between the file and DAO's types.
    ''' </summary>
    Friend Module Values

        Friend Function TypeName(ByVal type As Short, ByVal size As Integer) As String
            Select Case type
                Case DataTypeEnum.dbBoolean : Return "BIT"
                Case DataTypeEnum.dbByte : Return "BYTE"
                Case DataTypeEnum.dbInteger : Return "SHORT"
                Case DataTypeEnum.dbLong : Return "LONG"
                Case DataTypeEnum.dbCurrency : Return "CURRENCY"
                Case DataTypeEnum.dbSingle : Return "SINGLE"
                Case DataTypeEnum.dbDouble : Return "DOUBLE"
                Case DataTypeEnum.dbDate : Return "DATETIME"
                Case DataTypeEnum.dbBinary : Return "BINARY(" & If(size > 0, size, 255) & ")"
                Case DataTypeEnum.dbLongBinary : Return "LONGBINARY"
                Case DataTypeEnum.dbMemo : Return "MEMO"
                Case DataTypeEnum.dbGUID : Return "GUID"
                Case DataTypeEnum.dbBigInt : Return "BIGINT"
                Case DataTypeEnum.dbDecimal : Return "DECIMAL"
                Case Else : Return "TEXT(" & If(size > 0, size, 255) & ")"
            End Select
        End Function

        ''' <summary>
        ''' The DAO type and size of a declared column type; "" gives the type of the value.
        ''' </summary>
        Friend Function ParseType(ByVal declared As String, ByVal sample As Object, ByRef size As Integer) As Short
            Dim m = Text.RegularExpressions.Regex.Match(If(declared, "").ToUpperInvariant(), "^\s*([A-Z ]*?)\s*(?:\((\d+)[^)]*\))?\s*$")
            Dim name As String = m.Groups(1).Value
            Dim type As Short
            Select Case name
                Case "BIT", "BOOLEAN", "YESNO" : type = DataTypeEnum.dbBoolean
                Case "BYTE", "TINYINT" : type = DataTypeEnum.dbByte
                Case "SHORT", "SMALLINT" : type = DataTypeEnum.dbInteger
                Case "LONG", "INT", "INTEGER", "COUNTER", "AUTOINCREMENT" : type = DataTypeEnum.dbLong
                Case "CURRENCY", "MONEY" : type = DataTypeEnum.dbCurrency
                Case "SINGLE" : type = DataTypeEnum.dbSingle
                Case "DOUBLE", "REAL", "FLOAT", "NUMERIC", "NUMBER" : type = DataTypeEnum.dbDouble
                Case "DATETIME", "DATE", "TIME" : type = DataTypeEnum.dbDate
                Case "BINARY", "VARBINARY" : type = DataTypeEnum.dbBinary
                Case "LONGBINARY", "BLOB", "IMAGE" : type = DataTypeEnum.dbLongBinary
                Case "MEMO", "LONGTEXT", "NTEXT" : type = DataTypeEnum.dbMemo
                Case "GUID" : type = DataTypeEnum.dbGUID
                Case "BIGINT" : type = DataTypeEnum.dbBigInt
                Case "DECIMAL" : type = DataTypeEnum.dbDecimal
                Case "" : type = If(TypeOf sample Is Long, DataTypeEnum.dbLong, If(TypeOf sample Is Double, DataTypeEnum.dbDouble,
                                 If(TypeOf sample Is Byte(), DataTypeEnum.dbLongBinary, DataTypeEnum.dbText)))
                Case Else : type = DataTypeEnum.dbText
            End Select
            Select Case type
                Case DataTypeEnum.dbBoolean, DataTypeEnum.dbByte : size = 1
                Case DataTypeEnum.dbInteger : size = 2
                Case DataTypeEnum.dbLong, DataTypeEnum.dbSingle : size = 4
                Case DataTypeEnum.dbGUID : size = 16
                Case DataTypeEnum.dbText, DataTypeEnum.dbBinary : size = If(m.Groups(2).Success, CInt(m.Groups(2).Value), 255)
                Case DataTypeEnum.dbMemo, DataTypeEnum.dbLongBinary : size = 0
                Case Else : size = 8
            End Select
            Return type
        End Function

        ''' <summary>
        ''' A value read from the file, as the field's type.
        ''' </summary>
        Friend Function FromFile(ByVal raw As Object, ByVal type As Short) As Object
            If raw Is Nothing OrElse raw Is DBNull.Value Then Return DBNull.Value
            Try
                Dim inv As CultureInfo = CultureInfo.InvariantCulture
                Select Case type
                    Case DataTypeEnum.dbBoolean : Return Convert.ToInt64(raw, inv) <> 0
                    Case DataTypeEnum.dbByte : Return Convert.ToByte(raw, inv)
                    Case DataTypeEnum.dbInteger : Return Convert.ToInt16(raw, inv)
                    Case DataTypeEnum.dbLong : Return Convert.ToInt32(raw, inv)
                    Case DataTypeEnum.dbBigInt : Return Convert.ToInt64(raw, inv)
                    Case DataTypeEnum.dbCurrency, DataTypeEnum.dbDecimal : Return Convert.ToDecimal(raw, inv)
                    Case DataTypeEnum.dbSingle : Return Convert.ToSingle(raw, inv)
                    Case DataTypeEnum.dbDouble : Return Convert.ToDouble(raw, inv)
                    Case DataTypeEnum.dbDate : Return If(TypeOf raw Is String, DateTime.Parse(CStr(raw), inv), DateTime.FromOADate(Convert.ToDouble(raw, inv)))
                    Case DataTypeEnum.dbText, DataTypeEnum.dbMemo : Return Convert.ToString(raw, inv)
                End Select
            Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException
                ' A value written by SQL in another form is given as it is stored.
            End Try
            Return raw
        End Function

        ''' <summary>
        ''' A value given to a field, converted to the field's type; error 3421 when it can't be.
        ''' </summary>
        Friend Function ToField(ByVal value As Object, ByVal type As Short, ByVal size As Integer) As Object
            If value Is Nothing OrElse value Is DBNull.Value Then Return DBNull.Value
            Try
                Select Case type
                    Case DataTypeEnum.dbBoolean : Return CBool(value)
                    Case DataTypeEnum.dbByte : Return CByte(value)
                    Case DataTypeEnum.dbInteger : Return CShort(value)
                    Case DataTypeEnum.dbLong : Return CInt(value)
                    Case DataTypeEnum.dbBigInt : Return CLng(value)
                    Case DataTypeEnum.dbCurrency, DataTypeEnum.dbDecimal : Return CDec(value)
                    Case DataTypeEnum.dbSingle : Return CSng(value)
                    Case DataTypeEnum.dbDouble : Return CDbl(value)
                    Case DataTypeEnum.dbDate : Return CDate(value)
                    Case DataTypeEnum.dbText, DataTypeEnum.dbMemo
                        Dim text As String = CStr(value)
                        If type = DataTypeEnum.dbText AndAlso text.Length > size Then
                            Throw DBEngine.Fail(3163, "The field is too small to accept the amount of data you attempted to add.")
                        End If
                        Return text
                End Select
            Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException
                Throw DBEngine.Fail(3421, "Data type conversion error.")
            End Try
            Return value
        End Function

        ''' <summary>
        ''' Orders two values as Access compares them: Null first, numbers and dates by value,
        ''' text without regard to case.
        ''' </summary>
        Friend Function Compare(ByVal a As Object, ByVal b As Object) As Integer
            Dim aNull As Boolean = a Is Nothing OrElse a Is DBNull.Value
            Dim bNull As Boolean = b Is Nothing OrElse b Is DBNull.Value
            If aNull OrElse bNull Then Return If(aNull, If(bNull, 0, -1), 1)
            If TypeOf a Is Date OrElse TypeOf b Is Date Then
                If IsDate(a) AndAlso IsDate(b) Then Return CDate(a).CompareTo(CDate(b))
            ElseIf Not (TypeOf a Is String AndAlso TypeOf b Is String) AndAlso IsNumeric(a) AndAlso IsNumeric(b) Then
                Return CDbl(a).CompareTo(CDbl(b))
            End If
            Return String.Compare(CStr(a), CStr(b), StringComparison.OrdinalIgnoreCase)
        End Function

    End Module

End Namespace
