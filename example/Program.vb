' Usage: IxdaRex.Example.exe folder archive outputFolder relativePath drivePath [password]
Module Program

    ''' <summary>
    ''' Runs in a fixed order: build the archive from args(0), reopen it for listing, extract it to
    ''' args(2), then map args(3) and args(4) inside an ASP.NET host. The archive is closed before
    ''' it is loaded and extracted.
    ''' </summary>
    Sub Main(ByVal args As String())
        ' With five or fewer arguments the password is Nothing, so the archive is neither
        ' encrypted nor decrypted.
        Dim password As String = If(args.Length > 5, args(5), Nothing)

        ' The final True lets an existing archive at args(1) be replaced; the tests show that
        ' False makes the constructor throw ApplicationException instead.
        Dim builder As New ZipBuilder(args(1), password, 5, True)
        builder.AddDirectory(args(0))
        builder.Close()
        ' After building, Files and Directories hold plain name strings. After Load they hold
        ' ZipEntry objects, which is why the loops below cast differently.
        For Each name As String In builder.Files
            Console.WriteLine("added file: " & name)
        Next
        For Each name As String In builder.Directories
            Console.WriteLine("added folder: " & name)
        Next
        Console.WriteLine("files: {0}, folders: {1}, total size: {2}", builder.FileCount, builder.DirectoryCount, builder.TotalSize)

        Dim lister As New ZipBuilder()
        lister.Load(args(1), password)
        For Each entry As ZipEntry In lister.Files
            Console.WriteLine("entry: {0} ({1} bytes)", entry.Name, entry.Size)
        Next
        For Each entry As ZipEntry In lister.Directories
            Console.WriteLine("entry: " & entry.Name)
        Next
        Console.WriteLine("listed files: {0}, folders: {1}, total size: {2}", lister.FileCount, lister.DirectoryCount, lister.TotalSize)

        ' Returns the number of bytes written. True overwrites files already in args(2); without
        ' it, existing files are kept and not counted.
        Dim written As Integer = ZipBuilder.DecompressZipFile(New FileInfo(args(1)), New DirectoryInfo(args(2)), password, True)
        Console.WriteLine("extracted bytes: " & written)

        ' The ASP.NET application is rooted at the folder above bin/, where this program lies.
        Dim root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ".."))
        ' The host is created in a new application domain, and the call returns a proxy because
        ' MapPathHost derives from MarshalByRefObject. Its assembly must be loadable from root's
        ' bin folder.
        Dim host As MapPathHost = CType(ApplicationHost.CreateApplicationHost(GetType(MapPathHost), "/", root), MapPathHost)
        Console.WriteLine("MapPath({0}) = {1}", args(3), host.MapPath(args(3)))
        Console.WriteLine("MapPath({0}) = {1}", args(4), host.MapPath(args(4)))
    End Sub

End Module

' Lives in the ASP.NET application's domain and maps a path there through the current request.
Public Class MapPathHost
    Inherits MarshalByRefObject

    ''' <summary>
    ''' Utility.MapPath maps through the current request, so each call first installs a minimal fake
    ''' request for default.aspx with an empty query and a throwaway output writer.
    ''' </summary>
    Public Function MapPath(ByVal path As String) As String
        HttpContext.Current = New HttpContext(New SimpleWorkerRequest("default.aspx", "", New StringWriter()))
        Return Utility.MapPath(path)
    End Function
End Class
