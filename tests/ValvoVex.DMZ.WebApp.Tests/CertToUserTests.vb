Imports System.Diagnostics
Imports System.Security.Cryptography.X509Certificates
Imports System.Web
Imports ValvoVex.DMZ.ClassLib

''' <summary>
''' certtouser.aspx finding the user of a client certificate in a directory (the private slapd of
''' tests/ValvoVex.Net.Ldap.Tests/setup.sh, ldap://127.0.0.1:3899/, dc=vvtest,dc=local). The test adds
''' its own directory user (a person, not an inetOrgPerson, so the other directory tests do not see
''' it) and organization 7068.
''' </summary>
Public Class CertToUserTests

    ' A certificate made for this test (self-signed, CN "h2 cert2user"); no private key.
    Private Const CertDer As String = "MIICDDCCAXWgAwIBAgIUaPTgBIqPX7ImudF6uG+wB3rjEy0wDQYJKoZIhvcNAQELBQAwFzEVMBMGA1UEAwwMaDIgY2VydDJ1c2VyMCAXDTI2MTIxNTAxNTM1NloYDzIxMjYxMTIxMDE1MzU2WjAXMRUwEwYDVQQDDAxoMiBjZXJ0MnVzZXIwgZ8wDQYJKoZIhvcNAQEBBQADgY0AMIGJAoGBAL8X4QaKWWj9T8ovZ2fmn4GNQJRLgIwm9CiblJMSI56qYmSqxkuvUg0Hx361f5g6HGjignHB8GmHbMMXPFUjb8QRnU9ZBhOw5F0DpqFU3e1oLgPk4VOijJGSB5cJBSCzOPqJie/WFHB09magS3FLUxxQV7MV1r3ZvUDkrae2xP2ZAgMBAAGjUzBRMB0GA1UdDgQWBBTkE9X+dZzZT3bUXgGwlIa+UWfmaDAfBgNVHSMEGDAWgBTkE9X+dZzZT3bUXgGwlIa+UWfmaDAPBgNVHRMBAf8EBTADAQH/MA0GCSqGSIb3DQEBCwUAA4GBAJeJ7yuTLa/qA8/jPcjPpCyPTl+fXRI+qVDutMiXnJ7R406KpU2SmCMB42cPpVfNMjAVBx3ixDfUL8C5eCtyV7yFYnUMMRaHOEcKNu5tdP9i/wZyAE0tDpWTRxhpMwoRmG2k1q0QRGgFpaEh2YburPAhzm8jY/4z0KdYWDi72p9q"
    Private Const Directory As String = "ldap://127.0.0.1:3899/ou=people,dc=vvtest,dc=local"
    Private Const Admin As String = "cn=admin,dc=vvtest,dc=local"

    ' A request carrying the client certificate, as IIS hands one on (CERT_FLAGS 1: present).
    Private Class CertRequest
        Inherits Hosting.SimpleWorkerRequest

        Public Sub New()
            MyBase.New("/", Path.GetTempPath(), "certtouser.aspx", "", New StringWriter())
        End Sub

        Public Overrides Function GetClientCertificate() As Byte()
            Return Convert.FromBase64String(CertDer)
        End Function

        Public Overrides Function GetServerVariable(name As String) As String
            Return If(name = "CERT_FLAGS", "1", MyBase.GetServerVariable(name))
        End Function
    End Class

    Private Shared Sub Ldap(tool As String, ldif As String)
        Dim psi As New ProcessStartInfo(tool, "-x -c -H ldap://127.0.0.1:3899/ -D " & Admin & " -w secret")
        psi.UseShellExecute = False
        psi.RedirectStandardInput = True
        psi.RedirectStandardOutput = True
        psi.RedirectStandardError = True
        Using p = Process.Start(psi)
            p.StandardInput.Write(ldif)
            p.StandardInput.Close()
            p.StandardOutput.ReadToEnd()
            p.StandardError.ReadToEnd()
            p.WaitForExit()
        End Using
    End Sub

    ' The directory user of the certificate: its cn is the certificate's CN, its login name is uid.
    Private Shared Sub AddDirectoryUser()
        Ldap("ldapdelete", "uid=CertUser,ou=people,dc=vvtest,dc=local" & vbLf)
        Ldap("ldapadd", "dn: uid=CertUser,ou=people,dc=vvtest,dc=local" & vbLf & "objectClass: person" & vbLf & "objectClass: uidObject" & vbLf &
             "objectClass: strongAuthenticationUser" & vbLf & "uid: CertUser" & vbLf & "cn: h2 cert2user" & vbLf & "sn: Cert" & vbLf &
             "userCertificate;binary:: " & CertDer & vbLf)
    End Sub

    Private Shared Sub Db(ParamArray sql As String())
        Dim g = MachinePayload.Globals()
        Try
            For Each s In sql
                Assert.True(g.objWrap.DoUpdateQuery(s, Nothing), g.objWrap.LastError)
            Next
        Finally
            g.CleanupVariables()
        End Try
    End Sub

    <Fact>
    Public Sub CertToUser_FindsTheDirectoryUserWhoseCnIsTheCertificates()
        AddDirectoryUser()
        Db("DELETE FROM authsources WHERE InstID=7068", "DELETE FROM institutions WHERE ID=7068",
           "INSERT INTO institutions (ID,Name,BaseURL,NoteSig,SchemeID,AuthMethod,AllowUsernameFromClientCert) VALUES (7068,'Cert org','','',100,10,1)",
           "INSERT INTO authsources (ID,InstID,Name,SourceType,Priority,Enabled,LDAPAuthType,LDAPServerType,PrimaryServer,PrimaryAdminLogin,PrimaryAdminPassword," &
           "LDAPUserObjClass,LDAPUsernameField,LDAPClientCertField,LDAPClientCertMatching_CertValue,LDAPClientCertMatching_LDAPField,SSOClientCertSubjectMustMatchLDAPCert) VALUES " &
           "(706801,7068,'Cert directory',2,1,1,0,0,'" & Directory & "','" & Admin & "','secret','person','uid','userCertificate',0,'cn',0)")
        Dim context As New HttpContext(New CertRequest())
        Dim page As New SILCertToUser()
        page.Main(context.Request, context.Response, Nothing, Nothing, Nothing)

        Assert.Equal("CertUser", page.LoginName)
        Assert.Equal("7068", page.OrgID)
        Assert.Equal(0, page.ErrorCode)
    End Sub

    ' The backup server is searched when the primary cannot be searched (it refuses the bind);
    ' with none that can be searched no user is found and the engine says why.
    <Fact>
    Public Sub FindLDAPUser_AsksTheBackupServer_WhenThePrimaryIsDown()
        AddDirectoryUser()
        Dim cert As New X509Certificate2(Convert.FromBase64String(CertDer))
        Dim g = MachinePayload.Globals()
        Try
            Assert.Equal("CertUser", g.objEngine.FindLDAPUserWithCertAndBackupServer(0, Directory, Admin, "wrong", Directory, Admin, "secret",
                "person", "uid", "userCertificate", 0, "cn", cert, False))
            Assert.Equal("", g.objEngine.FindLDAPUserWithCertAndBackupServer(0, Directory, Admin, "wrong", "", "", "",
                "person", "uid", "userCertificate", 0, "cn", cert, False))
            Assert.Equal(3203, g.objEngine.ErrorCode)
        Finally
            g.CleanupVariables()
        End Try
    End Sub
End Class
