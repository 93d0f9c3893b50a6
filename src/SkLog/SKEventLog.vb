' Wraps System.Diagnostics.EventLog to create, remove and write to event sources, and each method
' returns True on success and False on any exception instead of throwing. Every method fills
' missing arguments the same way: the source falls back to the assembly name from
' My.Application.Info, the log to Application and the machine to the local machine name.
' WriteEntry also prefixes each message with the name of the method that called it.
Imports System.ComponentModel
Imports System.Diagnostics

Namespace SkLog
<ComClass(SKEventLog.ClassId, SKEventLog.InterfaceId, SKEventLog.EventsId)> _
Public Class SKEventLog

#Region "COM GUIDs"
    Public Const ClassId As String = "7fa6366c-1d52-425d-bea1-1f2749529962"
    Public Const InterfaceId As String = "8df74855-8009-4f62-bcb0-99ae5ae42599"
    Public Const EventsId As String = "a075c4ea-f9d9-465a-b26e-0c5001779830"
#End Region

    Public Sub New()
        MyBase.New()
    End Sub

    Public Function CreateEventSource( _
        Optional ByVal strSourceName As String = Nothing, _
        Optional ByVal strLogName As String = Nothing, _
        Optional ByVal strMachineName As String = Nothing _
        ) As Boolean
        ' 本メソッドは既存のイベントソースでも呼ぶことができる。
        Try
            ' デフォルト解決
            If strSourceName = Nothing Then
                ' Comparing a String with = Nothing is also True for an empty string, so an empty
                ' argument gets the default too.
                strSourceName = My.Application.Info.AssemblyName
            End If
            If strLogName = Nothing Then
                strLogName = "Application"
            End If
            If strMachineName = Nothing Then
                strMachineName = System.Environment.MachineName
            End If
            ' 実行
            If EventLog.SourceExists(strSourceName, strMachineName) = False Then
                ' The source is created only when absent, so calling again for an existing source
                ' makes no change and still returns True.
                EventLog.CreateEventSource(New EventSourceCreationData(strSourceName, strLogName) With {.MachineName = strMachineName})
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function DeleteEventSource( _
        Optional ByVal strSourceName As String = Nothing, _
        Optional ByVal strMachineName As String = Nothing _
        ) As Boolean
        Try
            ' デフォルト解決
            If strSourceName = Nothing Then
                strSourceName = My.Application.Info.AssemblyName
            End If
            If strMachineName = Nothing Then
                strMachineName = System.Environment.MachineName
            End If
            ' 実行
            If EventLog.SourceExists(strSourceName, strMachineName) Then
                ' A missing source is not treated as an error, and the method still returns True.
                EventLog.DeleteEventSource(strSourceName, strMachineName)
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function WriteEntry( _
        ByVal strMessage As String, _
        Optional ByVal intType As EventLogEntryType = EventLogEntryType.Error, _
        Optional ByVal intEventID As Integer = 0, _
        Optional ByVal strSourceName As String = Nothing, _
        Optional ByVal strLogName As String = Nothing, _
        Optional ByVal strMachineName As String = Nothing _
        ) As Boolean
        Try
            ' デフォルト解決
            If strSourceName = Nothing Then
                strSourceName = My.Application.Info.AssemblyName
            End If
            If strLogName = Nothing Then
                strLogName = "Application"
            End If
            If strMachineName = Nothing Then
                strMachineName = System.Environment.MachineName
            End If
            ' EventLogインスタンス生成
            Using objEventLog As EventLog = New EventLog(strLogName, strMachineName, strSourceName)
                ' ログ書込
                If intEventID = 0 Then
                    ' StackFrame(1) is the method that called WriteEntry, so an entry from
                    ' CopyFile reads CopyFile/skfile: followed by the message. The entry type is
                    ' Error unless one is given, and SkFile always passes Information.
                    objEventLog.WriteEntry(New StackFrame(1).GetMethod().Name & "/" & strMessage, intType, 0)
                Else
                    objEventLog.WriteEntry(New StackFrame(1).GetMethod().Name & "/" & strMessage, intType, intEventID)
                End If
            End Using
            Return True
        Catch ex As Win32Exception
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
End Namespace
