Imports System.IO
Imports System.Security.Principal
Imports System.Threading
Imports System.Web
Imports System.Web.Hosting
Imports Generic.ServiceComponents.Server
Imports Xunit

''' <summary>
''' Runs a request through System.Web's own hosting: a site in a temporary folder whose handler,
''' WebPathHandler, answers with what WebAppPath and GetWebUserAndDomain read from the request.
''' </summary>
Public Class WebAppPathTests
    <Fact>
    Public Sub PathsAndUserComeFromTheRequest()
        ' A folder with a fresh GUID in its name, so that two runs do not share a site; it becomes
        ' the physical root of the web application.
        Dim sSite As String = Path.Combine(Path.GetTempPath(), "site" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(sSite, "bin"))
        ' CreateApplicationHost starts a new AppDomain based on the site, and that domain loads
        ' WebHost and WebPathHandler from the site's bin folder, so every .dll and .exe beside the
        ' test assembly is copied there first.
        For Each sAssembly As String In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.*").Where(Function(s) s.EndsWith(".dll") OrElse s.EndsWith(".exe"))
            File.Copy(sAssembly, Path.Combine(sSite, "bin", Path.GetFileName(sAssembly)))
        Next
        ' The config sends any verb for any path ending in .path to WebPathHandler, named by full
        ' type name and assembly name. That mapping is how the request for a.path reaches the
        ' handler.
        File.WriteAllText(Path.Combine(sSite, "web.config"),
                          "<configuration><system.web><httpHandlers><add verb=""*"" path=""*.path"" type=""" &
                          GetType(WebPathHandler).FullName & ", " & GetType(WebPathHandler).Assembly.GetName().Name & """/></httpHandlers></system.web></configuration>")
        ' The host lives in the new AppDomain under virtual path /site; because WebHost derives
        ' from MarshalByRefObject, oHost is a proxy and sRequest runs in that domain.
        Dim oHost As WebHost = CType(ApplicationHost.CreateApplicationHost(GetType(WebHost), "/site", sSite), WebHost)

        Dim sAnswer As String = oHost.sRequest("a.path")

        Assert.Equal({sSite & "/", "/site/", sSite & "/a.path", "/site/a.path", sSite & "/", "/site/", "a.path", "DOMAIN\user", "user", "DOMAIN"},
                     sAnswer.Split(ControlChars.Lf))
        ' The same site at the root of the server
        oHost = CType(ApplicationHost.CreateApplicationHost(GetType(WebHost), "/", sSite), WebHost)
        ' Item 1 is the virtual application path, which at the server root is a single / rather
        ' than //.
        Assert.Equal("/", oHost.sRequest("a.path").Split(ControlChars.Lf)(1))
    End Sub
End Class

Public Class WebHost
    Inherits MarshalByRefObject

    Public Function sRequest(ByVal sPage As String) As String
        Dim oWriter As New StringWriter
        Dim oRequest As New WorkerRequest(sPage, oWriter)
        ' ProcessRequest can finish the request on another thread and return early, so the reply
        ' is read only once EndOfRequest has signalled, or after at most 10 seconds, when whatever
        ' was written by then is returned.
        HttpRuntime.ProcessRequest(oRequest)
        oRequest.m_oEnded.WaitOne(10000)
        Return oWriter.ToString()
    End Function

    Private Class WorkerRequest
        Inherits SimpleWorkerRequest
        Public m_oEnded As New ManualResetEvent(False)
        Public Sub New(ByVal sPage As String, ByVal oWriter As TextWriter)
            ' An empty query string; everything the response writes goes to oWriter.
            MyBase.New(sPage, "", oWriter)
        End Sub
        Public Overrides Sub EndOfRequest()
            ' The event is set only after the base has finished, so the output is complete when
            ' sRequest reads it.
            MyBase.EndOfRequest()
            m_oEnded.Set()
        End Sub
    End Class
End Class

Public Class WebPathHandler
    Implements IHttpHandler

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            ' False makes ASP.NET create a new handler for each request instead of reusing this
            ' one.
            Return False
        End Get
    End Property

    Public Sub ProcessRequest(ByVal oContext As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim oRequest As HttpRequest = oContext.Request
        Dim sUser As String = Nothing
        Dim sDomain As String = Nothing

        ' As an authentication module would
        oContext.User = New GenericPrincipal(New GenericIdentity("DOMAIN\user"), {})
        ' Reads the name of the oContext.User set just above, giving DOMAIN and user in the ByRef
        ' arguments as the expected values show; the overload without them, in the list below,
        ' gives the whole name.
        Utilities.GetWebUserAndDomain(oRequest, sUser, sDomain)
        ' The items are joined with line feeds, which the test splits on to compare them one by
        ' one.
        oContext.Response.Write(String.Join(vbLf, {WebAppPath.GetPhysicalApplicationPath(oRequest), WebAppPath.GetVirtualApplicationPath(oRequest),
                                                   WebAppPath.GetPhysicalPageFullPath(oRequest), WebAppPath.GetVirtualPageFullPath(oRequest),
                                                   WebAppPath.GetPhysicalApplicationAndFolderPath(oRequest), WebAppPath.GetVirtualApplicationAndFolderPath(oRequest),
                                                   WebAppPath.GetPageFile(oRequest), Utilities.GetWebUserAndDomain(oRequest), sUser, sDomain}))
    End Sub
End Class
