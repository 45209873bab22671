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
        Dim query = "transaction=" & transaction & "&username=" & HttpUtility.UrlEncode(m_data.Login) &
                    "&password=" & HttpUtility.UrlEncode(SiteData.Password) & "&agentbrand=ValvoVex+API&orgid=" & m_data.OrgId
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
End Class
