Imports System.Reflection
Imports System.Web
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
        Dim query = "transaction=" & transaction & "&username=" & HttpUtility.UrlEncode(m_data.Login) &
                    credentials & "&agentbrand=ValvoVex+API&orgid=" & m_data.OrgId
        For i = 0 To args.Length - 1
            query &= "&arg" & (i + 1).ToString("00") & "=" & HttpUtility.UrlEncode(args(i))
        Next
        Dim context As New HttpContext(New Hosting.SimpleWorkerRequest("/", Path.GetTempPath(), "machine.aspx", query, New StringWriter()))
        Dim globs As New SILGlobals()
        globs.InitGlobals(context.Request, context.Response, CType(Nothing, SessionState.HttpSessionState), Nothing)
        GetType(SILGlobals).GetProperty("objUtility").SetValue(globs, New LicensedForTest(globs))
        Dim m As New SILMachine()
        GetType(SILMachine).GetField("siGlobs", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(m, globs)
        m.MachineMain()
        Dim doc As New XmlDocument()
        doc.LoadXml(m.XMLResult)
        Return doc
    End Function

    ' A value of the server database, or a change to it (the test's own SQL).
    Private Shared Function Db(sql As String) As String
        Dim g As New SILGlobals("WebAppTests")
        g.InitGlobals(CType(Nothing, ValvoVex.DMZ.Core.ILogger))
        g.InitVariables(False)
        Try
            If sql.StartsWith("SELECT") Then Return g.objWrap.GetValue(sql, "V")
            Assert.True(g.objWrap.DoUpdateQuery(sql, Nothing))
            Return ""
        Finally
            g.CleanupVariables()
        End Try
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
        Assert.Equal("1", Machine("usergroupmemberlist", name).SelectSingleNode("//Payload/User[LoginName='" & m_data.Login & "']/GroupAdmin").InnerText)
        Assert.Contains(name, Machine("userlistmembergroups", m_data.Login).SelectNodes("//Payload/Group/Name").Cast(Of XmlNode).Select(Function(n) n.InnerText))

        Assert.Equal("3108", Code(Machine("usergroupchangesetting", name, "nosuchsetting", "1")))
        Assert.Equal("True", Payload(Machine("usergroupdelete", name)))
        Assert.Equal("2850", Code(Machine("usergroupgetdetails", name)))
        Assert.DoesNotContain(name, Machine("userlistnotmembergroups", m_data.Login).SelectNodes("//Payload/Group/Name").Cast(Of XmlNode).Select(Function(n) n.InnerText))
    End Sub

    <Fact>
    Public Sub AddressBook_EntryAddedListedAndDeleted()
        Assert.Equal("True", Payload(Machine("usergroupaddaddrbookentry", m_data.GroupName, "user:" & m_data.Login, "0")))
        Assert.Equal("True", Payload(Machine("useraddaddrbookentry", m_data.Login, "group:" & m_data.GroupName, "0")))
        Assert.Equal(m_data.GroupName, Machine("useraddressbooklist", m_data.Login).SelectSingleNode("//Payload/Group/Name").InnerText)

        Assert.Equal("True", Payload(Machine("userdeleteaddrbookentry", m_data.Login, m_data.GroupName, "group")))
        Assert.Null(Machine("useraddressbooklist", m_data.Login).SelectSingleNode("//Payload/Group"))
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
    End Sub
End Class
