<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' An organization in the server's database (the registry's DSN, as the site uses) with an
''' administrator and an end user; made once per test run.
''' </summary>
Public Class PagesData
    <Runtime.InteropServices.DllImport(CryptoEngineName.Library, CallingConvention:=Runtime.InteropServices.CallingConvention.Cdecl)>
    Private Shared Function StandInSetLicensed(licensed As Integer) As Integer
    End Function

    Public Const Password As String = "Passw0rd!x"
    Public ReadOnly OrgId As Integer
    Public ReadOnly Tag As String = Guid.NewGuid().ToString("N").Substring(0, 8)
    Public ReadOnly AdminLogin As String = "adm" & Tag
    Public ReadOnly UserLogin As String = "usr" & Tag
    Public ReadOnly AdminId As String
    Public ReadOnly UserId As String

    Public Sub New()
        ' Organization keys and password hashes need the crypto engine: the test's own call into the
        ' engine's stand-in moves it past its licence check.
        Assert.Equal(0, StandInSetLicensed(1))
        Dim g As New SILGlobals("WebAppPagesTests")
        g.InitGlobals(CType(Nothing, ValvoVex.DMZ.Core.ILogger))
        g.InitVariables(False)
        Assert.True(g.DBConnected(), "database vvdmz")
        g.objUser.ActAsAutomation(0)
        OrgId = g.objEngine.orgEngine.InstAdd("Pages org " & Tag, "Pass-" & Tag, "Pass-" & Tag, "tests")
        Assert.True(OrgId > 0, g.objEngine.ErrorDescription)
        g.objUser.ActAsAutomation(OrgId)
        AdminId = AddUser(g, AdminLogin, 30)
        UserId = AddUser(g, UserLogin, 10)
        g.CleanupVariables()
    End Sub

    Private Function AddUser(g As SILGlobals, login As String, permission As Integer) As String
        Dim id = "", s = "", b = False
        Assert.True(g.objEngine.userEngine.UserAdd(login, id, Password, Password, "0", OrgId, login & " name", login & "@example.com",
            "1", permission, "", "", "", s, s, s, b, s, b, b, 0, 0, s, s), g.objEngine.ErrorDescription)
        Return id
    End Function
End Class

''' <summary>A request of a browser to one page of the site: GET with a query, or POST with a body of its own type.</summary>
Friend Class PageRequest
    Inherits Hosting.SimpleWorkerRequest

    Private ReadOnly m_body As Byte()
    Private ReadOnly m_type As String
    Private ReadOnly m_headers As Dictionary(Of String, String)

    Public Sub New(page As String, query As String, output As TextWriter, Optional type As String = Nothing, Optional body As Byte() = Nothing,
                   Optional headers As Dictionary(Of String, String) = Nothing)
        MyBase.New("/", Path.GetTempPath(), page, query, output)
        m_type = type
        m_body = body
        m_headers = If(headers, New Dictionary(Of String, String)())
    End Sub

    Public Overrides Function GetHttpVerbName() As String
        Return If(m_body Is Nothing, "GET", "POST")
    End Function

    Public Overrides Function GetKnownRequestHeader(index As Integer) As String
        If index = HeaderContentType AndAlso m_type IsNot Nothing Then Return m_type
        If index = HeaderContentLength AndAlso m_body IsNot Nothing Then Return m_body.Length.ToString()
        Return MyBase.GetKnownRequestHeader(index)
    End Function

    Public Overrides Function GetUnknownRequestHeader(name As String) As String
        Dim value As String = Nothing
        Return If(m_headers.TryGetValue(name, value), value, MyBase.GetUnknownRequestHeader(name))
    End Function

    Public Overrides Function GetUnknownRequestHeaders() As String()()
        Return m_headers.Select(Function(h) New String() {h.Key, h.Value}).ToArray()
    End Function

    Public Overrides Function GetPreloadedEntityBody() As Byte()
        Return m_body
    End Function

    Public Overrides Function GetPreloadedEntityBodyLength() As Integer
        Return If(m_body Is Nothing, 0, m_body.Length)
    End Function

    Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
        Return True
    End Function

    Public Overrides Function ReadEntityBody(buffer As Byte(), size As Integer) As Integer
        Return 0
    End Function
End Class

''' <summary>A browser: its own session, kept across its requests; signs on through the browser interface.</summary>
Friend Class Browser
    Public ReadOnly Session As New HttpSessionStateContainer(Guid.NewGuid().ToString("N").Substring(0, 24), New SessionStateItemCollection(),
        New HttpStaticObjectsCollection(), 20, True, HttpCookieMode.UseCookies, SessionStateMode.InProc, False)

    ''' <summary>A request context of this browser for the page; Written gives what the response wrote.</summary>
    Public Function Context(page As String, query As String, Optional type As String = Nothing, Optional body As Byte() = Nothing,
                            Optional headers As Dictionary(Of String, String) = Nothing) As HttpContext
        Output = New StringWriter()
        Dim c As New HttpContext(New PageRequest(page, query, Output, type, body, headers))
        SessionStateUtility.AddHttpSessionStateToContext(c, Session)
        Return c
    End Function

    Public Output As StringWriter

    ''' <summary>A value of this browser's session.</summary>
    Public Function Value(name As String) As String
        Return CStr(Context("human.aspx", "").Session(name))
    End Function

    Public Function Written(c As HttpContext) As String
        c.Response.Flush()
        Return Output.ToString()
    End Function

    Public Sub Signon(data As PagesData, login As String)
        Dim c = Context("human.aspx", "transaction=signon&OrgID=" & data.OrgId & "&username=" & login & "&password=" & HttpUtility.UrlEncode(PagesData.Password))
        Dim page = New SILHuman().GetHumanHTMLNew(c.Request, c.Response, c.Session, Nothing)
        Assert.False(String.IsNullOrEmpty(Value("MyUsername")), page)
    End Sub
End Class

''' <summary>The site (068's src/ folder) served by the IIS stand-in stubs/AspNetHost on a loopback port, for the class's tests.</summary>
Public Class SiteHost
    Implements IDisposable

    Public ReadOnly Port As Integer
    Private ReadOnly m_host As Diagnostics.Process

    Public Sub New()
        Dim dir As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Do Until File.Exists(Path.Combine(dir.FullName, "Security.sln"))
            dir = dir.Parent
        Loop
        Dim listener As New System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, 0)
        listener.Start()
        Port = CType(listener.LocalEndpoint, System.Net.IPEndPoint).Port
        listener.Stop()
        m_host = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("mono", $"""{Path.Combine(dir.FullName, "stubs/AspNetHost/bin/Debug/AspNetHost.exe")}"" {Port} ""{Path.Combine(dir.FullName, "068_ValvoVexDMZWebApp/src")}""") With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
        Assert.StartsWith("Serving", m_host.StandardOutput.ReadLine())
    End Sub

    ''' <summary>GET of a path of the site: status code, content type and body.</summary>
    Public Function [Get](pathAndQuery As String, Optional ByRef contentType As String = Nothing, Optional ByRef status As Integer = 0,
                          Optional form As String = Nothing, Optional ByRef location As String = Nothing) As String
        Dim request = CType(System.Net.WebRequest.Create($"http://127.0.0.1:{Port}/{pathAndQuery}"), System.Net.HttpWebRequest)
        request.AllowAutoRedirect = False
        If form IsNot Nothing Then
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"
            Using body = request.GetRequestStream()
                Dim bytes = Text.Encoding.UTF8.GetBytes(form)
                body.Write(bytes, 0, bytes.Length)
            End Using
        End If
        Dim response As System.Net.HttpWebResponse
        Try
            response = CType(request.GetResponse(), System.Net.HttpWebResponse)
        Catch ex As System.Net.WebException When ex.Response IsNot Nothing
            response = CType(ex.Response, System.Net.HttpWebResponse)
        End Try
        Using response
            status = CInt(response.StatusCode)
            contentType = response.ContentType
            location = response.Headers("Location")
            Using reader As New StreamReader(response.GetResponseStream())
                Return reader.ReadToEnd()
            End Using
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        m_host.Kill()
        m_host.WaitForExit()
    End Sub
End Class
