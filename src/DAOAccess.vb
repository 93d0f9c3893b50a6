Imports System.Reflection
Imports DAO

'Interact with the DAO
<Microsoft.VisualBasic.ComClass(DAOAccess.ClassId, DAOAccess.InterfaceId, DAOAccess.EventsId)>
Public Class DAOAccess
    Inherits AccessManager


    ''' <summary>
    ''' ClassId is the class's COM Guid, given through ComClass. Changing any of these identifiers breaks
    ''' COM clients that registered the old ones.
    ''' </summary>
    Public Const ClassId As String = "281c5981-5430-4a97-962a-54a434057647"
    Public Const InterfaceId As String = "073e00c6-c5e6-40b3-a004-d8047ec07c0c"
    Public Const EventsId As String = "868dabb7-11b0-44c4-9091-856544f1f365"
    ''' <summary>
    ''' One engine per instance. Workspaces, SystemDB and Errors all come from it.
    ''' </summary>
    Protected dao_en As New DAO.DBEngine
    ''' <summary>
    ''' VB array bounds are inclusive. dao_ws(1) gives slots 0 and 1, dao_db(512) gives 513 slots
    ''' from 0 to 512, and dao_rs(925) gives 926 slots from 0 to 925. Any other number raises
    ''' IndexOutOfRangeException.
    ''' </summary>
    Protected dao_ws(1) As DAO.Workspace
    Protected dao_db(512) As DAO.Database
    Protected dao_rs(925) As DAO.Recordset
    ''' <summary>
    ''' These fields hold the object the builder methods work on between calls. Each Create or Set
    ''' call replaces one, and each Append releases it to Nothing. Calls must follow that order on
    ''' one instance.
    ''' </summary>
    Protected dao_tabledef As DAO.TableDef
    Protected dao_index As DAO.Index
    Protected dao_indexfield As DAO.Field
    Protected dao_field As DAO.Field
    Protected dao_property As DAO.Property
    Protected dao_querydef As DAO.QueryDef
    ''' <summary>
    ''' Maps are keyed by the slot number as text, for example "3". Close_Workspace and
    ''' Close_Database convert the keys back with CInt.
    ''' </summary>
    Protected dao_workspace_name As New Dictionary(Of String, String)
    Protected dao_database_workspace As New Dictionary(Of String, String)
    Protected dao_database_name As New Dictionary(Of String, String)
    Protected dao_recordset_database As New Dictionary(Of String, String)
    Protected dao_recordset_name As New Dictionary(Of String, String)
    Private dic_intDatabase_strRecordset As New Dictionary(Of Integer, String)

    ''' <summary>
    ''' default-/current-/system-database of the engine
    ''' </summary>
    Public Property SystemDB As String
        Get
            Return dao_en.SystemDB
        End Get
        Set(ByVal sDatabase As String)
            dao_en.SystemDB = sDatabase
        End Set
    End Property


#Region "ERROR HANDLING"
    ''' <summary>
    ''' collection of Errors
    ''' </summary>
    Public ReadOnly Property Errors As Errors
        Get
            Return dao_en.Errors
        End Get
    End Property

    ''' <summary>
    ''' current count of errors
    ''' </summary>
    Public ReadOnly Property Errors_Count As Short
        Get
            Return dao_en.Errors.Count
        End Get
    End Property

    ''' <summary>
    ''' current error number
    ''' </summary>
    Public ReadOnly Property Errors_Number As Integer
        Get
            ' Reads the first entry, so the engine's Errors collection must hold at least one
            ' error.
            Return dao_en.Errors(0).Number
        End Get
    End Property
#End Region

#Region "WORKSPACE"
    ''' <summary>
    ''' (re-)create workspace
    ''' </summary>
    ''' <param name="intWorkspace">number of the workspace</param>
    ''' <param name="strWorkspace">name of the workspace</param>
    ''' <param name="strUserName">name of the user in the workspace</param>
    ''' <param name="strPassword">password of the user in the workspace</param>
    ''' <param name="objUseType">type of the new workspace in Jet or ODBCDirect or "for all other applications"</param>
    Public Function CreateWorkspace(ByVal intWorkspace As Integer, ByVal strWorkspace As String, ByVal strUserName As String, ByVal strPassword As String, Optional ByVal objUseType As Object = 2) As Boolean
        Try
            ' Any workspace already in this slot is closed, with its databases, before it is replaced.
            Close_Workspace(intWorkspace)
            dao_ws(intWorkspace) = dao_en.CreateWorkspace(strWorkspace, strUserName, strPassword, objUseType)
            ' The workspace is appended to the engine's Workspaces collection as well as being
            ' held in the array.
            dao_en.Workspaces.Append(dao_ws(intWorkspace))

            If dao_workspace_name.ContainsKey(intWorkspace.ToString) Then
                dao_workspace_name(intWorkspace.ToString) = strWorkspace
            Else
                dao_workspace_name.Add(intWorkspace.ToString, strWorkspace)
            End If

            Return True
        Catch e As Exception
            ' Every failure is written to the event log, the log file and the user message, then
            ' rethrown so the caller still receives the exception.
            _myEventlog.WriteEntry(e.Message, EventLogEntryType.Warning, 1, Nothing, Nothing, Nothing)
            _myFilelog.Append(e.Message, EventLogEntryType.Warning, 1)
            _myMessagelog.Show(e.Message, EventLogEntryType.Warning, 1)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Compact Database
    ''' </summary>
    ''' <param name="file1">First File</param>
    ''' <param name="file2">Second File</param>
    ''' <param name="dstLocale">The new database's collating order and language identifiers</param>
    ''' <param name="dstOption">Specifies how to move databases from one ISAM format to another</param>
    ''' <param name="srcLocale">Password of existing database and locale</param>
    Public Sub CompactDatabase(ByVal file1 As String, ByVal file2 As String, ByVal dstLocale As Object, ByVal dstOption As Object, ByVal srcLocale As Object)
        ' A failure is logged and rethrown, so the caller knows no compacted file was made.
        Try
            If dstLocale Is Nothing Then dstLocale = Missing.Value
            If dstOption Is Nothing Then dstOption = Missing.Value
            dao_en.CompactDatabase(file1, file2, dstLocale, dstOption, srcLocale)
        Catch e As Exception
            _myEventlog.WriteEntry(e.Message, EventLogEntryType.Warning, 1, Nothing, Nothing, Nothing)
            _myFilelog.Append(e.Message, EventLogEntryType.Warning, 1)
            _myMessagelog.Show(e.Message, EventLogEntryType.Warning, 1)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' close Workspace and remove it
    ''' </summary>
    ''' <param name="intWorkspace">number of the workspace</param>
    Public Sub Close_Workspace(ByVal intWorkspace As Integer)
        Try
            ' An empty slot has nothing to close.
            If dao_ws(intWorkspace) Is Nothing Then Return
            ' Repeats full passes until one pass closes nothing. Each close changes both the
            ' workspace's Databases collection and the dictionary being enumerated, so a single
            ' pass can skip entries.
            Dim stop_loop As Boolean
            Do While stop_loop = False
                stop_loop = True
                For Each dao_db As DAO.Database In dao_ws(intWorkspace).Databases
                    ' A database is closed through Close_Database only when its stored name
                    ' matches Database.Name and it is registered under this workspace number. This
                    ' way its recordsets and map entries are cleared too.
                    For Each strDatabase As String In dao_database_name.Keys
                        If dao_database_name(strDatabase) = dao_db.Name AndAlso
                           dao_database_workspace(strDatabase) = intWorkspace.ToString Then
                            Close_Database(CInt(strDatabase))
                            stop_loop = False
                            ' Leaves the key enumeration right after Close_Database has removed
                            ' that key. Advancing a Dictionary enumerator after a removal raises
                            ' InvalidOperationException.
                            Exit For
                        End If
                    Next
                Next
            Loop
            ' ReleaseObject sets the slot to Nothing, so OpenDatabase will create a new workspace
            ' for this number.
            dao_ws(intWorkspace).Close()
            ReleaseObject(dao_ws(intWorkspace))
            dao_workspace_name.Remove(intWorkspace.ToString)
        Catch e As Exception
            _myEventlog.WriteEntry(e.Message, EventLogEntryType.Warning, 1, Nothing, Nothing, Nothing)
            _myFilelog.Append(e.Message, EventLogEntryType.Warning, 1)
            _myMessagelog.Show(e.Message, EventLogEntryType.Warning, 1)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Starts a new transaction.
    ''' </summary>
    ''' <param name="intWorkspace">underlying workspace</param>
    Public Sub BeginTrans_Workspace(ByVal intWorkspace As Integer)
        Try
            ' Transactions belong to the workspace and cover every database opened in it.
            dao_ws(intWorkspace).BeginTrans()
        Catch e As Exception
            _myEventlog.WriteEntry(e.Message, EventLogEntryType.Warning, 1, Nothing, Nothing, Nothing)
            _myFilelog.Append(e.Message, EventLogEntryType.Warning, 1)
            _myMessagelog.Show(e.Message, EventLogEntryType.Warning, 1)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' commits a new transaction
    ''' </summary>
    ''' <param name="intWorkspace">underlying workspace</param>
    Public Sub CommitTrans_Workspace(ByVal intWorkspace As Integer)
        Try
            dao_ws(intWorkspace).CommitTrans()
        Catch e As Exception
            _myEventlog.WriteEntry(e.Message, EventLogEntryType.Warning, 1, Nothing, Nothing, Nothing)
            _myFilelog.Append(e.Message, EventLogEntryType.Warning, 1)
            _myMessagelog.Show(e.Message, EventLogEntryType.Warning, 1)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' rollback the Changes in an open transaction
    ''' </summary>
    ''' <param name="intWorkspace">underlying workspace</param>
    Public Sub Rollback_Workspace(ByVal intWorkspace As Integer)
        Try
            dao_ws(intWorkspace).Rollback()
        Catch e As Exception
            _myEventlog.WriteEntry(e.Message, EventLogEntryType.Warning, 1, Nothing, Nothing, Nothing)
            _myFilelog.Append(e.Message, EventLogEntryType.Warning, 1)
            _myMessagelog.Show(e.Message, EventLogEntryType.Warning, 1)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' name of the current workspace
    ''' </summary>
    Public Property Workspace_Name(ByVal intWorkSpace As Integer) As String
        Get
            Return dao_ws(intWorkSpace).Name
        End Get
        Set(ByVal Name As String)
            ' Renaming here does not update dao_workspace_name.
            dao_ws(intWorkSpace).Name = Name
        End Set
    End Property

    ''' <summary>
    ''' collection of open databases of the workspace
    ''' </summary>
    Public ReadOnly Property Workspace_Databases(ByVal intWorkSpace As Integer) As Databases
        Get
            Return dao_ws(intWorkSpace).Databases
        End Get
    End Property
#End Region

#Region "DATABASE"
    ''' <summary>
    ''' creates a database
    ''' </summary>
    ''' <param name="intDatabase">number of all open databases</param>
    ''' <param name="intWorkspace">number of the workspace</param>
    ''' <param name="strDatabase">name of the database</param>
    ''' <param name="strConnect">name of the connected database, user password and type of database</param>
    ''' <param name="objOption">Options to open the databases</param>
    ''' <returns>opened Database</returns>
    Public Function CreateDatabase(ByVal intDatabase As Integer, ByVal intWorkspace As Integer, ByVal strDatabase As String, ByVal strConnect As String, Optional ByVal objOption As Object = Nothing) As Boolean
        Try
            ' Nothing is turned into Type.Missing so the COM call treats the argument as omitted
            ' and uses its default, instead of receiving a null value.
            If objOption Is Nothing Then objOption = Type.Missing
            dao_db(intDatabase) = dao_ws(intWorkspace).CreateDatabase(strDatabase, strConnect, objOption)
            ' The owning workspace number and name are recorded so Close_Workspace can find this
            ' database again.
            If dao_database_workspace.ContainsKey(intDatabase.ToString) Then
                dao_database_workspace(intDatabase.ToString) = intWorkspace.ToString
            Else
                dao_database_workspace.Add(intDatabase.ToString, intWorkspace.ToString)
            End If
            If dao_database_name.ContainsKey(intDatabase.ToString) Then
                dao_database_name(intDatabase.ToString) = strDatabase
            Else
                dao_database_name.Add(intDatabase.ToString, strDatabase)
            End If
            Return True
        Catch e As Exception
            _myEventlog.WriteEntry(e.Message, EventLogEntryType.Warning, 1, Nothing, Nothing, Nothing)
            _myFilelog.Append(e.Message, EventLogEntryType.Warning, 1)
            _myMessagelog.Show(e.Message, EventLogEntryType.Warning, 1)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' opens the Database
    ''' </summary>
    ''' <param name="intDatabase">number of all open databases</param>
    ''' <param name="intWorkspace">number of the workspace</param>
    ''' <param name="strDatabase">name of the database</param>
    ''' <param name="objOptions">Options to open the databases</param>
    ''' <param name="objReadOnly">Should the Database be only readable?</param>
    ''' <param name="objConnect">Database-type and Password</param>
    ''' <param name="strWorkspace">name of the workspace</param>
    ''' <param name="strUserName">name of the user in the workspace</param>
    ''' <param name="strPassword">password of the user in the workspace</param>
    ''' <returns>opened Database</returns>
    Public Function OpenDatabase(ByVal intDatabase As Integer, ByVal intWorkspace As Integer, ByVal strDatabase As String, ByVal objOptions As Object, ByVal objReadOnly As Object, ByVal objConnect As Object, ByVal strWorkspace As String, ByVal strUserName As String, ByVal strPassword As String) As Boolean
        Try

            ' When the workspace slot is empty, a Jet workspace is created first, named "W" plus
            ' the number. Number 0, for example, gives "W0".
            If dao_ws(intWorkspace) Is Nothing Then CreateWorkspace(intWorkspace, "W" & intWorkspace, strUserName, strPassword, DAO.WorkspaceTypeEnum.dbUseJet)
            ' The inner overload has already logged and rethrown any failure. A failure there is
            ' logged a second time here and comes back as False instead of an exception.
            Return OpenDatabase(intDatabase, intWorkspace, strDatabase, objOptions, objReadOnly, objConnect)
        Catch e As Exception
            _myEventlog.WriteEntry(e.Message, EventLogEntryType.Warning, 1, Nothing, Nothing, Nothing)
            _myFilelog.Append(e.Message, EventLogEntryType.Warning, 1)
            _myMessagelog.Show(e.Message, EventLogEntryType.Warning, 1)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' opens the Database
    ''' </summary>
    ''' <param name="intDatabase">number of all open databases</param>
    ''' <param name="intWorkspace">number of the workspace</param>
    ''' <param name="strDatabase">name of the database</param>
    ''' <param name="objOptions">Options to open the databases</param>
    ''' <param name="objReadOnly">Should the Database be only readable?</param>
    ''' <param name="objConnect">Database-type and Password</param>
    ''' <returns>opened Database</returns>
    Public Function OpenDatabase(ByVal intDatabase As Integer, ByVal intWorkspace As Integer, ByVal strDatabase As String, Optional ByVal objOptions As Object = False, Optional ByVal objReadOnly As Object = False, Optional ByVal objConnect As Object = Nothing) As Boolean
        Try
            If objConnect Is Nothing Then objConnect = Type.Missing
            ' Any database already in this slot is replaced without being closed.
            dao_db(intDatabase) = dao_ws(intWorkspace).OpenDatabase(strDatabase, objOptions, objReadOnly, objConnect)
            ' Close_Workspace finds this database again by comparing the stored name with
            ' Database.Name and checking the workspace number recorded here.
            If dao_database_workspace.ContainsKey(intDatabase.ToString) Then
                dao_database_workspace(intDatabase.ToString) = intWorkspace.ToString
            Else
                dao_database_workspace.Add(intDatabase.ToString, intWorkspace.ToString)
            End If
            If dao_database_name.ContainsKey(intDatabase.ToString) Then
                dao_database_name(intDatabase.ToString) = strDatabase
            Else
                dao_database_name.Add(intDatabase.ToString, strDatabase)
            End If
            Return True
        Catch e As Exception
            _myEventlog.WriteEntry(e.Message, EventLogEntryType.Warning, 1, Nothing, Nothing, Nothing)
            _myFilelog.Append(e.Message, EventLogEntryType.Warning, 1)
            _myMessagelog.Show(e.Message, EventLogEntryType.Warning, 1)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' closes Database
    ''' </summary>
    ''' <param name="intDatabase">number in list of all open databases</param>
    Public Sub Close_Database(ByVal intDatabase As Integer)
        Try
            Dim stop_loop As Boolean
            ' Same pattern as Close_Workspace: passes repeat until nothing more is closed. Exit
            ' For stops the key enumeration once Close_Recordset has removed the matched key.
            Do While stop_loop = False
                stop_loop = True
                For Each dao_rs As DAO.Recordset In dao_db(intDatabase).Recordsets
                    For Each strRecordset As String In dao_recordset_name.Keys
                        ' A recordset is closed through Close_Recordset only when its stored name
                        ' matches Recordset.Name and it is registered under this database number.
                        If dao_recordset_name(strRecordset) = dao_rs.Name AndAlso
                           dao_recordset_database(strRecordset) = intDatabase.ToString Then
                            Close_Recordset(CInt(strRecordset))
                            stop_loop = False
                            Exit For
                        End If
                    Next
                Next
            Loop
            ' Recordsets are closed before the database itself. ReleaseObject then sets the array
            ' slot to Nothing, which Database_Name checks for.
            dao_db(intDatabase).Close()
            ReleaseObject(dao_db(intDatabase))
            dao_database_workspace.Remove(intDatabase.ToString)
            dao_database_name.Remove(intDatabase.ToString)
        Catch e As Exception
            _myEventlog.WriteEntry(e.Message, EventLogEntryType.Warning, 1, Nothing, Nothing, Nothing)
            _myFilelog.Append(e.Message, EventLogEntryType.Warning, 1)
            _myMessagelog.Show(e.Message, EventLogEntryType.Warning, 1)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' executes a Query in the Database
    ''' </summary>
    ''' <param name="intDatabase">number of all open databases</param>
    ''' <param name="strQuery">SQL</param>
    ''' <param name="objOptions">options</param>
    Public Sub Execute_Database(ByVal intDatabase As Integer, ByVal strQuery As String, Optional ByVal objOptions As Object = Nothing)
        Try
            ' Omitted options reach Execute as a missing argument, not as a null value.
            If objOptions Is Nothing Then objOptions = Type.Missing
            dao_db(intDatabase).Execute(strQuery, objOptions)
        Catch e As Exception
            _myEventlog.WriteEntry(e.Message, EventLogEntryType.Warning, 1, Nothing, Nothing, Nothing)
            _myFilelog.Append(e.Message, EventLogEntryType.Warning, 1)
            _myMessagelog.Show(e.Message, EventLogEntryType.Warning, 1)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' number of records the last Execute_Database changed
    ''' </summary>
    ''' <param name="intDatabase">number of all open databases</param>
    Public ReadOnly Property Database_RecordsAffected(ByVal intDatabase As Integer) As Integer
        Get
            Return dao_db(intDatabase).RecordsAffected
        End Get
    End Property

    ''' <summary>
    ''' name of the database
    ''' </summary>
    Public ReadOnly Property Database_Name(ByVal intDatabase As Integer) As String
        Get
            ' An empty slot returns Nothing, so callers can probe slot numbers without an
            ' exception.
            If dao_db(intDatabase) Is Nothing Then Return Nothing
            Return dao_db(intDatabase).Name
        End Get
    End Property

    ''' <summary>
    ''' Collection of open recordsets
    ''' </summary>
    Public ReadOnly Property Database_Recordsets(ByVal intDatabase As Integer) As Recordsets
        Get
            Return dao_db(intDatabase).Recordsets
        End Get
    End Property

    ''' <summary>
    ''' Collection of available TableDefs
    ''' </summary>
    Public ReadOnly Property Database_TableDefs(ByVal intDatabase As Integer) As List(Of Models.dbTableDef)
        Get

            Dim dao_tabledef As DAO.TableDef
            Dim listItems As New List(Of Models.dbTableDef)
            For Each dao_tabledef In dao_db(intDatabase).TableDefs
                ' Only the name is passed for each table.
                listItems.Add(New Models.dbTableDef(dao_tabledef.Name))
            Next
            Return listItems
        End Get
    End Property
#End Region

#Region "TableDef"
    ''' <summary>
    ''' create new tabledef in database
    ''' </summary>
    ''' <param name="intDataBase">number of the database</param>
    ''' <param name="strTable">name of tabledef</param>
    ''' <param name="intFromDataBase">number of the database from where tabledef will be copied</param>
    ''' <param name="strFromTable">name of original table</param>
    ''' <returns></returns>
    Public Function CreateTableDef_CopyFrom(ByVal intDataBase As Integer, ByVal strTable As String, ByVal intFromDataBase As Integer, ByVal strFromTable As String) As Boolean
        Try
            Dim data_field As DAO.Field
            ' Replaces the shared current TableDef, so any table chosen earlier with SetTableDef
            ' or CreateTableDef is no longer current after this call.
            dao_tabledef = dao_db(intDataBase).CreateTableDef(strTable)
            For Each dao_index As DAO.Index In dao_db(intFromDataBase).TableDefs(strFromTable).Indexes
                Dim data_newIndex As DAO.Index
                data_newIndex = dao_tabledef.CreateIndex(dao_index.Name)
                For Each dao_index_field As DAO.Field In dao_index.Fields
                    Dim data_newIndexField As DAO.Field = data_newIndex.CreateField(dao_index_field.Name)
                    ' The flags are set inside the field loop. An index with no fields is appended
                    ' with default flags.
                    data_newIndex.Primary = dao_index.Primary
                    data_newIndex.Required = dao_index.Required
                    data_newIndex.Unique = dao_index.Unique
                    data_newIndex.IgnoreNulls = dao_index.IgnoreNulls
                    data_newIndex.Fields.Append(data_newIndexField)
                Next
                dao_tabledef.Indexes.Append(data_newIndex)
            Next
            For Each dao_field As DAO.Field In dao_db(intFromDataBase).TableDefs(strFromTable).Fields
                data_field = dao_tabledef.CreateField(dao_field.Name, dao_field.Type, dao_field.Size)
                ' AllowZeroLength applies only to text and memo fields, so it is copied just for
                ' those types.
                Select Case dao_field.Type
                    Case DAO.DataTypeEnum.dbText, DAO.DataTypeEnum.dbMemo
                        data_field.AllowZeroLength = dao_field.AllowZeroLength
                End Select
                data_field.Required = dao_field.Required
                data_field.DefaultValue = dao_field.DefaultValue
                dao_tabledef.Fields.Append(data_field)
            Next
            ' The table is appended before the descriptions are added, so the Description
            ' properties go onto the fields as stored in the target table.
            dao_db(intDataBase).TableDefs.Append(dao_tabledef)
            For Each dao_field As DAO.Field In dao_db(intFromDataBase).TableDefs(strFromTable).Fields
                Dim new_field As DAO.Field
                new_field = dao_tabledef.Fields(dao_field.Name)
                ' Walks the Properties collection instead of reading Properties("Description")
                ' directly. A field without a Description raises a property-not-found error on
                ' direct lookup, so the loop tests whether it is there.
                For Each desc_field As DAO.Property In dao_field.Properties
                    If desc_field.Name = "Description" Then
                        Dim new_fieldDescProp As DAO.Property = new_field.CreateProperty("Description", DAO.DataTypeEnum.dbText, dao_field.Properties("Description").Value)
                        new_field.Properties.Append(new_fieldDescProp)
                        Exit For
                    End If
                Next
            Next

            ' As for the fields, the table's Description is copied only when the source has one.
            For Each desc_table As DAO.Property In dao_db(intFromDataBase).TableDefs(strFromTable).Properties
                If desc_table.Name = "Description" Then
                    Dim new_desc As DAO.Property = dao_db(intDataBase).TableDefs(strTable).CreateProperty("Description", DAO.DataTypeEnum.dbText, desc_table.Value)
                    dao_db(intDataBase).TableDefs(strTable).Properties.Append(new_desc)
                    Exit For
                End If
            Next

            Return True
        Catch e As Exception
            _myEventlog.WriteEntry(e.Message, EventLogEntryType.Warning, 1, Nothing, Nothing, Nothing)
            _myFilelog.Append(e.Message, EventLogEntryType.Warning, 1)
            _myMessagelog.Show(e.Message, EventLogEntryType.Warning, 1)
            Throw
        End Try
    End Function


    ''' <summary>
    ''' set current Index
    ''' </summary>
    ''' <param name="Index">Tabledef-Index</param>
    Public Sub SetIndex(ByVal Index As DAO.Index)
        Try
            dao_index = Index
        Catch e As Exception
            _myEventlog.WriteEntry(e.Message, EventLogEntryType.Warning, 1, Nothing, Nothing, Nothing)
            _myFilelog.Append(e.Message, EventLogEntryType.Warning, 1)
            _myMessagelog.Show(e.Message, EventLogEntryType.Warning, 1)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' set current working IndexField
    ''' </summary>
    ''' <param name="IndexField">Tabledef-Index-Field</param>
    Public Sub SetIndexfield(ByVal IndexField As DAO.Field)
        Try
            dao_indexfield = IndexField
        Catch e As Exception
            _myEventlog.WriteEntry(e.Message, EventLogEntryType.Warning, 1, Nothing, Nothing, Nothing)
            _myFilelog.Append(e.Message, EventLogEntryType.Warning, 1)
            _myMessagelog.Show(e.Message, EventLogEntryType.Warning, 1)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' set current working Field
    ''' </summary>
    ''' <param name="field">Tabledef-Field</param>
    Public Sub SetField(ByVal field As DAO.Field)
        Try
            dao_field = field
        Catch e As Exception
            _myEventlog.WriteEntry(e.Message, EventLogEntryType.Warning, 1, Nothing, Nothing, Nothing)
            _myFilelog.Append(e.Message, EventLogEntryType.Warning, 1)
            _myMessagelog.Show(e.Message, EventLogEntryType.Warning, 1)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' set current working TableDef
    ''' </summary>
    ''' <param name="intDataBase">number of the database</param>
    ''' <param name="strTable">name of tabledef</param>
    Public Sub SetTableDef(ByVal intDataBase As Integer, ByVal strTable As String)
        Try
            dao_tabledef = dao_db(intDataBase).TableDefs(strTable)
        Catch e As Exception
            _myEventlog.WriteEntry(e.Message, EventLogEntryType.Warning, 1, Nothing, Nothing, Nothing)
            _myFilelog.Append(e.Message, EventLogEntryType.Warning, 1)
            _myMessagelog.Show(e.Message, EventLogEntryType.Warning, 1)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Creates a new TableDef-Objekt
    ''' </summary>
    ''' <param name="intDataBase">number of the database</param>
    ''' <param name="strTable">name of tabledef</param>
    ''' <param name="objAttributes">attributes of tabledef</param>
    ''' <param name="objSourceTableName">linked source tabledef or null if tabledef is empty</param>
    ''' <param name="objConnect">connect-string of linked database</param>
    ''' <returns></returns>
    Public Function CreateTableDef(ByVal intDataBase As Integer, ByVal strTable As String, Optional ByVal objAttributes As Object = Nothing, Optional ByVal objSourceTableName As Object = Nothing, Optional ByVal objConnect As Object = Nothing) As Boolean
        Try
            ' Only the arguments given are applied. Setting SourceTableName and Connect describes
            ' a linked table. The TableDef is not in the database until Append_TableDefs.
            dao_tabledef = dao_db(intDataBase).CreateTableDef(strTable)
            If objAttributes IsNot Nothing Then dao_tabledef.Attributes = objAttributes
            If objSourceTableName IsNot Nothing Then dao_tabledef.SourceTableName = objSourceTableName
            If objConnect IsNot Nothing Then dao_tabledef.Connect = objConnect
            Return True
        Catch e As Exception
            _myEventlog.WriteEntry(e.Message, EventLogEntryType.Warning, 1, Nothing, Nothing, Nothing)
            _myFilelog.Append(e.Message, EventLogEntryType.Warning, 1)
            _myMessagelog.Show(e.Message, EventLogEntryType.Warning, 1)
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Appends the TableDef in database
    ''' </summary>
    ''' <param name="intDataBase">number of the database</param>
    Public Sub Append_TableDefs(ByVal intDataBase As Integer)
        Try
            dao_db(intDataBase).TableDefs.Append(dao_tabledef)
            ' The TableDef is released and the shared field becomes Nothing. CreateField,
            ' CreateIndex and the Append calls need a new CreateTableDef or SetTableDef after
            ' this.
            ReleaseObject(dao_tabledef)
        Catch e As Exception
            _myEventlog.WriteEntry(e.Message, EventLogEntryType.Warning, 1, Nothing, Nothing, Nothing)
            _myFilelog.Append(e.Message, EventLogEntryType.Warning, 1)
            _myMessagelog.Show(e.Message, EventLogEntryType.Warning, 1)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' deletes the TableDef in database
    ''' </summary>
    ''' <param name="intDataBase">number of the database</param>
    ''' <param name="strTable">name of tabledef</param>
    Public Sub Delete_TableDef(ByVal intDataBase As Integer, ByVal strTable As String)
        Try
            dao_db(intDataBase).TableDefs.Delete(strTable)
        Catch e As Exception
            _myEventlog.WriteEntry(e.Message, EventLogEntryType.Warning, 1, Nothing, Nothing, Nothing)
            _myFilelog.Append(e.Message, EventLogEntryType.Warning, 1)
            _myMessagelog.Show(e.Message, EventLogEntryType.Warning, 1)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Refreshs the TableDef-Collection and synchronize with database
    ''' </summary>
    ''' <param name="intDataBase">number of the database</param>
    Public Sub Refresh_TableDefs(ByVal intDataBase As Integer)
        Try
            dao_db(intDataBase).TableDefs.Refresh()
        Catch e As Exception
            _myEventlog.WriteEntry(e.Message, EventLogEntryType.Warning, 1, Nothing, Nothing, Nothing)
            _myFilelog.Append(e.Message, EventLogEntryType.Warning, 1)
            _myMessagelog.Show(e.Message, EventLogEntryType.Warning, 1)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' get TableDef-Collection of open indexes of the TableDef
    ''' </summary>
    ''' <param name="intDatabase">number of the database</param>
    ''' <param name="strTable">name of the TableDef</param>
    ''' <returns>TableDef-Indexes</returns>
    Public ReadOnly Property TableDefs_Indexes(ByVal intDatabase As Integer, ByVal strTable As String) As Indexes
        Get
            Return dao_db(intDatabase).TableDefs(strTable).Indexes
        End Get
    End Property
#End Region

#Region "Index"
    ''' <summary>
    ''' create current Index-Object
    ''' </summary>
    ''' <param name="strIndex">name of the Index</param>
    ''' <returns></returns>
    Public Function CreateIndex(ByVal strIndex As String) As DAO.Index
        Try
            ' The new index is returned, not stored. Pass it to SetIndex before CreateIndexField,
            ' Append_IndexFields or Append_Indexes.
            Return dao_tabledef.CreateIndex(strIndex)
        Catch e As Exception
            _myEventlog.WriteEntry(e.Message, EventLogEntryType.Warning, 1, Nothing, Nothing, Nothing)
            _myFilelog.Append(e.Message, EventLogEntryType.Warning, 1)
            _myMessagelog.Show(e.Message, EventLogEntryType.Warning, 1)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Appends the current Index-Field into Index-Field-Collection
    ''' </summary>
    Public Sub Append_IndexFields()
        Try
            dao_index.Fields.Append(dao_indexfield)
        Catch e As Exception
            _myEventlog.WriteEntry(e.Message, EventLogEntryType.Warning, 1, Nothing, Nothing, Nothing)
            _myFilelog.Append(e.Message, EventLogEntryType.Warning, 1)
            _myMessagelog.Show(e.Message, EventLogEntryType.Warning, 1)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Creates the Index-Field in Index
    ''' </summary>
    ''' <param name="strField">name of the Index-Field</param>
    ''' <param name="objType">name of datatype in Index-Field</param>
    ''' <param name="objSize">size of datatype in Index-Field</param>
    ''' <returns></returns>
    Public Function CreateIndexField(ByVal strField As String, Optional ByVal objType As Object = Nothing, Optional ByVal objSize As Object = Nothing) As Boolean
        Try
            If objType Is Nothing Then objType = Type.Missing
            If objSize Is Nothing Then objSize = Type.Missing
            ' Stores the new field as the current index field. Append_IndexFields adds it to the
            ' current index.
            dao_indexfield = dao_index.CreateField(strField, objType, objSize)
            Return True
        Catch e As Exception
            _myEventlog.WriteEntry(e.Message, EventLogEntryType.Warning, 1, Nothing, Nothing, Nothing)
            _myFilelog.Append(e.Message, EventLogEntryType.Warning, 1)
            _myMessagelog.Show(e.Message, EventLogEntryType.Warning, 1)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' create new index in database
    ''' </summary>
    ''' <param name="intDataBase">number of the database</param>
    ''' <param name="strTable">name of tabledef</param>
    ''' <param name="intFromDataBase">number of the database from where index will be copied</param>
    ''' <param name="strFromTable">name of original table</param>
    ''' <returns></returns>
    Public Function CreateIndex_CopyFrom(ByVal intDataBase As Integer, ByVal strTable As String, ByVal intFromDataBase As Integer, ByVal strFromTable As String) As Boolean
        Try
            ' The target table must already exist. An index name that is already in the target
            ' makes Append throw, and indexes appended before that stay.
            For Each dao_Index As DAO.Index In dao_db(intFromDataBase).TableDefs(strFromTable).Indexes
                Dim dao_Index_New As DAO.Index = dao_db(intDataBase).TableDefs(strTable).CreateIndex(dao_Index.Name)
                For Each dao_Index_Field As DAO.Field In dao_Index.Fields
                    Dim data_newIndexField As DAO.Field = dao_Index_New.CreateField(dao_Index_Field.Name)
                    dao_Index_New.Primary = dao_Index.Primary
                    dao_Index_New.Required = dao_Index.Required
                    dao_Index_New.Unique = dao_Index.Unique
                    dao_Index_New.IgnoreNulls = dao_Index.IgnoreNulls
                    dao_Index_New.Fields.Append(data_newIndexField)
                Next
                ' The TableDef is looked up again by name for every call, not cached.
                dao_db(intDataBase).TableDefs(strTable).Indexes.Append(dao_Index_New)
            Next
            Return True
        Catch e As Exception
            _myEventlog.WriteEntry(e.Message, EventLogEntryType.Warning, 1, Nothing, Nothing, Nothing)
            _myFilelog.Append(e.Message, EventLogEntryType.Warning, 1)
            _myMessagelog.Show(e.Message, EventLogEntryType.Warning, 1)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Appends an Index in the table
    ''' </summary>
    Public Sub Append_Indexes()
        Try
            dao_tabledef.Indexes.Append(dao_index)
            ' Clears the shared index. The Indexes_ properties, CreateIndexField and
            ' Append_IndexFields need SetIndex again afterwards.
            ReleaseObject(dao_index)
        Catch e As Exception
            _myEventlog.WriteEntry(e.Message, EventLogEntryType.Warning, 1, Nothing, Nothing, Nothing)
            _myFilelog.Append(e.Message, EventLogEntryType.Warning, 1)
            _myMessagelog.Show(e.Message, EventLogEntryType.Warning, 1)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Deletes an Index in the table
    ''' </summary>
    ''' <param name="intDataBase">number in list of all open databases</param>
    ''' <param name="strTable">name of the TableDef</param>
    ''' <param name="strIndex">name of the Index</param>
    Public Sub Delete_Indexes(ByVal intDataBase As Integer, ByVal strTable As String, ByVal strIndex As String)
        Try
            dao_db(intDataBase).TableDefs(strTable).Indexes.Delete(strIndex)
        Catch e As Exception
            _myEventlog.WriteEntry(e.Message, EventLogEntryType.Warning, 1, Nothing, Nothing, Nothing)
            _myFilelog.Append(e.Message, EventLogEntryType.Warning, 1)
            _myMessagelog.Show(e.Message, EventLogEntryType.Warning, 1)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Name of the Index
    ''' </summary>
    Public Property Indexes_Name As String
        Get
            Return dao_index.Name
        End Get
        Set(ByVal Name As String)
            dao_index.Name = Name
        End Set
    End Property

    ''' <summary>
    ''' Index-Flag for is primary key
    ''' </summary>
    Public Property Indexes_Primary As Boolean
        Get
            Return dao_index.Primary
        End Get
        Set(ByVal bolPrimary As Boolean)
            dao_index.Primary = bolPrimary
        End Set
    End Property

    ''' <summary>
    ''' Index-Flag for is required entry
    ''' </summary>
    Public Property Indexes_Required As Boolean
        Get
            Return dao_index.Required
        End Get
        Set(ByVal bolRequired As Boolean)
            dao_index.Required = bolRequired
        End Set
    End Property

    ''' <summary>
    ''' Index-Flag for is unique entry
    ''' </summary>
    Public Property Indexes_Unique As Boolean
        Get
            Return dao_index.Unique
        End Get
        Set(ByVal bolUnique As Boolean)
            dao_index.Unique = bolUnique
        End Set
    End Property

    ''' <summary>
    ''' Index-Flag for is Nullable entry
    ''' </summary>
    Public Property Indexes_IgnoreNulls As Boolean
        Get
            Return dao_index.IgnoreNulls
        End Get
        Set(ByVal bolIgnoreNulls As Boolean)
            dao_index.IgnoreNulls = bolIgnoreNulls
        End Set
    End Property
#End Region

#Region "TableDefs"
    ''' <summary>
    ''' get the collection of TableDefs
    ''' </summary>
    Public ReadOnly Property TableDefs(ByVal intDatabase As Integer) As TableDefs
        Get
            Return dao_db(intDatabase).TableDefs
        End Get
    End Property

    ''' <summary>
    ''' get TableDef-Collection of open fields of the TableDef
    ''' </summary>
    ''' <param name="intDatabase">number of the database</param>
    ''' <param name="strTable">name of the TableDef</param>
    ''' <returns>TableDef-Fields</returns>
    Public ReadOnly Property TableDefs_Fields(ByVal intDatabase As Integer, ByVal strTable As String) As Fields
        Get
            Return dao_db(intDatabase).TableDefs(strTable).Fields
        End Get
    End Property

    ''' <summary>
    ''' get TableDef-Collection of open fields of the TableDef
    ''' </summary>
    ''' <param name="intDatabase">number of the database</param>
    ''' <param name="strTable">name of the TableDef</param>
    ''' <param name="strIndex">name of the TableDef-Index</param>
    ''' <returns>TableDef-Index-Fields</returns>
    Public ReadOnly Property TableDefs_Indexes_Fields(ByVal intDatabase As Integer, ByVal strTable As String, ByVal strIndex As String) As Fields
        Get
            Return dao_db(intDatabase).TableDefs(strTable).Indexes(strIndex).Fields
        End Get
    End Property

    ''' <summary>
    ''' get current TableDef-Object
    ''' </summary>
    ''' <param name="intDatabase">number of the database</param>
    ''' <param name="strTable">name of the TableDef</param>
    ''' <returns>TableDef-Field</returns>
    Public ReadOnly Property TableDefs_TableDef(ByVal intDatabase As Integer, ByVal strTable As String) As DAO.TableDef
        Get
            Return dao_db(intDatabase).TableDefs(strTable)
        End Get
    End Property

    ''' <summary>
    ''' display name of TableDef
    ''' </summary>
    ''' <param name="intDatabase">number of the database</param>
    ''' <param name="strTable">name of the TableDef</param>
    ''' <returns>tabelname</returns>
    Public Property TableDefs_Name(ByVal intDatabase As Integer, ByVal strTable As String) As String
        Get
            Return dao_db(intDatabase).TableDefs(strTable).Name
        End Get
        Set(ByVal strName As String)
            dao_db(intDatabase).TableDefs(strTable).Name = strName
        End Set
    End Property
#End Region

#Region "TableDefs_Fields"
    ''' <summary>
    ''' create current Field-Object
    ''' </summary>
    ''' <param name="strField">name of the Field</param>
    ''' <param name="objType">datatype of the Field</param>
    ''' <param name="objSize">size of the Field</param>
    ''' <returns></returns>
    Public Function CreateField(ByVal strField As String, Optional ByVal objType As Object = Nothing, Optional ByVal objSize As Object = Nothing) As DAO.Field
        Try
            If objType Is Nothing Then objType = Type.Missing
            If objSize Is Nothing Then objSize = Type.Missing
            ' The new field is returned, not stored. Pass it to SetField before Append_Fields.
            Return dao_tabledef.CreateField(strField, objType, objSize)
        Catch e As Exception
            _myEventlog.WriteEntry(e.Message, EventLogEntryType.Warning, 1, Nothing, Nothing, Nothing)
            _myFilelog.Append(e.Message, EventLogEntryType.Warning, 1)
            _myMessagelog.Show(e.Message, EventLogEntryType.Warning, 1)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Flag to show, if Field must have a value or not
    ''' </summary>
    Public Property Fields_AllowZeroLength As Boolean
        Get
            Return dao_field.AllowZeroLength
        End Get
        Set(ByVal bolAllowZeroLength As Boolean)
            dao_field.AllowZeroLength = bolAllowZeroLength
        End Set
    End Property

    ''' <summary>
    ''' appends the current Field-Object in the TableDef
    ''' </summary>
    Public Sub Append_Fields()
        Try
            dao_tabledef.Fields.Append(dao_field)
            ' Clears the shared field, so Fields_AllowZeroLength needs SetField again before it is
            ' used.
            ReleaseObject(dao_field)
        Catch e As Exception
            _myEventlog.WriteEntry(e.Message, EventLogEntryType.Warning, 1, Nothing, Nothing, Nothing)
            _myFilelog.Append(e.Message, EventLogEntryType.Warning, 1)
            _myMessagelog.Show(e.Message, EventLogEntryType.Warning, 1)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' deletes the current Field-Object in the TableDef
    ''' </summary>
    ''' <param name="intDataBase">number of the database</param>
    ''' <param name="strTable">name of the TableDef</param>
    ''' <param name="strField">name of the field</param>
    Public Sub Delete_Fields(ByVal intDataBase As Integer, ByVal strTable As String, ByVal strField As String)
        Try
            dao_db(intDataBase).TableDefs(strTable).Fields.Delete(strField)
        Catch e As Exception
            _myEventlog.WriteEntry(e.Message, EventLogEntryType.Warning, 1, Nothing, Nothing, Nothing)
            _myFilelog.Append(e.Message, EventLogEntryType.Warning, 1)
            _myMessagelog.Show(e.Message, EventLogEntryType.Warning, 1)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' display name-entry of field
    ''' </summary>
    ''' <param name="intDatabase">number of the database</param>
    ''' <param name="strTable">name of the TableDef</param>
    ''' <param name="strField">name of the field</param>
    ''' <returns>TableDef-Field</returns>
    Public Property TableDefs_Fields_Name(ByVal intDatabase As Integer, ByVal strTable As String, ByVal strField As String) As String
        Get
            Return dao_db(intDatabase).TableDefs(strTable).Fields(strField).Name
        End Get
        Set(ByVal strName As String)
            dao_db(intDatabase).TableDefs(strTable).Fields(strField).Name = strName
        End Set
    End Property

    ''' <summary>
    ''' display/set current current size of the datatype
    ''' </summary>
    ''' <param name="intDatabase">number of the database</param>
    ''' <param name="strTable">name of the TableDef</param>
    ''' <param name="strField">name of the field</param>
    ''' <returns>size</returns>
    Public Property TableDefs_Fields_Size(ByVal intDatabase As Integer, ByVal strTable As String, ByVal strField As String) As Integer
        Get
            Return dao_db(intDatabase).TableDefs(strTable).Fields(strField).Size
        End Get
        Set(ByVal intSize As Integer)
            dao_db(intDatabase).TableDefs(strTable).Fields(strField).Size = intSize
        End Set
    End Property

    ''' <summary>
    ''' display datatype enumeration
    ''' </summary>
    ''' <param name="intDatabase">number of the database</param>
    ''' <param name="strTable">name of the TableDef</param>
    ''' <param name="strField">name of the field</param>
    ''' <returns>datatype</returns>
    Public ReadOnly Property TableDefs_Fields_Type(ByVal intDatabase As Integer, ByVal strTable As String, ByVal strField As String) As Short
        Get
            Return dao_db(intDatabase).TableDefs(strTable).Fields(strField).Type
        End Get
    End Property

    ''' <summary>
    ''' display property for text-Datatype
    ''' </summary>
    ''' <param name="intDatabase">number of the database</param>
    ''' <param name="strTable">name of the TableDef</param>
    ''' <param name="strField">name of the field</param>
    ''' <returns>zero-length-value</returns>
    Public Property TableDefs_Fields_AllowZeroLength(ByVal intDatabase As Integer, ByVal strTable As String, ByVal strField As String) As Boolean
        Get
            Return dao_db(intDatabase).TableDefs(strTable).Fields(strField).AllowZeroLength
        End Get
        Set(ByVal bolAllowZeroLength As Boolean)
            dao_db(intDatabase).TableDefs(strTable).Fields(strField).AllowZeroLength = bolAllowZeroLength
        End Set
    End Property

    ''' <summary>
    ''' is required field
    ''' </summary>
    ''' <param name="intDatabase">number of the database</param>
    ''' <param name="strTable">name of the TableDef</param>
    ''' <param name="strField">name of the field</param>
    ''' <returns>is required</returns>
    Public Property TableDefs_Fields_Required(ByVal intDatabase As Integer, ByVal strTable As String, ByVal strField As String) As Boolean
        Get
            Return dao_db(intDatabase).TableDefs(strTable).Fields(strField).Required
        End Get
        Set(ByVal bolRequired As Boolean)
            dao_db(intDatabase).TableDefs(strTable).Fields(strField).Required = bolRequired
        End Set
    End Property

    ''' <summary>
    ''' the set default value
    ''' </summary>
    ''' <param name="intDatabase">number of the database</param>
    ''' <param name="strTable">name of the TableDef</param>
    ''' <param name="strField">name of the field</param>
    ''' <returns>current value</returns>
    Public ReadOnly Property TableDefs_Fields_DefaultValue(ByVal intDatabase As Integer, ByVal strTable As String, ByVal strField As String) As Object
        Get
            Return dao_db(intDatabase).TableDefs(strTable).Fields(strField).DefaultValue
        End Get
    End Property
#End Region

#Region "TableDefs_Properties"
    ''' <summary>
    ''' get the property-collection
    ''' </summary>
    ''' <param name="intDatabase">number of the database</param>
    ''' <param name="strTable">name of the TableDef</param>
    ''' <returns>properties of the tabledef</returns>
    Public ReadOnly Property TableDefs_Properties(ByVal intDatabase As Integer, ByVal strTable As String) As Properties
        Get
            Return dao_db(intDatabase).TableDefs(strTable).Properties
        End Get
    End Property

    ''' <summary>
    ''' Get Value form Properties
    ''' </summary>
    ''' <param name="intDatabase">number of the database</param>
    ''' <param name="strTable">name of the TableDef</param>
    ''' <param name="strProperty">name of the affected Property</param>
    ''' <returns></returns>
    Public Function TableDefs_Property_GetValue(ByVal intDatabase As Integer, ByVal strTable As String, ByVal strProperty As String) As Object
        ' There is no error handling here, so an unknown property name raises directly and is not
        ' logged.
        Return dao_db(intDatabase).TableDefs(strTable).Properties(strProperty).Value
    End Function

    ''' <summary>
    ''' Set Value to Properties
    ''' </summary>
    ''' <param name="intDatabase">number of the database</param>
    ''' <param name="strTable">name of the TableDef</param>
    ''' <param name="strProperty">name of the affected Property</param>
    ''' <param name="objValue">new value for Property</param>
    ''' <returns>TableDef-Field</returns>
    Public Function TableDefs_Property_SetValue(ByVal intDatabase As Integer, ByVal strTable As String, ByVal strProperty As String, ByRef objValue As Object) As Boolean
        Try
            dao_db(intDatabase).TableDefs(strTable).Properties(strProperty).Value = objValue
            Return True
        Catch e As Exception
            _myEventlog.WriteEntry(e.Message, EventLogEntryType.Warning, 1, Nothing, Nothing, Nothing)
            _myFilelog.Append(e.Message, EventLogEntryType.Warning, 1)
            _myMessagelog.Show(e.Message, EventLogEntryType.Warning, 1)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' create current field-property
    ''' </summary>
    ''' <param name="intDatabase">number of the database</param>
    ''' <param name="strTable">name of the TableDef</param>
    ''' <param name="strProperty">name of the Property</param>
    ''' <param name="objType">datatype of the Property</param>
    ''' <param name="objValue">value of the Property</param>
    ''' <param name="objDDL">current DDL</param>
    ''' <returns></returns>
    Public Function CreateProperty(ByVal intDatabase As Integer, ByVal strTable As String, ByVal strProperty As String, Optional ByVal objType As Object = Nothing, Optional ByVal objValue As Object = Nothing, Optional ByVal objDDL As Object = Nothing) As Boolean
        Try
            If objType Is Nothing Then objType = Type.Missing
            If objValue Is Nothing Then objValue = Type.Missing
            If objDDL Is Nothing Then objDDL = Type.Missing
            ' Kept as the current property until Append_Properties adds it to a table.
            dao_property = dao_db(intDatabase).TableDefs(strTable).CreateProperty(strProperty, objType, objValue, objDDL)
            Return True
        Catch e As Exception
            _myEventlog.WriteEntry(e.Message, EventLogEntryType.Warning, 1, Nothing, Nothing, Nothing)
            _myFilelog.Append(e.Message, EventLogEntryType.Warning, 1)
            _myMessagelog.Show(e.Message, EventLogEntryType.Warning, 1)
            Throw
        End Try
    End Function


    ''' <summary>
    ''' append the property
    ''' </summary>
    ''' <param name="intDatabase">number of the database</param>
    ''' <param name="strTable">name of the tabledef</param>
    Public Sub Append_Properties(ByVal intDatabase As Integer, ByVal strTable As String)
        Try
            dao_db(intDatabase).TableDefs(strTable).Properties.Append(dao_property)
            ' Clears the shared property. The next Append_Properties needs a new CreateProperty
            ' first.
            ReleaseObject(dao_property)
        Catch e As Exception
            _myEventlog.WriteEntry(e.Message, EventLogEntryType.Warning, 1, Nothing, Nothing, Nothing)
            _myFilelog.Append(e.Message, EventLogEntryType.Warning, 1)
            _myMessagelog.Show(e.Message, EventLogEntryType.Warning, 1)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' delete the property
    ''' </summary>
    ''' <param name="intDataBase">number of the database</param>
    ''' <param name="strTable">name of the tabledef</param>
    ''' <param name="strName">name of the affected property</param>
    Public Sub Delete_Properties(ByVal intDataBase As Integer, ByVal strTable As String, ByVal strName As String)
        Try
            dao_db(intDataBase).TableDefs(strTable).Properties.Delete(strName)
        Catch e As Exception
            _myEventlog.WriteEntry(e.Message, EventLogEntryType.Warning, 1, Nothing, Nothing, Nothing)
            _myFilelog.Append(e.Message, EventLogEntryType.Warning, 1)
            _myMessagelog.Show(e.Message, EventLogEntryType.Warning, 1)
            Throw
        End Try
    End Sub
#End Region

#Region "DATABASE QUERYDEF"
    ''' <summary>
    ''' collection of open querydefs of the database
    ''' </summary>
    ''' <param name="intDatabase">number of the database</param>
    Public ReadOnly Property Database_QueryDefs(ByVal intDatabase As Integer) As QueryDefs
        Get
            Return dao_db(intDatabase).QueryDefs
        End Get
    End Property

    ''' <summary>
    ''' is a Querydef in the Database?
    ''' </summary>
    ''' <param name="intDatabase">number of the database</param>
    ''' <param name="strQueryName">name of query</param>
    ''' <returns></returns>
    Public Function Exists_QueryDef(ByVal intDatabase As Integer, ByVal strQueryName As String) As Boolean
        Try
            ' Returns True on the first name match and False when none matches. A failure while
            ' enumerating is logged and rethrown, not reported as False.
            For Each dao_QueryDef As DAO.QueryDef In dao_db(intDatabase).QueryDefs
                If dao_QueryDef.Name = strQueryName Then Return True
            Next
        Catch e As Exception
            _myEventlog.WriteEntry(e.Message, EventLogEntryType.Warning, 1, Nothing, Nothing, Nothing)
            _myFilelog.Append(e.Message, EventLogEntryType.Warning, 1)
            _myMessagelog.Show(e.Message, EventLogEntryType.Warning, 1)
            Throw
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Creates a QueryDef for the Database
    ''' </summary>
    ''' <param name="intDataBase">number of the database</param>
    ''' <param name="strQuery">Name for the QueryDef</param>
    ''' <param name="objSQLText">Instruction for the QueryDef</param>
    ''' <returns></returns>
    Public Function CreateQueryDef(ByVal intDataBase As Integer, ByVal strQuery As String, Optional ByVal objSQLText As Object = Nothing) As Boolean
        Try
            If objSQLText Is Nothing Then objSQLText = Type.Missing
            dao_querydef = dao_db(intDataBase).CreateQueryDef(strQuery, objSQLText)
            Return True
        Catch e As Exception
            _myEventlog.WriteEntry(e.Message, EventLogEntryType.Warning, 1, Nothing, Nothing, Nothing)
            _myFilelog.Append(e.Message, EventLogEntryType.Warning, 1)
            _myMessagelog.Show(e.Message, EventLogEntryType.Warning, 1)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Deletes the QueryDef in the database
    ''' </summary>
    ''' <param name="intDataBase">number of database</param>
    ''' <param name="strQuery">name of the querydef</param>
    Public Sub Delete_QueryDef(ByVal intDataBase As Integer, ByVal strQuery As String)
        Try
            dao_db(intDataBase).QueryDefs.Delete(strQuery)
        Catch e As Exception
            _myEventlog.WriteEntry(e.Message, EventLogEntryType.Warning, 1, Nothing, Nothing, Nothing)
            _myFilelog.Append(e.Message, EventLogEntryType.Warning, 1)
            _myMessagelog.Show(e.Message, EventLogEntryType.Warning, 1)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' counts the Records in the Querydef
    ''' </summary>
    ''' <param name="intDatabase">number of database</param>
    ''' <param name="strQuery">name of the querydef</param>
    Public ReadOnly Property QueryDefs_RecordCount(ByVal intDatabase As Integer, ByVal strQuery As String) As Integer
        Get
            Dim recordset_temp As DAO.Recordset
            Dim intRecordCount As Integer
            ' On a snapshot, RecordCount reflects only the records accessed so far, so it moves
            ' to the last record before the count is read.
            recordset_temp = dao_db(intDatabase).QueryDefs(strQuery).OpenRecordset(DAO.RecordsetTypeEnum.dbOpenSnapshot)
            If Not recordset_temp.EOF Then recordset_temp.MoveLast()
            ' The temporary recordset is closed before the count is returned. An exception in
            ' between leaves it open.
            intRecordCount = recordset_temp.RecordCount()
            recordset_temp.Close()
            Return intRecordCount
        End Get
    End Property
#End Region

#Region "DATABASE RECORDSET"
    ''' <summary>
    ''' collection of open containers of the database
    ''' </summary>
    ''' <param name="intDatabase">index of the database</param>
    Public ReadOnly Property Database_Containers(ByVal intDatabase As Integer) As Containers
        Get
            Return dao_db(intDatabase).Containers
        End Get
    End Property

    ''' <summary>
    ''' open records of a dynaset in the workspace
    ''' </summary>
    ''' <param name="intRecordset">index of Recordset</param>
    ''' <param name="intDatabase">index of the database</param>
    ''' <param name="strRecordset">name of the Recordset</param>
    ''' <param name="objType">type of the Recordset or Missing</param>
    ''' <param name="objOptions">options of the database or Missing</param>
    ''' <param name="objLockEdit">lock the Edit</param>
    ''' <returns>open Recordset</returns>
    Public Function OpenRecordset(ByVal intRecordset As Integer, ByVal intDatabase As Integer, ByVal strRecordset As String, Optional ByVal objType As Object = Nothing, Optional ByVal objOptions As Object = Nothing, Optional ByVal objLockEdit As Object = Nothing) As Boolean
        Try
            ' A table type, a 0 or an omitted type all reach this branch. Type, options and lock
            ' mode are all passed as omitted, so the engine picks its own default type. Options
            ' and lock settings sent along with these types are dropped.
            If objType = RecordsetTypeEnum.dbOpenTable Or objType = 0 Then
                objType = Type.Missing
                objOptions = Type.Missing
                objLockEdit = Type.Missing
                ''do not open recordset as dbOpenForwardonly!
            ElseIf objType = RecordsetTypeEnum.dbOpenForwardOnly Then
                objType = Type.Missing
                objOptions = Type.Missing
                objLockEdit = Type.Missing
            ElseIf objType Is Nothing And objOptions Is Nothing And objLockEdit Is Nothing Then
                objType = Type.Missing
                objOptions = Type.Missing
                objLockEdit = Type.Missing
            End If
            If objOptions Is Nothing Then objOptions = Type.Missing
            ' The Nothing and Missing tests come first, and AndAlso stops there. Comparing
            ' Type.Missing with 0 would raise an exception. A lock value of 0 is treated as
            ' omitted.
            If objLockEdit IsNot Nothing AndAlso objLockEdit IsNot Type.Missing AndAlso objLockEdit = 0 Then
                objLockEdit = Type.Missing
            End If
            ' Any recordset already in this slot is closed before it is replaced.
            Close_Recordset(intRecordset)
            dao_rs(intRecordset) = dao_db(intDatabase).OpenRecordset(strRecordset, objType, objOptions, objLockEdit)
            ' Registered so that Close_Database closes it through Close_Recordset.
            dao_recordset_database(intRecordset.ToString) = intDatabase.ToString
            dao_recordset_name(intRecordset.ToString) = dao_rs(intRecordset).Name
            Return True
        Catch e As Exception
            _myEventlog.WriteEntry(e.Message, EventLogEntryType.Warning, 1, Nothing, Nothing, Nothing)
            _myFilelog.Append(e.Message, EventLogEntryType.Warning, 1)
            _myMessagelog.Show(e.Message, EventLogEntryType.Warning, 1)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Close the open Recordset
    ''' </summary>
    ''' <param name="intRecordset">index of Recordset</param>
    Public Sub Close_Recordset(ByVal intRecordset As Integer)
        Try
            ' Close is skipped for an empty slot. ReleaseObject and Dictionary.Remove both accept
            ' a missing object or key, so closing an unused number does nothing.
            If dao_rs(intRecordset) IsNot Nothing Then
                dao_rs(intRecordset).Close()
            End If
            ReleaseObject(dao_rs(intRecordset))
            dao_recordset_database.Remove(intRecordset.ToString)
            dao_recordset_name.Remove(intRecordset.ToString)
        Catch e As Exception
            _myEventlog.WriteEntry(e.Message, EventLogEntryType.Warning, 1, Nothing, Nothing, Nothing)
            _myFilelog.Append(e.Message, EventLogEntryType.Warning, 1)
            _myMessagelog.Show(e.Message, EventLogEntryType.Warning, 1)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' get the datatype what the current recordset is
    ''' </summary>
    ''' <param name="intRecordset">index of Recordset</param>
    Public ReadOnly Property Recordset_Type(ByVal intRecordset As Integer) As Short
        Get
            Return dao_rs(intRecordset).Type
        End Get
    End Property

    ''' <summary>
    ''' get the name of the Recordset
    ''' </summary>
    ''' <param name="intRecordset">index of Recordset</param>
    Public ReadOnly Property Recordset_Name(ByVal intRecordset As Integer) As String
        Get
            If dao_rs(intRecordset) Is Nothing Then Return Nothing
            Return dao_rs(intRecordset).Name
        End Get
    End Property

    ''' <summary>
    ''' property of the Index to be used for search-functions and ordering of data sources
    ''' </summary>
    ''' <param name="intRecordset">index of Recordset</param>
    Public Property Recordset_Index(ByVal intRecordset As Integer) As String
        Get
            Return dao_rs(intRecordset).Index
        End Get
        Set(ByVal strIndex As String)
            Try
                dao_rs(intRecordset).Index = strIndex
            Catch e As Exception
                ' Unlike the other members, a failure here shows the recordset number and the
                ' stack trace in a message box, not in the logs. It is rethrown like theirs.
                MessageBox.Show(CStr(intRecordset) & " " & e.StackTrace.ToString)
                Throw
            End Try
        End Set
    End Property

    ''' <summary>
    ''' does the search in the dynaset to be successful?
    ''' </summary>
    ''' <param name="intRecordset">index of Recordset</param>
    Public ReadOnly Property Recordset_NoMatch(ByVal intRecordset As Integer) As Boolean
        Get
            Return dao_rs(intRecordset).NoMatch
        End Get
    End Property

    ''' <summary>
    ''' is the current record the first one in the Recordset?
    ''' </summary>
    ''' <param name="intRecordset">index of Recordset</param>
    Public ReadOnly Property Recordset_BOF(ByVal intRecordset As Integer) As Boolean
        Get
            Return dao_rs(intRecordset).BOF
        End Get
    End Property

    ''' <summary>
    ''' is the current record the last one in the Recordset?
    ''' </summary>
    ''' <param name="intRecordset">index of Recordset</param>
    Public ReadOnly Property Recordset_EOF(ByVal intRecordset As Integer) As Boolean
        Get
            ' An empty slot reads as not at end, so a loop that waits for EOF on an unopened slot
            ' will not stop on this test.
            If dao_rs(intRecordset) Is Nothing Then Return False
            Return dao_rs(intRecordset).EOF
        End Get
    End Property

    ''' <summary>
    ''' get bookmark of last-modified-record
    ''' </summary>
    ''' <param name="intRecordset">index of Recordset</param>
    ''' <returns>bookmarkinformation</returns>
    Public ReadOnly Property Recordset_LastModified(ByVal intRecordset As Integer) As [Array]
        Get
            Return dao_rs(intRecordset).LastModified
        End Get
    End Property

    ''' <summary>
    ''' count of current load records in the recordset
    ''' </summary>
    ''' <param name="intRecordset">index of Recordset</param>
    Public ReadOnly Property Recordset_RecordCount(ByVal intRecordset As Integer) As Integer
        Get
            Return dao_rs(intRecordset).RecordCount
        End Get
    End Property

    ''' <summary>
    ''' is there a current record in the Recordset?
    ''' </summary>
    ''' <param name="intRecordset">index of Recordset</param>
    Public Function Recordset_RecordExists(ByVal intRecordset As Integer) As Boolean
        ' A count of zero or less, or BOF and EOF both set, means there is no current record. And
        ' evaluates both sides, so the recordset slot must be filled.
        If dao_rs(intRecordset).RecordCount <= 0 Then Return False
        If dao_rs(intRecordset).BOF And dao_rs(intRecordset).EOF Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Returns a unique value that shows you the current record from a Dynaset or Snapshot.
    ''' </summary>
    ''' <param name="intRecordset">index of Recordset</param>
    ''' <returns></returns>
    Public Property Recordset_Bookmark(ByVal intRecordset As Integer) As [Array]
        Get
            Return dao_rs(intRecordset).Bookmark
        End Get
        Set(ByVal RecordBookmarkArray As [Array])
            ' Assigning a bookmark makes that record current.
            dao_rs(intRecordset).Bookmark = RecordBookmarkArray
        End Set
    End Property

    ''' <summary>
    '''  get current Field-Collection in current Recordset
    ''' </summary>
    ''' <param name="intRecordset">index of Recordset</param>
    ''' <returns>collection of Fields</returns>
    Public ReadOnly Property Recordset_Fields(ByVal intRecordset As Integer) As List(Of Models.dbTableDef)
        Get
            Dim dao_field As DAO.Field
            Dim listItems As New List(Of Models.dbTableDef)
            For Each dao_field In dao_rs(intRecordset).Fields

                ' Name, Type and Size are copied into each entry.
                Dim l_item As New Models.dbTableDef(dao_field.Name)
                l_item.Type = dao_field.Type
                l_item.Size = dao_field.Size

                listItems.Add(l_item)
            Next
            Return listItems
        End Get
    End Property

    ''' <summary>
    '''  get current Field-Collection in current Recordset
    ''' </summary>
    ''' <param name="intRecordset">index of Recordset</param>
    ''' <returns>collection of Fields</returns>
    Public ReadOnly Property Recordset_Fields2(ByVal intRecordset As Integer) As Fields
        Get
            Return dao_rs(intRecordset).Fields
        End Get
    End Property

    ''' <summary>
    ''' get the appropriate FieldSize of a Field
    ''' </summary>
    ''' <param name="intRecordset">index of Recordset</param>
    ''' <param name="strField">name of the Field</param>
    Public ReadOnly Property Recordset_Fields_FieldSize(ByVal intRecordset As Integer, ByVal strField As String) As Integer
        Get
            ' FieldSize refers to the data of the current record in memo and long binary fields.
            Return dao_rs(intRecordset).Fields(strField).FieldSize
        End Get
    End Property
    ''' <summary>
    ''' get the appropriate Size of a Field
    ''' </summary>
    ''' <param name="intRecordset">index of Recordset</param>
    ''' <param name="strField">name of the Field</param>
    Public Property Recordset_Fields_Size(ByVal intRecordset As Integer, ByVal strField As String) As Integer
        Get
            Return dao_rs(intRecordset).Fields(strField).Size
        End Get
        Set(ByVal intSize As Integer)
            dao_rs(intRecordset).Fields(strField).Size = intSize
        End Set
    End Property


    ''' <summary>
    ''' get the TypeEnum of the Field
    ''' </summary>
    ''' <param name="intRecordset">index of Recordset</param>
    ''' <param name="strField">name of the Field</param>
    ''' <returns>type of field</returns>
    Public ReadOnly Property Recordset_Fields_Type(ByVal intRecordset As Integer, ByVal strField As String) As Short
        Get
            Return dao_rs(intRecordset).Fields(strField).Type
        End Get
    End Property

    ''' <summary>
    ''' get the Value of the Field
    ''' </summary>
    ''' <param name="intRecordset">index of Recordset</param>
    ''' <param name="strField">name of the Field</param>
    ''' <returns></returns>
    Public Function Recordset_Field_GetValue(ByVal intRecordset As Integer, ByVal strField As String) As Object
        Try
            ' A database Null arrives as DBNull.Value. Nothing is returned only after a failed
            ' read, which is logged and not rethrown.
            Return dao_rs(intRecordset).Fields(strField).Value
        Catch e As Exception
            _myEventlog.WriteEntry(e.Message, EventLogEntryType.Warning, 1, Nothing, Nothing, Nothing)
            _myFilelog.Append(e.Message, EventLogEntryType.Warning, 1)
            _myMessagelog.Show(e.Message, EventLogEntryType.Warning, 1)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' put some values in a Field
    ''' </summary>
    ''' <param name="intRecordset">index of Recordset</param>
    ''' <param name="strField">name of the Field</param>
    ''' <param name="objValue">value of the Field</param>
    ''' <returns></returns>
    Public Function Recordset_Field_SetValue(ByVal intRecordset As Integer, ByVal strField As String, ByRef objValue As Object) As Boolean
        Try
            dao_rs(intRecordset).Fields(strField).Value = objValue
            Return True
        Catch e As Exception
            _myEventlog.WriteEntry(e.Message, EventLogEntryType.Warning, 1, Nothing, Nothing, Nothing)
            _myFilelog.Append(e.Message, EventLogEntryType.Warning, 1)
            _myMessagelog.Show(e.Message, EventLogEntryType.Warning, 1)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' look up a records in dynaset matching the criteria and save the position in the Recordset
    ''' </summary>
    ''' <param name="intRecordset">index of Recordset</param>
    ''' <param name="strComparison">comparison string</param>
    ''' <param name="objKey1">key 1 for search in index</param>
    ''' <param name="objKey2">key 2 for search in index</param>
    ''' <param name="objKey3">key 3 for search in index</param>
    ''' <param name="objKey4">key 4 for search in index</param>
    ''' <param name="objKey5">key 5 for search in index</param>
    ''' <param name="objKey6">key 6 for search in index</param>
    ''' <param name="objKey7">key 7 for search in index</param>
    ''' <param name="objKey8">key 8 for search in index</param>
    ''' <param name="objKey9">key 9 for search in index</param>
    ''' <param name="objKey10">key 10 for search in index</param>
    ''' <param name="objKey11">key 11 for search in index</param>
    ''' <param name="objKey12">key 12 for search in index</param>
    ''' <param name="objKey13">key 13 for search in index</param>
    Public Sub Seek_Recordset(ByVal intRecordset As Integer, ByVal strComparison As String, ByVal objKey1 As Object, Optional ByVal objKey2 As Object = Nothing, Optional ByVal objKey3 As Object = Nothing, Optional ByVal objKey4 As Object = Nothing, Optional ByVal objKey5 As Object = Nothing, Optional ByVal objKey6 As Object = Nothing, Optional ByVal objKey7 As Object = Nothing, Optional ByVal objKey8 As Object = Nothing, Optional ByVal objKey9 As Object = Nothing, Optional ByVal objKey10 As Object = Nothing, Optional ByVal objKey11 As Object = Nothing, Optional ByVal objKey12 As Object = Nothing, Optional ByVal objKey13 As Object = Nothing)
        Try
            ' A .NET Long is marshalled as a 64-bit variant, so the first key is narrowed to a
            ' 32-bit Integer first. Only objKey1 is converted. A value outside the Integer range
            ' raises OverflowException, which is logged and rethrown.
            If TypeOf objKey1 Is Long Then objKey1 = CInt(objKey1)
            ' Unused keys are passed as Type.Missing so Seek sees them as omitted rather than as
            ' Null key values. Seek needs a table-type recordset with Recordset_Index set. The
            ' outcome is read through Recordset_NoMatch.
            If objKey2 Is Nothing Then objKey2 = Type.Missing
            If objKey3 Is Nothing Then objKey3 = Type.Missing
            If objKey4 Is Nothing Then objKey4 = Type.Missing
            If objKey5 Is Nothing Then objKey5 = Type.Missing
            If objKey6 Is Nothing Then objKey6 = Type.Missing
            If objKey7 Is Nothing Then objKey7 = Type.Missing
            If objKey8 Is Nothing Then objKey8 = Type.Missing
            If objKey9 Is Nothing Then objKey9 = Type.Missing
            If objKey10 Is Nothing Then objKey10 = Type.Missing
            If objKey11 Is Nothing Then objKey11 = Type.Missing
            If objKey12 Is Nothing Then objKey12 = Type.Missing
            If objKey13 Is Nothing Then objKey13 = Type.Missing
            dao_rs(intRecordset).Seek(strComparison, objKey1, objKey2, objKey3, objKey4, objKey5, objKey6, objKey7, objKey8, objKey9, objKey10, objKey11, objKey12, objKey13)
        Catch e As Exception
            _myEventlog.WriteEntry(e.Message, EventLogEntryType.Warning, 1, Nothing, Nothing, Nothing)
            _myFilelog.Append(e.Message, EventLogEntryType.Warning, 1)
            _myMessagelog.Show(e.Message, EventLogEntryType.Warning, 1)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' moves to the first record in the Recordset
    ''' </summary>
    ''' <param name="intRecordset">index of Recordset</param>
    Public Sub MoveFirst_Recordset(ByVal intRecordset As Integer)
        Try
            dao_rs(intRecordset).MoveFirst()
        Catch e As Exception
            _myEventlog.WriteEntry(e.Message, EventLogEntryType.Warning, 1, Nothing, Nothing, Nothing)
            _myFilelog.Append(e.Message, EventLogEntryType.Warning, 1)
            _myMessagelog.Show(e.Message, EventLogEntryType.Warning, 1)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' moves to the last record in the Recordset
    ''' </summary>
    ''' <param name="intRecordset">index of Recordset</param>
    Public Sub MoveLast_Recordset(ByVal intRecordset As Integer)
        Try
            dao_rs(intRecordset).MoveLast()
        Catch e As Exception
            _myEventlog.WriteEntry(e.Message, EventLogEntryType.Warning, 1, Nothing, Nothing, Nothing)
            _myFilelog.Append(e.Message, EventLogEntryType.Warning, 1)
            _myMessagelog.Show(e.Message, EventLogEntryType.Warning, 1)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' moves to the next record in the Recordset
    ''' </summary>
    ''' <param name="intRecordset">index of Recordset</param>
    Public Sub MoveNext_Recordset(ByVal intRecordset As Integer)
        Try
            dao_rs(intRecordset).MoveNext()
        Catch e As Exception
            _myEventlog.WriteEntry(e.Message, EventLogEntryType.Warning, 1, Nothing, Nothing, Nothing)
            _myFilelog.Append(e.Message, EventLogEntryType.Warning, 1)
            _myMessagelog.Show(e.Message, EventLogEntryType.Warning, 1)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' moves to the previous record in the Recordset
    ''' </summary>
    ''' <param name="intRecordset">index of Recordset</param>
    Public Sub MovePrevious_Recordset(ByVal intRecordset As Integer)
        Try
            dao_rs(intRecordset).MovePrevious()
        Catch e As Exception
            _myEventlog.WriteEntry(e.Message, EventLogEntryType.Warning, 1, Nothing, Nothing, Nothing)
            _myFilelog.Append(e.Message, EventLogEntryType.Warning, 1)
            _myMessagelog.Show(e.Message, EventLogEntryType.Warning, 1)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' finds the first item in the Recordset that matches criterria when data
    ''' </summary>
    ''' <param name="intRecordset">index of Recordset</param>
    ''' <param name="strCriterria">string values</param>
    Public Sub FindFirst_Recordset(ByVal intRecordset As Integer, ByVal strCriterria As String)
        Try
            ' Find methods do not work on table-type recordsets. The default type chosen by
            ' OpenRecordset can be table type, so open with an explicit dynaset or snapshot type
            ' before searching. The outcome is read through Recordset_NoMatch.
            dao_rs(intRecordset).FindFirst(strCriterria)
        Catch e As Exception
            _myEventlog.WriteEntry(e.Message, EventLogEntryType.Warning, 1, Nothing, Nothing, Nothing)
            _myFilelog.Append(e.Message, EventLogEntryType.Warning, 1)
            _myMessagelog.Show(e.Message, EventLogEntryType.Warning, 1)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' creates a new record for a table or updatable dynaset
    ''' </summary>
    ''' <param name="intRecordset">index of Recordset</param>
    Public Sub AddNew_Recordset(ByVal intRecordset As Integer)
        Try
            ' The new record is buffered until Update_Recordset. Set its fields with
            ' Recordset_Field_SetValue in between.
            dao_rs(intRecordset).AddNew()
        Catch e As Exception
            _myEventlog.WriteEntry(e.Message, EventLogEntryType.Warning, 1, Nothing, Nothing, Nothing)
            _myFilelog.Append(e.Message, EventLogEntryType.Warning, 1)
            _myMessagelog.Show(e.Message, EventLogEntryType.Warning, 1)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Edit a Record in the Recordest
    ''' </summary>
    ''' <param name="intRecordset">index of Recordset</param>
    Public Sub Edit_Recordset(ByVal intRecordset As Integer)
        Try
            ' Changes are buffered until Update_Recordset commits them.
            dao_rs(intRecordset).Edit()
        Catch e As Exception
            _myEventlog.WriteEntry(e.Message, EventLogEntryType.Warning, 1, Nothing, Nothing, Nothing)
            _myFilelog.Append(e.Message, EventLogEntryType.Warning, 1)
            _myMessagelog.Show(e.Message, EventLogEntryType.Warning, 1)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' display updateable state of the Recordset
    ''' </summary>
    ''' <param name="intRecordset">index of Recordset</param>
    ''' <returns>Recordset is updatable</returns>
    Public ReadOnly Property Recordset_Updatable(ByVal intRecordset As Integer) As Boolean
        Get
            Return dao_rs(intRecordset).Updatable
        End Get
    End Property

    ''' <summary>
    ''' Updates the "saved" (not-current) record in an open Recordset An intUpdateType-Enumeration value
    ''' </summary>
    ''' <param name="intRecordset">index of Recordset</param>
    ''' <returns></returns>
    Public Sub Update_Recordset(ByVal intRecordset As Integer, Optional ByVal intUpdateType As Integer = 1, Optional ByVal blnForce As Boolean = False)
        Try
            dao_rs(intRecordset).Update(intUpdateType, blnForce)
        Catch e As Exception
            _myEventlog.WriteEntry(e.Message, EventLogEntryType.Warning, 1, Nothing, Nothing, Nothing)
            _myFilelog.Append(e.Message, EventLogEntryType.Warning, 1)
            _myMessagelog.Show(e.Message, EventLogEntryType.Warning, 1)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Cancels the pending AddNew or Edit of the Recordset
    ''' </summary>
    ''' <param name="intRecordset">index of Recordset</param>
    Public Sub CancelUpdate_Recordset(ByVal intRecordset As Integer)
        Try
            dao_rs(intRecordset).CancelUpdate()
        Catch e As Exception
            _myEventlog.WriteEntry(e.Message, EventLogEntryType.Warning, 1, Nothing, Nothing, Nothing)
            _myFilelog.Append(e.Message, EventLogEntryType.Warning, 1)
            _myMessagelog.Show(e.Message, EventLogEntryType.Warning, 1)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' delete current record from the Recordset
    ''' </summary>
    ''' <param name="intRecordset">index of Recordset</param>
    Public Sub Delete_Recordset(ByVal intRecordset As Integer)
        Try
            ' The deleted record stays current until a move, so move before reading fields again.
            dao_rs(intRecordset).Delete()
        Catch e As Exception
            _myEventlog.WriteEntry(e.Message, EventLogEntryType.Warning, 1, Nothing, Nothing, Nothing)
            _myFilelog.Append(e.Message, EventLogEntryType.Warning, 1)
            _myMessagelog.Show(e.Message, EventLogEntryType.Warning, 1)
            Throw
        End Try
    End Sub

#End Region


    Private Sub ReleaseObject(Of T)(ByRef o As T, Optional ByVal force As Boolean = False)
        ' Passing the argument ByRef lets the caller's variable or array slot be set to Nothing.
        ' Empty-slot checks elsewhere rely on that.
        If o IsNot Nothing Then
            ' Objects that are not COM objects are only cleared, not released.
            If System.Runtime.InteropServices.Marshal.IsComObject(o) Then
                ' FinalReleaseComObject drops every reference the runtime wrapper holds, so other
                ' .NET references to the same object stop working. The default only decrements the
                ' count by one.
                If force Then
                    System.Runtime.InteropServices.Marshal.FinalReleaseComObject(o)
                Else
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(o)
                End If
            End If
            o = Nothing
        End If
    End Sub
End Class
