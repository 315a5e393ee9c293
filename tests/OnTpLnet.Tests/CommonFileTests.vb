Imports System.IO

''' <summary>
''' Runs CommonFile's file, folder, path, reading, writing and logging helpers against a folder made
''' fresh for each test instance.
''' </summary>
Public Class CommonFileTests

    Private ReadOnly Dir As String

    Public Sub New()
        ' The shell operations need FormMain, their owner window, as the program sets it.
        Global.OnTpLnet.My.MyProject.Forms.FormMain.Show()
        ' The GUID in "N" form, 32 hex digits with no hyphens, gives each instance its own folder,
        ' so tests never see each other's files.
        Dir = IO.Path.Combine(IO.Path.GetTempPath(), "OnTpLnetFile" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Dir)
    End Sub

    <Fact>
    Public Sub PicksFolder()
        ' AcceptNextDialog is called just before each call that is expected to put up a dialog or
        ' message.
        AcceptNextDialog()
        Dim Picked As String = CommonFile.OpenDialogFolder(Global.OnTpLnet.My.MyProject.Forms.FormMain)
        ' Accepted, it gives the folder selected; cancelled, it would give "".
        Assert.Equal("C:\Windows", Picked)
    End Sub

    ' On a file and on a folder.
    <Fact>
    Public Sub CopiesMovesRenamesAndDeletes()
        ' The setup and the asserts use "/" paths while CommonFile is handed "\" paths; both forms
        ' are expected to name the same items.
        File.WriteAllText(Dir & "/a.txt", "A")
        Directory.CreateDirectory(Dir & "/sub/deep")
        File.WriteAllText(Dir & "/sub/deep/b.txt", "B")
        CommonFile.File_Copy(Dir & "\a.txt", Dir & "\c.txt")
        CommonFile.File_Copy(Dir & "\sub", Dir & "\copy")
        Assert.Equal("A", File.ReadAllText(Dir & "/c.txt"))
        Assert.Equal("B", File.ReadAllText(Dir & "/copy/deep/b.txt"))
        ' Moving c.txt onto an existing folder puts the file inside it, so after the rename it is
        ' found at renamed/c.txt.
        CommonFile.File_Move(Dir & "\c.txt", Dir & "\copy")
        CommonFile.File_Rename(Dir & "\copy", Dir & "\renamed")
        Assert.Equal("A", File.ReadAllText(Dir & "/renamed/c.txt"))
        Assert.False(File.Exists(Dir & "/c.txt"))
        CommonFile.File_Delete(Dir & "\renamed")
        CommonFile.File_Delete(Dir & "\a.txt")
        ' Only sub is left: the copied folder was renamed and then deleted with its contents, and
        ' a.txt was deleted.
        Assert.Equal({Dir & "/sub"}, Directory.GetFileSystemEntries(Dir))
    End Sub

    <Fact>
    Public Sub FindsSystemAndSpecialFolders()
        Dim Tmp As String = Environment.GetEnvironmentVariable("TMPDIR")
        ' The temp folder follows TMPDIR, or "/tmp" when TMPDIR is unset, and always ends with
        ' exactly one "/".
        Assert.Equal(If(String.IsNullOrEmpty(Tmp), "/tmp", Tmp.TrimEnd("/"c)) & "/", CommonFile.SystemFolder(CommonFile.ENUM_SPECIAL_FOLDER.CSIDL_TEMP))
        ' CSIDL_WINDOWS gives windir as it stands, and CSIDL_SYSTEM gives windir plus "\system32";
        ' once windir is cleared, the Windows folder comes back as "".
        Environment.SetEnvironmentVariable("windir", "C:\Windows")
        Assert.Equal("C:\Windows", CommonFile.SystemFolder(CommonFile.ENUM_SPECIAL_FOLDER.CSIDL_WINDOWS))
        Assert.Equal("C:\Windows\system32", CommonFile.SystemFolder(CommonFile.ENUM_SPECIAL_FOLDER.CSIDL_SYSTEM))
        Environment.SetEnvironmentVariable("windir", Nothing)
        Assert.Equal("", CommonFile.SystemFolder(CommonFile.ENUM_SPECIAL_FOLDER.CSIDL_WINDOWS))
        ' APPDATA and PERSONAL match .NET's Environment.GetFolderPath, while FAVORITES gives "".
        Assert.Equal(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), CommonFile.SystemFolder(CommonFile.ENUM_SPECIAL_FOLDER.CSIDL_APPDATA))
        Assert.Equal(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), CommonFile.SystemFolder(CommonFile.ENUM_SPECIAL_FOLDER.CSIDL_PERSONAL))
        Assert.Equal("", CommonFile.SystemFolder(CommonFile.ENUM_SPECIAL_FOLDER.CSIDL_FAVORITES))
    End Sub

    <Fact>
    Public Sub SplitsFileNames()
        ' Setting Full stores a name that the other properties split when called without an
        ' argument. A call with an argument, such as Ext("a\b"), stores that text too, which is
        ' why Name then returns "b".
        CommonFile.Full = "C:\dir.x\sub\name.tar.gz"
        Assert.Equal("C:\dir.x\sub\name.tar.gz", CommonFile.Full)
        Assert.Equal("C:\dir.x\sub", CommonFile.Path)
        Assert.Equal("C:\dir.x\sub", CommonFile.PathApp)
        Assert.Equal("name.tar.gz", CommonFile.Name)
        ' Base and Ext split at the last dot of the name only, so "name.tar.gz" gives "name.tar"
        ' and "gz", and the dot in "dir.x" is not used.
        Assert.Equal("name.tar", CommonFile.Base)
        Assert.Equal("gz", CommonFile.Ext)
        Assert.Equal("C:\dir.x\sub\name.tar", CommonFile.PathBase)
        Assert.Equal("C:\dir.x\sub", CommonFile.ParentPath)
        Assert.Equal("sub", CommonFile.Parent)
        CommonFile.Full = "docs\readme.md"
        Assert.Equal("docs", CommonFile.Parent)
        Assert.Equal("", CommonFile.Ext("a\b"))
        Assert.Equal("b", CommonFile.Name)
        Assert.Equal("", CommonFile.Path("plain"))
        ' When the stored name has no folder part, as with "plain", PathApp falls back to the
        ' program's folder.
        Assert.Equal(Global.OnTpLnet.My.Application.Info.DirectoryPath, CommonFile.PathApp)
    End Sub

    ' A failed open shows its message and gives -1.
    <Fact>
    Public Sub OpensForReadWriteAndAppend()
        ' A successful open returns a file number above 0.
        Assert.True(CommonFile.File_OpenWrite(Dir & "\w.txt", CommonFile.ENUM_FILE_TYPE.FILE_TYPE_TEXT) > 0)
        Assert.True(CommonFile.File_OpenAppend(Dir & "\a.txt") > 0)
        File.WriteAllText(Dir & "/r.txt", "x")
        Assert.True(CommonFile.File_OpenRead(Dir & "\r.txt") > 0)
        AcceptNextDialog()
        Assert.Equal(-1, CommonFile.File_OpenRead(Dir & "\missing\r.txt"))
        AcceptNextDialog()
        ' a.txt is still open for appending from the call above, and this second open of it gives
        ' -1.
        Assert.Equal(-1, CommonFile.File_OpenAppend(Dir & "\a.txt"))
    End Sub

    <Fact>
    Public Sub ReadsWholeFiles()
        ' The text holds a header line, an empty line and a "//" line, all ended by LF.
        File.WriteAllText(Dir & "/t.txt", "head" & vbLf & "a" & vbLf & vbLf & "//c" & vbLf & "b" & vbLf)
        Assert.Equal(Text.Encoding.ASCII.GetBytes("head" & vbLf & "a" & vbLf & vbLf & "//c" & vbLf & "b" & vbLf), CommonFile.File_OpenReadBinary(Dir & "\t.txt"))
        ' The second argument skips that many leading lines, and every line comes back ended by
        ' CRLF; with the third argument True, the empty line is dropped.
        Assert.Equal("a" & vbCrLf & vbCrLf & "//c" & vbCrLf & "b" & vbCrLf, CommonFile.File_OpenReadString(Dir & "\t.txt", 1))
        Assert.Equal("head" & vbCrLf & "a" & vbCrLf & "//c" & vbCrLf & "b" & vbCrLf, CommonFile.File_OpenReadString(Dir & "\t.txt", 0, True))
        ' The lines come back without their ends. The third argument True leaves out the "//c"
        ' line and keeps the empty one; the fourth argument True drops the empty line and keeps
        ' "//c".
        Assert.Equal({"a", "", "b"}, CommonFile.File_OpenReadToken(Dir & "\t.txt", 1, True))
        Assert.Equal({"head", "a", "//c", "b"}, CommonFile.File_OpenReadToken(Dir & "\t.txt", 0, False, True))
        ' A file that cannot be opened gives "" after its message.
        AcceptNextDialog()
        Assert.Equal("", CommonFile.File_OpenReadString(Dir & "\missing.txt"))
    End Sub

    ' [column, row]; quotes keep a delimiter only without FlgRpd.
    <Fact>
    Public Sub ReadsCsv()
        ' The first row is a, the quoted "b,c" and two empty fields; the second row is an empty
        ' field and x. The result is as wide as the widest row, so the short row's missing cells
        ' are Nothing rather than "".
        File.WriteAllText(Dir & "/c.csv", "a,""b,c"",," & vbLf & ",x" & vbLf)
        Dim R(,) As String = CommonFile.File_OpenReadArrayCSV(Dir & "\c.csv")
        Assert.Equal({"a", "b,c", "", "", "", "x", Nothing, Nothing}, {R(0, 0), R(1, 0), R(2, 0), R(3, 0), R(0, 1), R(1, 1), R(2, 1), R(3, 1)})
        R = CommonFile.File_OpenReadArrayCSV(Dir & "\c.csv", ",", True)
        ' Traced: the quoted field splits into "b and c" with a quote mark left on each part, so
        ' the row's later fields move one column to the right.
        Assert.Equal({"a", """b", "c""", "", "", "x"}, {R(0, 0), R(1, 0), R(2, 0), R(3, 0), R(0, 1), R(1, 1)})
    End Sub

    <Fact>
    Public Sub WritesTextAndEmptyFiles()
        File.WriteAllText(Dir & "/n.txt", "old")
        CommonFile.File_OpenWriteString(Dir & "\s.txt", "text")
        CommonFile.MakeNullFile(Dir & "\n.txt")
        ' File_OpenWriteString ends the text with CRLF, and MakeNullFile cuts an existing file to
        ' zero bytes.
        Assert.Equal("text" & vbCrLf, File.ReadAllText(Dir & "/s.txt"))
        Assert.Equal(0L, New FileInfo(Dir & "/n.txt").Length)
        ' A file that cannot be opened is passed over after its message.
        AcceptNextDialog()
        CommonFile.File_OpenWriteString(Dir & "\missing\s.txt", "text")
    End Sub

    ' Folders for parents, files for leaves, numbered names, a circled suffix for a repeat.
    <Fact>
    Public Sub BuildsFolderTreeFromOutline()
        ' Tab depth sets nesting: Top holds A:B, which holds Leaf, and C"q sits under Top. The
        ' "//note" line is a comment, a second Top follows, and END closes the outline.
        File.WriteAllText(Dir & "/o.txt", "Top" & vbLf & vbTab & "A:B" & vbLf & vbTab & vbTab & "Leaf" & vbLf &
                          vbTab & "C""q" & vbLf & "//note" & vbLf & "Top" & vbLf & "END" & vbLf)
        Directory.CreateDirectory(Dir & "/root/stale")
        CommonFile.MakeFolderAuto(Dir & "\o.txt", Dir & "\root")
        ' Traced: the first entry, Top, gets no number, and later entries are numbered 1 to 4 in
        ' outline order. The second Top has no children, so it becomes a file named "4 Top" with a
        ' circled suffix. The stale folder is gone.
        Assert.Equal({"4 Top①", "Top"}, Directory.GetFileSystemEntries(Dir & "/root").Select(Function(P) IO.Path.GetFileName(P)).OrderBy(Function(P) P, StringComparer.Ordinal))
        ' The ":" in a name becomes the full-width "：", and the '"' becomes U+FF02.
        Assert.True(Directory.Exists(Dir & "/root/Top/1 A：B"))
        ' Each leaf file holds the text "ElementDummy.." followed by CRLF.
        Assert.Equal("ElementDummy.." & vbCrLf, File.ReadAllText(Dir & "/root/Top/1 A：B/2 Leaf"))
        Assert.True(File.Exists(Dir & "/root/Top/3 C" & ChrW(&HFF02) & "q"))
        Assert.True(File.Exists(Dir & "/root/4 Top①"))
        ' The first entry is a file in the new root.
        File.WriteAllText(Dir & "/o.txt", "readme" & vbLf & "docs" & vbLf & vbTab & "guide" & vbLf & "END" & vbLf)
        ' readme has no children, so it becomes an unnumbered file; docs becomes the folder "1
        ' docs" and guide becomes the file "2 guide".
        CommonFile.MakeFolderAuto(Dir & "\o.txt", Dir & "\root")
        Assert.True(File.Exists(Dir & "/root/readme"))
        Assert.True(File.Exists(Dir & "/root/1 docs/2 guide"))
        ' No outline keeps the root; an empty one empties it.
        AcceptNextDialog()
        CommonFile.MakeFolderAuto(Dir & "\none.txt", Dir & "\root")
        Assert.True(File.Exists(Dir & "/root/readme"))
        File.WriteAllText(Dir & "/o.txt", "")
        CommonFile.MakeFolderAuto(Dir & "\o.txt", Dir & "\root")
        Assert.Empty(Directory.GetFileSystemEntries(Dir & "/root"))
    End Sub

    <Fact>
    Public Sub MakesFolderWithParents()
        ' MakeFolder creates every missing folder along the path.
        CommonFile.MakeFolder(Dir & "\p\q\r")
        Assert.True(Directory.Exists(Dir & "/p/q/r"))
    End Sub

    ' The log sits in DataPath; LogDisp opens it in the viewer.
    <Fact>
    Public Sub KeepsAndShowsLog()
        Dim Log As String = Global.OnTpLnet.Common.DataPath & "/ログ.Log"
        CommonFile.LogReset()
        ' LogAdd's first argument is left out here; the text is appended as given, with no line
        ' end added, as the "two" at the end shows.
        CommonFile.LogAdd(, "one" & vbCrLf)
        CommonFile.LogAdd(, "two")
        Assert.Equal("one" & vbCrLf & "two", File.ReadAllText(Log))
        ' Any viewer still running is killed first, so that exactly one new xmessage process can
        ' be counted.
        For Each P In Process.GetProcessesByName("xmessage") : P.Kill() : Next
        CommonFile.LogDisp()
        Dim Viewers() As Process = {}
        ' Polls up to 50 times at 100 ms, about five seconds, for the viewer to start.
        For ii As Integer = 1 To 50
            Viewers = Process.GetProcessesByName("xmessage")
            If Viewers.Length > 0 Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Assert.Single(Viewers)
        Viewers(0).Kill()
        CommonFile.LogReset()
        Assert.False(File.Exists(Log))
    End Sub

    <Fact>
    Public Sub ListsFiles()
        Directory.CreateDirectory(Dir & "/s1/s2")
        File.WriteAllText(Dir & "/a.txt", "")
        File.WriteAllText(Dir & "/b.log", "")
        File.WriteAllText(Dir & "/s1/s2/c.txt", "")
        ' By default GetFileList looks only in the given folder and returns full paths joined with
        ' "\".
        Assert.Equal({Dir & "\a.txt"}, CommonFile.GetFileList(Dir, "*.txt"))
        ' The fourth argument True searches subfolders too, and the fifth False returns bare names
        ' instead of paths.
        Assert.Equal({"a.txt", "c.txt"}, CommonFile.GetFileList(Dir, "*.txt", FileAttribute.Normal, True, False))
        Assert.Equal({Dir & "\a.txt", Dir & "\s1\s2\c.txt"}, CommonFile.GetFileList(Dir, "*.txt", FileAttribute.Normal, True))
        ' GetFile1st returns the first candidate that exists, and "" for an empty list.
        Assert.Equal(Dir & "/b.log", CommonFile.GetFile1st({Dir & "/none", Dir & "/b.log", Dir & "/a.txt"}))
        Assert.Equal("", CommonFile.GetFile1st({}))
    End Sub

End Class
