Imports System.Diagnostics
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>The site (068's src/ folder) served by the IIS stand-in stubs/AspNetHost on a loopback port.</summary>
Public Class SiteTests
    Friend Shared Function RepoRoot() As String
        Dim dir As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Do Until File.Exists(Path.Combine(dir.FullName, "Security.sln"))
            dir = dir.Parent
        Loop
        Return dir.FullName
    End Function

    ''' <summary>A loopback port that is free now.</summary>
    Friend Shared Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

    Private Shared Function Post(port As Integer, body As String, Optional page As String = "machine.aspx") As XmlDocument
        Using client As New WebClient()
            client.Headers(HttpRequestHeader.ContentType) = "text/xml"
            Dim doc As New XmlDocument()
            doc.LoadXml(client.UploadString($"http://127.0.0.1:{port}/{page}", "<?xml version=""1.0""?><silockrequest>" & body & "<agentbrand>ValvoVex API</agentbrand></silockrequest>"))
            Return doc
        End Using
    End Function

    Private Shared Function Code(doc As XmlDocument) As String
        Return doc.SelectSingleNode("/siLockResponse/ErrorCode").InnerText
    End Function

    <Fact>
    Public Sub Site_AnswersMachineTransactions_ThroughTheHost()
        Dim root = RepoRoot()
        Dim port = FreePort()
        Dim host = Process.Start(New ProcessStartInfo("mono", $"""{Path.Combine(root, "stubs/AspNetHost/bin/Debug/AspNetHost.exe")}"" {port} ""{Path.Combine(root, "068_ValvoVexDMZWebApp/src")}""") With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
        Try
            Assert.StartsWith("Serving", host.StandardOutput.ReadLine())
            ' A pre-sign-on transaction: the server wakes up on its database.
            Assert.Equal("0", Code(Post(port, "<transaction>wakeup</transaction>")))
            ' A transaction that local callers make without signing on reaches the dispatcher,
            ' whose licence check refuses it: there is no licence.
            Assert.Equal("3400", Code(Post(port, "<transaction>usercheck</transaction><username>nobody</username>")))
            ' machine2.aspx, the machine interface's second address, answers as machine.aspx.
            Assert.Equal("3400", Code(Post(port, "<transaction>usercheck</transaction><username>nobody</username>", "machine2.aspx")))
            ' An unknown login name is refused at sign-on, with the text of message 20006 of the catalogue
            ' (Languages/en.txt) that the set-up puts in NonWeb.
            Dim refused = Post(port, "<transaction>signon</transaction><username>nobody-" & Guid.NewGuid().ToString("N") & "</username><password>x</password>")
            Assert.Equal("2025", Code(refused))
            Assert.Equal("Your username or password was not correct.", refused.SelectSingleNode("/siLockResponse/ErrorDescription").InnerText)
            ' The REST API runs inside the site through its OWIN start: without a token it refuses.
            Dim status = 0
            Try
                Using client As New WebClient()
                    client.DownloadString($"http://127.0.0.1:{port}/api/v1/folders")
                End Using
            Catch ex As WebException When ex.Response IsNot Nothing
                status = CInt(CType(ex.Response, HttpWebResponse).StatusCode)
            End Try
            Assert.Equal(401, status)
            ' The monitor handler sends a caller without a signed-on session to the sign-on page.
            Dim monitor = CType(WebRequest.Create($"http://127.0.0.1:{port}/monitor"), HttpWebRequest)
            monitor.AllowAutoRedirect = False
            Using reply = CType(monitor.GetResponse(), HttpWebResponse)
                Assert.Equal(HttpStatusCode.Found, reply.StatusCode)
                Assert.EndsWith("/human.aspx", reply.Headers("Location"))
            End Using
        Finally
            host.Kill()
            host.WaitForExit()
        End Try
    End Sub

    ''' <summary>A handler of the site's org paths (as the SAML, monitor and download handlers), showing the org ID it found.</summary>
    Private Class OrgPathHandler
        Inherits WebApp.OrgUrlHttpHandler

        Public Overrides ReadOnly Property IsReusable As Boolean
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property Org As String
            Get
                Return UrlOrgID
            End Get
        End Property
    End Class

    <Fact>
    Public Sub OrgPath_GivesTheOrgID_AlsoInAVirtualDirectory()
        For Each appPath In {"/", "/app"}
            Dim handler As New OrgPathHandler()
            handler.ProcessRequest(New Web.HttpContext(New Web.Hosting.SimpleWorkerRequest(appPath, Path.GetTempPath(), "1234/SAML/Metadata.xml", "", New StringWriter())))
            Assert.Equal("1234", handler.Org)
        Next
    End Sub
End Class
