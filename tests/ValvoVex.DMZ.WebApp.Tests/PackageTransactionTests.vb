Imports System.Reflection
Imports System.Web
Imports ValvoVex.DMZ.ClassLib

''' <summary>Package transactions of machine.aspx (msgpost, msgread, msgmove, ...) behind the licence check (the test's stand-in).</summary>
<Collection("Site")>
Public Class PackageTransactionTests

    Private ReadOnly m_data As SiteData

    Public Sub New(data As SiteData)
        m_data = data
    End Sub

    Friend Function Machine(transaction As String, ParamArray args As String()) As XmlDocument
        Return Run(transaction, args, False)
    End Function

    ''' <summary>One request with a session of its own (what the guest sign-on keeps there stays for that request).</summary>
    Friend Function MachineWithSession(transaction As String, ParamArray args As String()) As XmlDocument
        Return Run(transaction, args, True)
    End Function

    Private Function Run(transaction As String, args As String(), withSession As Boolean) As XmlDocument
        Return MachinePayload.Reply(m_data, transaction, args, session:=If(withSession, New SessionState.HttpSessionStateContainer("s" & Guid.NewGuid().ToString("N"),
            New SessionState.SessionStateItemCollection(), New HttpStaticObjectsCollection(), 20, True, HttpCookieMode.UseCookies, SessionState.SessionStateMode.InProc, False), Nothing))
    End Function

    Friend Shared Function Code(doc As XmlDocument) As String
        Return doc.SelectSingleNode("/siLockResponse/ErrorCode").InnerText
    End Function

    Friend Function BoxPath(name As String) As String
        Return Machine("mailboxlistall").SelectNodes("//Payload/Mailbox").Cast(Of XmlNode).
            Single(Function(n) n.SelectSingleNode("Name").InnerText = name).SelectSingleNode("FolderPath").InnerText
    End Function

    <Fact>
    Public Sub Packages_PostedReadAndMoved()
        Dim subject = "Report " & Guid.NewGuid().ToString("N").Substring(0, 6)
        Dim posted = Machine("msgpost", subject, "to:user:" & m_data.Login, "", "Numbers & notes")
        Assert.True(Code(posted) = "0" AndAlso posted.SelectSingleNode("//Payload/Message/MsgXML/msg/head/address/to/username") IsNot Nothing, posted.OuterXml)
        Dim id = posted.SelectSingleNode("//Payload/Message/ID").InnerText
        Assert.Equal(m_data.UserId, posted.SelectSingleNode("//Payload/Message/MsgXML/msg/head/address/to/username").InnerText)

        Dim read = Machine("msgread", id)
        Assert.True(Code(read) = "0" AndAlso read.SelectSingleNode("//Payload/Message/MsgXML/msg/body") IsNot Nothing, read.OuterXml)
        Assert.Equal(subject, read.SelectSingleNode("//Payload/Message/Subject").InnerText)
        Assert.Equal("Numbers & notes", read.SelectSingleNode("//Payload/Message/MsgXML/msg/body").InnerText)

        Assert.Equal("0", Code(Machine("msgmove", id, BoxPath("Inbox"), BoxPath("Trash"))))
        Assert.Contains(id, Machine("msglist", BoxPath("Trash")).SelectNodes("//Payload/Messages/Message/ID").Cast(Of XmlNode).Select(Function(n) n.InnerText))
        ' Drafts is no place to move a received package to, and nobody of that name receives one.
        Assert.Equal("2850", Code(Machine("msgmove", id, BoxPath("Trash"), BoxPath("Drafts"))))
        Assert.Equal("2020", Code(Machine("msgpost", subject, "to:user:nobody-" & subject, "", "x")))
    End Sub

    <Fact>
    Public Sub GuestPackages_SentToAnAddress_OpenedByItsAccessCode()
        Dim g = MachinePayload.Globals()
        Assert.True(g.objWrap.DoUpdateQuery("UPDATE institutions SET AllowSendToUnregRecip=1 WHERE ID=@i", New Dictionary(Of String, Object) From {{"@i", m_data.OrgId}}))
        Dim guest = "guest-" & Guid.NewGuid().ToString("N").Substring(0, 6) & "@example.com"
        Dim started = DateTime.UtcNow.AddSeconds(-1)
        Dim posted = Machine("msgpost", "For our guest", "to:user:" & guest, "", "Welcome")
        Assert.True(Code(posted) = "0", posted.OuterXml)
        Dim id = posted.SelectSingleNode("//Payload/Message/ID").InnerText
        Dim accessCode = g.objWrap.GetValue("SELECT AccessCode FROM guestmsgaccess WHERE Email='" & guest & "'", "AccessCode")
        g.CleanupVariables()
        ' The guest is mailed the link that opens the package by its access code.
        Assert.Contains("guestaccess.aspx?transaction=msgpassword&Arg06=" & accessCode, Assert.Single(MailsTo(guest, started)))

        Assert.Equal("2025", Code(Machine("guestsignon", accessCode, "wrong")))
        Dim signedOn = MachineWithSession("guestsignon", accessCode, "")
        Assert.True(Code(signedOn) = "0", signedOn.OuterXml)
        Assert.Equal(id, signedOn.SelectSingleNode("//Payload/GuestPackage/PkgID").InnerText)
        Assert.Equal(guest, signedOn.SelectSingleNode("//Payload/GuestPackage/EmailAddr").InnerText)
        Assert.Equal("Welcome", signedOn.SelectSingleNode("//Payload/Message/MsgXML/msg/body").InnerText)
    End Sub

    ''' <summary>The mails the SMTP sink (tests/ValvoVex.DMZ.ClassLib.Tests/setup.sh) took since then for the address, bodies decoded.</summary>
    Private Shared Function MailsTo(address As String, since As DateTime) As String()
        Return Directory.GetFiles("/var/lib/vvdmz-mail").Where(Function(f) File.GetLastWriteTimeUtc(f) >= since).Select(Function(f) File.ReadAllText(f)).
            Where(Function(m) m.Contains(address)).Select(Function(m) If(m.Contains("Content-Transfer-Encoding: base64"),
                Text.Encoding.UTF8.GetString(Convert.FromBase64String(m.Substring(m.IndexOf(vbLf & vbLf) + 2).Replace(vbLf, "").Replace(vbCr, ""))), m)).ToArray()
    End Function

    <Fact>
    Public Sub Packages_Posted_RecipientsWhoReceiveNotificationsAreMailed()
        Dim tag = Guid.NewGuid().ToString("N").Substring(0, 8)
        Db("INSERT INTO users (Username, LoginName, InstID, RealName, Email, Status, Deleted, ReceivesNotification, PassHistory) VALUES ('quiet" & tag & "', 'quiet" & tag & "', " &
           m_data.OrgId & ", 'Quiet', 'quiet" & tag & "@example.com', 'active', 0, 0, '')")
        Dim started = DateTime.UtcNow.AddSeconds(-1)
        Dim posted = Machine("msgpost", "Agenda " & tag, "to:user:" & m_data.Login & ",cc:user:quiet" & tag, "", "Items " & tag)
        Assert.True(Code(posted) = "0", posted.OuterXml)
        Dim id = posted.SelectSingleNode("//Payload/Message/ID").InnerText
        Dim mail = Assert.Single(MailsTo(m_data.Login & "@example.com", started).Where(Function(m) m.Contains("Items " & tag)))
        Assert.Contains("Arg06=" & id, mail)
        ' A user who receives no notifications gets none.
        Assert.Empty(MailsTo("quiet" & tag & "@example.com", started))
    End Sub

    <Fact>
    Public Sub Packages_DeletedFromTheDraftsOfAUserSentAs()
        Dim g = MachinePayload.Globals()
        g.objUser.ActAsAutomation(m_data.OrgId)
        Dim login = "owner" & Guid.NewGuid().ToString("N").Substring(0, 8), owner = "", s = "", b = False
        Assert.True(g.objEngine.userEngine.UserAdd(login, owner, SiteData.Password, SiteData.Password, "0", m_data.OrgId, "Owner", "", "0", 10, "", "", "", s, s, s, b, s, b, b, 0, 0, s, s),
                    g.objEngine.ErrorDescription)
        Assert.True(g.objUser.ActAsUser(owner))
        Dim draft = g.objEngine.msgEngine.MsgSaveAsDraft("Unfinished", "to:user:" & owner, "", "", "", "", New CleanedMessage("later", False), "", "0", "", "0", "0", "0", "", "0", "", 0)
        Assert.NotEqual("0", draft)
        g.CleanupVariables()

        ' The administrator signed on may send as the owner: the draft goes to the owner's Trash.
        Assert.Equal("True", Machine("msgdelete", draft, "/Mailboxes/" & owner & "/Drafts", login).SelectSingleNode("//Payload").InnerText)
        Assert.Equal("Trash", Db("SELECT folders.Name AS V FROM msgboxes INNER JOIN folders ON folders.ID=msgboxes.MailboxID WHERE msgboxes.MsgID=" & draft & " AND msgboxes.Username='" & owner & "'"))
    End Sub
End Class

''' <summary>Remote access rules of the organization through machine.aspx (hostpermit*), behind the licence check.</summary>
<Collection("Site")>
Public Class HostPermitTransactionTests

    Private ReadOnly m_data As SiteData

    Public Sub New(data As SiteData)
        m_data = data
    End Sub

    Private Function Hosts(machine As Func(Of String, String(), XmlDocument)) As String()
        Return machine("hostpermitlist", {CStr(m_data.OrgId)}).SelectNodes("//Payload/HostPermit[PermitID='0']/Host").Cast(Of XmlNode).Select(Function(n) n.InnerText).ToArray()
    End Function

    <Fact>
    Public Sub HostPermits_AddedSwappedAndDeleted()
        Dim t As New PackageTransactionTests(m_data)
        Dim machine As Func(Of String, String(), XmlDocument) = Function(tr, a) t.Machine(tr, a)
        Dim org = CStr(m_data.OrgId)
        Assert.Equal("0", PackageTransactionTests.Code(machine("hostpermitadd", {org, "1", "10.1.1.*", "0", "", "first"})))
        Assert.Equal("0", PackageTransactionTests.Code(machine("hostpermitadd", {org, "0", "10.2.2.*", "0", "", "second"})))
        Assert.Equal({"10.1.1.*", "10.2.2.*"}, Hosts(machine))
        Dim firstId = machine("hostpermitlist", {org}).SelectSingleNode("//Payload/HostPermit[Host='10.1.1.*']/ID").InnerText
        Assert.Equal("True", machine("hostpermitswap", {org, firstId, "down"}).SelectSingleNode("//Payload").InnerText)
        Assert.Equal({"10.2.2.*", "10.1.1.*"}, Hosts(machine))
        Assert.Equal("True", machine("hostpermitdelete", {org, firstId}).SelectSingleNode("//Payload").InnerText)
        Assert.Equal({"10.2.2.*"}, Hosts(machine))
        ' Nothing comes after the last rule to swap it with.
        Dim lastId = machine("hostpermitlist", {org}).SelectSingleNode("//Payload/HostPermit[Host='10.2.2.*']/ID").InnerText
        Assert.Equal("2020", PackageTransactionTests.Code(machine("hostpermitswap", {org, lastId, "down"})))
    End Sub

    <Fact>
    Public Sub Organization_MessageOfTheDayAndSecurityBanner()
        Dim t As New PackageTransactionTests(m_data)
        Assert.Equal("True", t.Machine("instchangemotd", CStr(m_data.OrgId), "Backup tonight").SelectSingleNode("//Payload").InnerText)
        Dim g = MachinePayload.Globals()
        Assert.Equal("Backup tonight", g.objWrap.GetValue("SELECT MOTD FROM institutions WHERE ID=" & m_data.OrgId, "MOTD"))
        Assert.True(g.objWrap.DoUpdateQuery("UPDATE institutions SET SecurityBanner=@b WHERE ID=@i", New Dictionary(Of String, Object) From {{"@b", "Authorized use only"}, {"@i", m_data.OrgId}}))
        g.CleanupVariables()
        Assert.Equal("Authorized use only", t.Machine("sitegetsecbanner", CStr(m_data.OrgId)).SelectSingleNode("//Payload").InnerText)
        ' Another organization's message is not the user's to change.
        Assert.Equal("False", t.Machine("instchangemotd", CStr(m_data.OrgId + 100000), "x").SelectSingleNode("//Payload").InnerText)
    End Sub

    <Fact>
    Public Sub Organization_SettingsChangedByName()
        Dim t As New PackageTransactionTests(m_data)
        Assert.Equal("True", t.Machine("instchangesettings", "TechName", "Ops desk", "PassLength", "12", "", "").SelectSingleNode("//Payload").InnerText)
        ' An unknown name, or a user limit, changes nothing.
        Assert.Equal("False", t.Machine("instchangesettings", "TechName", "x", "MaxTotalUsers", "9999", "", "").SelectSingleNode("//Payload").InnerText)
        Dim g = MachinePayload.Globals()
        Assert.Equal("Ops desk|12", g.objWrap.GetValue("SELECT CONCAT(TechName, '|', PassLength) AS V FROM institutions WHERE ID=" & m_data.OrgId, "V"))
        g.CleanupVariables()
    End Sub

    <Fact>
    Public Sub Log_NewItemsOfTheOrganization()
        Dim t As New PackageTransactionTests(m_data)
        Dim reply = t.Machine("loglistnewitems", DateTime.Now.AddMinutes(1).ToString("s"))
        Assert.Equal("0", PackageTransactionTests.Code(reply))
        Assert.Contains(m_data.UserId, reply.SelectNodes("//Payload/LogItem/Username").Cast(Of XmlNode).Select(Function(n) n.InnerText))
        Assert.Empty(t.Machine("loglistnewitems", "2000-01-01T00:00:00").SelectNodes("//Payload/LogItem"))
    End Sub
End Class
