''' <summary>
''' Exercises ZipBuilder end to end against throwaway folders under the temp path. MakeFolder lays
''' out a known tree, and MakeArchive zips its src folder. EntryNames and Names read entry names
''' back in sorted order, so assertions do not depend on the order of entries in the archive. The
''' tests cover building, listing with Load, extracting with DecompressZipFile, passwords, overwrite
''' rules and failure cases. The 8 bytes expected throughout are the 5 bytes of a.txt plus the 3
''' bytes of b.txt.
''' </summary>
Public Class ZipBuilderTests

    ' A new folder holding src/a.txt (5 bytes), src/sub/b.txt (3 bytes) and the empty folder src/empty.
    Private Shared Function MakeFolder() As String
        ' A fresh Guid folder per call keeps tests from sharing or colliding on files.
        Dim root As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Directory.CreateDirectory(Path.Combine(root, "src", "sub"))
        Directory.CreateDirectory(Path.Combine(root, "src", "empty"))
        File.WriteAllText(Path.Combine(root, "src", "a.txt"), "hello")
        File.WriteAllText(Path.Combine(root, "src", "sub", "b.txt"), "abc")
        Return root
    End Function

    ''' <summary>
    ''' Entry names begin with "src/" because AddDirectory on root\src names entries relative to
    ''' root. Passing False for emptyEntries leaves out the src/empty/ entry.
    ''' </summary>
    Private Shared Function MakeArchive(ByVal root As String, Optional ByVal password As String = Nothing, Optional ByVal emptyEntries As Boolean = True) As String
        Dim archive As String = Path.Combine(root, "out.zip")
        Dim builder As New ZipBuilder(archive, password)
        builder.AddEmptyDirectoryEntries = emptyEntries
        builder.AddDirectory(Path.Combine(root, "src"))
        builder.Close()
        Return archive
    End Function

    ''' <summary>
    ''' Casting each item to ZipEntry lets this read both a ZipFile and the lists that Load fills.
    ''' </summary>
    Private Shared Function Names(ByVal entries As IEnumerable) As String()
        Return entries.Cast(Of ZipEntry)().Select(Function(e) e.Name).OrderBy(Function(n) n).ToArray()
    End Function

    Private Shared Function EntryNames(ByVal archive As String) As String()
        ' Using releases the archive handle, so a test can rebuild or overwrite the same file
        ' right after reading it.
        Using zip As New ZipFile(archive)
            Return Names(zip)
        End Using
    End Function

    <Fact>
    Public Sub CreatesArchiveFromFolder()
        Dim root As String = MakeFolder()
        Dim archive As String = Path.Combine(root, "out.zip")
        Dim builder As New ZipBuilder(archive)
        builder.AddDirectory(Path.Combine(root, "src"))
        builder.Close()
        ' Names use forward slashes. Only the empty folder gets its own entry, ending in "/",
        ' while src/sub appears only through its file.
        Assert.Equal(New String() {"src/a.txt", "src/empty/", "src/sub/b.txt"}, EntryNames(archive))
        ' The builder reports 3 directories although it writes only one directory entry; Load in
        ' ListsArchive counts just that 1.
        Assert.Equal(New Integer() {2, 3, 8}, New Integer() {builder.FileCount, builder.DirectoryCount, builder.TotalSize})
    End Sub

    <Fact>
    Public Sub ExtractsArchive()
        Dim root As String = MakeFolder()
        Dim target As New DirectoryInfo(Path.Combine(root, "x"))
        Assert.Equal(8, ZipBuilder.DecompressZipFile(New FileInfo(MakeArchive(root)), target, Nothing))
        Assert.Equal("hello", File.ReadAllText(Path.Combine(target.FullName, "src", "a.txt")))
        Assert.Equal("abc", File.ReadAllText(Path.Combine(target.FullName, "src", "sub", "b.txt")))
        ' The empty folder is recreated from its directory entry alone.
        Assert.True(Directory.Exists(Path.Combine(target.FullName, "src", "empty")))
    End Sub

    <Fact>
    Public Sub ListsArchive()
        Dim lister As New ZipBuilder()
        lister.Load(MakeArchive(MakeFolder()), Nothing)
        Assert.Equal(New String() {"src/a.txt", "src/sub/b.txt"}, Names(lister.Files))
        Assert.Equal("src/empty/", CType(lister.Directories(0), ZipEntry).Name)
        Assert.Equal(New Integer() {2, 1, 8}, New Integer() {lister.FileCount, lister.DirectoryCount, lister.TotalSize})
        lister.Close()
    End Sub

    <Fact>
    Public Sub SecondLoadAppends()
        Dim lister As New ZipBuilder()
        lister.Load(MakeArchive(MakeFolder()), Nothing)
        ' Load with no arguments reads the previous archive again and adds to the totals instead
        ' of resetting them, giving 2+2 files, 1+1 folders and 8+8 bytes.
        lister.Load()
        Assert.Equal(New Integer() {4, 2, 16}, New Integer() {lister.FileCount, lister.DirectoryCount, lister.TotalSize})
    End Sub

    <Fact>
    Public Sub LoadOfMissingArchiveFails()
        ' A missing archive is reported as ApplicationException, unlike a locked one, which raises
        ' IOException.
        Assert.Throws(Of ApplicationException)(Sub() Call New ZipBuilder().Load(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".zip"), Nothing))
    End Sub

    <Fact>
    Public Sub PasswordIsNeededToExtract()
        Dim root As String = MakeFolder()
        Dim archive As New FileInfo(MakeArchive(root, "secret"))
        ' Only some exception is required for a wrong password, not a particular type.
        Assert.ThrowsAny(Of Exception)(Function() ZipBuilder.DecompressZipFile(archive, New DirectoryInfo(Path.Combine(root, "bad")), "wrong"))
        Assert.Equal(8, ZipBuilder.DecompressZipFile(archive, New DirectoryInfo(Path.Combine(root, "good")), "secret"))
        Assert.Equal("abc", File.ReadAllText(Path.Combine(root, "good", "src", "sub", "b.txt")))
    End Sub

    <Fact>
    Public Sub ExistingArchiveIsReplacedOnlyWithOverwrite()
        Dim root As String = MakeFolder()
        Dim archive As String = MakeArchive(root)
        ' After the refusal the existing archive still holds its 3 entries.
        Assert.Throws(Of ApplicationException)(Function() New ZipBuilder(archive, Nothing, 5, False))
        Assert.Equal(3, EntryNames(archive).Length)
        Dim builder As New ZipBuilder(archive, Nothing, 5, True)
        ' With no BasePath set, AddFile names the entry by the file name alone.
        builder.AddFile(Path.Combine(root, "src", "a.txt"))
        builder.Close()
        ' Overwriting starts a new archive, so the old entries are gone rather than appended to.
        Assert.Equal(New String() {"a.txt"}, EntryNames(archive))
    End Sub

    <Fact>
    Public Sub AddFileSkipsMissingFileAndArchiveItself()
        Dim root As String = MakeFolder()
        Dim archive As String = Path.Combine(root, "src", "self.zip")
        Dim builder As New ZipBuilder(archive)
        ' Of the three inputs, the missing file and the archive being written are skipped without
        ' error, so only a.txt is counted.
        builder.AddFiles(New String() {Path.Combine(root, "src", "a.txt"), Path.Combine(root, "src", "none.txt"), archive})
        builder.Close()
        Assert.Equal(1, builder.FileCount)
        Assert.Equal(New String() {"a.txt"}, EntryNames(archive))
    End Sub

    <Fact>
    Public Sub AddFileReportsUnreadableFile()
        Dim root As String = MakeFolder()
        Dim builder As New ZipBuilder(Path.Combine(root, "out.zip"))
        ' FileShare.None makes a.txt unreadable to the builder, and the IOException is expected to
        ' reach the caller.
        Using File.Open(Path.Combine(root, "src", "a.txt"), FileMode.Open, FileAccess.Read, FileShare.None)
            Assert.ThrowsAny(Of IOException)(Sub() builder.AddFile(Path.Combine(root, "src", "a.txt")))
        End Using
    End Sub

    <Fact>
    Public Sub BasePathEndingInSeparatorKeepsWholeNames()
        Dim root As String = MakeFolder()
        Dim archive As String = Path.Combine(root, "out.zip")
        Dim builder As New ZipBuilder(archive)
        ' A trailing separator on BasePath must not clip the first character of the name or leave
        ' a leading slash.
        builder.BasePath = root & Path.DirectorySeparatorChar
        builder.AddFile(Path.Combine(root, "src", "a.txt"))
        builder.Close()
        Assert.Equal(New String() {"src/a.txt"}, EntryNames(archive))
    End Sub

    <Fact>
    Public Sub LockedArchiveErrorIsNotHidden()
        Dim archive As String = MakeArchive(MakeFolder())
        ' With the archive locked, both extraction and Load surface the IOException instead of
        ' wrapping it.
        Using File.Open(archive, FileMode.Open, FileAccess.Read, FileShare.None)
            Assert.ThrowsAny(Of IOException)(Function() ZipBuilder.DecompressZipFile(New FileInfo(archive), New DirectoryInfo(archive & ".x"), Nothing))
            Assert.ThrowsAny(Of IOException)(Sub() Call New ZipBuilder().Load(archive, Nothing))
        End Using
    End Sub

    <Fact>
    Public Sub EmptyFolderEntriesCanBeLeftOut()
        Assert.Equal(New String() {"src/a.txt", "src/sub/b.txt"}, EntryNames(MakeArchive(MakeFolder(), Nothing, False)))
    End Sub

    <Fact>
    Public Sub ExtractKeepsExistingFilesUnlessOverWrite()
        Dim root As String = MakeFolder()
        Dim archive As New FileInfo(MakeArchive(root))
        Dim target As New DirectoryInfo(root)
        File.WriteAllText(Path.Combine(root, "src", "a.txt"), "old")
        ' MakeFolder already put a.txt and b.txt under root\src, so without overwrite neither file
        ' is written and 0 is returned. With True, both are rewritten, giving 5+3=8.
        Assert.Equal(0, ZipBuilder.DecompressZipFile(archive, target, Nothing))
        Assert.Equal("old", File.ReadAllText(Path.Combine(root, "src", "a.txt")))
        Assert.Equal(8, ZipBuilder.DecompressZipFile(archive, target, Nothing, True))
        Assert.Equal("hello", File.ReadAllText(Path.Combine(root, "src", "a.txt")))
    End Sub

    <Fact>
    Public Sub ExtractSkipsEntryLeavingTarget()
        Dim root As String = MakeFolder()
        Dim archive As String = Path.Combine(root, "evil.zip")
        ' Hand-builds an entry whose name climbs one level above any target folder.
        Using zip As New ZipOutputStream(File.Create(archive))
            zip.PutNextEntry(New ZipEntry("../escaped.txt"))
            zip.Write(New Byte() {1, 2, 3}, 0, 3)
        End Using
        ' The escaping entry is skipped, so nothing is written and the count stays 0.
        Assert.Equal(0, ZipBuilder.DecompressZipFile(New FileInfo(archive), New DirectoryInfo(Path.Combine(root, "x")), Nothing))
        Assert.False(File.Exists(Path.Combine(root, "escaped.txt")))
    End Sub

    <Fact>
    Public Sub ExtractRefusesMissingArchiveOrTarget()
        Dim root As String = MakeFolder()
        ' A missing archive file and a Nothing target both raise ArgumentException.
        Assert.Throws(Of ArgumentException)(Function() ZipBuilder.DecompressZipFile(New FileInfo(Path.Combine(root, "none.zip")), New DirectoryInfo(root), Nothing))
        Assert.Throws(Of ArgumentException)(Function() ZipBuilder.DecompressZipFile(New FileInfo(MakeArchive(root)), Nothing, Nothing))
    End Sub

End Class
