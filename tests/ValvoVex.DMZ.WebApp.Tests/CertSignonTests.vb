''' <summary>
''' Sign-on with a client certificate through the site served over TLS by stubs/AspNetHost (--https): certtouser.aspx
''' finds the user of a certificate the server made for it (its stored thumbprint) and sends the browser on to
''' humancc.aspx, where that user is signed on; a certificate the server does not know ends on the sign-on page.
''' </summary>
<Collection("Site")>
Public Class CertSignonTests

    Private ReadOnly m_data As SiteData

    Public Sub New(data As SiteData)
        m_data = data
    End Sub

    ' A client certificate with its key, made by the server for the test user (ViewFile.aspx's usercreateclientcertreally).
    Private Function MakeCertificate() As System.Security.Cryptography.X509Certificates.X509Certificate2
        Dim g = MachinePayload.Globals()
        Try
            g.objUser.ActAsAutomation(m_data.OrgId)
            Dim pfx As Byte() = Nothing, chunk = 0
            Assert.True(g.objEngine.userEngine.UserCertCreate(m_data.UserId, "cert " & Guid.NewGuid().ToString("N").Substring(0, 8), "", "2", "", "", "", "", "pfx", pfx, chunk),
                        g.objEngine.ErrorDescription)
            Return New System.Security.Cryptography.X509Certificates.X509Certificate2(pfx, "pfx")
        Finally
            g.CleanupVariables()
        End Try
    End Function

    ' The page the browser offering the certificate ends on, from certtouser.aspx on.
    Private Shared Function CertToUser(port As Integer, cert As System.Security.Cryptography.X509Certificates.X509Certificate2) As String
        Dim request = CType(System.Net.WebRequest.Create($"https://127.0.0.1:{port}/certtouser.aspx"), System.Net.HttpWebRequest)
        request.ServerCertificateValidationCallback = Function(sender, c, chain, errors) True
        request.ClientCertificates.Add(cert)
        request.KeepAlive = False ' each browser (certificate) its own connection
        request.CookieContainer = New System.Net.CookieContainer()
        Using response = request.GetResponse(), reader As New StreamReader(response.GetResponseStream())
            Return reader.ReadToEnd()
        End Using
    End Function

    <Fact>
    Public Sub ClientCertificate_SignsItsUserOn_ThroughTheHost()
        Dim known = MakeCertificate(), unknown = MakeCertificate()
        MachinePayload.Db("DELETE FROM certinfo WHERE CertData='" & unknown.Thumbprint & "'")
        MachinePayload.Db("UPDATE institutions SET AllowUsernameFromClientCert=1 WHERE ID=" & m_data.OrgId)

        ' The host in a process of its own, as the README starts it (a second ASP.NET domain in the test process,
        ' beside InProcessSite's, can end the process when Mono unloads one of them).
        Dim root = SiteTests.RepoRoot()
        Dim port = SiteTests.FreePort()
        Dim host = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("mono", $"""{Path.Combine(root, "stubs/AspNetHost/bin/Debug/AspNetHost.exe")}"" {port} ""{Path.Combine(root, "068_ValvoVexDMZWebApp/src")}"" --https") With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
        Try
            Dim line As String
            Do
                line = host.StandardOutput.ReadLine()
            Loop Until line Is Nothing OrElse line.StartsWith("Serving")
            Assert.NotNull(line)
            ' Other tests of the project rename the user: its name as it stands now.
            Dim realName = MachinePayload.Db("SELECT RealName AS V FROM users WHERE Username='" & m_data.UserId & "'")
            Assert.Contains("Signed on as " & realName & " (", CertToUser(port, known))
            Assert.Contains("<h1>Sign On</h1>", CertToUser(port, unknown))
        Finally
            host.Kill()
            host.WaitForExit()
        End Try
    End Sub
End Class
