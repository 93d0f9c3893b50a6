' Stand-in for DAO's Recordset (part of the DAO stand-in, see Engine.vb). The records are read
' from the SQLite file when it opens; AddNew/Edit/Update/Delete write to the file at once. A
' table-type recordset follows its Index, and Seek compares on that index's columns; FindFirst
' lets SQLite judge the criteria against each record's values.
Imports System.Runtime.InteropServices

Namespace Microsoft.Office.Interop.Access.Dao

    Public Class Recordset
        Private Class Row
            Public Id As Integer
            Public RowId As Object
            Public Values As Object()
            Public Deleted As Boolean
            Public Seen As Boolean
        End Class

        Private ReadOnly _db As Database
        ''' <summary>
        ''' The table that changes go to; Nothing when the records can't be updated.
        ''' </summary>
        Private ReadOnly _table As String
        Private ReadOnly _fields As New Fields
        Private ReadOnly _stored As New Dictionary(Of String, Field)(StringComparer.OrdinalIgnoreCase)
        Private _rows As New List(Of Row)
        Private _pos As Integer
        Private _index As String = ""
        Private _indexColumns As List(Of Integer)
        Private _buffer As Row
        Private _adding As Boolean
        Private ReadOnly _changed As New HashSet(Of Integer)
        Private _lastModified As Row

        ''' <summary>
        ''' Every record is read here once, so later changes made through other recordsets or by SQL
        ''' don't show in this one. A DAO dynaset, by contrast, shows other users' edits and
        ''' deletions when it reaches those records again.
        ''' </summary>
        Friend Sub New(ByVal db As Database, ByVal name As String, ByVal type As Integer, ByVal table As String, ByVal sql As String)
            _db = db
            Me.Name = Left(name, 256)
            Me.Type = CShort(type)
            _table = If(type = RecordsetTypeEnum.dbOpenSnapshot OrElse db.IsReadOnly, Nothing, table)
            If table IsNot Nothing Then
                For Each f As Field In New TableDef(table, db).Fields
                    _stored(f.Name) = f
                Next
            End If
            Dim first As Integer = If(table Is Nothing, 0, 1)
            Dim raw As New List(Of Object())
            Dim names As New List(Of String)
            Dim declared As New List(Of String)
            Try
                Using cmd = db.Command(sql), reader = cmd.ExecuteReader()
                    For i As Integer = first To reader.FieldCount - 1
                        names.Add(reader.GetName(i))
                        declared.Add(If(_stored.ContainsKey(reader.GetName(i)), "", reader.GetDataTypeName(i)))
                    Next
                    While reader.Read()
                        Dim record(reader.FieldCount - 1) As Object
                        reader.GetValues(record)
                        raw.Add(record)
                    End While
                End Using
            Catch ex As Microsoft.Data.Sqlite.SqliteException
                Throw DBEngine.Fail(ex)
            End Try
            For i As Integer = 0 To names.Count - 1
                Dim size As Integer
                Dim fieldType As Short
                If _stored.ContainsKey(names(i)) Then
                    fieldType = _stored(names(i)).Type
                    size = _stored(names(i)).Size
                Else
                    Dim column As Integer = i + first
                    fieldType = Values.ParseType(declared(i), raw.Select(Function(r) r(column)).FirstOrDefault(Function(v) v IsNot DBNull.Value), size)
                End If
                _fields.Items.Add(New Field(names(i), fieldType, size) With {.Recordset = Me, .Ordinal = i})
            Next
            For Each record As Object() In raw
                Dim row As New Row With {.Id = _rows.Count + 1, .RowId = If(first = 1, record(0), Nothing)}
                row.Values = _fields.Items.Select(Function(f) Values.FromFile(record(f.Ordinal + first), f.Type)).ToArray()
                _rows.Add(row)
            Next
            If _rows.Count > 0 Then _rows(0).Seen = True
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property Type As Short
        Public ReadOnly Property NoMatch As Boolean

        Public ReadOnly Property Fields As Fields
            Get
                Return _fields
            End Get
        End Property

        Public ReadOnly Property Updatable As Boolean
            Get
                Return _table IsNot Nothing
            End Get
        End Property

        Private ReadOnly Property Live As List(Of Integer)
            Get
                Return Enumerable.Range(0, _rows.Count).Where(Function(i) Not _rows(i).Deleted).ToList()
            End Get
        End Property

        Public ReadOnly Property BOF As Boolean
            Get
                Return _pos < 0 OrElse _rows.Count = 0
            End Get
        End Property

        Public ReadOnly Property EOF As Boolean
            Get
                Return _pos >= _rows.Count
            End Get
        End Property

        ''' <summary>
        ''' A table-type recordset counts all its records; the others only those reached so far.
        ''' </summary>
        Public ReadOnly Property RecordCount As Integer
            Get
                Return _rows.Where(Function(r) Not r.Deleted AndAlso (Type = RecordsetTypeEnum.dbOpenTable OrElse r.Seen)).Count()
            End Get
        End Property

        Private Function Current() As Row
            If _pos < 0 OrElse _pos >= _rows.Count Then Throw DBEngine.Fail(3021, "No current record.")
            If _rows(_pos).Deleted Then Throw DBEngine.Fail(3167, "Record is deleted.")
            Return _rows(_pos)
        End Function

        Private Sub MoveTo(ByVal position As Integer)
            _buffer = Nothing
            _pos = position
            If position >= 0 AndAlso position < _rows.Count Then _rows(position).Seen = True
        End Sub

        Friend Function GetValue(ByVal ordinal As Integer) As Object
            Return If(_buffer, Current()).Values(ordinal)
        End Function

        Friend Sub SetValue(ByVal ordinal As Integer, ByVal value As Object)
            If Not Updatable Then Throw DBEngine.Fail(3027, "Cannot update. Database or object is read-only.")
            If _buffer Is Nothing Then Throw DBEngine.Fail(3020, "Update or CancelUpdate without AddNew or Edit.")
            Dim f As Field = _fields.Items(ordinal)
            _buffer.Values(ordinal) = Values.ToField(value, f.Type, f.Size)
            _changed.Add(ordinal)
        End Sub

        Public Sub MoveFirst()
            Dim positions As List(Of Integer) = Live
            If positions.Count = 0 Then Throw DBEngine.Fail(3021, "No current record.")
            MoveTo(positions.First())
        End Sub

        Public Sub MoveLast()
            Dim positions As List(Of Integer) = Live
            If positions.Count = 0 Then Throw DBEngine.Fail(3021, "No current record.")
            _rows.ForEach(Sub(r) r.Seen = True)
            MoveTo(positions.Last())
        End Sub

        Public Sub MoveNext()
            If EOF Then Throw DBEngine.Fail(3021, "No current record.")
            MoveTo(Live.Where(Function(i) i > _pos).DefaultIfEmpty(_rows.Count).First())
        End Sub

        Public Sub MovePrevious()
            If BOF Then Throw DBEngine.Fail(3021, "No current record.")
            MoveTo(Live.Where(Function(i) i < _pos).DefaultIfEmpty(-1).Last())
        End Sub

        Public Property Bookmark As Array
            Get
                Return BitConverter.GetBytes(Current().Id)
            End Get
            Set(value As Array)
                Dim id As Integer = If(TypeOf value Is Byte() AndAlso value.Length = 4, BitConverter.ToInt32(CType(value, Byte()), 0), 0)
                Dim position As Integer = _rows.FindIndex(Function(r) r.Id = id AndAlso Not r.Deleted)
                If position < 0 Then Throw DBEngine.Fail(3159, "Not a valid bookmark.")
                MoveTo(position)
            End Set
        End Property

        Public ReadOnly Property LastModified As Array
            Get
                If _lastModified Is Nothing Then Throw DBEngine.Fail(3021, "No current record.")
                Return BitConverter.GetBytes(_lastModified.Id)
            End Get
        End Property

        ''' <summary>
        ''' Orders a table-type recordset by one of its table's indexes; the current record stays.
        ''' </summary>
        Public Property Index As String
            Get
                Return _index
            End Get
            Set(value As String)
                If Type <> RecordsetTypeEnum.dbOpenTable Then Throw DBEngine.Fail(3251, "Operation is not supported for this type of object.")
                Dim found As Index = New TableDef(Name, _db).Indexes.FirstOrDefault(Function(i) String.Equals(i.Name, value, StringComparison.OrdinalIgnoreCase))
                If found Is Nothing Then Throw DBEngine.Fail(3800, "'" & value & "' is not an index in this table.")
                _indexColumns = found.Fields.Select(Function(f) _fields.Items.FindIndex(Function(c) String.Equals(c.Name, f.Name, StringComparison.OrdinalIgnoreCase))).ToList()
                _index = found.Name
                Sort()
            End Set
        End Property

        Private Sub Sort()
            If _indexColumns Is Nothing Then Return
            Dim keep As Row = If(_pos >= 0 AndAlso _pos < _rows.Count, _rows(_pos), Nothing)
            Dim ordered As List(Of Row) = _rows.ToList()
            ordered.Sort(Function(a, b)
                             Dim c As Integer = CompareKey(a, b.Values)
                             Return If(c <> 0, c, a.Id.CompareTo(b.Id))
                         End Function)
            _rows = ordered
            If keep IsNot Nothing Then _pos = _rows.IndexOf(keep)
        End Sub

        Private Function CompareKey(ByVal row As Row, ByVal keys As IList(Of Object)) As Integer
            For k As Integer = 0 To Math.Min(keys.Count, _indexColumns.Count) - 1
                Dim c As Integer = Values.Compare(row.Values(_indexColumns(k)), keys(k))
                If c <> 0 Then Return c
            Next
            Return 0
        End Function

        Public Sub Seek(ByVal Comparison As String, ByVal ParamArray Keys() As Object)
            If _indexColumns Is Nothing Then Throw DBEngine.Fail(3019, "Operation invalid without a current index.")
            Dim given As List(Of Object) = Keys.TakeWhile(Function(k) k IsNot System.Type.Missing).ToList()
            If given.Count < _indexColumns.Count Then given = Keys.Take(_indexColumns.Count).Select(Function(k) If(k Is System.Type.Missing, Nothing, k)).ToList()
            Dim candidates As List(Of Integer) = Live
            Dim match As Func(Of Integer, Boolean)
            Select Case Comparison.Trim()
                Case "=" : match = Function(c) c = 0
                Case ">=" : match = Function(c) c >= 0
                Case ">" : match = Function(c) c > 0
                Case "<=" : match = Function(c) c <= 0
                Case "<" : match = Function(c) c < 0
                Case Else : Throw DBEngine.Fail(3001, "Invalid argument.")
            End Select
            If Comparison.Trim().StartsWith("<") Then candidates.Reverse()
            Dim found As Integer = candidates.Where(Function(i) match(CompareKey(_rows(i), given))).DefaultIfEmpty(-1).First()
            _NoMatch = found < 0
            If found >= 0 Then MoveTo(found)
        End Sub

        Public Sub FindFirst(ByVal Criteria As String)
            If Type = RecordsetTypeEnum.dbOpenTable Then Throw DBEngine.Fail(3251, "Operation is not supported for this type of object.")
            ' The criteria go to SQLite as written. Jet-only syntax, such as #date# literals or *
            ' and ? wildcards in Like, fails or matches nothing here, while DAO accepts it.
            Dim sql As String = "SELECT 1 FROM (SELECT " & String.Join(", ", _fields.Items.Select(Function(f) "@p" & f.Ordinal & " AS " & Database.Quote(f.Name))) & ") WHERE " & Criteria
            For Each i As Integer In Live
                If _db.Rows(sql, _rows(i).Values).Count > 0 Then
                    _NoMatch = False
                    MoveTo(i)
                    Return
                End If
            Next
            _NoMatch = True
        End Sub

        Private Sub CheckUpdatable()
            If Not Updatable Then Throw DBEngine.Fail(3027, "Cannot update. Database or object is read-only.")
        End Sub

        Public Sub AddNew()
            CheckUpdatable()
            _buffer = New Row With {.Values = Enumerable.Repeat(Of Object)(DBNull.Value, _fields.Count).ToArray()}
            _adding = True
            _changed.Clear()
        End Sub

        Public Sub Edit()
            CheckUpdatable()
            _buffer = New Row With {.Values = CType(Current().Values.Clone(), Object())}
            _adding = False
            _changed.Clear()
        End Sub

        Public Sub Update(Optional ByVal UpdateType As Integer = 1, Optional ByVal Force As Boolean = False)
            If _buffer Is Nothing Then Throw DBEngine.Fail(3020, "Update or CancelUpdate without AddNew or Edit.")
            For Each f As Field In _fields
                If Not _stored.ContainsKey(f.Name) Then Continue For
                Dim v As Object = _buffer.Values(f.Ordinal)
                If _stored(f.Name).Required AndAlso v Is DBNull.Value AndAlso (_changed.Contains(f.Ordinal) OrElse Not _adding OrElse _stored(f.Name).DefaultValue Is Nothing) Then
                    Throw DBEngine.Fail(3314, "You must enter a value in the '" & _table & "." & f.Name & "' field.")
                End If
                If Not _stored(f.Name).AllowZeroLength AndAlso TypeOf v Is String AndAlso CStr(v) = "" Then
                    Throw DBEngine.Fail(3315, "Field '" & _table & "." & f.Name & "' cannot be a zero-length string.")
                End If
            Next
            Dim columns As List(Of Field) = _fields.Items.Where(Function(f) _changed.Contains(f.Ordinal)).ToList()
            Dim args As List(Of Object) = columns.Select(Function(f) _buffer.Values(f.Ordinal)).ToList()
            Dim row As Row
            If _adding Then
                If columns.Count = 0 Then
                    _db.Run("INSERT INTO " & Database.Quote(_table) & " DEFAULT VALUES")
                Else
                    _db.Run("INSERT INTO " & Database.Quote(_table) & " (" & String.Join(", ", columns.Select(Function(f) Database.Quote(f.Name))) &
                            ") VALUES (" & String.Join(", ", columns.Select(Function(f, i) "@p" & i)) & ")", args.ToArray())
                End If
                row = New Row With {.Id = _rows.Select(Function(r) r.Id).DefaultIfEmpty(0).Max() + 1, .Seen = True,
                                    .RowId = _db.Rows("SELECT last_insert_rowid()")(0)(0), .Values = _buffer.Values}
                _rows.Add(row)
            Else
                row = Current()
                If columns.Count > 0 Then
                    args.Add(row.RowId)
                    _db.Run("UPDATE " & Database.Quote(_table) & " SET " & String.Join(", ", columns.Select(Function(f, i) Database.Quote(f.Name) & " = @p" & i)) &
                            " WHERE rowid = @p" & columns.Count, args.ToArray())
                End If
            End If
            ' The record is read again, so defaults and the stored forms of the values show.
            Dim stored = _db.Rows("SELECT " & String.Join(", ", _fields.Items.Select(Function(f) If(_stored.ContainsKey(f.Name), Database.Quote(f.Name), "NULL"))) &
                                  " FROM " & Database.Quote(_table) & " WHERE rowid = @p0", row.RowId)
            row.Values = _fields.Items.Select(Function(f) If(_stored.ContainsKey(f.Name), Values.FromFile(stored(0)(f.Ordinal), f.Type), _buffer.Values(f.Ordinal))).ToArray()
            _lastModified = row
            _buffer = Nothing
            Sort()
        End Sub

        Public Sub CancelUpdate()
            If _buffer Is Nothing Then Throw DBEngine.Fail(3020, "Update or CancelUpdate without AddNew or Edit.")
            _buffer = Nothing
        End Sub

        Public Sub Delete()
            CheckUpdatable()
            Dim row As Row = Current()
            _db.Run("DELETE FROM " & Database.Quote(_table) & " WHERE rowid = @p0", row.RowId)
            row.Deleted = True
        End Sub

        ''' <summary>
        ''' Close only takes the recordset out of its database's list, and the object keeps working
        ''' afterwards. In DAO, using a closed recordset raises an error.
        ''' </summary>
        Public Sub Close()
            _db.Recordsets.Items.Remove(Me)
        End Sub
    End Class

End Namespace
