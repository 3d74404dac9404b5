' Converts slashes to backslashes, returns drive-letter and UNC paths unchanged, and resolves any
' other path against the current web request's server.
Imports System
Imports System.Web



Public Class Utility

    Public Shared Function MapPath(ByVal path As String)
        If path Is Nothing Then
            Return Nothing
        Else
            Dim mpath As String = path.Replace("/", "\")
            If path.Length > 2 AndAlso mpath.Substring(1, 2) = ":\" OrElse mpath.StartsWith("\\") Then
                Return mpath
            End If
            Return System.Web.HttpContext.Current.Server.MapPath(mpath)
        End If
    End Function

End Class
