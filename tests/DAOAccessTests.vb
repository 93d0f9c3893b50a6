Imports System.IO
Imports Xunit
Imports DAO = Microsoft.Office.Interop.Access.Dao

' The engine's Errors and GlobB's giDAO are shared by the whole process: tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives DAOAccess against real database files, building each sample through CreateSample and
''' checking both return values and the shared Errors state.
''' </summary>
Public Class DAOAccessTests

    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own folder and its own
    ''' files.
    ''' </summary>
    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "dao" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _dao As New DAOAccess

    Public Sub New()
        Directory.CreateDirectory(_folder)
    End Sub

    Private Function DbPath(name As String) As String
        Return Path.Combine(_folder, name)
    End Function

    ''' <summary>
    ''' Database 0 in workspace 0 with table T: ID (Long, primary index), AName (Text 20), BNum, with
    ''' a Description on the table and on AName, and three records.
    ''' </summary>
    Private Sub CreateSample()
        ' The workspace must exist before the database in it, and fields and the index attach to
        ' the pending table before Append_TableDefs; only after that can CreateProperty and
        ' TableDefs_Fields find T by name.
        _dao.CreateWorkspace(0, "W", "admin", "")
        ' Later opens and compacts of this file pass the same ";pwd=x".
        _dao.CreateDatabase(0, 0, DbPath("a.db"), ";pwd=x")
        _dao.CreateTableDef(0, "T")
        ' SetField selects the new field that Fields_AllowZeroLength and Append_Fields then act
        ' on, and SetIndex below works the same way for the index.
        _dao.SetField(_dao.CreateField("ID", DAO.DataTypeEnum.dbLong))
        _dao.Append_Fields()
        _dao.SetField(_dao.CreateField("AName", DAO.DataTypeEnum.dbText, 20))
        _dao.Fields_AllowZeroLength = True
        _dao.Append_Fields()
        _dao.SetField(_dao.CreateField("BNum", DAO.DataTypeEnum.dbDouble))
        _dao.Append_Fields()
        _dao.SetIndex(_dao.CreateIndex("PrimaryKey"))
        _dao.Indexes_Primary = True
        _dao.CreateIndexField("ID")
        _dao.Append_IndexFields()
        _dao.Append_Indexes()
        _dao.Append_TableDefs(0)
        _dao.CreateProperty(0, "T", "Description", DAO.DataTypeEnum.dbText, "sample")
        _dao.Append_Properties(0, "T")
        Dim name As DAO.Field = _dao.TableDefs_Fields(0, "T")("AName")
        name.Properties.Append(name.CreateProperty("Description", DAO.DataTypeEnum.dbText, "a name"))
        ' IDs go in as 2, 1, 3, so index order differs from insertion order, and ID 3 has a Null
        ' BNum.
        _dao.Execute_Database(0, "INSERT INTO T (ID, AName, BNum) VALUES (2, 'two', 2.5), (1, 'one', 1.5), (3, 'three', NULL)")
    End Sub

    <Fact>
    Public Sub WorkspacesDatabasesAndTransactions()
        CreateSample()
        ' The rollback keeps all three rows, and the committed delete of ID 3 leaves two, which
        ' the count on the compacted copy shows.
        _dao.BeginTrans_Workspace(0)
        _dao.Execute_Database(0, "DELETE FROM T")
        _dao.Rollback_Workspace(0)
        _dao.BeginTrans_Workspace(0)
        _dao.Execute_Database(0, "DELETE FROM T WHERE ID = 3")
        _dao.CommitTrans_Workspace(0)
        ' CommitTrans with no open transaction throws and leaves exactly one entry in Errors.
        Assert.Throws(Of Runtime.InteropServices.COMException)(Sub() _dao.CommitTrans_Workspace(0))
        Assert.Equal(3034, _dao.Errors_Number)
        Assert.Equal(1, CInt(_dao.Errors_Count))
        _dao.Close_Database(0)
        Assert.Null(_dao.Database_Name(0))

        ' The second compact throws because b.db now exists.
        _dao.CompactDatabase(DbPath("a.db"), DbPath("b.db"), Nothing, Nothing, ";pwd=x")
        Assert.Throws(Of Runtime.InteropServices.COMException)(Sub() _dao.CompactDatabase(DbPath("a.db"), DbPath("b.db"), Nothing, Nothing, ";pwd=x"))
        ' Workspace slot 1 was never created, so opening into it makes one, named W1.
        Assert.True(_dao.OpenDatabase(1, 1, DbPath("b.db"), False, False, ";pwd=x", "", "admin", ""))
        Assert.Equal("W1", _dao.Workspace_Name(1))
        _dao.OpenRecordset(5, 1, "T")
        Assert.Equal(2, _dao.Recordset_RecordCount(5))
        ' Closing the workspace also releases database 1 and recordset 5, so both names read back
        ' as Nothing.
        _dao.Close_Workspace(1)
        Assert.Null(_dao.Database_Name(1))
        Assert.Null(_dao.Recordset_Name(5))
        ' The read-only flag is set this time, so the DELETE throws.
        Assert.True(_dao.OpenDatabase(1, 1, DbPath("b.db"), False, True, Nothing, "", "admin", ""))
        Assert.Throws(Of Runtime.InteropServices.COMException)(Sub() _dao.Execute_Database(1, "DELETE FROM T"))

        _dao.SystemDB = DbPath("system.mdw")
        Assert.Equal(DbPath("system.mdw"), _dao.SystemDB)
    End Sub

    <Fact>
    Public Sub OpeningAMissingDatabaseIsLoggedAndFalse()
        ' A missing file makes OpenDatabase return False rather than throw, and the path is
        ' written to the log.
        Dim logged As New LoggedDAOAccess(DbPath("dao.log"))
        Assert.False(logged.OpenDatabase(0, 0, DbPath("missing.db"), False, False, Nothing, "", "admin", ""))
        Assert.Contains("missing.db", File.ReadAllText(DbPath("dao.log")))
    End Sub

    <Fact>
    Public Sub DefinitionsAreStoredAndCopied()
        CreateSample()
        Assert.Equal({"T"}, _dao.Database_TableDefs(0).Select(Function(t) t.Name).ToArray())
        Assert.Equal(CShort(DAO.DataTypeEnum.dbText), _dao.TableDefs_Fields_Type(0, "T", "AName"))
        Assert.Equal(20, _dao.TableDefs_Fields_Size(0, "T", "AName"))
        Assert.True(_dao.TableDefs_Fields_AllowZeroLength(0, "T", "AName"))
        Assert.Equal("ID", _dao.TableDefs_Indexes_Fields(0, "T", "PrimaryKey")(0).Name)
        Assert.True(_dao.TableDefs_Indexes(0, "T")("PrimaryKey").Primary)
        Assert.Equal("sample", _dao.TableDefs_Property_GetValue(0, "T", "Description"))
        ' The copy below carries this changed value, not the original one.
        Assert.True(_dao.TableDefs_Property_SetValue(0, "T", "Description", "changed"))

        _dao.CreateDatabase(1, 0, DbPath("copy.db"), "")
        ' CopyFrom brings field sizes, indexes, table properties and field properties into C.
        Assert.True(_dao.CreateTableDef_CopyFrom(1, "C", 0, "T"))
        Assert.Equal(20, _dao.TableDefs_Fields_Size(1, "C", "AName"))
        Assert.True(_dao.TableDefs_Indexes(1, "C")("PrimaryKey").Primary)
        Assert.Equal("changed", _dao.TableDefs_Property_GetValue(1, "C", "Description"))
        Assert.Equal("a name", _dao.TableDefs_Fields(1, "C")("AName").Properties("Description").Value)

        ' D gets an ID field first so that T's PrimaryKey, which indexes ID, can be copied onto
        ' it.
        _dao.CreateTableDef(1, "D")
        _dao.SetField(_dao.CreateField("ID", DAO.DataTypeEnum.dbLong))
        _dao.Append_Fields()
        _dao.Append_TableDefs(1)
        Assert.True(_dao.CreateIndex_CopyFrom(1, "D", 0, "T"))
        Assert.Equal("ID", _dao.TableDefs_Indexes_Fields(1, "D", "PrimaryKey")(0).Name)

        ' Afterwards C has no indexes and two fields, and looking up its Description throws.
        _dao.Delete_Indexes(1, "C", "PrimaryKey")
        _dao.Delete_Fields(1, "C", "BNum")
        _dao.Delete_Properties(1, "C", "Description")
        Assert.Equal(0, CInt(_dao.TableDefs_Indexes(1, "C").Count))
        Assert.Equal(2, CInt(_dao.TableDefs_Fields(1, "C").Count))
        Assert.Throws(Of Runtime.InteropServices.COMException)(Function() _dao.TableDefs_Property_GetValue(1, "C", "Description"))
        ' The field Description survives the rename to E.
        _dao.TableDefs_Name(1, "C") = "E"
        _dao.Refresh_TableDefs(1)
        _dao.Delete_TableDef(1, "D")
        Assert.Equal({"E"}, _dao.TableDefs(1).Select(Function(t) t.Name).ToArray())
        Assert.Equal("a name", _dao.TableDefs_Fields(1, "E")("AName").Properties("Description").Value)
    End Sub

    <Fact>
    Public Sub QueriesAreViews()
        CreateSample()
        ' BNum > 1 matches IDs 2 and 1, while ID 3's Null BNum fails the comparison, so the count
        ' is 2.
        Assert.True(_dao.CreateQueryDef(0, "Q", "SELECT * FROM T WHERE BNum > 1"))
        Assert.True(_dao.Exists_QueryDef(0, "Q"))
        Assert.Equal(2, _dao.QueryDefs_RecordCount(0, "Q"))
        _dao.CreateQueryDef(0, "All", "SELECT * FROM T")
        Assert.Equal(3, _dao.QueryDefs_RecordCount(0, "All"))
        _dao.CreateQueryDef(0, "None", "SELECT * FROM T WHERE BNum < 0")
        Assert.Equal(0, _dao.QueryDefs_RecordCount(0, "None"))
        _dao.Delete_QueryDef(0, "Q")
        Assert.False(_dao.Exists_QueryDef(0, "Q"))
    End Sub

    <Fact>
    Public Sub TableRecordsetSeeksOnItsIndexAndWrites()
        CreateSample()
        Assert.True(_dao.OpenRecordset(0, 0, "T"))
        Assert.Equal(CShort(DAO.RecordsetTypeEnum.dbOpenTable), _dao.Recordset_Type(0))
        Assert.Equal(3, _dao.Recordset_RecordCount(0))
        ' With PrimaryKey current, MoveFirst lands on ID 1 even though ID 2 was inserted first.
        _dao.Recordset_Index(0) = "PrimaryKey"
        _dao.MoveFirst_Recordset(0)
        Assert.Equal("one", _dao.Recordset_Field_GetValue(0, "AName"))
        ' '=' 3 finds ID 3, '<' 3 finds the nearest lower key, ID 2, and '>' 3 finds nothing and
        ' sets NoMatch.
        _dao.Seek_Recordset(0, "=", 3L)
        Assert.False(_dao.Recordset_NoMatch(0))
        Assert.Equal(DBNull.Value, _dao.Recordset_Field_GetValue(0, "BNum"))
        _dao.Seek_Recordset(0, "<", 3)
        Assert.Equal("two", _dao.Recordset_Field_GetValue(0, "AName"))
        _dao.Seek_Recordset(0, ">", 3)
        Assert.True(_dao.Recordset_NoMatch(0))

        ' After Update the current record stays on ID 2, so the new row is reached through
        ' LastModified.
        _dao.AddNew_Recordset(0)
        ' The string "0" is accepted for the Long ID and reads back as 0.
        _dao.Recordset_Field_SetValue(0, "ID", "0")
        _dao.Recordset_Field_SetValue(0, "AName", "zero")
        _dao.Update_Recordset(0)
        Assert.Equal("two", _dao.Recordset_Field_GetValue(0, "AName"))
        _dao.Recordset_Bookmark(0) = _dao.Recordset_LastModified(0)
        Assert.Equal(0, _dao.Recordset_Field_GetValue(0, "ID"))
        _dao.MovePrevious_Recordset(0)
        Assert.True(_dao.Recordset_BOF(0))
        ' ID 3 is edited and then deleted, so the count is 3 again: three rows, plus ID 0, minus
        ' ID 3.
        _dao.MoveLast_Recordset(0)
        _dao.Edit_Recordset(0)
        _dao.Recordset_Field_SetValue(0, "BNum", 9)
        _dao.Update_Recordset(0)
        _dao.Delete_Recordset(0)
        _dao.MoveNext_Recordset(0)
        Assert.True(_dao.Recordset_EOF(0))
        Assert.Equal(3, _dao.Recordset_RecordCount(0))
        Assert.True(_dao.Recordset_RecordExists(0))
        _dao.Close_Recordset(0)

        ' An empty snapshot is not updatable, yet its Fields still list the selected columns, with
        ' AName's size 20 taken from the table.
        _dao.OpenRecordset(1, 0, "SELECT ID, AName FROM T WHERE BNum < 0", DAO.RecordsetTypeEnum.dbOpenSnapshot)
        Assert.Equal(0, _dao.Recordset_RecordCount(1))
        Assert.False(_dao.Recordset_RecordExists(1))
        Assert.False(_dao.Recordset_Updatable(1))
        Assert.Equal({"ID", "AName"}, _dao.Recordset_Fields(1).Select(Function(f) f.Name).ToArray())
        Assert.Equal(20, _dao.Recordset_Fields(1)(1).Size)
    End Sub

    <Fact>
    Public Sub DynasetFindsByCriteriaAndChecksTheFields()
        CreateSample()
        ' A dynaset counts only the records reached so far: 1 after opening, and 2 once FindFirst
        ' moves to ID 2.
        _dao.OpenRecordset(0, 0, "SELECT * FROM T ORDER BY ID", DAO.RecordsetTypeEnum.dbOpenDynaset)
        Assert.True(_dao.Recordset_Updatable(0))
        Assert.Equal(1, _dao.Recordset_RecordCount(0))
        ' Of the rows starting with t, ID 2 has BNum 2.5 and ID 3 has Null, so only ID 2 matches.
        _dao.FindFirst_Recordset(0, "AName LIKE 't%' AND BNum > 2")
        Assert.False(_dao.Recordset_NoMatch(0))
        Assert.Equal(2, _dao.Recordset_Field_GetValue(0, "ID"))
        Assert.Equal(2, _dao.Recordset_RecordCount(0))
        _dao.FindFirst_Recordset(0, "ID = 7")
        Assert.True(_dao.Recordset_NoMatch(0))
        Assert.Equal(3, _dao.Recordset_Fields2(0).Count)

        ' Text too long for AName and a non-number for BNum each throw, and each sets its own
        ' Errors_Number.
        _dao.Edit_Recordset(0)
        Assert.Throws(Of Runtime.InteropServices.COMException)(Function() _dao.Recordset_Field_SetValue(0, "AName", New String("x"c, 21)))
        Assert.Equal(3163, _dao.Errors_Number)
        Assert.Throws(Of Runtime.InteropServices.COMException)(Function() _dao.Recordset_Field_SetValue(0, "BNum", "not a number"))
        Assert.Equal(3421, _dao.Errors_Number)
        ' Required is set on the table definition, so Update fails on a new record in the reopened
        ' recordset that has no BNum.
        _dao.TableDefs_Fields_Required(0, "T", "BNum") = True
        _dao.Close_Recordset(0)
        _dao.OpenRecordset(0, 0, "T")
        _dao.AddNew_Recordset(0)
        Assert.Throws(Of Runtime.InteropServices.COMException)(Sub() _dao.Update_Recordset(0))
        Assert.Equal(3314, _dao.Errors_Number)
        ' T opens as a table-type recordset, and FindFirst throws on it.
        Assert.Throws(Of Runtime.InteropServices.COMException)(Sub() _dao.FindFirst_Recordset(0, "ID = 1"))
    End Sub

    ''' <summary>
    ''' This subclass points the inherited _myFilelog at a file that the test can read back.
    ''' </summary>
    Private Class LoggedDAOAccess
        Inherits DAOAccess
        Public Sub New(logFile As String)
            _myFilelog.strLogFile = logFile
        End Sub
    End Class

End Class
