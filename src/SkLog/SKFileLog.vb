Imports System.Windows.Forms
Imports System.Runtime.InteropServices

Namespace SkLog
''' <summary>
''' ファイルLOGを出力する
''' </summary>
<ComClass(SKFileLog.ClassId, SKFileLog.InterfaceId, SKFileLog.EventsId)> _
Public Class SKFileLog

    ''' <summary>
    ''' COM class, interface and events identifiers handed to the ComClass attribute above; changing
    ''' any of them makes COM clients see a different registered type.
    ''' </summary>
    Public Const ClassId As String = "D33EFD97-A3C7-4267-8F9F-81E69FB4EFF0"
    Public Const InterfaceId As String = "D4F66BBA-6154-466b-85F2-F6B887FDA675"
    Public Const EventsId As String = "27B10BF8-AC64-4de8-8DEE-52E4B1F598DA"


    ''' <summary>
    ''' The file name is fixed once, when the instance is created: eight date digits plus .log. It
    ''' is a relative path, so each write resolves it against the process's current directory. It is
    ''' never recomputed, so an instance kept past midnight keeps appending to the earlier day's
    ''' file.
    ''' </summary>
    Public Sub New()
        strLogFile = DateTime.Now.ToString("yyyyMMdd") + ".log"
        textEncoding = System.Text.Encoding.UTF8
    End Sub

#Region "プロパティ"

    ''' <summary>
    ''' Passed as is to File.AppendAllText on every write, so a caller may set any absolute or
    ''' relative path after construction.
    ''' </summary>
    Public Property strLogFile As String


    ''' <summary>
    ''' Encoding used for every append; switching it after records exist mixes encodings within one
    ''' file.
    ''' </summary>
    Public Property textEncoding As System.Text.Encoding

#End Region


#Region "メソッド"
    ''' <summary>
    ''' ファイル書き込み
    ''' </summary>
    ''' <param name="strMessage">書き込みメッセージ</param>
    ''' <param name="intType">メッセージタイプ</param>
    ''' <param name="intLogID">ログ用ID</param>
    Private Function WriteToFile(strMessage As String, Optional intType As EventLogEntryType = EventLogEntryType.Error, Optional intLogID As Int32? = Nothing) As Boolean

        ' Every public append method ends up here. Each call opens the file, appends one record
        ' and closes it, so no handle is kept between calls. A record is the time, the caller's
        ' method name, the message and, only when an ID is given, the ID, separated by commas,
        ' e.g. 09:15:02,SaveButton_Click,保存失敗,42.
        Try
            ' StackFrame(2) skips WriteToFile (frame 0) and the public Append method that called
            ' it (frame 1), so the name logged is that of the code that called Append. With no ID
            ' the record ends in a comma right before the newline.
            If intLogID Is Nothing Then
                '' 通常ログ
                System.IO.File.AppendAllText( _
                    Me.strLogFile, _
                    DateTime.Now.ToString("HH:mm:ss") + "," + _
                    New System.Diagnostics.StackFrame(2).GetMethod().Name + "," + _
                    strMessage + "," & _
                    System.Environment.NewLine, _
                    textEncoding)
            Else
                ' Same layout, with the ID after the last comma.
                System.IO.File.AppendAllText( _
                            Me.strLogFile, _
                            DateTime.Now.ToString("HH:mm:ss") + "," + _
                            New System.Diagnostics.StackFrame(2).GetMethod().Name + "," + _
                            strMessage + "," + _
                            intLogID.Value.ToString & _
                            System.Environment.NewLine, _
                            textEncoding)
            End If
            ' True only means the append completed without throwing.
            Return True
        Catch ex As Exception
            ' Any failure, such as a locked file, a missing directory or denied access, is
            ' swallowed and reported only as False, so a logging problem never stops the caller.
            Return False
        End Try

    End Function


    ''' <summary>
    ''' [概要]プロセスのメモリ使用量を取得する
    ''' </summary>
    ''' <param name="headerStr">ヘッダー文字列</param>
    ''' <returns>メモリ使用量情報の文字列</returns>
    Public Shared Function GetUsingMemoryInfo(Optional headerStr As String = "[プロセスメモリ使用量]") As String
        ' Shared, so it needs no instance. Each figure is bytes divided twice by 1024 with Double
        ' division and printed unrounded, e.g. 1572864 bytes gives 1.5MB. Any exception yields the
        ' fixed error text instead of propagating.
        Try
            Dim proc As Process
            proc = Process.GetCurrentProcess()
            ' Refresh drops cached process figures so the sizes read below are current.
            proc.Refresh()

            ' .NET Frameworkが管理しているおおよそのメモリの使用量を評価する
            Dim totalMem As String = String.Format("GetTotalMemory={0}MB", GC.GetTotalMemory(False) / 1024 / 1024)

            ' プライベートバイト数
            Dim privateByte As String = String.Format(":PrivateMemorySize64={0}MB", proc.PrivateMemorySize64 / 1024 / 1024)
            '' ワーキングセット
            Dim workingSet As String = String.Format(":WorkingSet64={0}MB", proc.WorkingSet64 / 1024 / 1024)
            ' プロセスのメモリ仮想空間使用量
            Dim virtualMem As String = String.Format(":VirtualMemorySize64={0}MB", proc.VirtualMemorySize64 / 1024 / 1024)

            ' The header is joined with no separator, and each later part brings its own leading
            ' colon, e.g. [プロセスメモリ使用量]GetTotalMemory=1.5MB:PrivateMemorySize64=...
            Return headerStr + totalMem + privateByte + workingSet + virtualMem

        Catch ex As Exception
            Return "メモリ使用量情報取得エラー"
        End Try


    End Function


    ''' <summary>
    ''' [概要]PCのメモリ使用量を取得する
    ''' </summary>
    ''' <returns>PCのメモリ使用量情報の文字列</returns>
    Public Shared Function GetTotalMemoryInfo() As String
        ' Builds one colon-separated line of machine-wide figures: four from My.Computer.Info,
        ' then five from the Windows Memory performance counters, all in MB with two decimals. Any
        ' failure, including counters that cannot be opened, returns the fixed error text instead.
        Try
            Dim PhysMem As Double
            Dim avPhysMem As Double
            Dim VirtualMem As Double
            Dim avVirtualMem As Double

            '物理メモリ
            PhysMem = My.Computer.Info.TotalPhysicalMemory / 1024 / 1024
            '利用可能な物理メモリ
            avPhysMem = My.Computer.Info.AvailablePhysicalMemory / 1024 / 1024
            '仮想メモリ
            VirtualMem = My.Computer.Info.TotalVirtualMemory / 1024 / 1024
            '利用可能な仮想メモリ
            avVirtualMem = My.Computer.Info.AvailableVirtualMemory / 1024 / 1024

            Dim msg As New System.Text.StringBuilder

            msg.Append("[トータルメモリ使用量]")
            ' The 0.00 format rounds to two decimals, e.g. 8589934592 bytes prints as 8192.00.
            msg.Append(String.Format("物理メモリの大きさ={0}MB", PhysMem.ToString("0.00")))
            msg.Append(String.Format(":利用可能な物理メモリ={0}MB", avPhysMem.ToString("0.00")))
            msg.Append(String.Format(":仮想メモリの大きさ={0}MB", VirtualMem.ToString("0.00")))
            msg.Append(String.Format(":利用可能な仮想メモリ={0}MB", avVirtualMem.ToString("0.00")))


            ' The instance name is empty because the Memory category has a single instance;
            ' counters are read on the local machine.
            Dim pc1 As New PerformanceCounter("Memory", "Commit Limit", "")         ' ページング ファイルを含めた仮想メモリの最大サイズ
            Dim pc2 As New PerformanceCounter("Memory", "Committed Bytes", "")      ' コミットバイト数
            Dim pc3 As New PerformanceCounter("Memory", "Pool Paged Bytes", "")     ' ページプールにコミットされているメモリの大きさ
            Dim pc4 As New PerformanceCounter("Memory", "Pool Paged Resident Bytes", "") ' ページ プールの中で物理メモリ上に確保されているメモリ使用量。
            Dim pc5 As New PerformanceCounter("Memory", "Pool Nonpaged Bytes", "")  ' 非ページ プールにコミットされているメモリの大きさ

            ' コミット最大サイズを取得する(※物理メモリ量＋ページング ファイル サイズ)
            Dim nCommitLimit As Double = pc1.NextValue / 1024 / 1024

            ' コミット済みサイズ
            Dim nCommittedBytes As Double = pc2.NextValue / 1024 / 1024

            ' ページプールにコミットされているメモリの大きさ
            Dim nPoolPagedBytes As Double = pc3.NextValue / 1024 / 1024

            ' ページ プールの中で物理メモリ上に確保されているメモリ使用量
            Dim nPoolPagedResidentBytes As Double = pc4.NextValue / 1024 / 1024

            ' 非ページ プールにコミットされているメモリの大きさ
            Dim nPoolNonpagedBytes As Double = pc5.NextValue / 1024 / 1024

            ' カウンタを解放する
            pc1.Dispose()
            ' Every value was already copied into a Double, so disposing the counters here does
            ' not affect the text built below.
            pc2.Dispose()
            pc3.Dispose()
            pc4.Dispose()
            pc5.Dispose()

            msg.Append(String.Format(":コミット最大サイズ(物理メモリ量＋ページング ファイル サイズ)={0}MB", nCommitLimit.ToString("0.00")))
            msg.Append(String.Format(":コミット済みサイズ={0}MB", nCommittedBytes.ToString("0.00")))
            msg.Append(String.Format(":ページプールにコミットされているメモリの大きさ={0}MB", nPoolPagedBytes.ToString("0.00")))
            msg.Append(String.Format(":ページ プールの中で物理メモリ上に確保されているメモリ使用量={0}MB", nPoolPagedResidentBytes.ToString("0.00")))
            msg.Append(String.Format(":非ページ プールにコミットされているメモリの大きさ={0}MB", nPoolNonpagedBytes.ToString("0.00")))

            Return msg.ToString
        Catch ex As Exception
            Return "Totalメモリ情報取得エラー"
        End Try
    End Function
    ''' <summary>
    ''' 例外の情報を取得する
    ''' </summary>
    Public Shared Function GetExceptionInfo(exc As Exception, Optional isInnerExcepion As Boolean = False) As String
        ' Nothing gives an empty string, which is also where the recursion below stops.
        If IsNothing(exc) = True Then
            Return ""
        End If
        Dim msg As New System.Text.StringBuilder
        ' The flag only changes the heading; the recursive call sets it so nested levels are
        ' labelled as inner exceptions.
        If isInnerExcepion = True Then
            msg.Append("[内部例外情報]")
        Else
            msg.Append("[例外情報]")
        End If
        msg.AppendLine(exc.Message)
        ' The stack trace is appended with no trailing newline; the AppendLine below separates it
        ' from the next level.
        msg.Append(exc.StackTrace)

        If IsNothing(exc.InnerException) = False Then
            ' Recurses once per InnerException, so a chain of three exceptions gives one [例外情報]
            ' block followed by two [内部例外情報] blocks.
            Dim strInner As String = GetExceptionInfo(exc.InnerException, True)
            msg.AppendLine("")
            msg.Append(strInner)
        End If

        Return msg.ToString
    End Function


    ''' <summary>
    ''' Zero is treated as no ID, so through this method an ID of 0 never reaches the file.
    ''' </summary>
    Public Function Append(strMessage As String, Optional intType As EventLogEntryType = EventLogEntryType.Error, Optional intLogID As Integer = 0) As Boolean
        Dim logId As Int32? = Nothing
        If intLogID <> 0 Then
            logId = intLogID
        End If
        Return WriteToFile(strMessage, intType, logId)
    End Function

    ''' <summary>
    ''' The memory summary is appended right after the message text, with only its own header
    ''' between them. Unlike Append, an ID of 0 passed here is written.
    ''' </summary>
    Public Function AppendWithMemoryWorkingSet64(strMessage As String, Optional intType As EventLogEntryType = EventLogEntryType.Error, Optional intLogID As Int32? = Nothing) As Boolean
        Dim strMemInfo As String = SKFileLog.GetUsingMemoryInfo("[メモリ確認]:")
        Dim message As String = strMessage & strMemInfo
        Return WriteToFile(message, intType, intLogID)
    End Function

    ''' <summary>
    ''' Builds a multi-line message: the exception chain, then optionally the process and machine
    ''' memory lines. One record therefore spans several lines of the file, with the time and method
    ''' name only on the first.
    ''' </summary>
    Public Function AppendWithException(exp As Exception, withMemoryInfo As Boolean _
                                           , Optional intType As EventLogEntryType = EventLogEntryType.Error, Optional intLogID As Int32? = Nothing) As Boolean

        Dim msg As New System.Text.StringBuilder
        ' Passing Nothing yields an empty string, so the record's first line then holds only the
        ' time and method name.
        Dim strExc As String = GetExceptionInfo(exp)
        msg.AppendLine(strExc)

        If withMemoryInfo = True Then
            Dim strMemInfo1 As String = SKFileLog.GetUsingMemoryInfo("[プロセスメモリ使用量]")
            Dim strMemInfo2 As String = SKFileLog.GetTotalMemoryInfo()
            msg.AppendLine(strMemInfo1)
            msg.AppendLine(strMemInfo2)
        End If
        Return WriteToFile(msg.ToString, intType, intLogID)
    End Function

#End Region


End Class
End Namespace
