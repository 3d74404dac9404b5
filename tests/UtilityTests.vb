''' <summary>
''' Checks Utility.MapPath in two ways: a relative path is mapped through a MapPathHost created in
''' an ASP.NET domain rooted one folder above the test output, while drive, UNC and Nothing inputs
''' are mapped directly, with no host or request.
''' </summary>
Public Class UtilityTests

    <Fact>
    Public Sub MapsRelativePathInsideApplication()
        Dim root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ".."))
        Dim host As MapPathHost = CType(ApplicationHost.CreateApplicationHost(GetType(MapPathHost), "/", root), MapPathHost)
        Assert.Equal(Path.Combine(root, "App_Data", "x.zip"), host.MapPath("App_Data/x.zip"))
    End Sub

    <Fact>
    Public Sub KeepsDriveAndUncPathsAndNothing()
        Assert.Equal("C:\data\x.zip", Utility.MapPath("C:/data/x.zip"))
        Assert.Equal("\\server\share\x", Utility.MapPath("//server/share/x"))
        Assert.Null(Utility.MapPath(Nothing))
    End Sub

End Class
