Imports System.Reflection
Imports System.Runtime.Remoting.Messaging
Imports System.Runtime.Remoting.Proxies
Imports System.Web
Imports ValvoVex.DMZ.API
Imports ValvoVex.DMZ.ClassLib

''' <summary>
''' The 056 SDK's communication service answered in this process: each transaction the SDK's Client
''' sends runs through machine.aspx's dispatcher with the credentials the service holds (the test user's
''' until the Client signs on with others; behind the test's licence stand-in), and its reply becomes the
''' SDK's response, so the Client reads the payload with its own code. Everything else (credentials,
''' file transfers) goes to the SDK's own service, which sends the transfers to the site on the given port.
''' </summary>
Friend Class InProcessCommService
    Inherits RealProxy

    Private Shared ReadOnly Api As Assembly = GetType(Client).Assembly
    Private Shared ReadOnly CommType As Type = Api.GetType("ValvoVex.DMZ.API.IClientCommService")
    Private ReadOnly m_data As SiteData
    Private m_response As Object = Activator.CreateInstance(Api.GetType("ValvoVex.DMZ.API.ResponseContainer"), True)
    Private ReadOnly m_service As Object = Activator.CreateInstance(Api.GetType("ValvoVex.DMZ.API.ClientCommService"), True)

    Private Sub New(data As SiteData, port As Integer, session As String)
        MyBase.New(CommType)
        m_data = data
        For Each setting In {Tuple.Create("Username", CObj(data.Login)), Tuple.Create("Password", CObj(SiteData.Password)),
                             Tuple.Create("Host", CObj("127.0.0.1")), Tuple.Create("Secure", CObj(False)), Tuple.Create("Port", CObj(port))}
            CommType.GetProperty(setting.Item1).SetValue(m_service, setting.Item2)
        Next
        If session IsNot Nothing Then CType(m_service.GetType().GetField("m_cookies", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(m_service), Dictionary(Of String, String))("ASP.NET_SessionId") = session
    End Sub

    ''' <summary>
    ''' An SDK Client whose transactions run in this process and whose transfers go to the site on the port,
    ''' in the site's session of the given ID if any (as the SDK's sign-on there leaves it).
    ''' </summary>
    Public Shared Function NewClient(data As SiteData, Optional port As Integer = 80, Optional session As String = Nothing) As Client
        Dim service = New InProcessCommService(data, port, session).GetTransparentProxy()
        Return CType(GetType(Client).GetConstructor(BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, {CommType}, Nothing) _
            .Invoke({service}), Client)
    End Function

    Public Overrides Function Invoke(msg As IMessage) As IMessage
        Dim request = CType(msg, IMethodCallMessage)
        Dim result As Object = Nothing
        If request.MethodName = "get_Response" Then
            result = m_response
        ElseIf request.MethodName = "DoTransactionRequest" Then
            Dim args = CType(request.Args(1).GetType().GetField("args", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(request.Args(1)), String())
            Dim doc = MachinePayload.Reply(m_data, CStr(request.Args(0)), args,
                "&password=" & HttpUtility.UrlEncode(CStr(CommType.GetProperty("Password").GetValue(m_service))),
                login:=CStr(CommType.GetProperty("Username").GetValue(m_service)))
            m_response.GetType().GetField("Payload").SetValue(m_response, doc.DocumentElement("Payload"))
            m_response.GetType().GetField("ErrorCode").SetValue(m_response, Integer.Parse(doc.DocumentElement("ErrorCode").InnerText))
            m_response.GetType().GetField("ErrorDescription").SetValue(m_response, doc.DocumentElement("ErrorDescription").InnerText)
            result = (doc.DocumentElement("ErrorCode").InnerText = "0")
        Else
            result = request.MethodBase.Invoke(m_service, request.Args)
            If request.MethodName.StartsWith("DoFile") Then m_response = CommType.GetProperty("Response").GetValue(m_service)
        End If
        Return New ReturnMessage(result, Nothing, 0, request.LogicalCallContext, request)
    End Function
End Class

''' <summary>Replies of machine.aspx read by the 056 SDK Client as it reads them (element paths and names).</summary>
<Collection("Site")>
Public Class SdkPayloadTests

    Private ReadOnly m_data As SiteData

    Public Sub New(data As SiteData)
        m_data = data
    End Sub

    <Fact>
    Public Sub OrgGetSAMLInfo_GivesTheIdentityProviderWithItsSignonService()
        Dim g = MachinePayload.Globals()
        Dim entity = "https://idp.example.com/" & Guid.NewGuid().ToString("N")
        Assert.True(g.objWrap.DoUpdateQuery("INSERT INTO fedidps (InstID, Name, IdPID) VALUES (@i, 'Test IdP', @e)", New Dictionary(Of String, Object) From {{"@i", m_data.OrgId}, {"@e", entity}}))
        Assert.True(g.objWrap.DoUpdateQuery("INSERT INTO fedidpendpoints (IdPID, Binding, Location, ServiceType) SELECT ID, 'urn:oasis:names:tc:SAML:2.0:bindings:HTTP-POST', 'https://idp.example.com/sso', 'SingleSignOnService' FROM fedidps WHERE IdPID=@e",
            New Dictionary(Of String, Object) From {{"@e", entity}}))
        g.CleanupVariables()

        Dim idp = InProcessCommService.NewClient(m_data).OrgGetSAMLInfo(CStr(m_data.OrgId)).IdentityProviders.Single(Function(p) p.EntityID = entity)
        Assert.Equal("HTTPPost:https://idp.example.com/sso", idp.SingleSignonServices.Single().ToString())
    End Sub

    <Fact>
    Public Sub AddressBook_ListedAndLookedUp()
        Dim sdk = InProcessCommService.NewClient(m_data)
        Assert.True(sdk.UserAddressBookAddGroup(m_data.Login, m_data.GroupName, False), sdk.StatusDescription)
        Assert.True(sdk.UserAddressBookList(m_data.Login).ContainsKey("GROUP:" & m_data.GroupName))
        Assert.True(sdk.UserAddressBookDeleteGroup(m_data.Login, m_data.GroupName), sdk.StatusDescription)
        Assert.StartsWith("Web ", sdk.UserAddressBookLookup(m_data.Login, Client.AddressBookLookupType.User)(m_data.UserId))
    End Sub

    <Fact>
    Public Sub GroupMembersAndUserLanguage()
        Dim sdk = InProcessCommService.NewClient(m_data)
        Assert.True(sdk.UserGroupJoin(m_data.Login, m_data.GroupName), sdk.StatusDescription)
        Assert.Contains(m_data.Login, sdk.UserGroupListMembers(m_data.GroupName).Select(Function(u) u.Username))
        Assert.True(sdk.UserChangeSetting(m_data.Login, "language", "en"), sdk.StatusDescription)
        Assert.Equal("en", sdk.UserGetDetails(m_data.Login).Language)
        ' The details beside it: folder paths, stamps, notification and the expiration policy's name.
        Assert.True(sdk.Signon(m_data.Login, SiteData.Password) AndAlso sdk.UserChangeSetting(m_data.Login, "defaultfolder", CStr(m_data.FolderId)), sdk.StatusDescription)
        Dim policy = "Policy " & Guid.NewGuid().ToString("N").Substring(0, 6)
        Db("INSERT INTO expirationpolicies (ID, InstID, Name) SELECT COALESCE(MAX(ID), 0) + 1, " & m_data.OrgId & ", '" & policy & "' FROM expirationpolicies")
        Db("UPDATE users SET HomeFolder=" & m_data.FolderId & ", ExpirationPolicy=(SELECT ID FROM expirationpolicies WHERE Name='" & policy & "') WHERE Username='" & m_data.UserId & "'")
        Dim user = sdk.UserGetDetails(m_data.Login)
        Assert.Equal({m_data.FolderPath, m_data.FolderPath, policy}, {user.HomeFolderPath, user.DefaultFolderPath, user.ExpirationPolicyName})
        Assert.Equal({1, 0, 0}, {user.Notification, user.AuthMethod, CInt(user.Quota)})
        Assert.InRange(user.LastLoginStamp, Now.AddMinutes(-5), Now.AddMinutes(1))
        Assert.InRange(user.PasswordChangeStamp, Now.AddDays(-1), Now.AddMinutes(1))
    End Sub

    <Fact>
    Public Sub UserListAdvanced_FilteredAndCounted()
        Dim sdk = InProcessCommService.NewClient(m_data)
        Dim found = sdk.UserListAdvanced(1, 10, Client.UserPermissionFilter.Administrators, Client.UserStatusFilter.ActiveUsers, "",
                                         Client.UserSearchStringFilter.Username, m_data.Login)
        Assert.Equal(m_data.UserId, found.Single().ID)
        Assert.Equal(1, sdk.UserListCount)
        ' The group filter (a group the test user is not in) leaves the user out.
        Dim group = "Empty " & Guid.NewGuid().ToString("N").Substring(0, 6)
        Assert.True(sdk.UserGroupAdd(group, ""), sdk.StatusDescription)
        Assert.Empty(sdk.UserListAdvanced(1, 10, Client.UserPermissionFilter.AllUsers, Client.UserStatusFilter.AllUsers, group,
                                          Client.UserSearchStringFilter.Username, m_data.Login))
        ' The group administrators filter (4) finds the user once it administers a group.
        Assert.Empty(sdk.UserListAdvanced(1, 10, Client.UserPermissionFilter.GroupAdmins, Client.UserStatusFilter.AllUsers, "",
                                          Client.UserSearchStringFilter.Username, m_data.Login))
        Assert.True(sdk.UserGroupJoin(m_data.Login, group) AndAlso sdk.UserGroupChangeMembership(group, m_data.Login, Client.UserGroupMemberRelationship.GroupAdmin), sdk.StatusDescription)
        Assert.Single(sdk.UserListAdvanced(1, 10, Client.UserPermissionFilter.GroupAdmins, Client.UserStatusFilter.AllUsers, "",
                                           Client.UserSearchStringFilter.Username, m_data.Login))
        Assert.True(sdk.UserGroupDelete(group), sdk.StatusDescription)
    End Sub

    <Fact>
    Public Sub FolderGetDetails_GivesEveryPermissionLetter()
        ' The test user made the folder: all of its rights, subfolders (E) and notification (N) too.
        Dim sdk = InProcessCommService.NewClient(m_data)
        Assert.Equal("AEDLNRW", sdk.FolderGetDetails(m_data.FolderPath).Permission)
        ' The maintenance, reminder and file mask settings beside them.
        Assert.True(sdk.FolderChangeSetting(m_data.FolderPath, "SubfolderCleanTime", "7"), sdk.StatusDescription)
        Db("UPDATE folders SET RecipientReminderTime=3, FileMaskRule=0, FileMasks='*.exe' WHERE ID=" & m_data.FolderId)
        Dim folder = sdk.FolderGetDetails(m_data.FolderPath)
        Assert.Equal({7, 3, 0, 0}, {folder.SubfolderCleanTime, folder.NoteNewFileTime, folder.NoteUpConfirmType, folder.FileMaskRule})
        Assert.Equal("*.exe", folder.FileMasks)
    End Sub

    <Fact>
    Public Sub FolderAccess_OfAGroupTheSdkNamesByItsID()
        Dim sdk = InProcessCommService.NewClient(m_data)
        Assert.True(sdk.FolderAccessAddGroup(m_data.FolderPath, m_data.GroupName, "RW"))
        Assert.True(sdk.FolderAccessDeleteGroup(m_data.FolderPath, m_data.GroupName))
    End Sub

    <Fact>
    Public Sub ListsAll_OfTheOrganizationASystemAdministratorNames()
        ' An administrator of another organization, made a system administrator by the test's own SQL.
        Dim other As New SiteData()
        Db("UPDATE users SET Permission=40 WHERE Username='" & other.UserId & "'")
        Dim sdk = InProcessCommService.NewClient(other)
        Assert.Contains(m_data.GroupName, sdk.UserGroupListAll(CStr(m_data.OrgId)).Select(Function(g) g.Name))
        Assert.Contains(CStr(m_data.FolderId), sdk.FolderListFoldersAll(CStr(m_data.OrgId)).Select(Function(f) f.ID))
        ' An organization administrator keeps its own organization's lists.
        Dim admin = InProcessCommService.NewClient(m_data)
        Assert.DoesNotContain(other.GroupName, admin.UserGroupListAll(CStr(other.OrgId)).Select(Function(g) g.Name))
        Assert.DoesNotContain(CStr(other.FolderId), admin.FolderListFoldersAll(CStr(other.OrgId)).Select(Function(f) f.ID))
    End Sub
End Class
