' Wraps a native device-key library behind shared methods that return a LockStarPkIfResult code
' instead of throwing. Every device operation takes one shared lock, initializes the library,
' makes a single call, and closes the library in a Finally block. Calls from different threads
' therefore never overlap, and no session stays open between calls. Device enumeration collects
' identifiers through a callback into a shared list, which is why that list is cleared and read
' only inside the lock. Admin passwords are checked for ASCII content and a 15-byte limit before a
' change is attempted.
Imports System.Runtime.InteropServices

Public Class LockStarPkIf
    Public Const ADMIN_PASSWORD_MAX_LENGTH As Integer = 15

    ''' <summary>
    ''' Serializes all library sessions and guards _workGuidList, so any new method that initializes
    ''' the library or enumerates devices should take this same lock.
    ''' </summary>
    Private Shared _lockObj As New Object()
    ''' <summary>
    ''' Scratch list filled by GetDevicesCallback during one enumeration; its contents mean
    ''' something only inside the lock that cleared it.
    ''' </summary>
    Private Shared _workGuidList As New List(Of Guid)

    ''' <summary>
    ''' Appends each reported device identifier to the scratch list without filtering, and returns
    ''' -1 for every device.
    ''' </summary>
    Private Shared Function GetDevicesCallback(ByRef pidDevice As Guid, param As Integer) As Short
        _workGuidList.Add(pidDevice)
        Return -1
    End Function

    Public Shared Function GetDevices(ByRef deviceList As List(Of Guid)) As LockStarPkIfResult
        ' If SKAPIInitialize returns zero, nothing else runs, and the caller gets this
        ' InitializeFailed value.
        Dim ret As LockStarPkIfResult = LockStarPkIfResult.InitializeFailed
        ' deviceList stays Nothing on every result other than Success.
        deviceList = Nothing
        SyncLock _lockObj
            _workGuidList.Clear()
            If Not LockStarApi.SKAPIInitialize() = 0 Then
                Try
                    If Not LockStarApi.SKAPIEnumDevices(AddressOf GetDevicesCallback, 0) = 0 Then
                        ' Copies the list so the caller's result is not emptied when the next
                        ' enumeration clears the shared list.
                        deviceList = _workGuidList.ToList
                        ret = LockStarPkIfResult.Success
                    Else
                        ret = LockStarPkIfResult.Failed
                    End If
                Catch ex As Exception
                    ret = LockStarPkIfResult.Failed
                Finally
                    LockStarApi.SKAPIClose()
                End Try
            End If
        End SyncLock
        Return ret
    End Function

    Public Shared Function Exists(ByVal searchDevice As Guid, ByRef isExist As Boolean) As LockStarPkIfResult
        Dim ret As LockStarPkIfResult = LockStarPkIfResult.InitializeFailed
        isExist = False
        SyncLock _lockObj
            _workGuidList.Clear()
            If Not LockStarApi.SKAPIInitialize() = 0 Then
                Try
                    If Not LockStarApi.SKAPIEnumDevices(AddressOf GetDevicesCallback, 0) = 0 Then
                        ' Membership is by Guid equality, so an absent device still gives Success
                        ' with isExist False; Failed means the enumeration itself did not succeed.
                        isExist = _workGuidList.Contains(searchDevice)
                        ret = LockStarPkIfResult.Success
                    Else
                        ret = LockStarPkIfResult.Failed
                    End If
                Catch ex As Exception
                    ret = LockStarPkIfResult.Failed
                Finally
                    LockStarApi.SKAPIClose()
                End Try
            End If
        End SyncLock
        Return ret
    End Function

    ''' <summary>
    ''' Compares each character's UTF-16 code against 127: 'A' (65) passes, while 'é' (233) makes
    ''' the method return False at once. An empty string returns True.
    ''' </summary>
    Public Shared Function IsAsciiString(input As String) As Boolean
        For Each c As Char In input
            If AscW(c) > 127 Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Returns Nothing for empty, non-ASCII or over-long input, otherwise the password as an ASCII
    ''' string.
    ''' </summary>
    Public Shared Function CheckAndConvertToAsciiAdminPassword(adminPassword As String, Optional encoding As Text.Encoding = Nothing) As String
        If String.IsNullOrEmpty(adminPassword) Then
            Return Nothing
        End If

        If Not IsAsciiString(adminPassword) Then
            Return Nothing
        End If

        If IsNothing(encoding) Then
            encoding = Text.Encoding.Default
        End If
        ' ASCII範囲のものとして解釈する
        Dim data As Byte() = encoding.GetBytes(adminPassword)
        Dim asciiEncoding As Text.Encoding = Text.Encoding.ASCII
        ' For ASCII text, the conversion leaves one byte per character whatever encoding was
        ' passed, so the limit counts characters. A 15-character password gives 15 bytes and is
        ' accepted; a 16-character one gives 16 bytes and is rejected.
        Dim ascii As Byte() = Text.Encoding.Convert(encoding, asciiEncoding, data)
        If ascii.Length > ADMIN_PASSWORD_MAX_LENGTH Then
            Return Nothing
        End If

        Return asciiEncoding.GetString(ascii)
    End Function

    Public Shared Function ChangeAdminPassword(ByVal pidDevice As Guid, ByVal oldPassword As String, ByVal newPasword As String, Optional encoding As Text.Encoding = Nothing) As LockStarPkIfResult
        ' Both passwords are only validated here, while the unconverted strings are what go to the
        ' native call. A rejected password returns InvalidArgument before the lock is taken.
        If IsNothing(CheckAndConvertToAsciiAdminPassword(oldPassword, encoding)) Then
            Return LockStarPkIfResult.InvalidArgument
        End If
        If IsNothing(CheckAndConvertToAsciiAdminPassword(newPasword, encoding)) Then
            Return LockStarPkIfResult.InvalidArgument
        End If
        Dim ret As LockStarPkIfResult = LockStarPkIfResult.InitializeFailed
        SyncLock _lockObj
            If Not LockStarApi.SKAPIInitialize() = 0 Then
                Try
                    If Not LockStarApi.SKAPIChangeAdminPassword(pidDevice, oldPassword, newPasword) = 0 Then
                        ret = LockStarPkIfResult.Success
                    Else
                        ret = LockStarPkIfResult.Failed
                    End If
                Catch ex As Exception
                    ret = LockStarPkIfResult.Failed
                Finally
                    LockStarApi.SKAPIClose()
                End Try
            End If
        End SyncLock
        Return ret
    End Function

    ''' <summary>
    ''' Unlike ChangeAdminPassword, this method does not validate adminPassword before handing it to
    ''' the library.
    ''' </summary>
    Public Shared Function ReadControlArea(ByRef pidDevice As Guid, adminPassword As String, ByRef readData As SKCONTROLDATA) As LockStarPkIfResult
        Dim ret As LockStarPkIfResult = LockStarPkIfResult.InitializeFailed
        SyncLock _lockObj
            If Not LockStarApi.SKAPIInitialize() = 0 Then
                Try
                    If Not LockStarApi.SKAPIGetControlData(pidDevice, adminPassword, readData) = 0 Then
                        ret = LockStarPkIfResult.Success
                    Else
                        ret = LockStarPkIfResult.Failed
                    End If
                Catch ex As Exception
                    ret = LockStarPkIfResult.Failed
                Finally
                    LockStarApi.SKAPIClose()
                End Try
            End If
        End SyncLock
        Return ret
    End Function

    Public Shared Function WriteControlArea(ByRef pidDevice As Guid, adminPassword As String, writeData As SKCONTROLDATA) As LockStarPkIfResult
        Dim ret As LockStarPkIfResult = LockStarPkIfResult.InitializeFailed
        SyncLock _lockObj
            If Not LockStarApi.SKAPIInitialize() = 0 Then
                Try
                    If Not LockStarApi.SKAPISetControlData(pidDevice, adminPassword, writeData) = 0 Then
                        ret = LockStarPkIfResult.Success
                    Else
                        ret = LockStarPkIfResult.Failed
                    End If
                Catch ex As Exception
                    ret = LockStarPkIfResult.Failed
                Finally
                    LockStarApi.SKAPIClose()
                End Try
            End If
        End SyncLock
        Return ret
    End Function

    Public Shared Function ReadUserArea(ByRef pidDevelop As Guid, ByVal readPassword As Integer, ByRef readData As Byte()) As LockStarPkIfResult
        Dim ret As LockStarPkIfResult = LockStarPkIfResult.InitializeFailed
        ' An upper bound of 63 gives a 64-byte buffer, the same size WriteUserArea requires.
        Dim data(63) As Byte
        SyncLock _lockObj
            If Not LockStarApi.SKAPIInitialize() = 0 Then
                Try
                    ' Passes the first element by reference, so the library receives the start of
                    ' the buffer rather than the array object.
                    If Not LockStarApi.SKAPIGetUserData(pidDevelop, readPassword, data(0)) = 0 Then
                        ret = LockStarPkIfResult.Success
                    Else
                        ret = LockStarPkIfResult.Failed
                    End If
                Catch ex As Exception
                    ret = LockStarPkIfResult.Failed
                Finally
                    LockStarApi.SKAPIClose()
                End Try
            End If
        End SyncLock
        ' The buffer is handed out only after the lock is released. readData is Nothing on any
        ' failure, including InitializeFailed.
        If ret = LockStarPkIfResult.Success Then
            readData = data
        Else
            readData = Nothing
        End If
        Return ret
    End Function

    Public Shared Function WriteUserArea(ByRef pidDevelop As Guid, ByVal writePassword As Integer, ByRef writeData As Byte()) As LockStarPkIfResult
        Dim ret As LockStarPkIfResult = LockStarPkIfResult.InitializeFailed
        ' The length check runs before the lock is taken, so a 63- or 65-byte array returns
        ' InvalidArgument without touching the library.
        If IsNothing(writeData) OrElse writeData.Length <> 64 Then
            Return LockStarPkIfResult.InvalidArgument
        End If
        SyncLock _lockObj
            If Not LockStarApi.SKAPIInitialize() = 0 Then
                Try
                    If Not LockStarApi.SKAPISetUserData(pidDevelop, writePassword, writeData(0)) = 0 Then
                        ret = LockStarPkIfResult.Success
                    Else
                        ret = LockStarPkIfResult.Failed
                    End If
                Catch ex As Exception
                    ret = LockStarPkIfResult.Failed
                Finally
                    LockStarApi.SKAPIClose()
                End Try
            End If
        End SyncLock
        Return ret
    End Function

End Class
