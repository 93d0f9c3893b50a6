' Startup and record-keeping helpers that share one module. MainPro runs a protection-file check
' behind a named process lock and asks the user what to do when the lock cannot be taken.
' FileExist and DiskFreeSpace probe the file system. Lenstr trims text to a width. AddLog uses the
' recordset helpers and Lenstr, with display off, to write one log row, and repeats the write
' while the update leaves one of three error numbers.
Namespace brabeVo
Partial Public Module ModuB

    ''' <summary>
    ''' Returns -1 when File_Check passes and 0 when it fails; only when all five lock attempts fail
    ''' is the user prompted.
    ''' </summary>
    Public Function MainPro(ByRef Protect As NorsaVik.NorsaVik_GI) As Integer

        Dim intRetc As Integer
        Dim Act As Integer
        Dim I As Integer
        Dim StartTime As Single

        Dim strMsg As String = ""

        ' Starts at -1 so that, if no attempt gets the lock, Act is still nonzero for the test
        ' after the loop.
        Act = -1

        I = 0
        Do While I < 5
            If Process_Lock("Protectfile") Then
                Act = IIf(Protect.File_Check(strMsg), -1, 0)

                If Not Process_UnLock("Protectfile", "") Then
                    Exit Do
                End If
                Exit Do
            Else
                ' Waits about one second between lock attempts, so the user is asked after roughly
                ' five seconds. Timer goes back to 0 at midnight, which also ends the wait.
                StartTime = Timer
                Do While Timer - StartTime < 1 And Timer >= StartTime
                    Sleep(1000)
                Loop
            End If
            I = I + 1
        Loop

        If Act And I = 5 Then
            Beep()
            Act = MsgBox("「積算システム ダウンロード・メンテナンス」アプリケーションがタスクトレイに常駐している場合は、しばらく経ってから起動してください。" & vbCr & vbCr & "常駐していない場合は、いいえを選択して起動してください。", MsgBoxStyle.YesNo, "確認")
            Select Case True
                Case (Act = MsgBoxResult.Yes)
                    ' Yes ends the whole process at once with exit code 0.
                    Environment.Exit(0)
                Case (Act = MsgBoxResult.No)
                    ' No releases the lock under the "Download" name and then runs the check
                    ' directly, without holding the lock.
                    Call Process_UnLock("Protectfile", "Download")
                    Act = IIf(Protect.File_Check(strMsg), -1, 0)
                Case Else
                    Call Program_Check("予期しない select 文です。[ctumodu.bas] 7 (mainpro) act = " & Act)
            End Select
        End If

        intRetc = Act

        Return intRetc

    End Function

    Public Function FileExist(ByVal FileName As String) As Boolean

        Try
            ' Dir returns an empty string when nothing matches; any exception leaves the Boolean
            ' default, False.
            FileExist = (Dir(FileName) <> "")
            If Err.Number Then
                FileExist = False
            End If

        Catch ex As Exception

        End Try

    End Function

    Public Function N100HPP(ByVal Ind As Integer) As Integer

        Dim XN100HPP As Integer

        ' Each of Ind 1 and 2 passes a fixed argument set to NorsaVik.NorsaVik.DH and narrows the
        ' result through CLng; any other Ind goes to Program_Check and returns 0.
        Select Case True
            Case (Ind = 1)
                XN100HPP = CLng(NorsaVik.NorsaVik.DH(9, &HFF, "C5  " & "FF08" & "BE  " _
                                                    & "FF08" & "BD  " _
                                                    & "FF08" & "C6  " _
                                                    & "FF08" & "C5  " _
                                                    & "FF08" & ""))
            Case (Ind = 2)
                XN100HPP = CLng(NorsaVik.NorsaVik.DH(9, &HFF, "BD  " & "FF08" & "C3  " _
                                                    & "FF08" & "BE  " _
                                                    & "FF08" & "C0  " _
                                                    & "FF08" & ""))
            Case Else
                Call Program_Check("予期しない select 文です。[ctumodu.bas] 9 (n100hpp) ind = " & Ind)
        End Select

        Return XN100HPP

    End Function

    Public Function Lenstr(ByVal strTxt As String, _
                           ByVal intLen As Integer, _
                           ByRef lngErc As Integer, _
                           ByVal intDsp As Integer, _
                           ByRef strMsg As String) As String

        Dim strRtcLenstr As String

        strRtcLenstr = strTxt
        ' Drops one trailing character per pass, so "ABCDE" with intLen 3 becomes "ABC" and sets
        ' lngErc to -1; short enough text leaves lngErc as the caller passed it.
        Do While Len(strRtcLenstr) > intLen
            strRtcLenstr = Left(strRtcLenstr, Len(strRtcLenstr) - 1)
            lngErc = -1
        Loop

        Lenstr = strRtcLenstr
        ' Bitwise And of two flags: the box shows only when lngErc and intDsp are both nonzero,
        ' and the fixed suffix is appended to the caller's strMsg.
        If lngErc And intDsp Then
            strMsg = strMsg & "は " & intLen & "桁を超えています。"
            Beep()
            Call MsgBox(strMsg, MsgBoxStyle.Critical + MsgBoxStyle.MsgBoxHelp, "確認")
        End If


    End Function

    Public Function DiskFreeSpace(ByVal strDriveRoot As String) As Decimal

        Dim FreeBytesAvailable As ULong = 0
        Dim TotalNumberOfBytes As ULong = 0
        Dim TotalNumberOfFreeBytes As ULong = 0
        Dim uncPath As String = Nothing

        Try
            If String.IsNullOrWhiteSpace(strDriveRoot) = True Then
                Return 0
            End If

            ' UNC paths are reduced to the share root, so \\srv\share\dir becomes \\srv\share\,
            ' with the trailing backslash the Windows call requires.
            If strDriveRoot.StartsWith("\\") Then
                uncPath = System.IO.Path.GetPathRoot(strDriveRoot)
                If uncPath.EndsWith("\") = False Then
                    uncPath = uncPath & "\"
                End If

                ' A zero return means the call failed and is reported as 0; on success the
                ' volume's total free bytes are returned, not FreeBytesAvailable.
                If GetDiskFreeSpaceEx(uncPath, FreeBytesAvailable, TotalNumberOfBytes, TotalNumberOfFreeBytes) = 0 Then
                    Return 0
                Else
                    Return CDec(TotalNumberOfFreeBytes)
                End If
            End If

            Dim cDrive As System.IO.DriveInfo = New System.IO.DriveInfo(strDriveRoot)
            Return CDec(cDrive.TotalFreeSpace)

        Catch ex As Exception
            ' Any exception, such as an invalid drive name, also yields 0, so a failure looks the
            ' same as a full disk.
            Return 0
        End Try

    End Function

    Public Sub AddLog(ByVal intRecordset As Integer, _
                     ByVal L000 As Integer, _
                     ByRef L001 As Integer, _
                     ByVal A010 As String, _
                     ByVal A011 As String, _
                     ByVal A012 As String, _
                     ByVal I001 As Integer, _
                     ByVal M010 As String, _
                     ByVal M011 As String)

        Dim Restart As Boolean
        Dim intErc As Integer

        Dim strMsg As String

        Restart = True
        Do While Restart
            ' Clearing Err first stops an error left by earlier code from causing a retry.
            Err.Clear()
            '新しいレコードを作る
            Call AddNew_Recordset(intRecordset, intErc, 0, strMsg)
            Call set_Recordset_Field_Value(intRecordset, "L000", False, L000)
            ' L001 is ByRef and is raised on every attempt, so a retried record gets the next
            ' number and the caller sees the last value used.
            L001 = L001 + 1
            Call set_Recordset_Field_Value(intRecordset, "L001", False, L001)
            Call set_Recordset_Field_Value(intRecordset, "I000", False, -1)
            Call set_Recordset_Field_Value(intRecordset, "D000", False, Date.Now)
            ' Text is cut to the column size with intDsp 0, so no message box appears; intErc and
            ' strMsg are shared across all these calls.
            Call set_Recordset_Field_Value(intRecordset, "A010", False, Lenstr(A010, get_Recordset_Fields_Size(intRecordset, "A010"), intErc, 0, strMsg))
            Call set_Recordset_Field_Value(intRecordset, "A011", False, Lenstr(A011, get_Recordset_Fields_Size(intRecordset, "A011"), intErc, 0, strMsg))
            Call set_Recordset_Field_Value(intRecordset, "A012", False, Lenstr(A012, get_Recordset_Fields_Size(intRecordset, "A012"), intErc, 0, strMsg))

            Call set_Recordset_Field_Value(intRecordset, "I001", False, I001)
            Call set_Recordset_Field_Value(intRecordset, "M010", False, M010)
            Call set_Recordset_Field_Value(intRecordset, "M011", False, M011)
            Call Update_Recordset(intRecordset, intErc, 0, strMsg)
            ' Only these three error numbers cause the whole record to be built again; any other
            ' error, or no error, ends the loop.
            Restart = (Err.Number = 3022 Or Err.Number = 3218 Or Err.Number = 3260)
        Loop

    End Sub
End Module
End Namespace
