Imports System.Collections.Specialized
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web
Imports System.Web.SessionState
Imports ValvoVex.DMZ.ClassLib

''' <summary>/download (DownloadHandler) for a user signed on through the browser interface.</summary>
<Collection("Site")>
Public Class DownloadHandlerTests

    Private ReadOnly m_data As SiteData
    Private ReadOnly m_session As New HttpSessionStateContainer(Guid.NewGuid().ToString("N").Substring(0, 24), New SessionStateItemCollection(),
        New HttpStaticObjectsCollection(), 20, True, HttpCookieMode.UseCookies, SessionStateMode.InProc, False)

    Shared Sub New()
        ' The file details are mapped as the site maps them at its start (067's start-up).
        ValvoVex.DMZ.WebApi.AutoMapperConfiguration.Configure()
    End Sub

    Public Sub New(data As SiteData)
        m_data = data
    End Sub

    ''' <summary>A file of the given content in the test folder, sent as the client SDK sends it (one lump with its SHA-1).</summary>
    Friend Function Upload(name As String, content As Byte()) As String
        Dim parms As String
        Using sha As SHA1 = SHA1.Create()
            parms = "SHA1=" & String.Concat(sha.ComputeHash(content).Select(Function(b) b.ToString("x2"))) & ";"
        End Using
        Dim lump(16 + parms.Length + content.Length - 1) As Byte
        lump(0) = &H28 : lump(1) = &HBE
        BitConverter.GetBytes(lump.Length).CopyTo(lump, 2)
        BitConverter.GetBytes(content.Length).CopyTo(lump, 6)
        BitConverter.GetBytes(content.Length).CopyTo(lump, 10)
        Encoding.ASCII.GetBytes(parms).CopyTo(lump, 15)
        lump(15 + parms.Length) = 3
        content.CopyTo(lump, 16 + parms.Length)
        Dim worker As New TransferRequest("action=upload&OrgID=" & m_data.OrgId, "POST", New NameValueCollection From {
            {"X-siLock-Username", m_data.Login}, {"X-siLock-Password", SiteData.Password}, {"X-siLock-AgentBrand", "ValvoVex API"},
            {"X-siLock-FolderID", m_data.FolderId.ToString()}, {"X-siLock-OriginalFilename", name}, {"X-siLock-FileSize", content.Length.ToString()}}, lump)
        Dim c As New HttpContext(worker)
        Call New ValvoVexISAPIHandler().ProcessRequest(c)
        c.Response.Flush()
        Assert.Equal("0", worker.ReplyHeaders("X-siLock-ErrorCode"))
        Return worker.ReplyHeaders("X-siLock-FileID")
    End Function

    Private Function Download(query As String) As TransferRequest
        Dim worker As New TransferRequest(query, "GET", New NameValueCollection(), Nothing)
        Dim c As New HttpContext(worker)
        SessionStateUtility.AddHttpSessionStateToContext(c, m_session)
        Call New DownloadHandler().ProcessRequest(c)
        c.Response.Flush()
        Return worker
    End Function

    <Fact>
    Public Sub SignedOnUser_DownloadsAFile_AndASelectionAsZipWithItsHash()
        Dim content = Encoding.UTF8.GetBytes("Delivery notes " & Guid.NewGuid().ToString())
        Dim fileId = Upload("notes.txt", content)
        Dim query = "Arg01=file" & fileId & "&Arg02=" & m_data.FolderId & "&OrgID=" & m_data.OrgId

        ' Not signed on: sent to the sign-on page, not the file.
        Assert.Contains("/human.aspx", Encoding.UTF8.GetString(Download(query).ReplyBody.ToArray()))

        Dim signon As New HttpContext(New Hosting.SimpleWorkerRequest("/", Path.GetTempPath(), "human.aspx",
            "transaction=signon&OrgID=" & m_data.OrgId & "&username=" & m_data.Login & "&password=" & HttpUtility.UrlEncode(SiteData.Password), New StringWriter()))
        SessionStateUtility.AddHttpSessionStateToContext(signon, m_session)
        Call New SILHuman().GetHumanHTMLNew(signon.Request, signon.Response, signon.Session, Nothing)
        Assert.False(String.IsNullOrEmpty(CStr(signon.Session("MyUsername"))))

        Dim one = Download(query)
        Assert.Equal(content, one.ReplyBody.ToArray())

        ' Two files: a zip, whose MD5 over the bytes sent is kept under the download ID.
        Dim downloadId = Guid.NewGuid().ToString("N")
        Dim zip = Download("Arg01=file" & fileId & ",file" & Upload("more.txt", content) & "&Arg02=" & m_data.FolderId & "&Arg03=" & downloadId & "&OrgID=" & m_data.OrgId)
        Dim bytes = zip.ReplyBody.ToArray()
        Assert.Equal("PK", Encoding.ASCII.GetString(bytes, 0, 2))
        Dim g = MachinePayload.Globals()
        Using md5 As MD5 = MD5.Create()
            Assert.Equal(String.Concat(md5.ComputeHash(bytes).Select(Function(b) b.ToString("x2"))),
                         g.objWrap.GetValue("SELECT DownloadHash FROM downloadhash WHERE DownloadID='" & downloadId & "'", "DownloadHash").ToLowerInvariant())
            ' The client checks what it received against the stored hash (the REST API's download validation).
            g.objUser.ActAsAutomation(m_data.OrgId)
            Assert.True(g.objUser.ActAsUser(m_data.UserId))
            g.objEngine.fileUploadDownloadEngine.ValidateDownload(downloadId, String.Concat(md5.ComputeHash(bytes).Select(Function(b) b.ToString("x2"))), "", "")
            Assert.Equal(0, g.objEngine.ErrorCode)
            g.objEngine.fileUploadDownloadEngine.ValidateDownload(downloadId, New String("0"c, 32), "", "")
            Assert.Equal(3601, g.objEngine.ErrorCode)
        End Using
        g.CleanupVariables()
    End Sub

    <Fact>
    Public Sub PublicLink_DownloadsTheFileWithoutASession_UnderItsName()
        Dim content = Encoding.UTF8.GetBytes("Price list " & Guid.NewGuid().ToString())
        Dim fileId = Upload("50% off.txt", content)
        Dim g = MachinePayload.Globals()
        Assert.True(g.objUser.ActAsUser(m_data.UserId))
        Dim link = g.objEngine.publicLinkEngine.CreateFilePublicLink(fileId, "1", ValvoVex.DMZ.Application.Contracts.PublicLink.ExpirationTypeEnum.Day, Nothing)
        Assert.True(link IsNot Nothing, g.objEngine.ErrorDescription)
        g.CleanupVariables()

        ' A visitor who opens the link directly: no session names a user.
        Dim one = Download("Arg04=" & HttpUtility.UrlEncode(link.Id))
        Assert.Equal(content, one.ReplyBody.ToArray())
        Assert.Equal("attachment; filename=""50% off.txt""; filename*=UTF-8''50%25%20off.txt", one.ReplyHeaders("Content-Disposition"))
    End Sub
End Class
