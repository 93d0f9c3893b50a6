Imports System.IO
Imports System.Text
Imports System.Threading
Imports Xunit

''' <summary>
''' Checks SkFile against a unique temp folder created in the constructor. It covers text input in
''' Shift_JIS and text output, CSV-style quoting, file-in-use checks and encoding detection. It also
''' covers copy, move and delete by code, both directly and on background threads, and the
''' application data path. The background calls return before the work is done, so the test polls
''' the file system or the event log for up to five seconds.
''' </summary>
Public Class SkFileTests

    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "skfile" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' xUnit builds a new instance for each fact, so this SkFile object is not shared between
    ''' tests.
    ''' </summary>
    Private ReadOnly _file As New SkFile.SkFile

    Public Sub New()
        Directory.CreateDirectory(_folder)
    End Sub

    Private Function FilePath(name As String) As String
        Return Path.Combine(_folder, name)
    End Function

    <Fact>
    Public Sub TextFilesAreReadAsShiftJisAndWritten()
        File.WriteAllBytes(FilePath("sjis.txt"), Encoding.GetEncoding("shift_jis").GetBytes("一行目" & vbCrLf & "二行目"))
        Dim text As String = "前:"
        ' The text form appends to what the variable already holds and ends every line with CRLF,
        ' including the last; the array form returns the lines without terminators.
        _file.Textfile_Input(FilePath("sjis.txt"), text)
        Assert.Equal("前:一行目" & vbCrLf & "二行目" & vbCrLf, text)
        Dim lines As String() = Nothing
        _file.Textfile_Input(FilePath("sjis.txt"), lines)
        Assert.Equal({"一行目", "二行目"}, lines)

        File.WriteAllBytes(FilePath("empty.txt"), {})
        text = ""
        _file.Textfile_Input(FilePath("empty.txt"), text)
        ' An empty file still yields one CRLF, or an array with a single Nothing element.
        Assert.Equal(vbCrLf, text)
        _file.Textfile_Input(FilePath("empty.txt"), lines)
        Assert.Equal(New String() {Nothing}, lines)
        Assert.Throws(Of FileNotFoundException)(Sub() _file.Textfile_Input(FilePath("none.txt"), text))

        ' Textfile_Output replaces the file's contents, and Textfile_Append adds to them or
        ' creates the file when it is missing.
        _file.Textfile_Output(FilePath("out.txt"), "abc")
        _file.Textfile_Output(FilePath("out.txt"), "first")
        _file.Textfile_Append(FilePath("out.txt"), ",second")
        _file.Textfile_Append(FilePath("new.txt"), "made")
        Assert.Equal("first,second", File.ReadAllText(FilePath("out.txt")))
        Assert.Equal("made", File.ReadAllText(FilePath("new.txt")))
    End Sub

    <Fact>
    Public Sub FieldsAreQuotedOnlyWhenNeeded()
        ' The separator is always appended. Quotes are added when the value holds the separator, a
        ' quote or a leading space, and inner quotes are doubled. A CRLF is removed without
        ' quoting, but a lone LF is kept inside quotes.
        Assert.Equal("plain,", _file.EncloseDoubleQuotesIfNeed("plain", ","))
        Assert.Equal("""a,b"",", _file.EncloseDoubleQuotesIfNeed("a,b", ","))
        Assert.Equal("""say """"hi""""""" & vbTab, _file.EncloseDoubleQuotesIfNeed("say ""hi""", vbTab))
        Assert.Equal(""" lead"",", _file.EncloseDoubleQuotesIfNeed(" lead", ","))
        Assert.Equal("onetwo,", _file.EncloseDoubleQuotesIfNeed("one" & vbCrLf & "two", ","))
        Assert.Equal("""one" & vbLf & "two"",", _file.EncloseDoubleQuotesIfNeed("one" & vbLf & "two", ","))
    End Sub

    <Fact>
    Public Sub FileInUseCheck()
        ' A missing file and an unlocked file both report not in use, and the check leaves the
        ' file in place.
        Assert.False(_file.CheckFileUsing(FilePath("missing.txt")))
        File.WriteAllText(FilePath("free.txt"), "x")
        Assert.False(_file.CheckFileUsing(FilePath("free.txt")))
        Assert.True(File.Exists(FilePath("free.txt")))
    End Sub

    <Fact>
    Public Sub EncodingsAreRecognised()
        Dim text As String = "日本語のテキストです"
        ' ASCII and Unicode come back as the very same Encoding instances, while ISO-2022-JP
        ' (50220), Shift_JIS (932), EUC-JP (51932) and UTF-8 (65001) are told apart by code page.
        ' Bytes that fit none of them give Nothing.
        Assert.Same(Encoding.ASCII, _file.GetCode(Encoding.ASCII.GetBytes("plain text")))
        Assert.Same(Encoding.Unicode, _file.GetCode(Encoding.Unicode.GetBytes("ab")))
        Assert.Equal(50220, _file.GetCode(Encoding.GetEncoding(50220).GetBytes(text)).CodePage)
        Assert.Equal(932, _file.GetCode(Encoding.GetEncoding(932).GetBytes(text)).CodePage)
        Assert.Equal(51932, _file.GetCode(Encoding.GetEncoding(51932).GetBytes(text)).CodePage)
        Assert.Equal(65001, _file.GetCode(Encoding.UTF8.GetBytes(text)).CodePage)
        Assert.Null(_file.GetCode({&H1, &H80, &HFF}))
    End Sub

    <Fact>
    Public Sub FilesAreCopiedMovedAndDeleted()
        File.WriteAllText(FilePath("a.txt"), "data")
        ' Code 0 copies, 1 moves and 2 deletes, and the destination is not used for a delete;
        ' moving a missing file throws FileNotFoundException.
        _file.FileOperation(0, FilePath("a.txt"), FilePath("b.txt"))
        Assert.Equal("data", File.ReadAllText(FilePath("b.txt")))
        _file.FileOperation(1, FilePath("b.txt"), FilePath("c.txt"))
        Assert.False(File.Exists(FilePath("b.txt")))
        Assert.True(File.Exists(FilePath("c.txt")))
        _file.FileOperation(2, FilePath("c.txt"), "")
        Assert.False(File.Exists(FilePath("c.txt")))
        Assert.Throws(Of FileNotFoundException)(Sub() _file.FileOperation(1, FilePath("c.txt"), FilePath("d.txt")))

        _file.FileOperation_Asynchronous(0, FilePath("a.txt"), FilePath("e.txt"))
        Assert.True(SpinWait.SpinUntil(Function() File.Exists(FilePath("e.txt")), 5000))
        _file.FileOperation_Asynchronous(1, FilePath("e.txt"), FilePath("f.txt"))
        Assert.True(SpinWait.SpinUntil(Function() File.Exists(FilePath("f.txt")), 5000))
        _file.FileOperation_Asynchronous(2, FilePath("f.txt"), "")
        Assert.True(SpinWait.SpinUntil(Function() Not File.Exists(FilePath("f.txt")), 5000))

        ' Each thread keeps its own paths, and a failed move is logged instead of ending the process.
        File.WriteAllText(FilePath("g.txt"), "g")
        ' Two copies started back to back must both arrive, so each background operation keeps its
        ' own source and destination.
        _file.FileOperation_Asynchronous(0, FilePath("a.txt"), FilePath("h.txt"))
        _file.FileOperation_Asynchronous(0, FilePath("g.txt"), FilePath("i.txt"))
        Assert.True(SpinWait.SpinUntil(Function() File.Exists(FilePath("h.txt")) AndAlso File.Exists(FilePath("i.txt")), 5000))
        ' The failed move must show up in the Application event log with the missing path.
        _file.FileOperation_Asynchronous(1, FilePath("gone.txt"), FilePath("j.txt"))
        Assert.True(SpinWait.SpinUntil(Function() Logged(FilePath("gone.txt")), 5000))
    End Sub

    Private Shared Function Logged(text As String) As Boolean
        ' Other tests write to the same log at the same time: until it exists, or while an entry is
        ' half written, Mono's local log can't be read, so the poll tries again.
        Try
            ' Any exception while reading counts as not yet logged, so the polling loop keeps
            ' going.
            Return New EventLog("Application").Entries.Cast(Of EventLogEntry)().Any(Function(e) e.Message.Contains(text))
        Catch ex As Exception
            Return False
        End Try
    End Function

    <Fact>
    Public Sub ApplicationDataPathAndIniFiles()
        Dim root As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "CalvaNor")
        ' The application name and number are joined without a separator under a fixed folder in
        ' the common application data path, and each extra argument adds a subfolder.
        Assert.Equal(Path.Combine(root, "App01"), _file.GetApplicationDataPath("App", "01"))
        Assert.Equal(Path.Combine(root, "App01", "a", "b"), _file.GetApplicationDataPath("App", "01", "a", "b"))
        ' Both INI calls are only required to throw a TypeLoadException or a subtype here.
        Assert.ThrowsAny(Of TypeLoadException)(Sub() _file.IniFile_Put("s", "k", "v", FilePath("a.ini")))
        Assert.ThrowsAny(Of TypeLoadException)(Function() _file.IniFile_Get("s", "k", "", FilePath("a.ini")))
    End Sub

End Class
