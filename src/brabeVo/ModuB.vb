' Holds Win32 and shell declarations, program-wide setting fields, and two routines that bring a
' local installation up to date from an update source. Main_MainListSub merges the rows of table
' T000 from a source database into a target one. It does this through the shared Db and Rs slots 1
' and 2, which it opens and then closes in reverse order. Main_MainSub copies a single file when
' the source compares newer or the caller forces it. After a forced copy it can also remove the
' per-user CTPnnnnnn.DAT file, keyed by ProCode, when CTP.DAT is newer. Every outcome of
' Main_MainSub is recorded through AddLog.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic.Compatibility
Imports System.Management
Imports Newtonsoft.Json
Imports Microsoft.Win32
Imports Newtonsoft.Json.Linq

Namespace brabeVo
Partial Public Module ModuB

    '---------------------------------------------
    'Microsoft Win32 API Declaration
    '---------------------------------------------

    Public Const PROCESS_QUERY_INFORMATION As Int32 = &H400
    ''' <summary>
    ''' STILL_ACTIVE is the code GetExitCodeProcess reports while a process is still running, so a
    ''' handle opened with PROCESS_QUERY_INFORMATION can be polled with Sleep in between.
    ''' </summary>
    Public Const STILL_ACTIVE As Int32 = &H103
    ''' <summary>
    ''' MAX_PATH is the character count to pre-size string buffers for the path APIs below, since
    ''' those APIs write into a String the caller allocates.
    ''' </summary>
    Public Const MAX_PATH As Int32 = 260

    ''' <summary>
    ''' The A aliases pass ANSI strings, so paths go through the system code page rather than
    ''' Unicode.
    ''' </summary>
    Public Declare Function GetFileAttributes Lib "kernel32" Alias "GetFileAttributesA" (ByVal lpFileName As String) As Int32
    Public Declare Function SetFileAttributes Lib "kernel32" Alias "SetFileAttributesA" (ByVal lpFileName As String, ByVal dwFileAttributes As Int32) As Int32

    ''' <summary>
    ''' The disk APIs return their counts through the ByRef parameters; the function result only
    ''' signals success or failure.
    ''' </summary>
    Private Declare Function GetDiskFreeSpace Lib "kernel32.dll" Alias "GetDiskFreeSpaceA" (ByVal lpRootPathName As String, ByRef lpSectorsPerCluster As Int64, ByRef lpBytesPerSector As Int64, ByRef lpNumberOfFreeClusters As Int64, ByRef lpTtoalNumberOfClusters As Int64) As Int64
    ''' <summary>
    ''' The Ex variant reports byte counts as 64-bit unsigned values, so large volumes are not
    ''' truncated the way cluster arithmetic from GetDiskFreeSpace can be.
    ''' </summary>
    Private Declare Function GetDiskFreeSpaceEx Lib "kernel32.dll" Alias "GetDiskFreeSpaceExA" (ByVal lpDirectoryName As String, ByRef lpFreeBytesAvailableToCaller As ULong, ByRef lpTtoalNumberOfBytes As ULong, ByRef lpTtoalNumberOfFreeBytes As ULong) As Int64
    ''' <summary>
    ''' Both path conversions write into lpszShortPath, which must already hold cchBuffer
    ''' characters, and return the length written or the length needed.
    ''' </summary>
    Private Declare Function Win32APIGetShortPathName Lib "kernel32" Alias "GetShortPathNameA" (ByVal lpszLongPath As String, ByVal lpszShortPath As String, ByVal cchBuffer As Int32) As Int32
    Private Declare Function Win32APIGetLongPathName Lib "kernel32" Alias "GetLongPathNameA" (ByVal lpszLongPath As String, ByVal lpszShortPath As String, ByVal cchBuffer As Int32) As Int32

    ''' <summary>
    ''' OpenProcess returns 0 on failure; any nonzero handle it returns must be released with
    ''' CloseHandle.
    ''' </summary>
    Public Declare Function OpenProcess Lib "kernel32" (ByVal dwDesiredAccess As Int32, ByVal bInheritHandle As Int32, ByVal dwProcessId As Int32) As Int32
    Public Declare Function GetExitCodeProcess Lib "kernel32" (ByVal hProcess As Int32, ByRef lpExitCode As Int32) As Int32
    Public Declare Function CloseHandle Lib "kernel32" (ByVal hObject As Int32) As Int32
    Public Declare Sub Sleep Lib "kernel32" (ByVal dwMilliseconds As Int32)

    '--- テンポラリディレクトリ呼出し
    Public Declare Function GetTempPath Lib "kernel32" Alias "GetTempPathA" (ByVal nBufferLength As Integer, ByVal lpBuffer As String) As Integer
    ''' <summary>
    ''' SHGetSpecialFolderLocation fills pidl first, and SHGetPathFromIDList then turns it into a
    ''' path inside a pre-sized pszPath buffer.
    ''' </summary>
    Public Declare Function SHGetPathFromIDList Lib "SHELL32" Alias "SHGetPathFromIDList" (ByVal pidl As Integer, ByVal pszPath As String) As Integer
    Public Declare Function SHGetSpecialFolderLocation Lib "shell32.dll" (ByVal hwndOwner As Integer, ByVal nFolder As Integer, ByRef pidl As ITEMIDLIST) As Integer
    Public Declare Function SHGetSpecialFolderPath Lib "shell32.dll" Alias "SHGetSpecialFolderPathA" (ByVal hWnd As Integer, ByVal lpszPath As String, ByVal nFolder As Integer, ByVal fCreate As Integer) As Integer
    ''' <summary>
    ''' ShellExecute reports success with a return value greater than 32.
    ''' </summary>
    Public Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hWnd As Integer, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Integer

    '--- ファイル解凍
    Public Declare Function Unlha Lib "unlha32" (ByVal hWnd As Integer, ByVal szCmdLine As String, ByVal szOutput As String, ByVal wSize As Integer) As Integer

    ''' <summary>
    ''' Main_MainSub pads ProCode to six digits for the per-user file name, so 42 yields
    ''' CTP000042.DAT.
    ''' </summary>
    Public ProCode As Integer = 0            ' ユーザーコード
    Public ProWork As Integer = 0            ' ユーザー名
    Public ProMode As Integer = 0            ' ユーザー名
    Public ProKubu As Integer = 0            ' 処理許可区分
    Public ProSeki As Integer = 0            ' 登録許可区分
    Public ProYomi As Integer = 0            ' 読込チェック
    Public ProUnit As Integer = 0            ' 単位
    Public ProSekou As Integer = 0           ' 施工指示依頼を使うか 2011/09/12
    Public ProCO2 As Integer = 0             ' CO2を使うか 2011/09/15
    Public ProWebK As Integer = 0            ' WEB強度を使うか 2011/09/15
    ''' <summary>
    ''' Fields declared without an initializer still start at 0, the Integer default.
    ''' </summary>
    Public ProSyobun As Integer                     ' 処分地を使うか 20110202
    Public ProInnsatu As Integer                    ' 印刷物の単価を表示するか 20190225
    Public ProKiniri As Integer              ' 準備工メニューで機器履リンクを表示するかしないか
    Public ProKihon As Integer               ' 準備工メニューで、概要書を扱うか扱わないか 2016/08/05
    Public ProAllSet As Integer              ' 自動セット工を使うか  2019/04/04
    Public ProKiniriHaccyuuEtsuran As Integer = 0 ' 機器履歴発注依頼閲覧区分
    Public ProJidoSekisan As Integer = 0     ' 自動積算のプレロードをするにチェック

    Public ProHikaku As Integer = 0          ' 比較設計をするのに"1"を入れる

    ''' <summary>
    ''' These arrays stay Nothing until some caller assigns them, because no size is given here.
    ''' </summary>
    Public BukaNen() As String
    Public BukaKou() As String
    Public KisoTan() As String                  ' 20080227

    '2009/11/14
    Public DouYuza As Integer = 0                ' 同一座標登録許可
    Public PassKe0 As String = ""                ' 同一座標登録パスワード0
    Public PassKe1 As String = ""                ' 同一座標登録パスワード1
    Public PassKe2 As String = ""                ' 同一座標登録パスワード2

    Public YuzProd As Integer = 0 ' 案件
    Public YuzPass As Integer = 0 ' パス開放
    Public YuzCode As Integer = 0  ' ユーザーコード
    Public YuzName As String = ""  ' ユーザー名

    Public ProTest As Integer = 0  'ct:00 予約 5000
    '2009/11/14

    'ALLUPDの追加　2017/05/08 
    Public FName As String = ""

    Private Pro As ProTec
    Private xlApp As Microsoft.Office.Interop.Excel.Application
    Private xlBook As Object
    Private xlProp As Object

    ''----------ctDb3--2018/10/23
    Friend Sub DeleteFile(ByVal lpFileName As String)
        ' File.Delete does not throw for a missing file. Other failures are reported through
        ' Program_Check and swallowed, so the caller carries on either way.
        Try
            System.IO.File.Delete(lpFileName)
        Catch ex As Exception
            Call Program_Check(ex.Message)
            Exit Sub
        End Try
    End Sub

    Public Sub Main_MainListSub(ByVal intMoto As Boolean, ByVal frm As Object, ByVal strPathF As String, ByVal strFileF As String, ByVal strPathT As String, ByVal strFileT As String, ByVal strFile As String, ByRef intCheck As Boolean)
        '触らぁ〜〜〜ん
        'Label1
        '  Main_MainSub()内のString.mdb更新部分抜粋

        ' --- Chk、Pro格納発注状況ファイルの処理

        Dim lngCnt As Integer = 0                       ' データの件数
        If intMoto Then

            ' frm is late-bound under Option Strict Off, so it must expose a Label with Text and
            ' Refresh at run time.
            frm.Label.Text = "メンテナンスリスト更新中"
            frm.Label.Refresh()

            If FileExist(strPathF & strFileF) And FileExist(strPathT & strFileT) Then

                ' Slot 1 holds the source and slot 2 the target; both are keyed by Key00 before
                ' any scanning starts.
                Db(1) = OpenDatabase(1, 0, strPathF & strFileF, True, True, ";PWD=<DB_PASSWORD>;")
                Rs(1) = OpenRecordset(1, 1, "T000")
                Recordset_Index(1, 0) = "Key00"
                Db(2) = OpenDatabase(2, 0, strPathT & strFileT, False, False, ";PWD=<DB_PASSWORD>;")
                Rs(2) = OpenRecordset(2, 2, "T000")
                Recordset_Index(2, 0) = "Key00"

                ' The scan runs only when MoveFirst_Recordset returns False, and each inner loop
                ' then stops at EOF.
                If MoveFirst_Recordset(1) = False Then
                    Do Until Recordset_EOF(1)
                        ' データを１件ＤＢより読み取る
                        If LCase(Recordset_Field_Value(1, "M013")) = strFile And _
                           LCase(Recordset_Field_Value(1, "M014")) = "ct\update\" Then     ' メンテナンスリストの区分がct全共通のとき
                            ' Both values are reset for each matching source row, so a new row's
                            ' number and the found flag never carry over from a previous row.
                            intCheck = False
                            lngCnt = 0
                            ' レコードが１件もない時か、EOFの場合も次に進む
                            If MoveFirst_Recordset(2) = False Then
                                ' レコードがない
                                Do Until Recordset_EOF(2)
                                    ' Both sides are lowercased, so target keys match regardless
                                    ' of case.
                                    If LCase(Recordset_Field_Value(1, "M013")) = LCase(Recordset_Field_Value(2, "M013")) And _
                                       LCase(Recordset_Field_Value(1, "M014")) = LCase(Recordset_Field_Value(2, "M014")) Then    ' キーが合っている時
                                        intCheck = True
                                        Call Edit_Recordset(2)
                                        Recordset_Field_Value(2, "D000") = Recordset_Field_Value(1, "D000")
                                        Recordset_Field_Value(2, "D001") = Recordset_Field_Value(1, "D001")
                                        Recordset_Field_Value(2, "D002") = Now
                                        Recordset_Field_Value(2, "L001") = Recordset_Field_Value(1, "L001")
                                        Recordset_Field_Value(2, "L002") = Recordset_Field_Value(1, "L002")
                                        Call Update_Recordset(2)
                                        ' Only the first target row with the same key is updated;
                                        ' any later duplicates are left as they are.
                                        Exit Do
                                    Else
                                        ' When no match is found, lngCnt ends up holding the L000
                                        ' of the last row visited, not the largest one. For
                                        ' example, targets numbered 1, 2, 5 give the new row 6,
                                        ' and an empty target gives 1.
                                        lngCnt = Recordset_Field_Value(2, "L000") '通し番号の次の数字にする
                                    End If
                                    Call MoveNext_Recordset(2)
                                Loop
                            End If                                     ' レコードがない
                            If Not intCheck Then '←追加したよん　2012.9.27
                                Call AddNew_Recordset(2)

                                ' Every source field, L000 included, is copied by name, so the
                                ' target table must contain the same field names. L000 and D002
                                ' are then overwritten below.
                                For Each fld As DAO.Field In giDAO.Recordset_Fields2(1)
                                    Recordset_Field_Value(2, fld.Name) = Recordset_Field_Value(1, fld.Name)
                                Next

                                Recordset_Field_Value(2, "L000") = lngCnt + 1     ' 通し番号を計算しセットする
                                Recordset_Field_Value(2, "D002") = Now
                                Call Update_Recordset(2)
                            End If

                        End If
                        Call MoveNext_Recordset(1)
                    Loop                               ' Until "EOF"
                End If

                ' Each slot is closed before its database and then set to Nothing, so later code
                ' using slots 1 and 2 starts from a released state.
                Call Close_Recordset(2)
                Rs(2) = Nothing
                Call Close_Database(2)
                Db(2) = Nothing
                Call Close_Recordset(1)
                Rs(1) = Nothing
                Call Close_Database(1)
                Db(1) = Nothing
            End If

        End If

    End Sub

    Public Sub Main_MainSub(ByVal frm As Object, ByVal strNaF As String, ByVal strNaT As String, ByVal int0 As Integer, ByRef M000 As Integer, ByRef M001 As Integer, ByRef intRet As Integer, ByRef strFile As String, ByRef intAct As MsgBoxResult)
        Dim strLastModified As String = ""
        Dim dtmCtp As Date = New Date(0)
        Dim dtmCtpUser As Date = New Date(0)

        Dim strA As String
        Dim strB As String

        ' The progress bar advances once per call before any checks run, so skipped and failed
        ' files count as a step too.
        frm.ProgressBar.Value = frm.ProgressBar.Value + 1

        If FileExist(strNaF) And FileExist(strNaT) Then

            ' The values read for source and destination are only passed on to AddLog.
            Call FileSystemObject("File_Compare_Value", strNaF, strA)
            Call FileSystemObject("File_Compare_Value", strNaT, strB)

            ' A copy happens when the comparison returns -1, or when int0 is -1 or 0. Any other
            ' int0 leaves the decision to the comparison alone.
            If FileSystemObject("File_Compare_>=", strNaF, strNaT) = -1 Or int0 = -1 Or int0 = 0 Then  '　2011.10.06
                ' CopyFile overwrites the existing destination here, and intRet becomes 0 on
                ' success or -1 on failure.
                If CopyFile(strNaF, strNaT, True) Then
                    intRet = 0
                Else
                    intRet = -1
                End If
                ' This step runs only after a successful copy with int0 = 0. If CTP.DAT was
                ' modified later than CTPnnnnnn.DAT, the per-user file is deleted. For example,
                ' 10:00 against 09:00 deletes it, while equal times keep it.
                If intRet = 0 And int0 = 0 Then

                    '--- "ctP00????.DAT"の作成日付がコピーメニューを実行した時間より、新しい場合

                    If FileExist(Act_Path & "CTP" & ProCode.ToString("D6") & ".DAT") Then
                        If FileExist(Act_Path & "CTP.DAT") Then
                            strFile = Act_Path & "CTP.DAT"
                            ' Each date read continues only when FileSystemObject returns -1.
                            ' strFile is ByRef, so the caller sees the last path examined.
                            If FileSystemObject("File_DateLastModified", strFile, strLastModified) = -1 Then
                                ' Convert.ToDateTime parses with the current culture and throws if
                                ' the text is not a date.
                                dtmCtp = Convert.ToDateTime(strLastModified)
                                strFile = Act_Path & "CTP" & ProCode.ToString("D6") & ".DAT"
                                If FileSystemObject("File_DateLastModified", strFile, strLastModified) = -1 Then
                                    dtmCtpUser = Convert.ToDateTime(strLastModified)
                                    If dtmCtp > dtmCtpUser Then
                                        Call DeleteFile(Act_Path & "CTP" & ProCode.ToString("D6") & ".DAT")
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

                ' A successful copy is logged here and the method returns; failures fall through
                ' to the retry check.
                If intRet = 0 Then
                    Call AddLog(0, M000, M001, strA, strB, "○ コピーしました。", intRet, strNaF, strNaT)
                    Exit Sub
                End If
                GoTo ReplyCheck

                '単独でコピーを行った際、ファイルが見つかりません(1223)の場合
                '再コピーできるようにする　2011/11/24

Reply:
                ' This prompt is reached only from ReplyCheck when intRet is 1223. Answering Yes
                ' retries the copy, and the answer is also returned through intAct.
                Beep()
                intAct = MsgBox("コピーできませんでした。再度実行しますか。", MsgBoxStyle.YesNo, "確認")
                If intAct = MsgBoxResult.Yes Then
                    If CopyFile(strNaF, strNaT, True) Then
                        intRet = 0
                    Else
                        intRet = -1
                    End If

                Else
                    intRet = -1
                End If
' A value of 1223 loops back to the retry prompt; every other value falls through to the final log
' entry.
ReplyCheck:
                '単独でコピーを行った際、ファイルが見つかりません(1223)の場合
                '再コピーできるようにする　2011/11/24
                If intRet = 1223 Then GoTo Reply


                If intRet = 0 Then
                    Call AddLog(0, M000, M001, strA, strB, "○ コピーしました。", intRet, strNaF, strNaT)
                Else
                    Call AddLog(0, M000, M001, strA, strB, "× コピーできませんでした。", intRet, strNaF, strNaT)
                End If
            Else
                ' Nothing is copied here, because the destination did not compare older and int0
                ' did not force a copy.
                Call AddLog(0, M000, M001, strA, strB, "× コピーしません。　(先のファイルは最新です。)", 0, strNaF, strNaT)
            End If
        Else
            ' The destination does not exist yet, so the copy is made without overwriting and is
            ' logged with an empty destination value.
            If FileExist(strNaF) Then
                Call FileSystemObject("File_Compare_Value", strNaF, strA)
                If CopyFile(strNaF, strNaT, False) Then
                    intRet = 0
                Else
                    intRet = -1
                End If
                ' This repeats the CTP.DAT date check used in the branch above, under the same
                ' int0 = 0 condition.
                If intRet = 0 And int0 = 0 Then

                    '--- "ctP00????.DAT"の作成日付がコピーメニューを実行した時間より、新しい場合

                    If FileExist(Act_Path & "CTP" & ProCode.ToString("D6") & ".DAT") Then
                        If FileExist(Act_Path & "CTP.DAT") Then
                            strFile = Act_Path & "CTP.DAT"
                            If FileSystemObject("File_DateLastModified", strFile, strLastModified) = -1 Then
                                dtmCtp = Convert.ToDateTime(strLastModified)
                                strFile = Act_Path & "CTP" & ProCode.ToString("D6") & ".DAT"
                                If FileSystemObject("File_DateLastModified", strFile, strLastModified) = -1 Then
                                    dtmCtpUser = Convert.ToDateTime(strLastModified)
                                    If dtmCtp > dtmCtpUser Then
                                        Call DeleteFile(Act_Path & "CTP" & ProCode.ToString("D6") & ".DAT")
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

                If intRet = 0 Then
                    Call AddLog(0, M000, M001, strA, "", "○ コピーしました。  (先のファイルはありません｡)", intRet, strNaF, "")
                Else
                    Call AddLog(0, M000, M001, strA, "", "× コピーできませんでした。  (先のファイルはありません｡)", intRet, strNaF, "")
                End If
            Else
                ' When the source is missing, nothing is read or copied, and only the source path
                ' is logged.
                Call AddLog(0, M000, M001, "", "", "× コピーできませんでした。(元のファイルがありません。)", 0, strNaF, "")
            End If
        End If
    End Sub


End Module
End Namespace
