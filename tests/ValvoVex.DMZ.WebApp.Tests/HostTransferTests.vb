''' <summary>
''' The site (068's src/ folder) served by the IIS stand-in stubs/AspNetHost in this test process, behind the
''' crypto engine's licence check through the test's own call into the engine the site loads (its bin/ copy).
''' </summary>
Public Class InProcessSite
    <Runtime.InteropServices.DllImport("../../../../068_ValvoVexDMZWebApp/src/bin/" & CryptoEngineName.LibFile, CallingConvention:=Runtime.InteropServices.CallingConvention.Cdecl)>
    Private Shared Function StandInSetLicensed(licensed As Integer) As Integer
    End Function

    Public ReadOnly Port As Integer

    Public Sub New()
        Dim root = SiteTests.RepoRoot()
        Port = SiteTests.FreePort()
        Assert.Equal(0, StandInSetLicensed(1))
        Dim main = Reflection.Assembly.LoadFrom(Path.Combine(root, "stubs/AspNetHost/bin/Debug/AspNetHost.exe")).EntryPoint
        Dim args = New String() {CStr(Port), Path.Combine(root, "068_ValvoVexDMZWebApp/src")}
        Call New Threading.Thread(Sub() main.Invoke(Nothing, {args})) With {.IsBackground = True}.Start()
        For i = 1 To 600
            Try
                Using client As New System.Net.Sockets.TcpClient("127.0.0.1", Port)
                    Return
                End Using
            Catch ex As System.Net.Sockets.SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    ''' <summary>A browser session of the user signed on through human.aspx (the organization is the user's).</summary>
    Public Function Signon(data As SiteData) As System.Net.CookieContainer
        Dim cookies As New System.Net.CookieContainer()
        Assert.NotNull([Get]("human.aspx?transaction=signon&OrgID=" & data.OrgId & "&username=" & data.Login & "&password=" & Web.HttpUtility.UrlEncode(SiteData.Password), cookies))
        Return cookies
    End Function

    ''' <summary>GET of a path of the site with the browser's cookies: the body.</summary>
    Public Function [Get](pathAndQuery As String, cookies As System.Net.CookieContainer) As Byte()
        Dim request = CType(System.Net.WebRequest.Create($"http://127.0.0.1:{Port}/{pathAndQuery}"), System.Net.HttpWebRequest)
        request.CookieContainer = cookies
        Using response = request.GetResponse(), body As New MemoryStream()
            response.GetResponseStream().CopyTo(body)
            Return body.ToArray()
        End Using
    End Function
End Class

''' <summary>File contents through the running site: the 056 SDK's transfers and /download of a selection as files.zip.</summary>
<Collection("Site")>
Public Class HostTransferTests
    Implements IClassFixture(Of InProcessSite)

    Private ReadOnly m_data As SiteData
    Private ReadOnly m_site As InProcessSite

    Public Sub New(data As SiteData, site As InProcessSite)
        m_data = data
        m_site = site
    End Sub

    <Fact>
    Public Sub SdkUploadAndDownload_ReachTheTransferHandler_ThroughTheHost()
        Assert.False(InProcessCommService.NewClient(m_data).Signon(m_data.Login, "wrong"))
        ' The SDK's sign-on leaves it a session of the site, whose user its transfers are.
        Dim session = m_site.Signon(m_data).GetCookies(New Uri($"http://127.0.0.1:{m_site.Port}/"))("ASP.NET_SessionId").Value
        Dim sdk = InProcessCommService.NewClient(m_data, m_site.Port, session)
        Dim content = Text.Encoding.UTF8.GetBytes("Host transfer " & Guid.NewGuid().ToString())
        Dim name = m_data.FolderPath & "/host" & Guid.NewGuid().ToString("N").Substring(0, 8) & ".txt"
        Assert.NotEqual("0", sdk.FileUploadFromBuffer(content, name))
        Assert.Equal(content, sdk.FileDownloadToBuffer(name))
    End Sub

    <Fact>
    Public Sub DownloadOfTwoFiles_IsAZipWhoseHashIsKept_ThroughTheHost()
        Dim upload As New DownloadHandlerTests(m_data)
        Dim content = Text.Encoding.UTF8.GetBytes("Zip part " & Guid.NewGuid().ToString())
        Dim files = "file" & upload.Upload("a.txt", content) & ",file" & upload.Upload("b.txt", content)
        Dim downloadId = Guid.NewGuid().ToString("N")
        Dim bytes = m_site.Get("download?Arg01=" & files & "&Arg02=" & m_data.FolderId & "&Arg03=" & downloadId & "&OrgID=" & m_data.OrgId, m_site.Signon(m_data))
        Assert.Equal("PK", Text.Encoding.ASCII.GetString(bytes, 0, 2))
        Using md5 = Security.Cryptography.MD5.Create()
            Assert.Equal(String.Concat(md5.ComputeHash(bytes).Select(Function(b) b.ToString("x2"))),
                         MachinePayload.Db("SELECT LOWER(DownloadHash) AS V FROM downloadhash WHERE DownloadID='" & downloadId & "'"))
        End Using
    End Sub

    <Fact>
    Public Sub DownloadErrors_ShowTheirOwnMessages_ThroughTheHost()
        Dim cookies = m_site.Signon(m_data)
        Dim page = Function(query As String) Text.Encoding.UTF8.GetString(m_site.Get("download?OrgID=" & m_data.OrgId & query, cookies))
        Assert.Contains("File 9" & m_data.FileId & " was not found", page("&Arg01=file9" & m_data.FileId & "&Arg02=" & m_data.FolderId))
        Assert.Contains("Nothing to download", page(""))
        ' The message is HTML-encoded.
        Assert.Contains("9&lt;b&gt;", page("&Arg01=file9%3Cb%3E&Arg02=" & m_data.FolderId))
    End Sub
End Class
