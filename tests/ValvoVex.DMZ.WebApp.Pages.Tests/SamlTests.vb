''' <summary>The SAML metadata and single logout handlers at their paths on the running site, for an organization without SAML configured.</summary>
Public Class SamlTests
    Implements IClassFixture(Of SiteHost), IClassFixture(Of PagesData)

    Private ReadOnly m_site As SiteHost
    Private ReadOnly m_data As PagesData

    Public Sub New(site As SiteHost, data As PagesData)
        m_site = site
        m_data = data
        ' The host announces itself before its listener starts: wait until the port takes a connection.
        For attempt = 1 To 100
            Try
                Using client As New System.Net.Sockets.TcpClient("127.0.0.1", site.Port)
                End Using
                Exit For
            Catch ex As System.Net.Sockets.SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    <Fact>
    Public Sub SingleLogout_WithoutSamlConfigured_RefusesPlainly()
        Dim status = 0
        Assert.Equal("SAML is not configured for this organization", m_site.Get("0/SAML/Metadata.xml", status:=status))
        Assert.Equal(404, status)
        ' No message posted: nothing to log out.
        Assert.Equal("Invalid SAML logout request", m_site.Get("0/SAML/SLO/HTTP-Post", form:=""))
        ' A well-formed logout request (redirect binding: deflated, base64) from an identity provider the organization does not know.
        Dim destination = $"http://127.0.0.1:{m_site.Port}/0/SAML/SLO/HTTP-Redirect"
        Dim xml = "<samlp:LogoutRequest xmlns:samlp=""urn:oasis:names:tc:SAML:2.0:protocol"" xmlns:saml=""urn:oasis:names:tc:SAML:2.0:assertion"" " &
                  $"ID=""_r1"" Version=""2.0"" Destination=""{destination}""><saml:Issuer>https://idp.example/</saml:Issuer><saml:NameID>alice</saml:NameID></samlp:LogoutRequest>"
        Dim deflated As New MemoryStream()
        Using deflate As New Compression.DeflateStream(deflated, Compression.CompressionMode.Compress, True)
            Dim bytes = Text.Encoding.UTF8.GetBytes(xml)
            deflate.Write(bytes, 0, bytes.Length)
        End Using
        Assert.Equal("Could not determine SAML Identity Provider to respond to: Unrecognized SAML Identity Provider entity ID &#39;https://idp.example/&#39;",
                     m_site.Get("0/SAML/SLO/HTTP-Redirect?SAMLRequest=" & Uri.EscapeDataString(Convert.ToBase64String(deflated.ToArray()))))
    End Sub

    <Fact>
    Public Sub SingleLogout_RequestWithoutDestination_IsRefusedPlainly()
        ' Destination is optional in SAML; without it the message is not taken as meant for this handler.
        Dim xml = "<samlp:LogoutRequest xmlns:samlp=""urn:oasis:names:tc:SAML:2.0:protocol"" xmlns:saml=""urn:oasis:names:tc:SAML:2.0:assertion"" " &
                  "ID=""_r2"" Version=""2.0""><saml:Issuer>https://idp.example/</saml:Issuer><saml:NameID>alice</saml:NameID></samlp:LogoutRequest>"
        Assert.Equal("Could not determine SAML Identity Provider to respond to: SAML message destination mismatch",
                     m_site.Get("0/SAML/SLO/HTTP-Post", form:="SAMLRequest=" & Uri.EscapeDataString(Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(xml)))))
    End Sub

    <Fact>
    Public Sub Signon_IdentityProviderWithoutSignonService_GoesToTheSignonPage()
        Dim g As New SILGlobals("WebAppPagesTests")
        g.InitGlobals(CType(Nothing, ValvoVex.DMZ.Core.ILogger))
        g.InitVariables(False)
        Assert.True(g.objWrap.DoUpdateQuery("INSERT INTO fedidps (InstID, Name, IdPID) VALUES (@i, 'IdP without endpoints', @e)",
            New Dictionary(Of String, Object) From {{"@i", m_data.OrgId}, {"@e", "https://idp.example/" & m_data.Tag}}))
        g.CleanupVariables()
        Dim status = 0, location As String = Nothing
        m_site.Get("samlsignon.aspx?OrgID=" & m_data.OrgId, Nothing, status, Nothing, location)
        Assert.Equal(302, status)
        Assert.Contains("human.aspx?OrgID=" & m_data.OrgId, location)
    End Sub

    <Fact>
    Public Sub Signon_FailureForADesktopClient_IsInItsDeepLink()
        ' No SAML response posted: the client named by the relay state gets the reason as one query value.
        Dim status = 0, location As String = Nothing
        m_site.Get("0/SAML/SSO/HTTP-Post", Nothing, status, "RelayState=" & Uri.EscapeDataString("client=desktop&code_challenge=abc"), location)
        Assert.Equal(302, status)
        Assert.Equal("valvovex://?error=Unable%20to%20parse%20SAML%20response", location)
        Assert.Equal("Unable to parse SAML response", HttpUtility.ParseQueryString(New Uri(location).Query)("error"))
    End Sub
End Class
