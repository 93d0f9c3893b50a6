' Windows-side helpers that cover protector record structures, version-string padding, launching a
' program and waiting for it, a row-based named lock, a protector ID check, special-folder
' lookups, a code-to-name mapping, and file and process checks. Shell_WT quotes its target through
' Get_Shell_PathName before launching it. Process_Lock and Process_UnLock work as a pair on column
' M010 of the same Lock row, and each opens, seeks and closes the recordset in slot DB_UR within
' one call. Most routines catch exceptions and turn them into a message box or a False, -1 or
' empty result.
Imports System.IO

Namespace brabeVo
Partial Public Module ModuB

    ''' <summary>
    ''' Every field is an unsized Byte array, so each starts as Nothing and must be allocated before
    ''' bytes are written; the trailing notes give the digit layout each holds.
    ''' </summary>
    Structure Ksotan                ' 数量単価(ひもづけ用)
        Dim Kso_Nen() As Byte       '   年月 "YYMM"
        Dim Kso_Tuk() As Byte       '   月次 "99"
        Dim Kso_Kub() As Byte       '   積算区分 "99"
        Dim Kso_Ken() As Byte       '   県 "99"
        Dim Kso_Tik() As Byte       '   地区 "9999"    
    End Structure

    ''' <summary>
    ''' Same pattern as Ksotan: unsized Byte arrays that a caller sizes before use.
    ''' </summary>
    Structure BugNen        ' 物件選択で参照する年月（旧：不具合時に参照){付加機能}
        Dim Bug_Nen() As Byte       '   年 "YY"
        Dim Bug_Tuk() As Byte       '   月 "99"    
        Dim Bug_Kou() As Byte       '   工区 "99{数字" 
    End Structure

    ''' <summary>
    ''' Usr_Bug and Usr_Tan are arrays of the two structures above, so one ProTec can carry several
    ''' year-month entries of each kind.
    ''' </summary>
    Structure ProTec
        Dim Usr_Key As Integer      ' プロテクタキー    
        Dim Usr_Cod() As Byte       ' ログインコード
        Dim Usr_Nam() As Byte       ' ログインユーザー名
        Dim Usr_Ken() As Byte       ' 所属ユーザー名    
        Dim Usr_Pro() As Byte       ' 工区ユーザー名    
        Dim Usr_Dat() As Byte       ' レコード更新日
        Dim Usr_Bug() As BugNen     ' 不具合対応年月
        Dim Usr_Tan() As Ksotan     ' 数量単価ログイン年月
    End Structure

    ''' <summary>
    ''' GetSpecialFolder passes this by reference as the output of SHGetSpecialFolderLocation and
    ''' then hands mkid.cb on to SHGetPathFromIDList; only the first field is read back.
    ''' </summary>
    Structure ITEMIDLIST
        Dim mkid As SHITEMID
    End Structure

    Structure SHITEMID
        Dim cb As Integer
        Dim abID As Byte
    End Structure

    ''' <summary>
    ''' Left-pads each dot-separated part to six digits, e.g. "1.2.30" gives "000001.000002.000030";
    ''' a part longer than six characters keeps only its last six, and an empty input gives
    ''' "000000". Padded parts of equal width compare as text in numeric order.
    ''' </summary>
    Public Function FileVersionToString(ByVal strText As String) As String
        Dim i As Integer = 0
        Dim strBuf As String = ""
        Dim strVer() As String = Nothing

        FileVersionToString = ""
        strVer = Split(strText, ".")
        For i = 0 To UBound(strVer)
            ' Only the first part finds strBuf empty, since each part adds six characters; later
            ' parts are joined with a dot.
            If Len(strBuf) = 0 Then
                strBuf = Right("000000" & strVer(i), 6)
            Else
                strBuf += "." & Right("000000" & strVer(i), 6)
            End If
        Next i
        FileVersionToString = strBuf
    End Function

    ' ================================================================================================================================
    '   処 理 名    : Shell_WT()
    '   書    式 Shell_WT(FName, Mode, strCom)
    ' ================================================================================================================================
    Public Function Shell_WT(ByVal FName As String, ByVal Mode As AppWinStyle, Optional ByVal strCom As String = Nothing) As Integer
        Dim ret As Integer = 0
        Dim pid As Integer = 0
        Dim ph As Integer = 0
        Dim res As Integer = 0

        Try
            ' Set to -1 before launching, so any exception below leaves -1 as the result; 0 means
            ' the program was waited for until it ended.
            ret = -1
            ' Shell starts the quoted path plus strCom without waiting and returns the process ID;
            ' when strCom is Nothing the command ends in a single space.
            pid = Shell(Get_Shell_PathName(FName) & " " & strCom, Mode, , -1)
            ' A handle with query rights is needed for GetExitCodeProcess in the loop below.
            ph = OpenProcess(PROCESS_QUERY_INFORMATION, 1, pid)
            ' Polls every 100 ms until the exit code is no longer STILL_ACTIVE; DoEvents keeps
            ' this thread's window messages pumped while waiting.
            Do
                Sleep(100)
                GetExitCodeProcess(ph, res)
                System.Windows.Forms.Application.DoEvents()
            Loop While (res = STILL_ACTIVE)
            CloseHandle(ph)
            ' The child's own exit code is not returned; any finished run yields 0.
            ret = 0
        Catch ex As Exception
            ' Inside Catch, Err reflects the caught exception, so its description and number go to
            ' the message box.
            MessageBox.Show(Err.Description & " " & (Err.Number) & " (Shell_WT)", "", MessageBoxButtons.OK)
        End Try
        Shell_WT = ret
    End Function

    ' ================================================================================================================================
    '   処 理 名    : Get_Shell_PathName()
    '   書    式 Get_Shell_PathName(orgPath)
    ' ================================================================================================================================
    Public Function Get_Shell_PathName(ByVal orgPath As String) As String
        Dim ret As String = ""
        Dim buf() As String = Nothing
        Dim idx As Integer = 0

        Try
            ' Preset so that a failure below still returns the path unchanged.
            ret = orgPath
            ' スペースを含むパスにダブルクォーテーションを付ける
            buf = Split(orgPath, " ")
            ' Finds the first space-separated piece ending in ".exe", ignoring case; e.g.
            ' "C:\Program Files\App\run.exe /x" splits into three pieces and stops at idx 1. If no
            ' piece matches, idx ends at UBound + 1.
            For idx = LBound(buf) To UBound(buf)
                If LCase(Right(buf(idx), 4)) = ".exe" Then
                    Exit For
                End If
            Next
            ' A single piece is wrapped whole. Otherwise the quote opens before piece 0 and closes
            ' after piece idx, giving "C:\Program Files\App\run.exe" in quotes followed by /x;
            ' with no ".exe" piece, buf(idx) is out of range, the Catch shows a message and the
            ' unquoted path is returned.
            If UBound(buf) = 0 Then
                buf(0) = Chr(34) & buf(0) & Chr(34)
            Else
                buf(0) = Chr(34) & buf(0)
                buf(idx) = buf(idx) & Chr(34)
            End If
            ret = Join(buf, " ")
        Catch ex As Exception
            MessageBox.Show(Err.Description, "Get_Shell_PathName", MessageBoxButtons.OK)
        End Try
        Get_Shell_PathName = ret
    End Function

    ' レコードをロック
    Public Function Process_Lock(ByVal ProcessName As String) As Boolean
        Dim ret As Boolean = False
        Dim strSQL As String = ""

        Try
            ' Single quotes are doubled so the name can sit inside the SQL string literals.
            Dim strName As String = Replace(ProcessName, "'", "''")
            strSQL = ""
            ' Claims the row only where all four key columns A000 to A003 equal the name and M010
            ' is Null, so the row must already exist; the update never inserts one.
            strSQL = "UPDATE Lock SET Lock.M010 = '" & strName & "' WHERE (((Lock.A000)='" & strName & "') AND ((Lock.A001)='" & strName & "') AND ((Lock.A002)='" & strName & "') AND ((Lock.A003)='" & strName & "') AND ((Lock.M010) Is Null));"
            Call Execute_Database(DB_UR, strSQL)
            ' The update took the lock only when it changed the record, so a lock already held,
            ' under the same name too, is not taken again.
            Dim blnTaken As Boolean = giDAO.Database_RecordsAffected(DB_UR) <> 0

            ' The recordset in slot DB_UR is opened here and closed at the end of this call, so
            ' calls must not overlap on that slot.
            Rs(DB_UR) = OpenRecordset(DB_UR, _UR, "lock")

            Recordset_Index(DB_UR) = "Key00"
            ' Re-reads the record to learn whether the update took. Returns True only when this
            ' update took the lock and M010 now holds this name. A missing record or any exception
            ' returns False.
            Seek_Recordset(DB_UR, "=", ProcessName, ProcessName, ProcessName, ProcessName)

            If Recordset_NoMatch(DB_UR) = False Then
                ' Example: a free row for "A" gives one affected row and M010 "A", so True; a row
                ' already held by "B" gives zero affected rows, so False.
                If blnTaken And SNull(DB_UR, "M010") = ProcessName Then
                    ret = True
                Else
                    ret = False
                End If
            Else
                ret = False
            End If

            ' Closing and clearing Rs(DB_UR) leaves the slot empty for the next lock or unlock
            ' call.
            Call Close_Recordset(DB_UR)
            Rs(DB_UR) = Nothing
        Catch ex As Exception
            ret = False
        End Try
        Process_Lock = ret
    End Function

    ' レコードをアンロック
    Public Function Process_UnLock(ByVal ProcessName As String, Optional ByRef LockName As String = "") As Boolean
        Dim ret As Boolean = False
        Dim strSQL As String = ""

        Try
            ' LockName is ByRef, so an empty value is replaced in the caller's variable by
            ' ProcessName; by default the row is released only when it is held under the process
            ' name.
            If Len(LockName) = 0 Then LockName = ProcessName
            Dim strName As String = Replace(ProcessName, "'", "''")
            Dim strLock As String = Replace(LockName, "'", "''")
            strSQL = ""
            ' Clears M010 only where the key columns equal ProcessName and M010 equals LockName;
            ' e.g. a row held by "B" is left alone when LockName is "A".
            strSQL = "UPDATE Lock SET Lock.M010 = Null WHERE (((Lock.A000)='" & strName & "') AND ((Lock.A001)='" & strName & "') AND ((Lock.A002)='" & strName & "') AND ((Lock.A003)='" & strName & "') AND ((Lock.M010)='" & strLock & "'));"
            Call Execute_Database(DB_UR, strSQL)

            Rs(DB_UR) = OpenRecordset(DB_UR, _UR, "lock")

            Recordset_Index(DB_UR) = "Key00"
            ' Seek takes the raw name, since it goes into no SQL text.
            Seek_Recordset(DB_UR, "=", ProcessName, ProcessName, ProcessName, ProcessName)

            If Recordset_NoMatch(DB_UR) = False Then
                ' True when M010 is Null or empty after the update, which also covers a row that
                ' was already free before this call; a row still held under another name gives
                ' False.
                If IsDBNull(Recordset_Field_Value(DB_UR, "M010", False)) = True Or String.IsNullOrEmpty(Recordset_Field_Value(DB_UR, "M010", False)) = True Then
                    ret = True
                Else
                    ret = False
                End If
            Else
                ret = False
            End If

            Call Close_Recordset(DB_UR)
            Rs(DB_UR) = Nothing
        Catch ex As Exception
            ret = False
        End Try
        Process_UnLock = ret
    End Function

    ' 起動するプロテクタのチェック
    Public Function ProtectID_Check() As Boolean
        Dim str() As String = Nothing
        Dim idx As Integer = 0

        ' An empty gProID skips the check, and the function returns its default False.
        If Len(gProID) <> 0 Then
            ' プロテクタIDが設定されている場合
            str = Split(gProID, ",")
            For idx = LBound(str) To UBound(str)
                ' Each comma-separated entry is converted with CLng and compared to ProCode; a
                ' match sets idx to -1 as a found marker, a value the loop itself never reaches
                ' because LBound is 0. An entry CLng cannot convert raises an exception out of
                ' this function.
                If ProCode = CLng(str(idx)) Then
                    idx = -1
                    Exit For
                End If
            Next idx
            ' No entry matched, so the user is warned and True is returned; True means the
            ' configured IDs exclude this protector, e.g. gProID "12,34" with ProCode 56.
            If idx <> -1 Then
                Beep()
                MessageBox.Show("設定されているプロテクタIDが異なるため起動できません。" & vbCr &
                                "設定されているプロテクタID         " & gProID & vbCr &
                                "USB又はネットワークのプロテクタID  " & ProCode & vbCr & vbCr &
                                "設定されているIDのUSBプロテクタ又はネットワークプロテクタで起動してください。", "積算システム", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                ProtectID_Check = True
            End If
        End If

    End Function

    '''--------------------------------------------------------------
    ''' <summary>
    '''     SHGetSpecialFolderLocation ラッパー関数
    ''' </summary>
    ''' <param name="CSIDL">取得するフォルダを指定する
    '''                     値(ここではCSIDL_*定数群を意味する)</param>
    ''' <returns>
    ''' 取得したフォルダのフルパス
    ''' </returns>
    '''--------------------------------------------------------------
    Public Function GetSpecialFolder(ByVal CSIDL As Integer) As String
        Dim folder As String = ""
        Dim pidl As ITEMIDLIST
        pidl = New ITEMIDLIST()
        GetSpecialFolder = ""
        ' A zero return (S_OK) means pidl now holds the list; otherwise the result stays empty.
        If SHGetSpecialFolderLocation(0, CSIDL, pidl) = 0 Then
            ' The path is written into a MAX_PATH-wide buffer, and the text up to the first null
            ' character is kept.
            folder = Space(MAX_PATH)
            If SHGetPathFromIDList(pidl.mkid.cb, folder) <> 0 Then
                GetSpecialFolder = (Left(folder, InStr(1, folder, vbNullChar) - 1))
            End If
            ' The shell allocated the item ID list, whose address lands in mkid.cb; it is freed here.
            Runtime.InteropServices.Marshal.FreeCoTaskMem(New IntPtr(pidl.mkid.cb))
        End If
    End Function

    Public Function SHGetFolderPath( _
                    ByVal lngFilder As Integer) As String
        SHGetFolderPath = ""
        Try
            Dim strPath As String = ""
            strPath = StrDup(256, vbNullChar)
            ' Only a return of exactly 1 counts as success; anything else throws, so the Catch
            ' shows a message and the result stays empty.
            If SHGetSpecialFolderPath(0, strPath, lngFilder, 0) = 1 Then
                SHGetFolderPath = (Left(strPath, InStr(1, strPath, vbNullChar) - 1))
            Else
                Throw New Exception()
            End If
        Catch ex As Exception
            ' Err.Description is shown when Err carries a number; otherwise a fixed message says
            ' the folder path could not be obtained.
            If (Err.Number) <> 0 Then
                MessageBox.Show(Err.Description, _
                      "SHGetFolderPath", MessageBoxButtons.OK, _
                      MessageBoxIcon.Exclamation)
            Else
                MessageBox.Show("フォルダパス取得に失敗しました。", _
                      "SHGetFolderPath", MessageBoxButtons.OK, _
                      MessageBoxIcon.Exclamation)
            End If
        End Try
    End Function

    Public Function GetOEMName() As String
        GetOEMName = ""
        ' ProKubu picks one fixed name for each listed code, e.g. 9 or 13; any other value, such
        ' as 4, falls to the generic name in Case Else.
        Select Case ProKubu
            Case 0  ' ８Ｅ５     土木マスター７
                GetOEMName = "土木マスター７"
            Case 3  ' ８Ｅ８     ピラミッド
                GetOEMName = "ピラミッド"
            Case 6  ' ２００２E   土木積算ＣＯＲＥ
                GetOEMName = "土木積算ＣＯＲＥ"
            Case 7  ' ２００２Ｅ３ 土木マスター５ＣＥＡＤ　広島市レンタル版
                GetOEMName = "土木マスター５ＣＥＡＤ　広島市レンタル版"
            Case 9  ' ２００７Ｅ９ ピラミッドＮＥＯ
                GetOEMName = "ピラミッドＮＥＯ"
            Case 10  ' 2013   IPH積算システム
                GetOEMName = "IPH積算システム"
            Case 13  ' ２００８Ｅ２ 土木マスター８
                GetOEMName = "土木マスター８"
            Case 14
                GetOEMName = "建築マスター"
            Case 15  ' ２００９Ｅ１ ピラミッド２
                GetOEMName = "ピラミッド２"
            Case 16  ' ２００９Ｅ１ 土木マスター８業務委託版
                GetOEMName = "土木マスター８業務委託版"
            Case 17  ' 2013y1203 土木マスター10
                GetOEMName = "土木マスター１０"
            Case Else
                GetOEMName = "積算システム"
        End Select

        ' gSysID is appended to every result, including the generic one.
        GetOEMName &= gSysID
    End Function

    Public Function CopyFile(ByVal sourcefileName As String, ByVal destFileName As String, Optional ByVal overwrite As Boolean = False) As Boolean
        ' Starts True and turns False only when File.Copy throws, after Program_Check receives the
        ' message.
        CopyFile = True

        Try
            ' With overwrite left False, an existing destination makes File.Copy throw, so the
            ' result is False.
            Call File.Copy(sourcefileName, destFileName, overwrite)
        Catch ex As Exception
            Call Program_Check(ex.Message)
            CopyFile = False
        End Try

    End Function

    Public Function MoveFile(ByVal sourcefileName As String, ByVal destFileName As String) As Boolean
        MoveFile = True

        Try
            ' File.Move throws when the destination already exists or the source is missing;
            ' either case yields False after Program_Check.
            Call File.Move(sourcefileName, destFileName)
        Catch ex As Exception
            Call Program_Check(ex.Message)
            MoveFile = False
        End Try

    End Function

    ''' <summary>
    ''' プロセス実行中(開始)
    ''' </summary>
    Public Function skProsess_During_execution(ByVal strFileName As String) As Boolean
        skProsess_During_execution = False
        ' During_execution is called on a fresh Process object and its result is converted with
        ' Convert.ToBoolean; any exception, including a failed conversion, makes the result True,
        ' the same as a positive answer.
        Dim skProcess As Diagnostics.Process = New Diagnostics.Process

        Try
            skProsess_During_execution = Convert.ToBoolean(skProcess.During_execution(strFileName))
        Catch ex As Exception
            skProsess_During_execution = True
        End Try
    End Function

    ''' <summary>
    ''' プロセス実行中(終了)
    ''' </summary>
    Public Function skProsess_During_terminate(ByVal strFileName As String) As Boolean
        skProsess_During_terminate = False
        ' Mirrors skProsess_During_execution with During_Terminate: any exception also returns
        ' True.
        Dim skProcess As Diagnostics.Process = New Diagnostics.Process

        Try
            skProsess_During_terminate = Convert.ToBoolean(skProcess.During_Terminate(strFileName))
        Catch ex As Exception
            skProsess_During_terminate = True
        End Try
    End Function

End Module
End Namespace
