' Provides program-wide state and a procedural front end over the single DAOAccess instance in
' giDAO. Databases and recordsets are named by integer slot numbers, and each database and
' recordset member forwards that number to giDAO. Most wrappers turn failures into a return flag,
' a message box, or the shared Erc/Dsp/Msg convention rather than an exception, so callers must
' check results. Field reads and writes follow a convention keyed on the first letter of the field
' name to map empty values to and from DBNull. The module also holds login constants, shared work
' arrays, Win32 declarations and registry helpers that address keys by a root name taken from
' hKeyConstants.
Option Strict Off
Option Explicit On 
Imports Microsoft.VisualBasic.Compatibility
Imports System
Imports System.Runtime.InteropServices
Imports System.Data
Imports System.Data.OleDb
Imports System.Windows.Forms
Imports System.Windows
Imports Drawing = System.Drawing
Imports DAO = Microsoft.Office.Interop.Access.Dao
Imports Windows = System.Windows

Namespace brabeVo
Public Module GlobB
    Public Const Id As String = "CT"                     'パスワードブロック
    ''' <summary>
    ''' USERN and USERP are the user name and password that OpenDatabase hands to giDAO on every
    ''' open, together with MdwName.
    ''' </summary>
    Public Const USERN As String = "CTﾕｰｻﾞｰ"                                '//151019
    Public Const USERP As String = "<USER_PASSWORD>"                        '//151019
    Public Const IDP As String = "<ID_PASSWORD>"                            '//130418
    Public Const SYSP As String = "<SYS_PASSWORD>"
    Public Const LINKP As String = "<LINK_PASSWORD>"
    Public Const LOCKP As String = "<LOCK_PASSWORD>"
    Public Const DATAP As String = "<DATA_PASSWORD>"
    Public Const DATBP As String = "<DATB_PASSWORD>"                        '//1305215
    Public Const DATCP As String = "<DATC_PASSWORD>"
    Public Const DATDP As String = "<DATD_PASSWORD>"
    Public Const DATEP As String = "<DATE_PASSWORD>"
    Public Const DATFP As String = "<DATF_PASSWORD>"
    Public Const WORKP As String = "<WORK_PASSWORD>"

    Public Const DOWNP As String = "<DOWN_PASSWORD>"

    Public Const EHDOWNP As String = "<EHDOWN_PASSWORD>"
    ''' <summary>
    ''' These bounds size the work arrays below; Aw(Amx + 1) declares indices 0 to 100, so each
    ''' array holds 101 elements.
    ''' </summary>
    Public Const Amx As Integer = 99
    Public Const Cmx As Integer = 99
    Public Const Dmx As Integer = 99
    Public Const Imx As Integer = 99
    Public Const Lmx As Integer = 99
    Public Const Mmx As Integer = 99
    Public Const DUPDP As String = "<UPDATE_PASSWORD>"
    Public gProID As String = ""                                            '業務モード: "" or "02"
    Public gSysID As String = ""                                            '業務モード: "" or "02"
    Public gPro2C As String = ""   '//1210                                 '業務モード: "" or "02"
    Public App_Path As String = ""                                          '//151019
    Public Act_Path As String = ""                                          '//151019
    ''' <summary>
    ''' The one shared instance behind every database and recordset wrapper in this module, so any
    ''' state it keeps per slot is visible to all callers.
    ''' </summary>
    Public giDAO As New DAOAccess
    ''' <summary>
    ''' Declared with upper bound 256, so it holds 257 entries, indices 0 to 256.
    ''' </summary>
    Public Db(256) As System.Data.OleDb.OleDbConnection
    Public Rs(256) As DAO.Recordset                       '//1304101
    ''' <summary>
    ''' Whatever value this holds when OpenDatabase runs is passed to giDAO.OpenDatabase with the
    ''' user name and password.
    ''' </summary>
    Public MdwName As String = ""
    Public Const CSIDL_COMMON_APPDATA As Integer = &H23

    Public Aw(Amx + 1) As String
    Public Cw1(Cmx + 1) As Object
    Public Dw(Dmx + 1) As Date
    Public Iw(Imx + 1) As Object
    Public Lw(Lmx + 1) As Object
    Public Mw(Mmx + 1) As String

    Public gintPro As Integer = 0
    Public gintDownLoad As Integer = 0
    Public gintManifest As Integer = 0
    Public gintStart As Integer = 0
    Public gintProtocol As Integer = 0
    Public gintServerName As Integer = 0
    Public gstrIPAddress As String = ""


    Private Declare Function SHGetValue Lib "SHLWAPI.DLL" Alias "SHGetValueA" (ByVal hKey As Int32,
     <MarshalAs(UnmanagedType.VBByRefStr)> ByRef pszSubKey As String,
     <MarshalAs(UnmanagedType.VBByRefStr)> ByRef pszValue As String,
     ByRef pdwType As Int32,
     ByRef pvData As Object,
     ByRef pcbData As Int32) As Int32

    Private Declare Function SHSetValue Lib "SHLWAPI.DLL" Alias "SHSetValueA" (ByVal hKey As Int32,
     <MarshalAs(UnmanagedType.VBByRefStr)> ByRef pszSubKey As String,
     <MarshalAs(UnmanagedType.VBByRefStr)> ByRef pszValue As String,
     ByVal dwType As Int32,
     ByRef pvData As Object,
     ByVal cbData As Int32) As Int32


    Private Declare Function RegOpenKeyEx Lib "advapi32" Alias "RegOpenKeyExA" (ByVal hKey As Int32, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpSubKey As String, ByVal ulOptions As Int32, ByVal samDesired As Int32, ByRef phkResult As Int32) As Int32

    Private Declare Function SHEnumKeyEx Lib "SHLWAPI.DLL" Alias "SHEnumKeyExA" (ByVal hKey As Int32, ByVal dwIndex As Int32, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef pszName As String, ByRef pcchName As Int32) As Int32

    Private Declare Function RegCloseKey Lib "advapi32" Alias "RegCloseKey" (ByVal hKey As Int32) As Int32

    ''' <summary>
    ''' The A entry points take ANSI strings, and VBByRefStr passes each string by reference so the
    ''' API can read or write it in place.
    ''' </summary>
    Declare Function WritePrivateProfileString Lib "KERNEL32.DLL" Alias "WritePrivateProfileStringA" (<MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpAppName As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpKeyName As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpString As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpFileName As String) As Int32
    ''' <summary>
    ''' The API writes the result into lpReturnedString, so the caller must pass a string already at
    ''' least nSize characters long and trim it to the returned length.
    ''' </summary>
    Declare Function GetPrivateProfileString Lib "KERNEL32.DLL" Alias "GetPrivateProfileStringA" (<MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpAppName As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpKeyName As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpDefault As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpReturnedString As String, ByVal nSize As Int32, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpFileName As String) As Int32

    'ファイル作成の日時を変更するためのWIN32 API


    Public Structure FileTime
        ''' <summary>
        ''' The two halves are the low and high 32 bits of the 64-bit FILETIME count that the
        ''' file-time APIs below read and write.
        ''' </summary>
        Dim LowDateTime As Int32
        Dim HighDateTime As Int32
    End Structure
    Public Structure SystemTime
        Dim Year As Int32
        Dim Month As Int32
        Dim DayOfWeek As Int32
        Dim Day As Int32
        Dim Hour As Int32
        Dim Minute As Int32
        Dim Second As Int32
        Dim Milliseconds As Int32
    End Structure

    Private Const GENERIC_READ As Int32 = &H0
    Private Const GENERIC_WRITE As Int32 = &H40000000
    Private Const FILE_SHARE_READ As Int32 = &H1
    Private Const FILE_ATTRIBUTE_NORMAL As Int32 = &H80
    Private Const OPEN_EXISTING As Int32 = 3

    Private Declare Function CreateFile Lib "KERNEL32.DLL" Alias "CreateFileA" (<MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpFileName As String, ByVal dwDesiredAccess As Int32, ByVal dwShareMode As Int32, ByVal lpSecurityAttributes As Int32, ByVal dwCreationDisposition As Int32, ByVal dwFlagsAndAttributes As Int32, ByVal hTemplateFile As Int32) As Int32
    Private Declare Function CloseHandle Lib "KERNEL32.dll" (ByVal hObject As Int32) As Int32
    ''' <summary>
    ''' SetFileTime expects UTC file times, so a local time built with SystemTimeToFileTime must
    ''' pass through this conversion before SetFileTime.
    ''' </summary>
    Private Declare Function LocalFileTimeToFileTime Lib "KERNEL32.DLL" (ByRef lpLocalFileTime As FileTime, ByRef lpFileTime As FileTime) As Int32
    Private Declare Function SystemTimeToFileTime Lib "KERNEL32.DLL" (ByRef lpSystemTime As SystemTime, ByRef lpFileTime As FileTime) As Int32
    Private Declare Function SetFileTime Lib "KERNEL32.DLL" (ByVal cFile As Int32, ByRef lpCreationTime As FileTime, ByRef lpLastAccessTime As FileTime, ByRef lpLastWriteTime As FileTime) As Int32

    Public Enum RegTypeConstants
        REG_NONE = 0
        REG_SZ = 1
        REG_EXPAND_SZ = 2
        REG_BINARY = 3
        REG_DWORD = 4
        REG_DWORD_LITTLE_ENDIAN = 4
        REG_DWORD_BIG_ENDIAN = 5
        REG_LINK = 6
        REG_MULTI_SZ = 7
        REG_RESOURCE_LIST = 8
    End Enum

    ''' <summary>
    ''' RegGetValue and RegSetValue build the registry path from the member name via ToString, so
    ''' renaming a member changes the key path they address.
    ''' </summary>
    Public Enum hKeyConstants
        HKEY_CLASSES_ROOT = &H80000000
        HKEY_CURRENT_USER = &H80000001
        HKEY_LOCAL_MACHINE = &H80000002
        HKEY_USERS = &H80000003
        HKEY_PERFORMANCE_DATA = &H80000004
        HKEY_CURRENT_CONFIG = &H80000005
        HKEY_DYN_DATA = &H80000006
    End Enum

    ''' <summary>
    ''' Success is signalled only by returning without an exception; a False result from giDAO and
    ''' any other failure both reach the caller as exceptions.
    ''' </summary>
    Function OpenDatabase(ByVal intDatabase As Integer, ByVal intWorkspace As Integer, ByVal strDatabase As String, Optional ByVal objOptions As Boolean = False, Optional ByVal objReadOnly As Boolean = False, Optional ByVal objConnect As String = Nothing) As OleDbConnection

        Try

            If giDAO.OpenDatabase(intDatabase, intWorkspace, strDatabase, objOptions, objReadOnly, objConnect, MdwName, USERN, USERP) = True Then
            Else
                Throw New Exception(strDatabase & " OpenDatabase できません。")
            End If

        Catch ex As Exception
            Throw
        End Try

        ' No connection is handed back; after a successful open the database is reached through
        ' its intDatabase slot number.
        Return Nothing
    End Function


    ''' <summary>
    ''' Exceptions are swallowed, so closing a slot that was never opened or is already closed does
    ''' nothing visible.
    ''' </summary>
    Sub Close_Database(ByVal intDatabase As Integer)
        Try
            giDAO.Close_Database(intDatabase)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns False on any exception without a message, so the caller decides how to report a
    ''' failed query.
    ''' </summary>
    Public Function Execute_Database(ByVal intDatabase As Integer, ByRef strQuery As String, Optional ByVal objOptions As Object = Nothing) As Boolean

        Try
            giDAO.Execute_Database(intDatabase, strQuery, objOptions)
            Execute_Database = True
        Catch ex As Exception
            Execute_Database = False
        End Try

    End Function


    ''' <summary>
    ''' Shared error convention: Erc keeps the first nonzero error code, so with Erc already 5 a new
    ''' failure leaves it at 5, while Msg has each new description appended. A nonzero Dsp also
    ''' beeps and shows the accumulated Msg.
    ''' </summary>
    Public Sub Delete_Recordset(ByVal intRecordset As Integer,
                                Optional ByRef Erc As Integer = 0, Optional ByVal Dsp As Integer = 0, Optional ByRef Msg As String = "")
        Try
            giDAO.Delete_Recordset(intRecordset)
        Catch ex As Exception
            If Erc = 0 Then Erc = Err.Number
            Msg = Msg & Err.Description
            If Dsp <> 0 Then
                Beep()
                MsgBox(Msg, MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxHelp, "確認")
            End If
        End Try
    End Sub

    ReadOnly Property Database_TableDefs(ByVal intDatabase As Integer) As List(Of Models.dbTableDef)
        Get
            Return giDAO.Database_TableDefs(intDatabase)
        End Get
    End Property

    Public Sub Delete_TableDef(ByVal intDatabase As Integer, ByVal strTable As String)
        giDAO.Delete_TableDef(intDatabase, strTable)
    End Sub

    ''' <summary>
    ''' Failure shows a message box instead of throwing. The result is always Nothing, so the open
    ''' recordset is afterwards reached only through its intRecordset slot number.
    ''' </summary>
    Function OpenRecordset(ByVal intRecordset As Integer, ByVal intDatabase As Integer, ByVal strRecordset As String,
                           Optional ByVal objType As DAO.RecordsetTypeEnum = Nothing, Optional ByVal objOptions As Object = Nothing,
                           Optional ByVal objLockEdit As Integer = Nothing) As DAO.Recordset
        If giDAO.OpenRecordset(intRecordset, intDatabase, strRecordset, objType, objOptions, objLockEdit) = True Then
        Else
            MessageBox.Show(strRecordset & " OpenRecordset できません。", "確認", MessageBoxButtons.OK)
        End If
        Return Nothing
    End Function

    Sub Close_Recordset(ByVal intRecordset As Integer)

        giDAO.Close_Recordset(intRecordset)
    End Sub

    Property Recordset_Fields_Size(ByVal intRecordset As Integer, ByVal strField As String) As Integer
        Get
            Return giDAO.Recordset_Fields_Size(intRecordset, strField)
        End Get
        Set(value As Integer)

        End Set
    End Property
    ''' <summary>
    ''' The field name's first letter selects the null handling for both reading and writing;
    ''' strField must not be empty.
    ''' </summary>
    Property Recordset_Field_Value(ByVal intRecordset As Integer, ByVal strField As String, ByVal Optional blnSQL_DataSet As Boolean = False) As Object
        Get
            Recordset_Field_Value = giDAO.Recordset_Field_GetValue(intRecordset, strField)

            If IsDBNull(Recordset_Field_Value) Then
                ' For example, a DBNull read from a field named "AName" comes back as "", while a
                ' DBNull read from "IQty" stays DBNull.
                If (strField.StartsWith("A") Or strField.StartsWith("E") Or strField.StartsWith("M")) Then
                    Recordset_Field_Value = ""
                End If
            End If
        End Get
        Set(value As Object)
            ' Any exception in the setter is rethrown, so a failed write reaches the caller.
            Try

                ' Only the first character of the field name is inspected; prefixes outside the
                ' cases below are written unchanged.
                Select Case Microsoft.VisualBasic.Left(strField, 1)
                    ' Len(Nothing) is 0, so Nothing for an A or M field is stored as "" while
                    ' DBNull passes through unchanged.
                    Case "A", "M"
                        If Not IsDBNull(value) Then
                            If Len(value) = 0 Then
                                value = ""
                            End If
                        End If
                    ' Nothing becomes DBNull so the numeric column is stored as null instead of
                    ' receiving an empty object.
                    Case "I", "L", "C", "S"
                        If value Is Nothing Then
                            value = DBNull.Value
                        Else
                            If value Is DBNull.Value Then

                            Else
                                If Not IsNumeric(value) Then

                                End If
                            End If
                        End If
                    ' For example, "12" is written as given, while "abc" is stored as null.
                    Case "B"
                        If value Is Nothing Then
                            value = DBNull.Value
                        Else
                            If Not IsNumeric(value) Then
                                value = DBNull.Value
                            End If
                        End If
                    ' Date values and parseable date strings pass through unchanged.
                    Case "D"
                        If value Is Nothing Then
                            value = DBNull.Value
                        Else
                            If Not value Is DBNull.Value Then
                                If IsDate(value) Then
                                Else
                                    If IsNumeric(value) Then
                                        ' A number is a serial date, as in Access.
                                        value = Date.FromOADate(CDbl(value))
                                    Else
                                        ' A value that is neither a date nor a number, such as
                                        ' "xyz", is written as Date.MinValue instead of null.
                                        value = Date.MinValue
                                    End If
                                End If
                            End If
                        End If
                    ' Only Nothing is mapped to DBNull here; every other value, including an empty
                    ' string, is written as given.
                    Case "E"
                        If value Is Nothing Then
                            value = DBNull.Value
                        Else
                            If value Is DBNull.Value Then

                            End If
                        End If
                End Select

                ' The value written is the one produced by the prefix mapping above.
                giDAO.Recordset_Field_SetValue(intRecordset, strField, value)

            Catch ex As Exception
                Throw
            End Try
        End Set
    End Property

    ''' <summary>
    ''' The getter and setter both address the recordset by slot number only.
    ''' </summary>
    Property Recordset_Index(ByVal intRecordset As Integer, Optional ByVal intIndexField As Integer = Nothing) As String
        Get
            Return giDAO.Recordset_Index(intRecordset)
        End Get
        Set(value As String)
            giDAO.Recordset_Index(intRecordset) = value
        End Set
    End Property

    '''<summary>
    '''レコードセットの末尾チェック
    '''</summary>
    ReadOnly Property Recordset_EOF(ByVal intRecordset As Integer) As Boolean
        Get
            Return giDAO.Recordset_EOF(intRecordset)
        End Get
    End Property


    ReadOnly Property Recordset_NoMatch(ByVal intRecordset As Integer, Optional ByVal SQL_Dataset As Boolean = False) As Boolean
        Get
            ' Typically read right after Seek_Recordset to learn whether the key was found.
            Return giDAO.Recordset_NoMatch(intRecordset)
        End Get
    End Property


    ' MoveFirst 呼び出しのエラー処理を無効にし、
    ' エラーをトラップするためのコード
    ' MoveFirst メソッドを試行します。
    Public Function MoveFirst_Recordset(ByVal intRecordset As Integer) As Boolean
        MoveFirst_Recordset = False
        Try
            giDAO.MoveFirst_Recordset(intRecordset)
        Catch ex As Exception
            MoveFirst_Recordset = True
        End Try
    End Function

    ' MoveNext メソッドを試行します。
    Public Sub MoveNext_Recordset(ByVal intRecordset As Integer)
        ' Unlike MoveFirst and MoveLast, nothing is caught here, so a failed move propagates to
        ' the caller.
        giDAO.MoveNext_Recordset(intRecordset)
    End Sub

    Public Function MoveLast_Recordset(ByVal intRecordset As Integer) As Boolean
        MoveLast_Recordset = False
        Try
            giDAO.MoveLast_Recordset(intRecordset)
        Catch ex As Exception
            ' True again signals that the move threw.
            MoveLast_Recordset = True
        End Try
    End Function


    '''<summary>
    ''' Remarks
    ''' After you create a new Recordset object with the AddNew method
    ''' When you add a record to the database, 
    ''' //130722 Appending property available AddNew_Recordset()
    '''</summary>
    Public Sub AddNew_Recordset(ByVal intRecordset As Integer,
                                Optional ByRef Erc As Integer = 0, Optional ByVal Dsp As Integer = 0, Optional ByRef Msg As String = "")

        Try
            ' Pairs with Update_Recordset to save the new record or CancelUpdate_Recordset to
            ' discard it, with field values set through Recordset_Field_Value in between.
            giDAO.AddNew_Recordset(intRecordset)
        Catch ex As Exception
            If Erc = 0 Then Erc = Err.Number
            Msg = Msg & Err.Description
            If Dsp <> 0 Then
                Beep()
                MsgBox(Msg, MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxHelp, "確認")
            End If
        End Try

    End Sub

    '''<summary>
    ''' Remarks
    ''' To make changes in a record, 
    ''' the record must be the current record and the component of the Recordset object must be available for update. 
    ''' //121022 Use this method before making changes to an existing record in an editable Recordset object.
    ''' </summary>
    Public Sub Edit_Recordset(ByVal intRecordset As Integer,
                              Optional ByRef Erc As Integer = 0, Optional ByVal Dsp As Integer = 0, Optional ByRef Msg As String = "")
        Try
            ' Same Erc/Dsp/Msg reporting as AddNew_Recordset; field changes made after this call
            ' are saved only by Update_Recordset.
            giDAO.Edit_Recordset(intRecordset)
        Catch ex As Exception
            If Erc = 0 Then Erc = Err.Number
            Msg = Msg & Err.Description
            If Dsp <> 0 Then
                Beep()
                MsgBox(Msg, MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxHelp, "確認")
            End If
        End Try

    End Sub


    ReadOnly Property Recordset_Updatable(ByVal intRecordset As Integer) As Boolean
        Get
            Return giDAO.Recordset_Updatable(intRecordset)
        End Get
    End Property

    Public Sub Update_Recordset(ByVal intRecordset As Integer,
                                Optional ByRef Erc As Integer = 0, Optional ByVal Dsp As Integer = 0, Optional ByRef Msg As String = "")
        Try
            ' The update is attempted only when giDAO reports the recordset as updatable;
            ' otherwise Erc is set to -1 without a message box, even when Dsp is nonzero.
            If giDAO.Recordset_Updatable(intRecordset) = True Then
                giDAO.Update_Recordset(intRecordset, 1, False)
            Else
                ' This overwrites any earlier Erc, whereas the Catch branch keeps an earlier
                ' nonzero code.
                Erc = -1
            End If
        Catch ex As Exception
            If Erc = 0 Then Erc = Err.Number
            Msg = Msg & Err.Description
            If Dsp <> 0 Then
                Beep()
                MsgBox(Msg, MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxHelp, "確認")
            End If
        End Try
    End Sub

    '''<summary>
    ''' //121022 Use this method to cancel any changes made since the last call to 
    ''' //Update or 
    ''' the current record
    ''' //'Recordset' during an 'AddNew' or EDIT operation.
    '''</summary>
    Public Sub CancelUpdate_Recordset(ByVal intRecordset As Integer,
                                Optional ByRef Erc As Integer = 0, Optional ByVal Dsp As Integer = 0, Optional ByRef Msg As String = "")
        Try
            ' Same Erc/Dsp/Msg reporting as the other record operations.
            giDAO.CancelUpdate_Recordset(intRecordset)
        Catch ex As Exception
            If Erc = 0 Then Erc = Err.Number
            Msg = Msg & Err.Description
            If Dsp <> 0 Then
                Beep()
                MsgBox(Msg, MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxHelp, "確認")
            End If
        End Try
    End Sub

    ''' <summary>
    ''' The return value is always Nothing, and failure only shows a message box, so callers cannot
    ''' tell from the result whether the database was created.
    ''' </summary>
    Function CreateDatabase(ByVal intDatabase As Integer, ByVal intWorkspace As Integer, ByVal strDatabase As String, strConnect As String, Optional ByVal objOption As Object = Nothing) As Object

        CreateDatabase = Nothing
        If giDAO.CreateDatabase(intDatabase, intWorkspace, strDatabase, strConnect, objOption) = True Then
        Else
            MessageBox.Show(strDatabase & " CreateDatabase できません。", "確認", MessageBoxButtons.OK)
        End If

    End Function

    Public Function CreateTableDef_CopyFrom(ByVal intDatabase As Integer, ByVal strTable As String, ByVal intFromDatabase As Integer, ByVal strFromTable As String) As Boolean

        CreateTableDef_CopyFrom = False

        ' Returns True only when giDAO reports the copy succeeded; otherwise it shows the table
        ' name in a message box and returns False.
        If giDAO.CreateTableDef_CopyFrom(intDatabase, strTable, intFromDatabase, strFromTable) = True Then
            CreateTableDef_CopyFrom = True
        Else
            MessageBox.Show(strTable & " CreateTableDef_CopyFrom できません。", "確認", MessageBoxButtons.OK)
        End If

    End Function

    ReadOnly Property Database_Containers(ByVal intDatabase As Integer) As DAO.Containers
        Get
            Database_Containers = giDAO.Database_Containers(intDatabase)

        End Get
    End Property

    ''' <summary>
    ''' Up to 13 key values can be passed; keys left out are forwarded as Nothing.
    ''' </summary>
    Public Sub Seek_Recordset(ByVal intRecordset As Integer, ByVal strComparison As String, ByVal objKey1 As Object, Optional ByVal objKey2 As Object = Nothing, Optional ByVal objKey3 As Object = Nothing, Optional ByVal objKey4 As Object = Nothing, Optional ByVal objKey5 As Object = Nothing, Optional ByVal objKey6 As Object = Nothing, Optional ByVal objKey7 As Object = Nothing, Optional ByVal objKey8 As Object = Nothing, Optional ByVal objKey9 As Object = Nothing, Optional ByVal objKey10 As Object = Nothing, Optional ByVal objKey11 As Object = Nothing, Optional ByVal objKey12 As Object = Nothing, Optional ByVal objKey13 As Object = Nothing)
        giDAO.Seek_Recordset(intRecordset, strComparison, objKey1, objKey2, objKey3, objKey4, objKey5, objKey6, objKey7, objKey8, objKey9, objKey10, objKey11, objKey12, objKey13)
    End Sub

    Function SNull(ByVal Index As Integer, ByVal txt As String) As Object
        SNull = Nothing
        Try
            ' The getter already turns DBNull into "" for A, E and M fields, so for those fields
            ' the non-null branch below returns "".
            Dim expr As Object = Recordset_Field_Value(Index, txt)

            If IsDBNull(expr) Then
                Select Case Microsoft.VisualBasic.Left(txt, 1)
                    Case "A", "E", "M"
                        SNull = ""
                    Case "B", "C", "I", "L", "S", "O"
                        SNull = 0
                    Case "D"
                        ' A null D field yields today's date as a "yyyy/MM/dd" string, not a Date
                        ' value.
                        SNull = Today.ToString("yyyy/MM/dd")
                    Case "Y"
                        SNull = 0
                    Case Else
                        ' An unknown prefix shows a warning and leaves the result Nothing.
                        Program_Check("予期しない select 文です。[ctuglob.bas] 1 (snull) left$(txt, 1) = " & Microsoft.VisualBasic.Left(txt, 1))

                End Select

            Else
                SNull = expr
            End If
        Catch ex As Exception
            ' Any failure, such as a bad slot or field name, shows the error text and returns
            ' Nothing instead of throwing.
            Beep()
            MsgBox(Err.Description, MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxHelp, "確認")
            SNull = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Both accessors pass straight through to giDAO.SystemDB.
    ''' </summary>
    Property SystemDB() As String
        Get
            SystemDB = giDAO.SystemDB
        End Get
        Set(ByVal value As String)
            giDAO.SystemDB = value
        End Set
    End Property

    ''' <summary>
    ''' Shows strText as a warning box after a beep; SNull uses it to report unexpected field
    ''' prefixes.
    ''' </summary>
    Sub Program_Check(ByVal strText As String)
        Beep()
        MessageBox.Show(strText, "確認", MessageBoxButtons.OK, MessageBoxIcon.Warning)
    End Sub

    ''' <summary>
    ''' The path is the hKeyConstants member name joined to strSubKey, for example HKEY_CURRENT_USER
    ''' and Software\App give HKEY_CURRENT_USER\Software\App.
    ''' </summary>
    Function RegGetValue(ByVal lnghInKey As hKeyConstants, ByVal strSubKey As String,
		ByVal strValName As String,
		ByVal lngType As RegTypeConstants, ByVal varDefault As String) As String

        Try
            ' A missing value gives varDefault. A missing key gives Nothing. A non-string value such
            ' as a DWORD fails the DirectCast, shows the exception and returns Nothing.
            RegGetValue = DirectCast(Microsoft.Win32.Registry.GetValue(lnghInKey.ToString & "\" & strSubKey, strValName, varDefault), String)
        Catch ex As Exception
            MessageBox.Show(ex.ToString())
        End Try

    End Function

    ''' <summary>
    ''' Registry.SetValue creates the key if it is missing and stores a string as REG_SZ. Any
    ''' exception is shown to the user, and the function then returns its default value, False.
    ''' </summary>
    Function RegSetValue(ByVal lnghInKey As hKeyConstants, ByVal strSubKey As String, ByVal strValName As String, ByVal lngType As RegTypeConstants, ByVal varValue As String) As Boolean
        Try
            Microsoft.Win32.Registry.SetValue(lnghInKey.ToString & "\" & strSubKey, strValName, varValue)
            RegSetValue = True
        Catch ex As Exception
            MessageBox.Show(ex.ToString())
        End Try

    End Function
End Module
End Namespace
