Imports System.Diagnostics
Imports System.Net
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Web
Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.DMZ.Application.Contracts.Reports

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' An organization in the server's database (DSN of the registry, as the site uses) with an
''' administrator, a workspace folder holding one file, and a group; made once per test run.
''' </summary>
Public Class SiteData
    <DllImport(CryptoEngineName.Library, CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function StandInSetLicensed(licensed As Integer) As Integer
    End Function

    Public Const Password As String = "Passw0rd!x"
    Public ReadOnly OrgId As Integer
    Public ReadOnly Login As String
    Public ReadOnly UserId As String
    Public ReadOnly FolderPath As String
    Public ReadOnly FolderId As Integer
    Public ReadOnly FileId As String
    Public ReadOnly KeptFileId As String
    Public ReadOnly GroupName As String
    Public ReadOnly ReportTitle As String
    Public ReadOnly PackageSubject As String

    Public Sub New()
        ' The organization key of a new organization needs the crypto engine: the test's own call
        ' into the engine's stand-in moves it past its licence check.
        Assert.Equal(0, StandInSetLicensed(1))
        Dim g = MachinePayload.Globals()
        Assert.True(g.DBConnected())
        g.objUser.ActAsAutomation(0)
        Dim tag = Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim pass = "Pass-" & tag
        OrgId = g.objEngine.orgEngine.InstAdd("WebApp org " & tag, pass, pass, "tests")
        Assert.True(OrgId > 0, g.objEngine.ErrorDescription)
        g.objUser.ActAsAutomation(OrgId)
        Login = "web" & tag
        Dim id = "", s = "", b = False
        Assert.True(g.objEngine.userEngine.UserAdd(Login, id, Password, Password, "0", OrgId, "Web " & tag, Login & "@example.com",
            "1", 30, "", "", "", s, s, s, b, s, b, b, 0, 0, s, s), g.objEngine.ErrorDescription)
        UserId = id
        Assert.True(g.objUser.ActAsUser(UserId))
        Dim root = g.objEngine.folderEngine.FolderAddRoot()
        Dim newId = 0, type = 50, parentNumber = 0, inherit = 0, path = "", mail = "", parent = root
        Dim disableAutoDelete = True, inheritFolderUserPerms = False, notifyDelete = False, caseInsensitive = False
        Dim ws = g.objEngine.folderEngine.FolderAdd("Projects", newId, type, parentNumber, path, mail, disableAutoDelete, parent, inheritFolderUserPerms, notifyDelete, caseInsensitive, inherit, True)
        Assert.True(ws > 0, g.objEngine.ErrorDescription)
        FolderId = ws
        FolderPath = g.objWrap.GetValue("SELECT FolderPath FROM folders WHERE ID=" & ws, "FolderPath")
        FileId = AddFile(g, ws, "plan.txt")
        KeptFileId = AddFile(g, ws, "kept.txt")
        GroupName = "Team " & tag
        Dim groupId = "", vendor = "", desc = "testers"
        Assert.True(g.objEngine.userGroupEngine.UserGroupAdd(GroupName, desc, groupId, vendor), g.objEngine.ErrorDescription)
        PackageSubject = "Plan " & tag
        Assert.NotEqual("0", g.objEngine.msgEngine.MsgPost(PackageSubject, "to:user:" & UserId, "", New CleanedMessage("See the plan.", False), "", 0, "", False, 0, 0, "", False, 0))
        ReportTitle = "Auditors " & tag
        Assert.True(g.objEngine.reportEngine.ReportAdd(ReportCategories.UserStatus, ReportTitle, ReportTypes.UserStatusUserListForAuditors, ReportOutputFormats.CSV,
            "", "", "", False, False, ",", """", 0, "", "", ReportSizeUnits.KB, Nothing, Nothing, Nothing, "", "", "", "", "", "", OrgId, False) > 0,
            g.objEngine.ErrorDescription)
        g.CleanupVariables()
    End Sub

    Private Function AddFile(g As SILGlobals, folderId As Integer, name As String) As String
        Dim id = g.objEngine.fileEngine.FileMakeNewID()
        Assert.True(g.objWrap.DoUpdateQuery("INSERT INTO files (ID, InstID, FolderID, Name, OriginalFilename, FileSize, Deleted, UploadStamp, UploadUsername) VALUES (@id, @i, @f, @n, @n, 5, 0, NOW(), @u)",
            New Dictionary(Of String, Object) From {{"@id", id}, {"@i", OrgId}, {"@f", folderId}, {"@n", name}, {"@u", UserId}}))
        Return id
    End Function
End Class

''' <summary>
''' The licence check that guards every machine transaction answering yes: the test's own stand-in,
''' installed by the test into the globals of its own request (no key is made).
''' </summary>
Friend Class LicensedForTest
    Inherits SILUtility

    Public Sub New(globs As SILGlobals)
        MyBase.New(globs)
    End Sub

    Public Overrides Function FeatureIsValid(feature As Integer, ByRef serial As String) As Boolean
        Return True
    End Function
End Class

<CollectionDefinition("Site")>
Public Class SiteCollection
    Implements ICollectionFixture(Of SiteData)
End Class

<Collection("Site")>
Public Class MachineTransactionTests

    Private ReadOnly m_data As SiteData

    Public Sub New(data As SiteData)
        m_data = data
    End Sub

    ''' <summary>
    ''' Runs one machine.aspx request in this process, signed on with the test user, behind the
    ''' licence check (the test's stand-in); returns the reply document.
    ''' </summary>
    Private Function Machine(transaction As String, Optional password As String = SiteData.Password, Optional licensed As Boolean = True,
                             Optional args As String() = Nothing) As XmlDocument
        Return MachinePayload.Reply(m_data, transaction, args, "&password=" & HttpUtility.UrlEncode(password), licensed)
    End Function

    Private Shared Function Code(doc As XmlDocument) As String
        Return doc.SelectSingleNode("/siLockResponse/ErrorCode").InnerText
    End Function

    <Fact>
    Public Sub SshKeyCheck_WithoutAKey_AsksForThePassword()
        ' The file transfer server's key check when the client offers no key, where the organization
        ' requires no key and no password beside a key: the user must then give the password.
        Dim plusPW = MachinePayload.Db("SELECT DefaultSSHCertPlusPW AS V FROM institutions WHERE ID=" & m_data.OrgId)
        MachinePayload.Db("UPDATE institutions SET DefaultSSHCertPlusPW=0 WHERE ID=" & m_data.OrgId)
        Try
            Dim check = Machine("sshkeycheck", args:={"", "missing"})
            Assert.Equal("0", Code(check))
            Assert.Equal("1", check.SelectSingleNode("//Payload/PWRequired").InnerText)
        Finally
            MachinePayload.Db("UPDATE institutions SET DefaultSSHCertPlusPW=" & If(plusPW = "", "NULL", plusPW) & " WHERE ID=" & m_data.OrgId)
        End Try
    End Sub

    <Fact>
    Public Sub Gate_RefusesEveryTransactionWithoutALicence()
        Dim reply = Machine("folderlist", licensed:=False)
        Assert.Equal("3400", Code(reply))
        Assert.Null(reply.SelectSingleNode("/siLockResponse/Payload/Folder"))
    End Sub

    <Fact>
    Public Sub Signon_GivesTheUser_AndAWrongPasswordIsRefused()
        Dim reply = Machine("signon")
        Assert.Equal("0", Code(reply))
        Assert.Equal(m_data.Login, reply.SelectSingleNode("//Payload/user/UserLoginName").InnerText)
        Assert.Equal(CStr(m_data.OrgId), reply.SelectSingleNode("//Payload/user/InstID").InnerText)

        Assert.Equal("2025", Code(Machine("signon", password:="wrong")))
        Assert.Equal("True", Machine("signoff").SelectSingleNode("//Payload").InnerText)
        Assert.Equal("2025", Code(Machine("folderlist", password:="wrong")))
    End Sub

    <Fact>
    Public Sub Folders_ListedAndTheirFiles()
        Dim list = Machine("folderlist")
        Assert.Equal("0", Code(list))
        Assert.Contains(m_data.FolderPath, list.SelectNodes("//Payload/Folder/FolderPath").Cast(Of XmlNode).Select(Function(n) n.InnerText))

        Assert.Equal(CStr(m_data.FolderId), Machine("folderpathtoid", args:={m_data.FolderPath}).SelectSingleNode("//Payload").InnerText)
        Dim files = Machine("folderlistfilesin", args:={m_data.FolderPath})
        Assert.Equal("0", Code(files))
        Assert.Contains(m_data.KeptFileId, files.SelectNodes("//Payload/File/ID").Cast(Of XmlNode).Select(Function(n) n.InnerText))

        Assert.Equal("2850", Code(Machine("folderlistfilesin", args:={"/no/such/folder"})))
    End Sub

    <Fact>
    Public Sub Folders_AddedByPath_DetailsAndRename()
        Dim path = m_data.FolderPath & "/Sub" & Guid.NewGuid().ToString("N").Substring(0, 6)
        Assert.Equal("0", Code(Machine("folderaddbypath", args:={path, "1"})))
        Dim details = Machine("foldergetdetails", args:={path})
        Assert.Equal("0", Code(details))
        Assert.Equal(path, details.SelectSingleNode("//Payload/Folder/FolderPath").InnerText)

        Assert.Equal("True", Machine("folderrename", args:={path, "Renamed" & path.Substring(path.Length - 6)}).SelectSingleNode("//Payload").InnerText)
        Assert.Equal("2850", Code(Machine("foldergetdetails", args:={path})))
        Assert.Equal("0", Code(Machine("foldergetdetails", args:={m_data.FolderPath & "/Renamed" & path.Substring(path.Length - 6)})))
    End Sub

    <Fact>
    Public Sub FolderAccess_AddedListedAndTakenAway()
        Assert.Equal("True", Machine("folderaccessadduser", args:={m_data.FolderPath, m_data.Login, "RW"}).SelectSingleNode("//Payload").InnerText)
        Dim access = Machine("folderlistaccess", args:={m_data.FolderPath})
        Assert.Equal("0", Code(access))
        Dim entry = access.SelectSingleNode("//Payload/FolderUser[Username='" & m_data.UserId & "']")
        Assert.Equal("1", entry.SelectSingleNode("Relationship_ReadFiles").InnerText)
        Assert.Equal("1", entry.SelectSingleNode("Relationship_WriteFiles").InnerText)

        Assert.Equal("True", Machine("folderaccessdeleteuser", args:={m_data.FolderPath, m_data.Login}).SelectSingleNode("//Payload").InnerText)
        Assert.Null(Machine("folderlistaccess", args:={m_data.FolderPath}).SelectSingleNode("//Payload/FolderUser[Username='" & m_data.UserId & "']"))
        Assert.Equal("2850", Code(Machine("folderaccessadduser", args:={m_data.FolderPath, "nobody-here", "R"})))
    End Sub

    <Fact>
    Public Sub Files_DetailsByPath_RenameAndDelete()
        Dim details = Machine("filepathtodetails", args:={m_data.FolderPath & "/plan.txt"})
        Assert.Equal("0", Code(details))
        Assert.Equal(m_data.FileId, details.SelectSingleNode("//Payload/File/ID").InnerText)

        Dim folderId = details.SelectSingleNode("//Payload/File/FolderID").InnerText
        Assert.Equal("0", Code(Machine("filerename", args:={m_data.FileId, folderId, "plan2.txt"})))
        Assert.Equal("plan2.txt", Machine("filegetdetails", args:={m_data.FileId}).SelectSingleNode("//Payload/File/OriginalFilename").InnerText)

        Assert.Equal("0", Code(Machine("filedelete", args:={m_data.FileId, folderId})))
        Assert.Equal("2058", Code(Machine("filegetdetails", args:={m_data.FileId})))
        ' The deletion is audited (FileDelete's audit argument, True from filedelete).
        Assert.Equal("1", MachinePayload.Db("SELECT COUNT(*) AS V FROM log WHERE FileID=" & m_data.FileId & " AND Action='file_delete'"))
    End Sub

    <Fact>
    Public Sub Users_ByLoginNameAndListed()
        Assert.Equal(m_data.UserId, Machine("userloginnametousername", args:={m_data.Login}).SelectSingleNode("//Payload").InnerText)
        Dim list = Machine("userlist")
        Assert.Equal("0", Code(list))
        Assert.Contains(m_data.Login, list.SelectNodes("//Payload/User/LoginName").Cast(Of XmlNode).Select(Function(n) n.InnerText))
    End Sub

    <Fact>
    Public Sub Groups_ByNameAndListed()
        Dim list = Machine("usergrouplist")
        Assert.Equal("0", Code(list))
        Assert.Contains(m_data.GroupName, list.SelectNodes("//Payload/Group/Name").Cast(Of XmlNode).Select(Function(n) n.InnerText))
        Assert.NotEqual("0", Machine("usergroupnametoid", args:={m_data.GroupName}).SelectSingleNode("//Payload").InnerText)
        Assert.Equal("True", Machine("usergroupmemberadd", args:={m_data.GroupName, m_data.Login}).SelectSingleNode("//Payload").InnerText)
    End Sub

    <Fact>
    Public Sub Packages_MailboxesAndTheInbox()
        Dim boxes = Machine("mailboxlistall")
        Assert.Equal("0", Code(boxes))
        Dim inbox = boxes.SelectNodes("//Payload/Mailbox").Cast(Of XmlNode).Single(Function(n) n.SelectSingleNode("Name").InnerText = "Inbox")
        Dim list = Machine("msglist", args:={inbox.SelectSingleNode("FolderPath").InnerText})
        Assert.Equal("0", Code(list))
        Assert.Contains(m_data.PackageSubject, list.SelectNodes("//Payload/Messages/Message/Subject").Cast(Of XmlNode).Select(Function(n) n.InnerText))
        Assert.Equal("2850", Code(Machine("msglist", args:={m_data.FolderPath})))
    End Sub

    <Fact>
    Public Sub Reports_RunByTitle()
        Dim reply = Machine("reportrun", args:={m_data.ReportTitle})
        Assert.Equal("0", Code(reply))
        Assert.Contains(m_data.Login, reply.SelectSingleNode("//Payload").InnerText)
        Assert.Equal("2850", Code(Machine("reportrun", args:={"No such report"})))
    End Sub

    <Fact>
    Public Sub Licence_StateSaysNotLicensed()
        ' Behind the gate the licence check transaction reads the licence itself: there is none.
        Dim reply = Machine("liccheck")
        Assert.Equal("0", Code(reply))
        Assert.Equal("0", reply.SelectSingleNode("//Payload/License/Licensed").InnerText)
    End Sub
End Class
