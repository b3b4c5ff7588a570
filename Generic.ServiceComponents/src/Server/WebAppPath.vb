' Derives physical and virtual paths for the current ASP.NET request from HttpRequest properties.
' The folder and file helpers start from the full page path returned by the page-path getters. The
' folder helpers cut that path at its last separator. Methods that parse strings log any
' unexpected exception through LogServer and rethrow it as LogSavedException, so callers see one
' exception type.
Imports System.Web
Imports Generic.Log
Imports Generic.Log.Server

Namespace Server

''' <summary>
'''    Caminho da Página
''' </summary>
Public Class WebAppPath

    Public Shared Function GetPhysicalApplicationPath(ByRef oRequest As HttpRequest) As String
        Return oRequest.PhysicalApplicationPath
    End Function

    Public Shared Function GetVirtualApplicationPath(ByRef oRequest As HttpRequest) As String
        ' Trimming and then appending leaves exactly one trailing slash: "/" stays "/", and "/app"
        ' becomes "/app/".
        Return oRequest.ApplicationPath.TrimEnd("/"c) & "/"
    End Function

    Public Shared Function GetPhysicalApplicationAndFolderPath(ByRef oRequest As HttpRequest) As String
        Dim sPath, sTemp As String
        Dim iPos As Integer
        Try
            sPath = GetPhysicalPageFullPath(oRequest)
            ' Example: C:\site\pages\a.aspx gives C:\site\pages\. With no separator, LastIndexOf
            ' returns -1 and Substring throws, which is logged below.
            iPos = sPath.LastIndexOf(IO.Path.DirectorySeparatorChar)
            sTemp = sPath.Substring(0, iPos) & IO.Path.DirectorySeparatorChar
            Return sTemp
        Catch eEx As LogSavedException
            ' An exception that is already logged passes through without being logged a second
            ' time.
            Throw eEx
        Catch ex As Exception
            LogServer.SaveErrorInLogFile(ex)
            Throw New LogSavedException
        End Try
    End Function

    Public Shared Function GetVirtualApplicationAndFolderPath(ByRef oRequest As HttpRequest) As String
        Dim sPath, sTemp As String
        Dim iPos As Integer
        Try
            sPath = GetVirtualPageFullPath(oRequest)
            ' Example: "/app/pages/a.aspx" gives "/app/pages/"; a path without "/" makes iPos -1,
            ' and Substring throws, which is logged.
            iPos = sPath.LastIndexOf("/")
            sTemp = sPath.Substring(0, iPos) & "/"
            Return sTemp
        Catch eEx As LogSavedException
            Throw eEx
        Catch ex As Exception
            LogServer.SaveErrorInLogFile(ex)
            Throw New LogSavedException
        End Try
    End Function

    Public Shared Function GetPhysicalPageFullPath(ByRef oRequest As HttpRequest) As String
        Return oRequest.PhysicalPath
    End Function

    Public Shared Function GetVirtualPageFullPath(ByRef oRequest As HttpRequest) As String
        Return oRequest.FilePath
    End Function

    Public Shared Function GetPageFile(ByRef oRequest As HttpRequest) As String
        Dim sPath, sFile As String
        Try
            sPath = GetPhysicalPageFullPath(oRequest)
            ' Converts the platform separator to a backslash before extracting the name; on
            ' Windows the replace changes nothing.
            sFile = IOUtils.GetFileNameFromPath(sPath.Replace(IO.Path.DirectorySeparatorChar, "\"c))
            Return sFile
        Catch eEx As LogSavedException
            Throw eEx
        Catch ex As Exception
            LogServer.SaveErrorInLogFile(ex)
            Throw New LogSavedException
        End Try
    End Function

End Class

End Namespace
