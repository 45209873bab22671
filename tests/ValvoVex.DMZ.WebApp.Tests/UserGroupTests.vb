Imports System.Reflection
Imports System.Web
Imports ValvoVex.DMZ.Application.Contracts.Reports
Imports ValvoVex.DMZ.ClassLib

''' <summary>Group and user address book transactions of machine.aspx, behind the licence check (the test's stand-in).</summary>
<Collection("Site")>
Public Class UserGroupTransactionTests

    Private ReadOnly m_data As SiteData

    Public Sub New(data As SiteData)
        m_data = data
    End Sub

    Private Function Machine(transaction As String, ParamArray args As String()) As XmlDocument
        Return MachineAs(transaction, "&password=" & HttpUtility.UrlEncode(SiteData.Password), args)
    End Function

    ' One machine.aspx request of the test user with the given credentials part of the query.
    Private Function MachineAs(transaction As String, credentials As String, ParamArray args As String()) As XmlDocument
        Return MachinePayload.Reply(m_data, transaction, args, credentials)
    End Function

    Private Shared Function Payload(doc As XmlDocument) As String
        Return doc.SelectSingleNode("/siLockResponse/Payload").InnerText
    End Function

    Private Shared Function Code(doc As XmlDocument) As String
        Return doc.SelectSingleNode("/siLockResponse/ErrorCode").InnerText
    End Function

    <Fact>
    Public Sub Group_SettingAdminMemberAndDelete()
        Dim name = "Crew " & Guid.NewGuid().ToString("N").Substring(0, 6)
        Assert.Equal("0", Code(Machine("usergroupadd", name, "first")))
        Assert.Equal("True", Payload(Machine("usergroupchangesetting", name, "description", "second")))
        Assert.Equal("True", Payload(Machine("usergroupmemberadd", name, m_data.Login)))
        Assert.Equal("True", Payload(Machine("usergroupchangemembership", name, m_data.Login, "2")))
        Dim details = Machine("usergroupgetdetails", name)
        Assert.Equal("second", details.SelectSingleNode("//Payload/Group/Description").InnerText)
        Assert.Equal("1", details.SelectSingleNode("//Payload/Group/MemberCount").InnerText)
        Assert.Equal("1", Machine("usergroupmemberlist", name).SelectSingleNode("//Payload/GroupMember[LoginName='" & m_data.Login & "']/GroupAdmin").InnerText)
        Assert.Contains(name, Machine("userlistmembergroups", m_data.Login).SelectNodes("//Payload/Group/Name").Cast(Of XmlNode).Select(Function(n) n.InnerText))

        Assert.Equal("3108", Code(Machine("usergroupchangesetting", name, "nosuchsetting", "1")))
        Assert.Equal("True", Payload(Machine("usergroupdelete", name)))
        Assert.Equal("2850", Code(Machine("usergroupgetdetails", name)))
        Assert.DoesNotContain(name, Machine("userlistnotmembergroups", m_data.Login).SelectNodes("//Payload/Group/Name").Cast(Of XmlNode).Select(Function(n) n.InnerText))
    End Sub

    <Fact>
    Public Sub AddressBook_EntryAddedListedAndDeleted()
        Assert.Equal("True", Payload(Machine("usergroupaddaddrbookentry", m_data.GroupName, "user:" & m_data.Login, "0")))
        Assert.Equal("True", Payload(Machine("useraddaddrbookentry", m_data.Login, "group:" & m_data.GroupName, "1")))
        Assert.Equal(m_data.GroupName, Machine("useraddressbooklist", m_data.Login).SelectSingleNode("//Payload/AddressBook/Group/Name").InnerText)
        ' The address books report (030) finds the entry the transaction wrote, the group's members addressable ("1" above).
        Dim g = MachinePayload.Globals()
        g.objUser.ActAsAutomation(m_data.OrgId)
        Dim title = "Books " & m_data.GroupName
        Assert.True(g.objEngine.reportEngine.ReportAdd(ReportCategories.UserStatus, title, ReportTypes.UserStatusAddressBooks, ReportOutputFormats.CSV,
            "", "", "", False, False, ",", """", 0, "", "", ReportSizeUnits.KB, Nothing, Nothing, Nothing, "", "", "", "", "", "", m_data.OrgId, False) > 0)
        g.CleanupVariables()
        Assert.Contains("""" & m_data.GroupName & """,""Yes""", Payload(Machine("reportrun", title)))

        Assert.Equal("True", Payload(Machine("userdeleteaddrbookentry", m_data.Login, m_data.GroupName, "group")))
        Assert.Null(Machine("useraddressbooklist", m_data.Login).SelectSingleNode("//Payload/AddressBook/Group"))
        Assert.Equal("3116", Code(Machine("userdeleteaddrbookentry", m_data.Login, m_data.GroupName, "group")))
        Assert.Equal("True", Payload(Machine("usergroupdeleteaddrbookentry", m_data.GroupName, m_data.Login, "user")))
    End Sub

    <Fact>
    Public Sub PasswordChangeCode_SignsOnOnce()
        Db("UPDATE institutions SET AllowPassChangeRequests=1, PassChangeRequestMaxAge=60 WHERE ID=" & m_data.OrgId)
        Assert.Equal("0", Code(MachineAs("passchangerequest", "")))
        Dim changeCode = Db("SELECT Code AS V FROM pendingrequests WHERE Username='" & m_data.UserId & "' ORDER BY ID DESC LIMIT 1")
        Assert.Equal(32, changeCode.Length)

        Dim reply = MachineAs("signon", "&pxc=" & changeCode)
        Assert.Equal("0", Code(reply))
        Assert.Equal(m_data.Login, reply.SelectSingleNode("//Payload/user/UserLoginName").InnerText)
        Db("UPDATE users SET MustChangePassword=0 WHERE Username='" & m_data.UserId & "'")
        Assert.Equal("2025", Code(MachineAs("signon", "&pxc=" & changeCode)))
        Assert.Equal("2025", Code(MachineAs("signon", "&pxc=wrong-code")))
    End Sub

    <Fact>
    Public Sub UserCheck_FollowsTheRemoteAccessRules()
        Dim check = Machine("usercheck", "", "web")
        Assert.Equal("0", Code(check))
        Assert.Equal("1", check.SelectSingleNode("//Payload/InterfaceAllowed").InnerText)
        ' An administrators' rule (permit 3) denying the loopback address the test request comes from.
        Db("INSERT INTO hostpermits (InstID, PermitID, Host, Rule, Priority, Comment) VALUES (" & m_data.OrgId & ", 3, '127.0.0.*', 0, 1, 'test')")
        Try
            Assert.Equal("2977", Code(Machine("usercheck", "", "web")))
        Finally
            Db("DELETE FROM hostpermits WHERE InstID=" & m_data.OrgId & " AND Comment='test'")
        End Try

        ' SSH and FTP are open to the user; FTP without TLS only where the FTP server allows it for the caller's address.
        Assert.Equal("1", Machine("usercheck", "", "ssh").SelectSingleNode("//Payload/InterfaceAllowed").InnerText)
        Assert.Equal("1", Machine("usercheck", "", "ftp").SelectSingleNode("//Payload/SecureRequired").InnerText)
        ValvoVex.DMZ.Core.RegUtility.SetSILRegValue("siLockFTPServer", "AllowNonSecure", "1")
        ValvoVex.DMZ.Core.RegUtility.SetSILRegValue("siLockFTPServer", "NonSecureIPs", "0.0.0.0|10.1.1.1;0.0.0.0|127.0.0.*")
        Try
            Assert.Equal("0", Machine("usercheck", "", "ftp").SelectSingleNode("//Payload/SecureRequired").InnerText)
        Finally
            ValvoVex.DMZ.Core.RegUtility.SetSILRegValue("siLockFTPServer", "AllowNonSecure", "0")
        End Try
    End Sub

    ' A client certificate (self-signed, CN "h24 client") and an SSH key made for this test, with
    ' the thumbprint and MD5 fingerprint openssl and ssh-keygen give for them.
    Private Const ClientCert As String = "MIIBfzCCASWgAwIBAgIURrgCJ2HozKuJi+dqTzG4L4Ky4MEwCgYIKoZIzj0EAwIwFTETMBEGA1UEAwwKaDI0IGNsaWVudDAeFw0yNjEyMTUwMTAyMjVaFw0zNjEyMTIwMTAyMjVaMBUxEzARBgNVBAMMCmgyNCBjbGllbnQwWTATBgcqhkjOPQIBBggqhkjOPQMBBwNCAAR7FBlpL9TI4btVjn3IP/mdCXTflpnObiH4OCcVU974kyvsSXHnwQg/nrRH995tSdjGgEir6rUCvbVZD4s/eHw9o1MwUTAdBgNVHQ4EFgQUr5CZvWux1hY+dgYWUbFi0h1sUXcwHwYDVR0jBBgwFoAUr5CZvWux1hY+dgYWUbFi0h1sUXcwDwYDVR0TAQH/BAUwAwEB/zAKBggqhkjOPQQDAgNIADBFAiAODVbZI+kWpUZ35CgayXr2if5khg6rfmmDCDyfNRe64AIhAPl+8AajPUQ+cjN2y7pR0SFF2fiSrXLeUlLh1Fd/F5g7"
    Private Const ClientCertThumbprint As String = "F0269E6DC726717FE9F7CC8A188986C264D1F732"
    Private Const SshKey As String = "ssh-ed25519 AAAAC3NzaC1lZDI1NTE5AAAAIEFH794q1t0OUL4Vq9kFV+W3pFYTYeuSUbv6HBGf5DbJ t"
    Private Const SshKeyFingerprint As String = "fb:f3:21:70:61:9d:5d:ff:27:fa:19:ff:0b:e2:f0:03"

    <Fact>
    Public Sub CertificatesAndKeys_ImportedListedAndCheckedAtSignon()
        Assert.Equal(ClientCertThumbprint, Machine("usercertimport", m_data.Login, ClientCert).SelectSingleNode("//Payload/Cert/CertData").InnerText)
        Assert.Equal(SshKeyFingerprint, Machine("userkeyimport", m_data.Login, SshKey).SelectSingleNode("//Payload/Cert/CertData").InnerText)
        Dim list = Machine("usercertkeylist", m_data.Login).SelectNodes("//Payload/UserCerts/Cert/CertData").Cast(Of XmlNode).Select(Function(n) n.InnerText).ToList()
        Assert.Contains(ClientCertThumbprint, list)
        Assert.Contains(SshKeyFingerprint, list)
        Assert.Equal("3108", Code(Machine("userkeyimport", m_data.Login, "ssh-rsa not-a-key")))

        ' The file transfer server's key check: the user's key signs on (a password as well, the
        ' default); an unknown key is refused where the organization requires a key.
        Dim check = Machine("sshkeycheck", "", SshKeyFingerprint)
        Assert.Equal("0", Code(check))
        Assert.Equal("1", check.SelectSingleNode("//Payload/PWRequired").InnerText)
        Assert.Equal(32, check.SelectSingleNode("//Payload/Challenge").InnerText.Length)
        Db("UPDATE institutions SET DefaultSSHCertRequired=1 WHERE ID=" & m_data.OrgId)
        Try
            Assert.Equal("2414", Code(Machine("sshkeycheck", "", "00:11:22:33:44:55:66:77:88:99:aa:bb:cc:dd:ee:ff")))
        Finally
            Db("UPDATE institutions SET DefaultSSHCertRequired=0 WHERE ID=" & m_data.OrgId)
        End Try
        Assert.Equal("0", Code(Machine("clientcertcheck", "", "h24 client", ClientCertThumbprint, "h24 client")))
    End Sub

    <Fact>
    Public Sub MsgSettings_SetAndRead()
        Assert.Equal("0", Code(Machine("msgsetsettings", "1", "0", "48", "5")))
        Dim settings = Machine("msggetsettings")
        Assert.Equal("1", settings.SelectSingleNode("//Payload/MsgSettings/DefaultSecureNote").InnerText)
        Assert.Equal("48", settings.SelectSingleNode("//Payload/MsgSettings/DefaultCustomMsgExpiration").InnerText)
        Assert.Equal("5", settings.SelectSingleNode("//Payload/MsgSettings/DefaultCustomDownloadLimit").InnerText)
        Assert.Equal("3108", Code(Machine("msgsetsettings", "2", "0", "48", "5")))
        Assert.Equal("0", Code(Machine("msgsetsettings", "0", "0", "0", "0")))
    End Sub

    <Fact>
    Public Sub UserDetails_ChangedAndHomeFolderRead()
        Dim name = "Web " & Guid.NewGuid().ToString("N").Substring(0, 6)
        Assert.Equal("True", Payload(Machine("userchangedetails", m_data.Login, "", name, "", "", "", m_data.FolderPath)))
        Assert.Equal(name, Machine("usergetdetails", m_data.Login).SelectSingleNode("//Payload/User/RealName").InnerText)
        Assert.Equal(CStr(m_data.FolderId), Machine("usergethomefolder", m_data.Login).SelectSingleNode("//Payload/Folder/ID").InnerText)
        Assert.Equal("2020", Code(Machine("userchangedetails", m_data.Login, "", "", "", "", "", "/no/such/folder")))
        Assert.Equal("3108", Code(Machine("userchangeemail", m_data.Login, "not-an-address")))
    End Sub
End Class
