''' <summary>
''' Base of DAOAccess: the event log, log file and message log that every failure is written to.
''' </summary>
Public Class AccessManager
    Protected _myEventlog As New SkLog.SKEventLog
    Protected _myFilelog As New SkLog.SKFileLog
    Protected _myMessagelog As New SkLog.SKMessageLog
End Class
