Imports System.IO
Imports Xunit
Imports DAO = Microsoft.Office.Interop.Access.Dao

''' <summary>
''' Exercises the shared brabeVo.GlobB wrappers on one temp database per test, checking how they
''' coerce field values and how they report errors through ByRef codes and messages.
''' </summary>
Public Class GlobBTests

    ''' <summary>
    ''' xUnit makes one instance per test, so each test gets a fresh file.
    ''' </summary>
    Private ReadOnly _file As String = Path.Combine(Path.GetTempPath(), "globb" & Guid.NewGuid().ToString("N") & ".db")

    ''' <summary>
    ''' Database 10 with table G: I (Long, index IX), AText, BNum, DDate, MMemo, EText, all Null
    ''' but I in the one record; recordset 20 open on it as a table.
    ''' </summary>
    Shared Sub New()
        ' giDAO is shared by the whole process, so workspace 0 is made once for the class.
        brabeVo.GlobB.giDAO.CreateWorkspace(0, "", "admin", "")
    End Sub

    Public Sub New()
        ' Every test reuses database slot 10 and recordset slot 20, so each one ends by closing
        ' database 10.
        brabeVo.GlobB.CreateDatabase(10, 0, _file, "")
        brabeVo.GlobB.Execute_Database(10, "CREATE TABLE G (I LONG, AText TEXT(20), BNum DOUBLE, DDate DATETIME, MMemo MEMO, EText TEXT(10))")
        brabeVo.GlobB.Execute_Database(10, "CREATE INDEX IX ON G (I)")
        brabeVo.GlobB.Execute_Database(10, "INSERT INTO G (I) VALUES (1)")
        brabeVo.GlobB.OpenRecordset(20, 10, "G")
    End Sub

    <Fact>
    Public Sub FieldValuesFollowTheirPrefix()
        ' Null text and memo fields read back as "", while a Null Double stays DBNull; SNull gives
        ' 0 for a Null number and today's date as yyyy/MM/dd for a Null date.
        Assert.Equal("", brabeVo.GlobB.Recordset_Field_Value(20, "AText"))
        Assert.Equal("", brabeVo.GlobB.Recordset_Field_Value(20, "MMemo"))
        Assert.Equal(DBNull.Value, brabeVo.GlobB.Recordset_Field_Value(20, "BNum"))
        Assert.Equal(0, brabeVo.GlobB.SNull(20, "BNum"))
        Assert.Equal(Today.ToString("yyyy/MM/dd"), brabeVo.GlobB.SNull(20, "DDate"))
        Assert.Equal(1, brabeVo.GlobB.SNull(20, "I"))

        brabeVo.GlobB.Edit_Recordset(20)
        ' Bad values don't throw: text leaves the Double Null, and a non-date stores
        ' Date.MinValue.
        brabeVo.GlobB.Recordset_Field_Value(20, "BNum") = "abc"
        brabeVo.GlobB.Recordset_Field_Value(20, "DDate") = "not a date"
        brabeVo.GlobB.Recordset_Field_Value(20, "AText") = "x"
        brabeVo.GlobB.Update_Recordset(20)
        Assert.Equal(DBNull.Value, brabeVo.GlobB.Recordset_Field_Value(20, "BNum"))
        Assert.Equal(Date.MinValue, brabeVo.GlobB.Recordset_Field_Value(20, "DDate"))
        Assert.Equal("x", brabeVo.GlobB.Recordset_Field_Value(20, "AText"))
        ' Assigning a value outside Edit or AddNew throws.
        Assert.Throws(Of Runtime.InteropServices.COMException)(Sub() brabeVo.GlobB.Recordset_Field_Value(20, "AText") = "not in Edit")
        brabeVo.GlobB.Edit_Recordset(20)
        ' A number given to the date field is read as a day serial, which yields the date asserted
        ' below.
        brabeVo.GlobB.Recordset_Field_Value(20, "DDate") = 45000
        brabeVo.GlobB.Update_Recordset(20)
        Assert.Equal(#2023/03/15#, brabeVo.GlobB.Recordset_Field_Value(20, "DDate"))

        Dim erc As Integer = 0
        Dim msg As String = ""
        brabeVo.GlobB.Edit_Recordset(20)
        brabeVo.GlobB.Recordset_Field_Value(20, "AText") = "y"
        ' CancelUpdate drops the pending Edit, so AText is x again, and then drops the AddNew,
        ' leaving erc at 0.
        brabeVo.GlobB.CancelUpdate_Recordset(20, erc, 0, msg)
        Assert.Equal("x", brabeVo.GlobB.Recordset_Field_Value(20, "AText"))
        brabeVo.GlobB.AddNew_Recordset(20)
        brabeVo.GlobB.Recordset_Field_Value(20, "I") = 2
        brabeVo.GlobB.CancelUpdate_Recordset(20, erc, 0, msg)
        Assert.Equal(0, erc)
        ' With nothing pending, CancelUpdate sets erc and msg, and the record count stays 1.
        brabeVo.GlobB.CancelUpdate_Recordset(20, erc, 0, msg)
        Assert.Equal(1, brabeVo.GlobB.giDAO.Recordset_RecordCount(20))
        Assert.Equal(3020, erc)
        Assert.Equal("Update or CancelUpdate without AddNew or Edit.", msg)
        brabeVo.GlobB.Close_Database(10)
    End Sub

    <Fact>
    Public Sub MovesSeeksAndErrorCodes()
        brabeVo.GlobB.Recordset_Index(20) = "IX"
        brabeVo.GlobB.Seek_Recordset(20, "=", 1)
        Assert.False(brabeVo.GlobB.Recordset_NoMatch(20))
        ' The move wrappers return False when a record is current, and True once the only row is
        ' deleted and no rows remain.
        Assert.False(brabeVo.GlobB.MoveFirst_Recordset(20))
        brabeVo.GlobB.Delete_Recordset(20)
        brabeVo.GlobB.MoveNext_Recordset(20)
        Assert.True(brabeVo.GlobB.Recordset_EOF(20))
        Assert.True(brabeVo.GlobB.MoveFirst_Recordset(20))
        Assert.True(brabeVo.GlobB.MoveLast_Recordset(20))

        Dim erc As Integer = 0
        Dim msg As String = ""
        ' With no current record, Edit and Delete set erc and append their message to msg, so the
        ' second call doubles the text.
        brabeVo.GlobB.Edit_Recordset(20, erc, 0, msg)
        Assert.Equal(3021, erc)
        Assert.Equal("No current record.", msg)
        brabeVo.GlobB.Delete_Recordset(20, erc, 0, msg)
        Assert.Equal(3021, erc)
        Assert.Equal("No current record.No current record.", msg)

        brabeVo.GlobB.Close_Recordset(20)
        brabeVo.GlobB.OpenRecordset(21, 10, "SELECT * FROM G", DAO.RecordsetTypeEnum.dbOpenSnapshot)
        erc = 0
        ' A snapshot refuses AddNew, and the Update that follows sets erc to -1.
        brabeVo.GlobB.AddNew_Recordset(21, erc)
        Assert.Equal(3027, erc)
        brabeVo.GlobB.Update_Recordset(21, erc)
        Assert.Equal(-1, erc)
        brabeVo.GlobB.Close_Database(10)
    End Sub

    <Fact>
    Public Sub CopiesTablesAndKeepsSettings()
        Dim copy As String = Path.Combine(Path.GetTempPath(), "globb" & Guid.NewGuid().ToString("N") & ".db")
        brabeVo.GlobB.CreateDatabase(11, 0, copy, "")
        ' The copy brings all six fields, and index IX on I, into H.
        Assert.True(brabeVo.GlobB.CreateTableDef_CopyFrom(11, "H", 10, "G"))
        Assert.Equal({"H"}, brabeVo.GlobB.Database_TableDefs(11).Select(Function(t) t.Name).ToArray())
        Assert.Equal(6, CInt(brabeVo.GlobB.giDAO.TableDefs_Fields(11, "H").Count))
        Assert.Equal("I", brabeVo.GlobB.giDAO.TableDefs_Indexes_Fields(11, "H", "IX")(0).Name)
        brabeVo.GlobB.Delete_TableDef(11, "H")
        Assert.Empty(brabeVo.GlobB.Database_TableDefs(11))
        Assert.Equal(3, CInt(brabeVo.GlobB.Database_Containers(11).Count))
        brabeVo.GlobB.Close_Database(11)
        brabeVo.GlobB.Close_Database(10)

        ' Opening into workspace slot 1 names that workspace W1.
        brabeVo.GlobB.OpenDatabase(12, 1, copy)
        Assert.Equal(copy, brabeVo.GlobB.giDAO.Database_Name(12))
        Assert.Equal("W1", brabeVo.GlobB.giDAO.Workspace_Name(1))
        brabeVo.GlobB.Close_Database(12)
        Dim missing As String = copy & ".missing"
        ' A missing file throws a plain Exception whose message is the path followed by a fixed
        ' suffix.
        Assert.Equal(missing & " OpenDatabase できません。", Assert.Throws(Of Exception)(Function() brabeVo.GlobB.OpenDatabase(12, 1, missing)).Message)

        brabeVo.GlobB.SystemDB = "sys.mdw"
        Assert.Equal("sys.mdw", brabeVo.GlobB.SystemDB)
        ' The registry wrappers write and read a REG_SZ value under HKEY_CURRENT_USER, and a
        ' missing value name returns the supplied default.
        Assert.True(brabeVo.GlobB.RegSetValue(brabeVo.GlobB.hKeyConstants.HKEY_CURRENT_USER, "Software\SecurityTests", "Name", brabeVo.GlobB.RegTypeConstants.REG_SZ, "value"))
        Assert.Equal("value", brabeVo.GlobB.RegGetValue(brabeVo.GlobB.hKeyConstants.HKEY_CURRENT_USER, "Software\SecurityTests", "Name", brabeVo.GlobB.RegTypeConstants.REG_SZ, ""))
        Assert.Equal("既定", brabeVo.GlobB.RegGetValue(brabeVo.GlobB.hKeyConstants.HKEY_CURRENT_USER, "Software\SecurityTests", "Other", brabeVo.GlobB.RegTypeConstants.REG_SZ, "既定"))
    End Sub

End Class
