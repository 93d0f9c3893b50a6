Imports System.IO
Imports Xunit

''' <summary>
''' Checks SkSecurity and SkLog. The ciphers are round-tripped: Rijndael with a fixed 32-byte key
''' and 16-byte IV, the IC card wrap, the AES string helpers and Triple DES, and a wrong key must
''' fail with a cryptographic exception. The file, event and message logs write the caller's method
''' name with each entry. The constructor creates the temp folder before any fact writes to it.
''' </summary>
Public Class SecurityAndLogTests

    ''' <summary>
    ''' The Guid gives each instance its own folder, so tests that run at the same time don't share
    ''' log files.
    ''' </summary>
    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "log" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(_folder)
    End Sub

    <Fact>
    Public Sub RijndaelTextAndBytesComeBack()
        Dim security As New SkSecurity.SkSecurity
        Dim key As Byte() = Enumerable.Range(1, 32).Select(Function(i) CByte(i)).ToArray()
        Dim iv As Byte() = Enumerable.Range(100, 16).Select(Function(i) CByte(i)).ToArray()
        Dim text As String = ""
        Dim bytes As Byte() = Nothing
        ' Angoka returns both the cipher bytes and the same bytes as decimal numbers joined by
        ' underscores; the short text fills one 16-byte block.
        security.Angoka("秘密 text", text, bytes, key, iv)
        Assert.Equal(String.Join("_", bytes), text)
        Assert.Equal(16, bytes.Length)

        Dim plain As String = ""
        security.Fukugo(plain, bytes, key, iv)
        Assert.Equal("秘密 text", plain)
        plain = ""
        ' An empty separator still reads the underscore-joined form, and "," reads the same
        ' numbers joined by commas.
        security.fukugo(plain, text, "", key, iv)
        Assert.Equal("秘密 text", plain)
        plain = ""
        security.fukugo(plain, text.Replace("_", ","), ",", key, iv)
        Assert.Equal("秘密 text", plain)
        ' A different 32-byte key, made of the IV repeated twice, fails with a
        ' CryptographicException or subtype instead of returning wrong text.
        Assert.ThrowsAny(Of Security.Cryptography.CryptographicException)(Sub() security.Fukugo(plain, bytes, iv.Concat(iv).ToArray(), iv))
    End Sub

    <Fact>
    Public Sub CardIdWrapsTheUsbId()
        Dim security As New SkSecurity.SkSecurity
        Dim card As Byte() = Nothing
        ' The USB id is wrapped under the card id, and unwrapping with the same first two
        ' arguments gives it back.
        security.Angoka_ICCard(0, "0123ABZ", "USB-42", card)
        Dim usb As String = ""
        security.fukugo_ICCard(0, "0123ABZ", usb, card)
        Assert.Equal("USB-42", usb)
    End Sub

    <Fact>
    Public Sub AesAndTripleDesComeBack()
        ' Keys longer than 32 bytes and a single-character key both round-trip, and a different
        ' key gives different cipher text.
        Dim secret As String = SkSecurity.SecurityAngo.EncryptString("line 行", "a key longer than the thirty-two bytes of an AES key")
        Assert.Equal("line 行", SkSecurity.SecurityAngo.DecryptString(secret, "a key longer than the thirty-two bytes of an AES key"))
        Assert.Equal("short", SkSecurity.SecurityAngo.DecryptString(SkSecurity.SecurityAngo.EncryptString("short", "k"), "k"))
        Assert.NotEqual(secret, SkSecurity.SecurityAngo.EncryptString("line 行", "other key"))

        Dim des As New SkSecurity.SkSimple3Des("password")
        Dim data As String = des.EncryptData("三重 DES")
        Assert.Equal("三重 DES", des.DecryptData(data))
        ' Decrypting with the wrong password throws instead of returning garbled text.
        Assert.ThrowsAny(Of Security.Cryptography.CryptographicException)(Function() New SkSecurity.SkSimple3Des("wrong").DecryptData(data))
    End Sub

    <Fact>
    Public Sub FileLogWritesTimeCallerMessageAndId()
        ' Each line is time, calling method name, message and id, separated by commas, and the id
        ' is left empty when none is given.
        Dim log As New SkLog.SKFileLog With {.strLogFile = Path.Combine(_folder, "a.log")}
        Assert.True(log.Append("plain"))
        Assert.True(log.Append("with id", EventLogEntryType.Warning, 7))
        Assert.True(log.AppendWithMemoryWorkingSet64("memory"))
        Dim inner As New InvalidOperationException("inner cause")
        Assert.True(log.AppendWithException(New Exception("outer", inner), False))
        Assert.True(log.AppendWithException(New Exception("with memory"), True, EventLogEntryType.Error, 9))
        Dim lines As String() = File.ReadAllLines(log.strLogFile)
        Assert.Matches("^\d\d:\d\d:\d\d,FileLogWritesTimeCallerMessageAndId,plain,$", lines(0))
        Assert.Matches("^\d\d:\d\d:\d\d,FileLogWritesTimeCallerMessageAndId,with id,7$", lines(1))
        ' The memory variant appends a tagged GetTotalMemory figure after the message, and
        ' exceptions add outer and inner messages plus process memory when asked.
        Assert.Contains("memory[メモリ確認]:GetTotalMemory=", lines(2))
        Dim text As String = File.ReadAllText(log.strLogFile)
        Assert.Contains("[例外情報]outer", text)
        Assert.Contains("[内部例外情報]inner cause", text)
        Assert.Contains("[プロセスメモリ使用量]", text)
        Assert.StartsWith("[例外情報]outer" & Environment.NewLine, SkLog.SKFileLog.GetExceptionInfo(New Exception("outer")))
        ' Nothing gives an empty string rather than an exception.
        Assert.Equal("", SkLog.SKFileLog.GetExceptionInfo(Nothing))
        Assert.StartsWith("[h]GetTotalMemory=", SkLog.SKFileLog.GetUsingMemoryInfo("[h]"))

        ' If the folder does not exist, Append returns False instead of throwing.
        log.strLogFile = Path.Combine(_folder, "missing", "b.log")
        Assert.False(log.Append("nowhere"))
    End Sub

    <Fact>
    Public Sub EventLogKeepsEntriesInMonosLocalStore()
        Dim eventLog As New SkLog.SKEventLog
        Dim source As String = "SecurityTests" & Guid.NewGuid().ToString("N").Substring(0, 8)
        ' The entry text is prefixed with the caller's name and a slash, and the id becomes the
        ' InstanceId; the source is deleted afterwards so runs don't accumulate sources.
        Assert.True(eventLog.CreateEventSource(source, "SecurityTestLog"))
        Assert.True(eventLog.WriteEntry("written", EventLogEntryType.Warning, 3, source, "SecurityTestLog"))
        Dim entries = New EventLog("SecurityTestLog").Entries.Cast(Of EventLogEntry)()
        Assert.Contains(entries, Function(e) e.Source = source AndAlso e.Message = "EventLogKeepsEntriesInMonosLocalStore/written" AndAlso e.InstanceId = 3)
        Assert.True(eventLog.DeleteEventSource(source))
    End Sub

    <Fact>
    Public Sub MessageLogWithoutABoxReturnsTrue()
        ' With NoMessage, no box is shown and Show returns True.
        Dim messageLog As New SkLog.SKMessageLog With {.blnShowMessageBox = SkLog.SKMessageLog.ShowMessageBox.NoMessage}
        Assert.True(messageLog.Show("quiet", EventLogEntryType.Error, 1))
    End Sub

End Class
