Imports System.Windows.Forms
Imports System.Runtime.InteropServices

Namespace SkLog
''' <summary>
''' メッセージLOGを出力する
''' </summary>
<ComClass(SKMessageLog.ClassId, SKMessageLog.InterfaceId, SKMessageLog.EventsId)> _
Public Class SKMessageLog

    ''' <summary>
    ''' COM identifiers for the ComClass attribute; they tie this class to its registered COM type.
    ''' </summary>
    Public Const ClassId As String = "510EE45E-B8C3-44E4-BEC6-DF70D17B7D21"
    Public Const InterfaceId As String = "E3E82D67-D4F0-4412-AFC6-251DBC6EE936"
    Public Const EventsId As String = "A4E66415-3BF3-4E7C-B79B-E7AA6DC1A1BB"

    ''' <summary>
    ''' Show is -1 so that a Visual Basic True converted to Integer equals it; any other nonzero
    ''' value does not match.
    ''' </summary>
    Public Enum ShowMessageBox As Integer
        Show = -1   'True
        NoMessage = 0

    End Enum

    ''' <summary>
    ''' Defaults to NoMessage (0), so Show displays nothing until a caller sets this property.
    ''' </summary>
    Public Property blnShowMessageBox As ShowMessageBox

    ''' <summary>
    ''' StackFrame(1) names the method that called Show. The title and error icon are the same
    ''' whatever intType is. An ID of 0 means no ID line in the box.
    ''' </summary>
    Public Function Show(ByVal strMessage As String, Optional ByVal intType As EventLogEntryType = EventLogEntryType.Error _
                            , Optional ByVal intMessageID As Int32 = 0) As Boolean
        Try
            If blnShowMessageBox = ShowMessageBox.Show Then
                If intMessageID = 0 Then
                    MessageBox.Show(DateTime.Now.ToString("HH:mm:ss") + vbNewLine + _
                                    New System.Diagnostics.StackFrame(1).GetMethod().Name & vbNewLine + _
                                    strMessage + vbNewLine, "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Else
                    MessageBox.Show(DateTime.Now.ToString("HH:mm:ss") + vbNewLine + _
                                  New System.Diagnostics.StackFrame(1).GetMethod().Name + vbNewLine + _
                                  strMessage + vbNewLine + _
                                  intMessageID.ToString, "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If

            End If
            ' Also returned when no box was requested, so True does not mean a box appeared.
            Return True
        Catch ex As Exception
            ' Any exception while building or showing the box is swallowed and reported as False.
            Return False
        End Try
    End Function



End Class
End Namespace
