Imports System.Reflection
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Web
Imports System.Web.SessionState
Imports ValvoVex.DMZ.ClassLib

''' <summary>A user's client certificates and SSH keys: one made by the server (ViewFile.aspx), one added through machine.aspx.</summary>
<Collection("Site")>
Public Class UserCertTests

    Private ReadOnly m_data As SiteData
    Private ReadOnly m_session As New HttpSessionStateContainer(Guid.NewGuid().ToString("N").Substring(0, 24), New SessionStateItemCollection(),
        New HttpStaticObjectsCollection(), 20, True, HttpCookieMode.UseCookies, SessionStateMode.InProc, False)

    Public Sub New(data As SiteData)
        m_data = data
    End Sub

    ''' <summary>A form posted by the browser.</summary>
    Private Class FormRequest
        Inherits Hosting.SimpleWorkerRequest

        Private ReadOnly m_body As Byte()

        Public Sub New(page As String, form As String)
            MyBase.New("/", Path.GetTempPath(), page, "", New StringWriter())
            m_body = Encoding.ASCII.GetBytes(form)
        End Sub

        Public Overrides Function GetHttpVerbName() As String
            Return "POST"
        End Function

        Public Overrides Function GetKnownRequestHeader(index As Integer) As String
            If index = HeaderContentType Then Return "application/x-www-form-urlencoded"
            If index = HeaderContentLength Then Return m_body.Length.ToString()
            Return MyBase.GetKnownRequestHeader(index)
        End Function

        Public Overrides Function GetPreloadedEntityBody() As Byte()
            Return m_body
        End Function

        Public Overrides Function GetPreloadedEntityBodyLength() As Integer
            Return m_body.Length
        End Function

        Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
            Return True
        End Function
    End Class

    ' One machine.aspx request of the test user, behind the licence check (the test's stand-in).
    Private Function Machine(transaction As String, ParamArray args As String()) As XmlDocument
        Return MachinePayload.Reply(m_data, transaction, args)
    End Function

    Private Shared Function Code(doc As XmlDocument) As String
        Return doc.SelectSingleNode("/siLockResponse/ErrorCode").InnerText
    End Function

    <Fact>
    Public Sub ClientCert_MadeByTheServer_IsSentAsPfxAndSignsOn()
        Dim signon As New HttpContext(New Hosting.SimpleWorkerRequest("/", Path.GetTempPath(), "human.aspx",
            "transaction=signon&OrgID=" & m_data.OrgId & "&username=" & m_data.Login & "&password=" & HttpUtility.UrlEncode(SiteData.Password), New StringWriter()))
        SessionStateUtility.AddHttpSessionStateToContext(signon, m_session)
        Call New SILHuman().GetHumanHTMLNew(signon.Request, signon.Response, signon.Session, Nothing)

        Dim cn = "laptop " & Guid.NewGuid().ToString("N").Substring(0, 6)
        Dim c As New HttpContext(New FormRequest("ViewFile.aspx", "transaction=usercreateclientcertreally&arg06=" & m_data.UserId & "&arg02=" & HttpUtility.UrlEncode(cn) &
            "&arg05=" & m_data.Login & "%40example.com&arg07=30&arg10=Tests&arg11=Web&arg13=Town&arg14=State&arg09=pfx-secret"))
        SessionStateUtility.AddHttpSessionStateToContext(c, m_session)
        Dim view As New SILView()
        view.Main(c.Request, c.Response, c.Session, Nothing, Nothing)
        Assert.Equal(0, view.ErrorCode)
        Assert.Equal("cert", view.ContentType)
        Assert.Contains(cn & ".PFX", view.HeaderContentDisposition)

        ' The PFX holds the certificate with its key; its thumbprint is the user's certificate, as
        ' the file transfer server's certificate check finds it.
        Dim cert As New X509Certificate2(view.MemStream.ToArray(), "pfx-secret")
        Assert.True(cert.HasPrivateKey)
        Assert.Contains("CN=" & cn, cert.Subject)
        Assert.Equal("1", Db("SELECT COUNT(*) AS V FROM certinfo WHERE Username='" & m_data.UserId & "' AND CertType=1 AND DataType=1 AND CertData='" & cert.Thumbprint & "'"))
        Assert.Equal("0", Code(Machine("clientcertcheck", "", cn, cert.Thumbprint, cn)))
    End Sub

    <Fact>
    Public Sub SshKeyFingerprint_AddedAsCredential_SignsOnWhereAKeyIsRequired()
        Dim fingerprint = String.Join(":", Guid.NewGuid().ToByteArray().Select(Function(b) b.ToString("x2")))
        Assert.Equal("True", Machine("usercertkeyadd", m_data.Login, "4", fingerprint).SelectSingleNode("/siLockResponse/Payload").InnerText)
        Db("UPDATE institutions SET DefaultSSHCertRequired=1 WHERE ID=" & m_data.OrgId)
        Try
            Assert.Equal("0", Code(Machine("sshkeycheck", "", fingerprint)))
        Finally
            Db("UPDATE institutions SET DefaultSSHCertRequired=0 WHERE ID=" & m_data.OrgId)
        End Try
    End Sub
End Class
