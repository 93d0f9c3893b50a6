' Wraps the scripting FileSystemObject and FileVersionInfo behind one mode-string entry point, so
' callers can copy, move, delete, test, inspect and compare files by passing a mode name and up to
' two paths. Option Strict Off is needed because every FileSystemObject call is late-bound through
' an Object variable. Results come back in two ways: the Integer return (0 by default, -1 for a
' true test, or an error number) and, for the query modes, text written back into the ByRef path
' arguments. The File_Compare_ modes re-enter the same function with a more specific mode chosen
' by file extension.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic.Compatibility
Imports Microsoft.VisualBasic
Imports System
Imports System.IO
Imports System.Diagnostics

Namespace brabeVo
Partial Public Module ModuB

    ''' <summary>
    ''' Runs the operation named by strMode; strFile1 is the source path, and strFile2 is either the
    ''' target path or, in query modes, an output that overwrites the caller's variable.
    ''' </summary>
    Public Function FileSystemObject(ByVal strMode As String, ByRef strFile1 As String, ByRef strFile2 As String) As Integer
        ' Stays 0 for plain actions and false tests, so callers can only tell success from failure
        ' by a nonzero value set in the Catch block.
        Dim iRtn As Integer = 0

        Dim objSystemFile As Object = Nothing
        ' A fresh COM instance is made on every call, including each recursive call. It is created
        ' outside the Try, so if creation fails the exception goes to the caller with no message
        ' box.
        objSystemFile = CreateObject("Scripting.FileSystemObject")

        Dim objObj1 As Object = Nothing
        Dim objFile1 As Object = Nothing
        Dim objFile2 As Object = Nothing

        Try
            Select Case strMode
                Case "CopyFile"             'コピーする
                    objSystemFile.CopyFile(strFile1, strFile2)
                Case "CreateFolder"         'ディレクトリを作る
                    objSystemFile.CreateFolder(strFile1)
                Case "DeleteFile"           'ファイル削除
                    ' The second argument is the force flag, so read-only files are deleted too.
                    objSystemFile.DeleteFile(strFile1, True)
                Case "FileExists"
                    ' Under Option Strict Off the Boolean result is narrowed to Integer, giving -1
                    ' for True and 0 for False.
                    iRtn = objSystemFile.FileExists(strFile1)
                Case "FolderExists"
                    iRtn = objSystemFile.FolderExists(strFile1)
                Case "MoveFile"
                    objSystemFile.MoveFile(strFile1, strFile2)
                Case "MoveFolder"
                    objSystemFile.MoveFolder(strFile1, strFile2)
                Case "Name"
                    ' GetFile raises an error when the path is not an existing file, and that
                    ' error is handled by the Catch block below.
                    objObj1 = objSystemFile.GetFile(strFile1)
                    strFile2 = Convert.ToString(objObj1.Name)
                Case "ParentFolder"         '存在しているフォルダ名
                    objObj1 = objSystemFile.GetFile(strFile1)
                    strFile2 = Convert.ToString(objObj1.ParentFolder)
                Case "Path"
                    objObj1 = objSystemFile.GetFile(strFile1)
                    ' Both ByRef arguments are overwritten; for example, "C:\a\b.txt" leaves
                    ' strFile1 holding the parent folder and strFile2 holding "b.txt".
                    strFile1 = Convert.ToString(objObj1.ParentFolder)
                    strFile2 = Convert.ToString(objObj1.Name)
                Case "File_DateLastModified"
                    objObj1 = objSystemFile.GetFile(strFile1)
                    strFile2 = Convert.ToString(objObj1.DateLastModified)
                Case "Folder_DateLastModified"
                    objObj1 = objSystemFile.GetFolder(strFile1)
                    strFile2 = Convert.ToString(objObj1.DateLastModified)
                Case "File_Compare_Value"
                    ' The last four characters are lowercased, so "App.EXE" counts as an
                    ' executable. A path shorter than four characters is compared whole and falls
                    ' through to the date branch.
                    If LCase(Right(strFile1, 4)) = ".exe" Or LCase(Right(strFile1, 4)) = ".dll" Then
                        ' Executables and libraries report their product version text instead of a
                        ' timestamp, which matches how the File_Compare_ modes pick what to
                        ' compare.
                        Dim oFileVersionInfo As System.Diagnostics.FileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(strFile1)
                        strFile2 = Convert.ToString(oFileVersionInfo.ProductVersion)
                    Else
                        objFile1 = objSystemFile.GetFile(strFile1)
                        strFile2 = Convert.ToString(objFile1.DateLastModified)
                    End If
                ' Each File_Compare_ mode only dispatches. Any error inside the nested call is
                ' caught there, where the message is shown, and its error number comes back here
                ' as iRtn.
                Case "File_Compare_="
                    If LCase(Right(strFile1, 4)) = ".exe" Or LCase(Right(strFile1, 4)) = ".dll" Then
                        iRtn = FileSystemObject("File_VersionCompare_=", strFile1, strFile2)
                    Else
                        iRtn = FileSystemObject("File_DateLastCompare_=", strFile1, strFile2)
                    End If
                Case "File_Compare_<"
                    If LCase(Right(strFile1, 4)) = ".exe" Or LCase(Right(strFile1, 4)) = ".dll" Then
                        iRtn = FileSystemObject("File_VersionCompare_<", strFile1, strFile2)
                    Else
                        iRtn = FileSystemObject("File_DateLastCompare_<", strFile1, strFile2)
                    End If
                Case "File_Compare_>"
                    If LCase(Right(strFile1, 4)) = ".exe" Or LCase(Right(strFile1, 4)) = ".dll" Then
                        iRtn = FileSystemObject("File_VersionCompare_>", strFile1, strFile2)
                    Else
                        iRtn = FileSystemObject("File_DateLastCompare_>", strFile1, strFile2)
                    End If
                Case "File_Compare_<="
                    If LCase(Right(strFile1, 4)) = ".exe" Or LCase(Right(strFile1, 4)) = ".dll" Then
                        iRtn = FileSystemObject("File_VersionCompare_<=", strFile1, strFile2)
                    Else
                        iRtn = FileSystemObject("File_DateLastCompare_<=", strFile1, strFile2)
                    End If
                Case "File_Compare_>="
                    If LCase(Right(strFile1, 4)) = ".exe" Or LCase(Right(strFile1, 4)) = ".dll" Then
                        iRtn = FileSystemObject("File_VersionCompare_>=", strFile1, strFile2)
                    Else
                        iRtn = FileSystemObject("File_DateLastCompare_>=", strFile1, strFile2)
                    End If
                Case "File_DateLastCompare_="
                    ' Both paths must be existing files, because a failing GetFile lands in the
                    ' Catch block instead of giving a false result.
                    objFile1 = objSystemFile.GetFile(strFile1)
                    objFile2 = objSystemFile.GetFile(strFile2)
                    If objFile1.DateLastModified = objFile2.DateLastModified Then
                        ' -1 always gives -1, the same value as a Visual Basic True.
                        iRtn = -1
                    End If
                Case "File_DateLastCompare_<"
                    objFile1 = objSystemFile.GetFile(strFile1)
                    objFile2 = objSystemFile.GetFile(strFile2)
                    If objFile1.DateLastModified < objFile2.DateLastModified Then
                        iRtn = -1
                    End If
                Case "File_DateLastCompare_>"
                    objFile1 = objSystemFile.GetFile(strFile1)
                    objFile2 = objSystemFile.GetFile(strFile2)
                    If objFile1.DateLastModified > objFile2.DateLastModified Then
                        iRtn = -1
                    End If
                Case "File_DateLastCompare_<="
                    objFile1 = objSystemFile.GetFile(strFile1)
                    objFile2 = objSystemFile.GetFile(strFile2)
                    If objFile1.DateLastModified <= objFile2.DateLastModified Then
                        iRtn = -1
                    End If
                Case "File_DateLastCompare_>="
                    objFile1 = objSystemFile.GetFile(strFile1)
                    objFile2 = objSystemFile.GetFile(strFile2)
                    If objFile1.DateLastModified >= objFile2.DateLastModified Then
                        iRtn = -1
                    End If
                Case "File_VersionCompare_="
                    Dim oFileVersionInfo1 As System.Diagnostics.FileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(strFile1)
                    Dim oFileVersionInfo2 As System.Diagnostics.FileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(strFile2)
                    ' Both product versions go through FileVersionToString and are compared as
                    ' strings. Exit Select leaves iRtn at 0 when they differ.
                    If FileVersionToString(Convert.ToString(oFileVersionInfo1.ProductVersion)) <> FileVersionToString(Convert.ToString(oFileVersionInfo2.ProductVersion)) Then
                        Exit Select
                    End If
                    iRtn = -1
                Case "File_VersionCompare_<"
                    Dim oFileVersionInfo1 As System.Diagnostics.FileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(strFile1)
                    Dim oFileVersionInfo2 As System.Diagnostics.FileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(strFile2)
                    ' Each version mode tests the opposite condition and exits early; for "<", a
                    ' first version at or above the second returns 0, and otherwise the code falls
                    ' through to -1.
                    If FileVersionToString(Convert.ToString(oFileVersionInfo1.ProductVersion)) >= FileVersionToString(Convert.ToString(oFileVersionInfo2.ProductVersion)) Then
                        Exit Select
                    End If
                    iRtn = -1
                Case "File_VersionCompare_>"
                    Dim oFileVersionInfo1 As System.Diagnostics.FileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(strFile1)
                    Dim oFileVersionInfo2 As System.Diagnostics.FileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(strFile2)
                    If FileVersionToString(Convert.ToString(oFileVersionInfo1.ProductVersion)) <= FileVersionToString(Convert.ToString(oFileVersionInfo2.ProductVersion)) Then
                        Exit Select
                    End If
                    iRtn = -1
                Case "File_VersionCompare_<="
                    Dim oFileVersionInfo1 As System.Diagnostics.FileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(strFile1)
                    Dim oFileVersionInfo2 As System.Diagnostics.FileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(strFile2)
                    If FileVersionToString(Convert.ToString(oFileVersionInfo1.ProductVersion)) > FileVersionToString(Convert.ToString(oFileVersionInfo2.ProductVersion)) Then
                        Exit Select
                    End If
                    iRtn = -1
                Case "File_VersionCompare_>="
                    Dim oFileVersionInfo1 As System.Diagnostics.FileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(strFile1)
                    Dim oFileVersionInfo2 As System.Diagnostics.FileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(strFile2)
                    If FileVersionToString(Convert.ToString(oFileVersionInfo1.ProductVersion)) < FileVersionToString(Convert.ToString(oFileVersionInfo2.ProductVersion)) Then
                        Exit Select
                    End If
                    iRtn = -1
                Case Else
                    ' An unrecognised mode is passed to Program_Check, and if that returns
                    ' normally the function gives back 0.
                    Program_Check("予期しない select 文です。[ctumodu.bas] 14 (filesystemobject) strmode = " & strMode)
            End Select
        Catch ex As Exception
            ' Inside a Catch, Err is filled from the caught exception, so the caller gets that
            ' exception's error number, after a beep and a critical message box.
            iRtn = Err.Number
            Beep()
            MsgBox(Err.Description, vbCritical Or vbMsgBoxHelp, "確認")
        End Try

        ' A return of -1 means the test was true only in the test and compare modes. In action
        ' modes any nonzero value is an error number.
        Return iRtn
    End Function

End Module
End Namespace
