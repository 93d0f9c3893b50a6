' Gathers file helpers that are exposed to COM. They read Shift_JIS text, write or append whole
' text through numbered VB file handles, and quote CSV fields. They also test whether a file is in
' use by renaming it, guess a text encoding from its bytes, copy, move or delete a file on the
' caller's thread or a new one, read and write INI files through the ANSI API, and build an
' application-data path. Copy, move and delete share state: FileOperation and
' FileOperation_Asynchronous store both paths in the two fields, and then the private worker reads
' them back, so the fields must be set before a worker runs. Failures of background work go to the
' event log through SKEventLog rather than to the caller, while the other methods rethrow or
' return a flag.
Option Explicit On
Imports System.IO
Imports System.Text
Imports ObraNex.SybeNorData
Imports System.Threading

Namespace SkFile
''' <summary>
''' The ComClass attribute registers the class, its interface and its events interface with COM
''' under the three GUIDs below, so COM clients find the class by these values.
''' </summary>
<ComClass(SkFile.ClassId, SkFile.InterfaceId, SkFile.EventsId)> _
Public Class SkFile

#Region "COM GUIDs"
    Public Const ClassId As String = "124be70d-1dda-4008-bdad-8f42c03c4008"
    Public Const InterfaceId As String = "d6782c0d-7ca0-4ca9-ac77-e58bd86be90f"
    Public Const EventsId As String = "2b899381-94f9-49ac-b0a0-991cb0252a6e"
#End Region

    ''' <summary>
    ''' Holds the source path, and for copy and move the destination, read by CopyFile, MoveFile and
    ''' DeleteFile. Those workers take no arguments so they can serve as thread start delegates,
    ''' which is why these fields are written just before each one runs.
    ''' </summary>
    Private mstrFromPath As String
    Private mstrToPath As String

    Public Sub New()
        MyBase.New()
    End Sub

    '.iniファイルへの書き込み用Win32API

    Public Declare Function WritePrivateProfileString Lib "KERNEL32.DLL" _
        Alias "WritePrivateProfileStringA" (ByVal lpAppName As String, _
                                            ByVal lpKeyName As String, _
                                            ByVal lpString As String, _
                                            ByVal lpFileName As String) As Integer

    '.iniファイル読み取り用Win32API

    Public Declare Function GetPrivateProfileString Lib "KERNEL32.DLL" _
        Alias "GetPrivateProfileStringA" (ByVal lpAppName As String, _
                                          ByVal lpKeyName As String, _
                                          ByVal lpDefault As String, _
                                          ByVal lpReturnedString As String, _
                                          ByVal nSize As Integer, _
                                          ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' テキストデータを1行ずつ読み込み
    ''' </summary>
    ''' <param name="strFile">読み込み元ファイル</param>
    ''' <param name="strText">読み込んだデータ</param>
    ''' <remarks></remarks>
    Public Sub Textfile_Input(ByVal strFile As String, _
                                    ByRef strText As String)

        Try
            ' Text is always decoded as Shift_JIS. Each line is added to whatever strText already
            ' holds, followed by CrLf, because ReadLine strips the terminators. Example: lines A
            ' and B with strText empty give A, CrLf, B, CrLf, even when the last line had no
            ' terminator.
            Using objSr As New System.IO.StreamReader(strFile, System.Text.Encoding.GetEncoding("shift_jis"))
                Dim strDataTmp As String = ""
                ' The first line is read before the loop and each pass reads the next one, so the
                ' loop ends right after the last line has been added.
                strDataTmp = objSr.ReadLine()
                Do
                    ' 受け取り
                    strText = strText & strDataTmp & vbCrLf
                    ' 次のデータをあらかじめ読み込み
                    strDataTmp = objSr.ReadLine()
                    ' 次のデータがNothingになるまで繰り返し
                Loop Until strDataTmp Is Nothing
                objSr.Close()

            End Using

        Catch ex As Exception
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' テキストデータを1行ずつ読み込み、配列に格納
    ''' </summary>
    ''' <param name="strFile">読み込み元ファイル</param>
    ''' <param name="strTextArray">読み込んだデータ</param>
    ''' <remarks></remarks>
    Public Sub Textfile_Input(ByVal strFile As String, _
                                     ByRef strTextArray() As String)

        Try
            ' Lines are gathered in a list and turned into an array at the end, so strTextArray is
            ' replaced rather than extended, and each element holds one line without its
            ' terminator.
            Dim objTextList As New List(Of String)

            Using objSr As New System.IO.StreamReader(strFile, System.Text.Encoding.GetEncoding("shift_jis"))
                Dim strDataTmp As String = ""
                strDataTmp = objSr.ReadLine()
                Do
                    ' 受け取り
                    objTextList.Add(strDataTmp)
                    ' 次のデータをあらかじめ読み込み
                    strDataTmp = objSr.ReadLine()
                    ' 次のデータがNothingになるまで繰り返し
                Loop Until strDataTmp Is Nothing
                objSr.Close()

            End Using

            ' リストを配列へ格納
            strTextArray = objTextList.ToArray()

        Catch ex As Exception
            Throw
        End Try

    End Sub

    '// テキストファイル出力
    Public Sub Textfile_Output(ByVal strFile As String, _
                                     ByVal strtext As String)

        Dim intFreeFileNo As Integer
        ' The file number is taken before Try so that the Catch closes the same handle that
        ' FileOpen used.
        intFreeFileNo = FreeFile()

        Try
            ' Output mode creates the file or truncates an existing one. Print writes strtext as
            ' given, with no line ending added, so callers supply their own.
            FileOpen(intFreeFileNo, strFile, OpenMode.Output)
            Print(intFreeFileNo, strtext)
            FileClose(intFreeFileNo)
        Catch
            ' The file is closed before the error goes on, so it is not left locked.
            FileClose(intFreeFileNo)
            Throw
        End Try

    End Sub


    '// テキストファイル出力 追記
    Public Sub Textfile_Append(ByVal strFile As String, _
                                        ByVal strtext As String)

        Dim intFreeFileNo As Integer


        intFreeFileNo = FreeFile()

        Try
            ' Dir returns the file name when the file exists, so an existing file is opened for
            ' appending and a missing one is created in Output mode. Example: calls with x and
            ' then y on a missing file leave xy, since Print adds no line ending.
            If Dir(strFile) <> "" Then
                FileOpen(intFreeFileNo, strFile, OpenMode.Append)
            Else

                FileOpen(intFreeFileNo, strFile, OpenMode.Output)

            End If
            Print(intFreeFileNo, strtext)
            FileClose(intFreeFileNo)
        Catch
            ' The file is closed before the error goes on, so it is not left locked.
            FileClose(intFreeFileNo)
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Returns the field followed by strDelimita, quoted when needed. CrLf pairs are first passed
    ''' to skReplace with an empty replacement, yet a lone Cr or Lf still forces quoting. Example:
    ''' a"b with a comma gives "a""b", because the inner quote is doubled and the whole field is
    ''' wrapped.
    ''' </summary>
    Public Function EncloseDoubleQuotesIfNeed(ByVal field As String, ByVal strDelimita As String) As String

        Dim objStringData As ObraNex.SybeNorData = New ObraNex.SybeNorData

        If IsDBNull(field) Then
            field = ""
        End If

        If field.Contains(vbCrLf) Then
            field = objStringData.skReplace(field, vbCrLf, "")
        End If

        ' フィールド値の引用符で囲む必要があるかを調べる
        If NeedEncloseDoubleQuotes(field) Then
            ' フィールド値を引用符で囲む
            EncloseDoubleQuotesIfNeed = EncloseDoubleQuotes(field) & strDelimita
        Else
            EncloseDoubleQuotesIfNeed = field & strDelimita
        End If

    End Function

    Private Function EncloseDoubleQuotes(ByVal field As String) As String
        ' フィールド値に含まれる「"」を「""」とする
        If field.IndexOf(""""c) > -1 Then
            field = field.Replace("""", """""")
        End If
        ' 全体を「"」で囲む
        Return """" & field & """"
    End Function

    ''' <summary>
    ''' Quoting is triggered by a comma whatever strDelimita is, so with a tab delimiter a field
    ''' holding a tab inside is left bare unless it also starts or ends with one.
    ''' </summary>
    Private Function NeedEncloseDoubleQuotes(ByVal field As String) As Boolean
        Return field.IndexOf(""""c) > -1 _
            OrElse field.IndexOf(","c) > -1 _
            OrElse field.IndexOf(ControlChars.Cr) > -1 _
            OrElse field.IndexOf(ControlChars.Lf) > -1 _
            OrElse field.StartsWith(" ") _
            OrElse field.StartsWith(vbTab) _
            OrElse field.EndsWith(" ") _
            OrElse field.EndsWith(vbTab)
    End Function

    ''' <summary>
    ''' Tests whether the file is held by renaming it to its name plus .BK and back again. A missing
    ''' file gives False, and any exception from either rename gives True, whatever caused it.
    ''' </summary>
    Public Function CheckFileUsing(ByVal vstrFilePath As String) As Boolean

        Dim fi As New FileInfo(vstrFilePath)

        '元の名前を保持する
        Dim sName As String = fi.Name

        If fi.Exists = False Then

            CheckFileUsing = False
            Exit Function

        End If

        Try
            ' MoveTo updates fi to the new location, so the second call combines the same
            ' directory with the saved original name.
            fi.MoveTo(Path.Combine(fi.DirectoryName, fi.Name & ".BK")) 'フルパスでのリネームは名前を元に戻せない
            fi.MoveTo(Path.Combine(fi.DirectoryName, sName))

            '使われていない
            CheckFileUsing = False

        Catch ex As Exception

            '使われた
            CheckFileUsing = True

        End Try

    End Function

    '// 文字コード判定
    Public Function GetCode(ByVal bytes As Byte()) As System.Text.Encoding
        ' Checks the bytes in stages: control bytes decide Unicode or binary, then plain ASCII,
        ' then JIS escape sequences, and only then three byte-pair scores; the first stage that
        ' matches returns. An empty array passes the first two loops untouched and comes back as
        ' ASCII.
        Dim Length As Integer = bytes.Length
        Dim b1 As Byte
        Dim b2, b3, b4 As Byte
        Dim IsBinary As Boolean = False
        Dim i As Integer
        'ファイルがバイナリかどうか調べる
        '制御コードでUnicodeとSJIS(0x00～0x06, 0x7F, 0xFF)のどれでもないものがあれば、
        'バイナリとみなす
        For i = 0 To Length - 1
            b1 = bytes(i)
            If (b1 <= &H6 OrElse b1 = &H7F OrElse b1 = &HFF) Then
                IsBinary = True
                'UnicodeであることがほぼKnownならbreak;
                If (b1 = &H0 AndAlso i < Length - 1 AndAlso bytes(i + 1) <= &H7F) Then
                    Return System.Text.Encoding.Unicode
                End If
            End If
        Next

        If (IsBinary) Then
            Return Nothing
        End If

        'ESCも0x80以上のバイトもなければASCIIとみなす
        Dim IsAscii As Boolean = True
        For i = 0 To Length - 1
            b1 = bytes(i)
            If (b1 = &H1B OrElse (&H80 <= b1)) Then
                IsAscii = False
                Exit For
            End If
        Next
        If (IsAscii) Then
            Return System.Text.Encoding.ASCII
        End If
        'JISであることがほぼKnownならbreak
        For i = 0 To Length - 3
            b1 = bytes(i)
            b2 = bytes(i + 1)
            b3 = bytes(i + 2)

            If (b1 = &H1B) Then
                If (b2 = &H24 AndAlso b3 = &H40) Then
                    'JIS X 0208-1978
                    Return System.Text.Encoding.GetEncoding(50220)
                ElseIf (b2 = &H24 AndAlso b3 = &H42) Then
                    'JIS X 0208-1983
                    Return System.Text.Encoding.GetEncoding(50220)
                ElseIf (b2 = &H28) Then
                    If (b3 = &H42 OrElse b3 = &H4A) Then
                        'JIS X 0208-1985 or JIS X 0212-1990
                        Return System.Text.Encoding.GetEncoding(50220)
                    End If
                End If
                If (b2 = &H28 AndAlso b3 = &H49) Then
                    '半角カナ
                    Return System.Text.Encoding.GetEncoding(50220)
                ElseIf (i < Length - 3) Then
                    b4 = bytes(i + 3)
                    If (b2 = &H24 AndAlso b3 = &H28 AndAlso b4 = &H44) Then
                        'JIS X 0212-1990
                        Return System.Text.Encoding.GetEncoding(50220)
                    End If
                    If (i < Length - 5 AndAlso
                            b2 = &H26 AndAlso b3 = &H40 AndAlso
                            b4 = &H1B AndAlso
                            bytes(i + 4) = &H24 AndAlso
                            bytes(i + 5) = &H42) Then
                        'JIS X 0213:2004
                        Return System.Text.Encoding.GetEncoding(50220)
                    End If
                End If
            End If
        Next
        ' Three counters score the remaining candidates by how many bytes fall in valid multibyte
        ' sequences. Each pass moves i past a matched sequence so that its bytes are not counted
        ' twice.
        Dim sjisHit As Integer = 0

        Dim utf8Hit As Integer = 0

        Dim sjisSurrHit As Integer = 0

        For i = 0 To Length - 2
            b1 = bytes(i)
            b2 = bytes(i + 1)
            If ((&H81 <= b1 AndAlso b1 <= &H9F) OrElse (&HE0 <= b1 AndAlso b1 <= &HFC)) Then
                If ((&H40 <= b2 AndAlso b2 <= &H7E) OrElse (&H80 <= b2 AndAlso b2 <= &HFC)) Then
                    sjisHit += 2
                    i += 1
                End If
            End If
        Next

        For i = 0 To Length - 2
            b1 = bytes(i)
            b2 = bytes(i + 1)
            If ((&HA1 <= b1 AndAlso b1 <= &HFE AndAlso &HA1 <= b2 AndAlso b2 <= &HFE) OrElse (b1 = &H8E AndAlso &HA1 <= b2 AndAlso b2 <= &HDF)) Then
                sjisSurrHit += 2
                i += 1
            ElseIf (i < Length - 2) Then
                b3 = bytes(i + 2)
                If (b1 = &H8F AndAlso &HA1 <= b2 AndAlso b2 <= &HFE AndAlso &HA1 <= b3 AndAlso b3 <= &HFE) Then
                    sjisSurrHit += 3
                    i += 2
                End If
            End If
        Next

        For i = 0 To Length - 2
            b1 = bytes(i)
            b2 = bytes(i + 1)
            If (&HC0 <= b1 AndAlso b1 <= &HDF AndAlso &H80 <= b2 AndAlso b2 <= &HBF) Then
                utf8Hit += 2
                i += 1
            ElseIf (i < Length - 2) Then
                b3 = bytes(i + 2)
                If (&HE0 <= b1 AndAlso b1 <= &HEF AndAlso &H80 <= b2 AndAlso b2 <= &HBF AndAlso &H80 <= b3 AndAlso b3 <= &HBF) Then
                    utf8Hit += 3
                    i += 2
                End If
            End If
        Next

        ' The strictly highest score wins, and a tie for first place or all scores at zero returns
        ' Nothing. Example: E3 81 82 scores 2 in the first pass (E3 and 81 form a pair), 0 in the
        ' second (81 is below A1) and 3 for UTF-8, so UTF8 is returned.
        If (sjisSurrHit > sjisHit AndAlso sjisSurrHit > utf8Hit) Then
            Return System.Text.Encoding.GetEncoding(51932)
        ElseIf (sjisHit > sjisSurrHit AndAlso sjisHit > utf8Hit) Then
            Return System.Text.Encoding.GetEncoding(932)
        ElseIf (utf8Hit > sjisSurrHit AndAlso utf8Hit > sjisHit) Then
            Return System.Text.Encoding.UTF8
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Runs the chosen operation on the calling thread: 0 copies, 1 moves, 2 deletes, and any other
    ''' mode does nothing. Move and delete exceptions reach the caller, while a copy failure is
    ''' retried and logged inside CopyFile and is not raised.
    ''' </summary>
    Public Sub FileOperation(ByVal intMode As Integer, ByVal strFromPath As String, ByVal strToPath As String)
        Try
            mstrFromPath = strFromPath
            mstrToPath = strToPath

            Select Case intMode
                Case 0 'コピー
                    CopyFile()
                Case 1 '移動
                    MoveFile()
                Case 2 '削除
                    DeleteFile()
            End Select

        Catch
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Returns as soon as the thread starts, so exceptions in the worker never reach this Try; a
    ''' failed move or delete is written to the event log, as CopyFile writes its own. Each thread
    ''' works on a copy of this instance made with its paths, so a later call does not change the
    ''' paths an earlier thread uses.
    ''' </summary>
    Public Sub FileOperation_Asynchronous(ByVal intMode As Integer, ByVal strFromPath As String, ByVal strToPath As String)
        Try
            'コピー/移動元ﾌｧｲﾙと先ﾌｧｲﾙパス格納
            mstrFromPath = strFromPath
            mstrToPath = strToPath
            ' The copy is taken after both fields are set, so it carries this call's paths. The
            ' threads are not joined, and the caller is not told when they finish.
            Dim objOperation As SkFile = CType(MemberwiseClone(), SkFile)

            'ﾓｰﾄﾞで処理分岐
            Select Case intMode
                Case 0 'コピー
                    ' CopyFile catches and logs its own exceptions, so it is started directly
                    ' rather than through WorkerLogged.
                    Dim objThread1 As New Threading.Thread(AddressOf objOperation.CopyFile)
                    objThread1.Start()

                Case 1 '移動
                    Dim objThread2 As New Threading.Thread(Sub() WorkerLogged(AddressOf objOperation.MoveFile))
                    objThread2.Start()

                Case 2 '削除

                    Dim objThread3 As New Threading.Thread(Sub() WorkerLogged(AddressOf objOperation.DeleteFile))
                    objThread3.Start()
            End Select

        Catch
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Tries the copy up to three times. Each failure logs the error number and text and then
    ''' sleeps 10 seconds, including after the third, so a copy that keeps failing takes about 30
    ''' seconds before the final message. A success leaves the loop at once.
    ''' </summary>
    Private Sub CopyFile()

        Dim strFromPath As String
        Dim strToPath As String
        Dim intTryCounter As Integer = 0 'コピー処理カウンタ
        Dim intResult As Integer = 0 'コピー処理結果（0:失敗 -1:成功）

        Dim objLogWriter As New SkLog.SKEventLog

        While intTryCounter < 3

            Try

                strFromPath = mstrFromPath
                strToPath = mstrToPath

                'ファイルコピー
                FileIO.FileSystem.CopyFile(strFromPath, _
                                                strToPath, _
                                                FileIO.UIOption.OnlyErrorDialogs, _
                                                FileIO.UICancelOption.DoNothing)

                '結果に成功を設定
                intResult = -1

            Catch ex As Exception
                '例外が発生した場合は、カウントアップ＆ログ出力後、待機処理へ移行
                intTryCounter = intTryCounter + 1
                objLogWriter.WriteEntry("skfile:" & Err.Number.ToString & ":" & Err.Description, EventLogEntryType.Information)
                ' GoTo skips Exit While, so every failed attempt goes through the wait before the
                ' loop condition is tested again.
                GoTo LOOP_WAIT
            End Try

            'エラーが発生しなかった場合は、処理を抜ける
            Exit While

LOOP_WAIT:

            '待機
            Thread.Sleep(10000)

        End While

        '処理結果が失敗だった場合、ログに出力
        If intResult = 0 Then
            objLogWriter.WriteEntry("skfile:ファイルコピーのリトライ回数が3回を超えたため、処理を中断しました。", EventLogEntryType.Information)
        End If

    End Sub

    ''' <summary>
    ''' Runs a worker on its own thread, where an exception would end the whole process; it is
    ''' written to the event log instead.
    ''' </summary>
    Private Shared Sub WorkerLogged(ByVal worker As Action)
        Try
            worker()
        Catch ex As Exception
            Dim objLogWriter As New SkLog.SKEventLog
            objLogWriter.WriteEntry("skfile:" & Err.Number.ToString & ":" & Err.Description, EventLogEntryType.Information)
        End Try
    End Sub

    ''' <summary>
    ''' Exceptions from the move are not caught here. FileOperation passes them to its caller, and
    ''' the asynchronous path logs them through WorkerLogged.
    ''' </summary>
    Private Sub MoveFile()

        Dim strFromPath As String
        Dim strToPath As String

        strFromPath = mstrFromPath
        strToPath = mstrToPath

        'ファイル移動
        My.Computer.FileSystem.MoveFile(strFromPath, _
                                        strToPath, _
                                        FileIO.UIOption.OnlyErrorDialogs, _
                                        FileIO.UICancelOption.DoNothing)

    End Sub

    '//ファイル削除
    Private Sub DeleteFile()

        Dim strFromPath As String

        ' Only the source path is used, and the file goes to the Recycle Bin instead of being
        ' removed for good.
        strFromPath = mstrFromPath

        '//ファイル削除
        FileIO.FileSystem.DeleteFile(strFromPath, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.SendToRecycleBin)

    End Sub

    '.iniファイルへの書き込み
    Public Sub IniFile_Put(ByVal ApName As String, _
                                 ByVal KeyName As String, _
                                 ByVal Param As String, _
                                 ByVal Filename As String)

        ' The API's return value is dropped, so a failed write is not reported to the caller.
        WritePrivateProfileString(ApName, KeyName, Param, Filename)

    End Sub
    '.iniファイルの読み取り
    Public Function IniFile_Get(ByVal ApName As String, _
                                      ByVal KeyName As String, _
                                      ByVal Defaults As String, _
                                      ByVal Filename As String) As String

        Dim strRet As String
        Dim intNullPos As Integer

        '255分の戻り値を初期化
        strRet = Space(255)

        '.iniファイルから読み込み
        GetPrivateProfileString(ApName, KeyName, Defaults, strRet, Len(strRet), Filename)

        '余分なキャラクタを削除
        intNullPos = InStr(strRet, Chr(0))

        ' The API writes the value into strRet followed by a null character, and the text before
        ' the first null is returned. The 255-character buffer limits a value to 254 characters.
        IniFile_Get = Left(strRet, intNullPos - 1)

    End Function

    ''' <summary>
    ''' アプリケーション データとして使われる共通の配置場所のパスを返す
    ''' </summary>
    ''' <param name="SubFolderName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetApplicationDataPath(ByVal ProgramName As String, ByVal ProgramSubName As String, ByVal ParamArray SubFolderName() As String) As String
        ' Only builds the path; no folder is created. Example: "App", "01", "a", "b" give
        ' <CommonApplicationData>\CalvaNor\App01\a\b. A rooted element in SubFolderName makes
        ' Path.Combine drop everything before it.
        If SubFolderName Is Nothing OrElse SubFolderName.Length = 0 Then
            GetApplicationDataPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "CalvaNor", ProgramName & ProgramSubName)
        Else
            ' Path.Combine with an array joins every element in order, so a and b become a\b
            ' before being placed under the program folder.
            Dim strSubFolder As String = System.IO.Path.Combine(SubFolderName)
            GetApplicationDataPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "CalvaNor", ProgramName & ProgramSubName, strSubFolder)
        End If
    End Function

End Class
End Namespace
