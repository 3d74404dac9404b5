' Writes zip archives with SharpZipLib and reads them back, either by listing their entries or by
' extracting them to a folder. The path-taking constructor creates the archive file and output
' stream at once. The Add methods then stream each file in as an entry named relative to a shared
' base path, and Close finishes the archive. Adding needs that constructor, since only it opens
' the output stream. Load lists an existing archive's entries into Directories and Files without
' extracting anything. The shared DecompressZipFile works on its own and skips entries that would
' land outside the target folder.
Imports System.IO
Imports ICSharpCode.SharpZipLib
Imports ICSharpCode.SharpZipLib.Checksum
Imports ICSharpCode.SharpZipLib.Zip

Public Class ZipBuilder
    Private m_AddEmptyDirectoryEntries As Boolean = True
    Private m_ArchivePath As String
    ''' <summary>
    ''' Empty means the first AddFile or AddDirectory picks the base from that path's parent folder.
    ''' </summary>
    Private m_BasePath As String = ""
    ''' <summary>
    ''' Allocated once, on the first AddFile, with m_BufferSize + 1 elements, so later BufferSize
    ''' changes are ignored.
    ''' </summary>
    Private m_Buffer As Byte()
    Private m_BufferSize As Integer = 4096
    Private m_CompressionLevel As Integer
    Private m_Crc32 As New Crc32
    ''' <summary>
    ''' Holds path strings while building, but ZipEntry objects after Load.
    ''' </summary>
    Private m_Directories As ArrayList
    Private m_Files As ArrayList
    Private m_InputStream As ZipInputStream
    Private m_OutputStream As ZipOutputStream
    Private m_Overwrite As Boolean = True
    Private m_Password As String = ""
    ''' <summary>
    ''' Sums input file lengths while building, or entry sizes after Load; Integer arithmetic throws
    ''' OverflowException past Integer.MaxValue.
    ''' </summary>
    Private m_TotalSize As Integer
    Private m_ZipFileStream As FileStream

    Public Sub New()
    End Sub

    ''' <summary>
    ''' The archive file is created immediately, and File.Create truncates an existing file when
    ''' overwrite is True.
    ''' </summary>
    Public Sub New(ByVal archivePath As String, Optional ByVal password As String = Nothing, Optional ByVal compressionLevel As Integer = 5, Optional ByVal overwrite As Boolean = False)
        m_ArchivePath = archivePath
        m_Password = password
        m_CompressionLevel = compressionLevel
        m_Overwrite = overwrite
        ' Checked before anything is created, so a refused overwrite leaves the existing file
        ' untouched.
        If Not m_Overwrite AndAlso File.Exists(archivePath) Then
            Throw New ApplicationException(String.Format("文件：{0}已经存在", archivePath))
        End If
        m_Directories = New ArrayList
        m_Files = New ArrayList
        Try
            m_ZipFileStream = File.Create(m_ArchivePath)
            m_OutputStream = New ZipOutputStream(m_ZipFileStream)
            m_OutputStream.Password = m_Password
            m_OutputStream.SetLevel(m_CompressionLevel)
        Catch exception As Exception
            ' The original failure is kept as the inner exception.
            Throw New ApplicationException("创建压缩文件时发生错误", exception)
        End Try
    End Sub

    Public Sub AddDirectories(ByVal directories As String())
        For Each dirPath As String In directories
            AddDirectory(dirPath)
        Next
    End Sub

    ''' <summary>
    ''' Recurses through subdirectories. With base "D:\a", adding "D:\a\docs" stores
    ''' "D:\a\docs\x.txt" as entry "docs\x.txt", keeping the directory's own name in the archive.
    ''' </summary>
    Public Sub AddDirectory(ByVal dir As String)
        If BasePath = "" Then
            m_BasePath = New DirectoryInfo(dir).Parent.FullName
        End If

        ' Only a folder with neither files nor subfolders gets an explicit entry; the trailing "/"
        ' marks it as a directory entry. Its relative name, not the full path, goes into
        ' Directories.
        If (Directory.GetFiles(dir).Length < 1) AndAlso (Directory.GetDirectories(dir).Length < 1) Then
            If Not m_AddEmptyDirectoryEntries Then Exit Sub
            Dim emptyDirPath As String = Me.MakeRelative(dir) & "/"
            Dim dirEntry As ZipEntry = New ZipEntry(emptyDirPath)
            m_OutputStream.PutNextEntry(dirEntry)
            m_Directories.Add(emptyDirPath)
        Else
            m_Directories.Add(dir)

            ' Add each file in the current dir to the archive
            For Each fileName As String In Directory.GetFiles(dir)
                AddFile(fileName)
            Next

            ' Process each subdirectory
            For Each subDir As String In Directory.GetDirectories(dir)
                Me.AddDirectory(subDir)
            Next
        End If
    End Sub

    Public Sub AddFile(ByVal filePath As String)
        If BasePath = "" Then
            m_BasePath = New DirectoryInfo(filePath).Parent.FullName
        End If
        ' Skips missing files and the archive itself, compared case-insensitively by full path,
        ' so the archive is never packed into itself.
        If Not File.Exists(filePath) OrElse Path.GetFullPath(filePath).ToLower = Path.GetFullPath(m_ArchivePath).ToLower Then Exit Sub

        Dim archiveInputFile As FileStream = Nothing

        If m_Buffer Is Nothing Then
            m_Buffer = New Byte(m_BufferSize) {}
        End If

        ' Any failure here is passed on to the caller, and the file is then left out of Files.
        Try
            archiveInputFile = File.OpenRead(filePath)
            m_TotalSize += CInt(archiveInputFile.Length)

            ' MakeRelative keeps backslashes, so entry names use the local separator.
            Dim entry As ZipEntry = New ZipEntry(Me.MakeRelative(filePath))
            ' The entry takes the time of packing, not the file's own timestamp.
            entry.DateTime = DateTime.Now
            entry.Size = archiveInputFile.Length
            ' The shared checksum restarts for every file.
            m_Crc32.Reset()

            m_OutputStream.PutNextEntry(entry)

            While True
                Dim bytesSize As Integer
                ' The array has m_BufferSize + 1 elements, so this reads at most m_BufferSize
                ' bytes: 4096 by default.
                bytesSize = archiveInputFile.Read(m_Buffer, 0, m_Buffer.Length - 1)
                If bytesSize = 0 Then
                    Exit While
                End If

                m_Crc32.Update(New ArraySegment(Of Byte)(m_Buffer, 0, bytesSize))
                ' Reassigned after every chunk, so once the loop ends it holds the CRC of the
                ' whole file.
                entry.Crc = m_Crc32.Value

                m_OutputStream.Write(m_Buffer, 0, bytesSize)
            End While
            ' Reached only once the whole file is written, so Files lists only completed entries.
            m_Files.Add(filePath)
        Finally
            If Not archiveInputFile Is Nothing Then
                archiveInputFile.Close()
            End If
        End Try
    End Sub

    Public Sub AddFiles(ByVal files As String())
        For Each fileName As String In files
            AddFile(fileName)
        Next
    End Sub

    Public Sub Close()
        If Not m_InputStream Is Nothing Then
            m_InputStream.Close()
        End If
        If Not m_OutputStream Is Nothing Then
            ' Finish writes the archive's central directory; without Close the archive is
            ' incomplete.
            m_OutputStream.Finish()
            m_OutputStream.Close()
            ' Clearing the fields makes a second Close do nothing.
            m_OutputStream = Nothing
            m_ZipFileStream.Close()
            m_ZipFileStream = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Returns the number of bytes written to disk; skipped and directory entries add nothing.
    ''' </summary>
    Public Shared Function DecompressZipFile(ByVal archive As FileInfo, ByVal extractTo As DirectoryInfo, ByVal strExtractPassword As String, Optional ByVal overWrite As Boolean = False) As Integer
        Dim inputStream As ZipInputStream = Nothing
        Dim bufferSize As Integer = 2048
        ' bufferSize is reused below as the read count, while buffer keeps its 2049 elements.
        Dim buffer(bufferSize) As Byte
        If (archive Is Nothing) OrElse Not archive.Exists Then
            Throw New ArgumentException("指定的压缩文件不存在。", "archive")
        End If
        If extractTo Is Nothing Then
            Throw New ArgumentException("解压缩路径不能为空。", "extractTo")
        End If

        Try
            Dim totalBytes As Integer = 0
            inputStream = New ZipInputStream(File.OpenRead(archive.FullName))
            inputStream.Password = strExtractPassword
            Dim entry As ZipEntry = inputStream.GetNextEntry()
            Dim filePath As String
            Dim fullDirectory As String
            Dim outputStream As FileStream
            While Not entry Is Nothing
                If inputStream.CanDecompressEntry Then
                    ' The entry name is joined to the target and normalised, so a name such as
                    ' "..\x" resolves above the folder.
                    filePath = Path.GetFullPath(Path.Combine(extractTo.FullName, entry.Name))
                End If
                ' Entries that cannot be decompressed or resolve outside extractTo are skipped
                ' silently.
                If inputStream.CanDecompressEntry AndAlso IsWithinFolder(filePath, extractTo.FullName) Then
                    ' For a directory entry such as "sub/", the full path ends in a separator, so
                    ' its parent is the folder itself and the folder gets created.
                    fullDirectory = Directory.GetParent(filePath).FullName

                    ' Ensure the directory exists for the current entry.
                    If Not Directory.Exists(fullDirectory) Then
                        Directory.CreateDirectory(fullDirectory)
                    End If

                    ' Directory entries need no file of their own
                    If Not entry.IsDirectory AndAlso ((File.Exists(filePath) And overWrite) Or (Not File.Exists(filePath))) Then
                        ' Create a disk file to contain the data from the archive entry.
                        outputStream = File.Create(filePath)

                        ' While data is read from the archive.
                        Try
                            While True
                                bufferSize = inputStream.Read(buffer, 0, buffer.Length)
                                If bufferSize > 0 Then
                                    outputStream.Write(buffer, 0, bufferSize)
                                    totalBytes = totalBytes + bufferSize
                                Else
                                    Exit While
                                End If
                            End While
                        Finally
                            outputStream.Close()
                        End Try
                    End If
                End If

                entry = inputStream.GetNextEntry()
            End While
            Return totalBytes
        Catch exception As Exception
            Throw exception
        Finally
            If Not inputStream Is Nothing Then
                inputStream.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Only lists the entries. Results are appended, not cleared, so calling Load twice duplicates
    ''' Files and Directories and adds to TotalSize again.
    ''' </summary>
    Public Sub Load()
        If m_ArchivePath Is Nothing OrElse Not File.Exists(m_ArchivePath) Then
            Throw New ApplicationException("指定的压缩文件不存在。")
        End If
        If m_Directories Is Nothing Then m_Directories = New ArrayList
        If m_Files Is Nothing Then m_Files = New ArrayList

        Try
            ' Closes any stream left from before so the archive is opened afresh.
            If Not m_InputStream Is Nothing Then
                m_InputStream.CloseEntry()
                m_InputStream.Close()
            End If
            m_InputStream = New ZipInputStream(File.OpenRead(m_ArchivePath))
            m_InputStream.Password = m_Password
            Dim entry As ZipEntry = m_InputStream.GetNextEntry()
            While Not entry Is Nothing
                If entry.IsDirectory Then
                    m_Directories.Add(entry)
                Else
                    m_Files.Add(entry)
                    m_TotalSize += CInt(entry.Size)
                End If
                entry = m_InputStream.GetNextEntry()
            End While
        Catch exception As Exception
            Throw exception
        Finally
            If Not m_InputStream Is Nothing Then
                m_InputStream.Close()
            End If
            ' No input stream stays open once Load returns.
            m_InputStream = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the path and password used by later parameterless Load calls.
    ''' </summary>
    Public Sub Load(ByVal archive As String, ByVal password As String)
        m_ArchivePath = archive
        m_Password = password
        Load()
    End Sub

    ''' <summary>
    ''' The appended separator keeps "C:\out2\x" from counting as inside "C:\out". The comparison
    ''' ignores case.
    ''' </summary>
    Private Shared Function IsWithinFolder(ByVal fullPath As String, ByVal folder As String) As Boolean
        Dim root As String = Path.GetFullPath(folder)
        If Not root.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            root &= Path.DirectorySeparatorChar
        End If
        Return fullPath.StartsWith(root, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' The prefix test ignores case. A path outside the base keeps only its file name, so its
    ''' folder structure is dropped.
    ''' </summary>
    Private Function MakeRelative(ByVal path2Make As String) As String
        If path2Make Is Nothing Then
            Throw New ArgumentNullException("path2Make", "参数不能为空（Null）")
        End If
        If Not path2Make.ToLower.StartsWith(m_BasePath.ToLower) Then
            Return Path.GetFileName(path2Make)
        End If
        ' Trimming makes bases "D:\a" and "D:\a\" both give length 4; skipping 4 + 1 characters
        ' turns "D:\a\docs\x.txt" into "docs\x.txt".
        Return path2Make.Substring(m_BasePath.TrimEnd(Path.DirectorySeparatorChar).Length + 1)
    End Function

#Region "属性"
    Public Property AddEmptyDirectoryEntries() As Boolean
        Get
            Return m_AddEmptyDirectoryEntries
        End Get
        Set(ByVal value As Boolean)
            m_AddEmptyDirectoryEntries = value
        End Set
    End Property

    ''' <summary>
    ''' Set this before the first Add to fix the root that entry names are relative to.
    ''' </summary>
    Public Property BasePath() As String
        Get
            Return m_BasePath
        End Get

        Set(ByVal value As String)
            m_BasePath = value
        End Set
    End Property

    ''' <summary>
    ''' Takes effect only before the first AddFile allocates the buffer.
    ''' </summary>
    Public Property BufferSize() As Integer
        Get
            Return m_BufferSize
        End Get
        Set(ByVal value As Integer)
            m_BufferSize = value
        End Set
    End Property

    ''' <summary>
    ''' The output stream's level is set only in the constructor, so changing this afterwards does
    ''' not affect it.
    ''' </summary>
    Public Property CompressionLevel() As Integer
        Get
            Return m_CompressionLevel
        End Get
        Set(ByVal value As Integer)
            m_CompressionLevel = value
        End Set
    End Property

    Public ReadOnly Property Directories() As ArrayList
        Get
            Return m_Directories
        End Get
    End Property

    ''' <summary>
    ''' Needs the list created by the path constructor or by Load.
    ''' </summary>
    Public ReadOnly Property DirectoryCount() As Integer
        Get
            Return m_Directories.Count
        End Get
    End Property

    Public ReadOnly Property FileCount() As Integer
        Get
            Return m_Files.Count
        End Get
    End Property

    Public ReadOnly Property Files() As ArrayList
        Get
            Return m_Files
        End Get
    End Property

    ''' <summary>
    ''' Read only by the constructor, so setting it afterwards changes nothing.
    ''' </summary>
    Public Property Overwrite() As Boolean
        Get
            Return m_Overwrite
        End Get
        Set(ByVal value As Boolean)
            m_Overwrite = value
        End Set
    End Property

    ''' <summary>
    ''' The output stream copies the password in the constructor, so this value is used later only
    ''' by Load.
    ''' </summary>
    Public Property Password() As String
        Get
            Return m_Password
        End Get
        Set(ByVal value As String)
            m_Password = value
        End Set
    End Property

    Public ReadOnly Property TotalSize() As Integer
        Get
            Return m_TotalSize
        End Get
    End Property

#End Region

End Class
