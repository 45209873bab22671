''' <summary>ViewFile.aspx: an image file shown inline to a user who may download it.</summary>
Public Class ViewFileTests
    Implements IClassFixture(Of PagesData)

    Private ReadOnly m_data As PagesData

    Public Sub New(data As PagesData)
        m_data = data
    End Sub

    Private Shared Function View(browser As Browser, query As String, ByRef contentType As String) As Byte()
        Dim c = browser.Context("ViewFile.aspx", query)
        Dim v As New WebApp.SILView()
        v.Main(c.Request, c.Response, c.Session, Nothing, Nothing)
        contentType = v.ContentType
        Return v.MemStream.ToArray()
    End Function

    <Fact>
    Public Sub Image_IsShownToItsFolderOwner_NotToAnotherUser()
        ' An image in a folder of the administrator (the file store needs the crypto engine: the fixture's licence call).
        Dim g As New SILGlobals("WebAppPagesTests")
        g.InitGlobals(CType(Nothing, ValvoVex.DMZ.Core.ILogger))
        g.InitVariables(False)
        Assert.True(g.objUser.ActAsUser(m_data.AdminId))
        Dim newId = 0, type = 50, parentNumber = 0, inherit = 0, path = "", mail = "", parent = g.objEngine.folderEngine.FolderAddRoot()
        Dim disableAutoDelete = True, inheritFolderUserPerms = False, notifyDelete = False, caseInsensitive = False
        Dim folderId = g.objEngine.folderEngine.FolderAdd("Pictures " & m_data.Tag, newId, type, parentNumber, path, mail, disableAutoDelete, parent, inheritFolderUserPerms, notifyDelete, caseInsensitive, inherit, True)
        Assert.True(folderId > 0, g.objEngine.ErrorDescription)
        Dim fileId = ""
        Assert.Equal(40, g.objEngine.fileEngine.FileSaveBuffer(folderId, "", "", "0", "0", "logo.png", 0, "", "", "PNG-CONTENT", fileId, False, False))
        Assert.True(g.objEngine.fileEngine.FileCreateNewFileTokenForCurrentUser(fileId))
        g.CleanupVariables()

        Dim admin As New Browser()
        admin.Signon(m_data, m_data.AdminLogin)
        Dim type1 As String = Nothing
        Assert.Equal("PNG-CONTENT", Text.Encoding.UTF8.GetString(View(admin, "Arg01=" & fileId & "&Arg02=2", type1)))
        Assert.Equal("image/png", type1)
        ' Seen: the file is no longer new to the administrator.
        g.InitVariables(False)
        Assert.Equal("0", CStr(g.objWrap.GetValue("SELECT COUNT(*) AS N FROM newfiles WHERE FileID=" & fileId, "N")))
        g.CleanupVariables()
        ' The page itself sends the file's bytes and nothing after them.
        Dim c = admin.Context("ViewFile.aspx", "Arg01=" & fileId & "&Arg02=2")
        CType(New ViewFilePage(), IHttpHandler).ProcessRequest(c)
        Assert.Equal("PNG-CONTENT", admin.Written(c))

        ' An end user without rights in that folder sees the error page instead.
        Dim user As New Browser()
        user.Signon(m_data, m_data.UserLogin)
        Assert.Empty(View(user, "Arg01=" & fileId & "&Arg02=2", type1))
    End Sub

    ''' <summary>The page as ViewFile.aspx sets it up (AutoEventWireup="false": Page_Load runs once).</summary>
    Private Class ViewFilePage
        Inherits WebApp.ViewFile

        Protected Overrides ReadOnly Property SupportAutoEvents As Boolean
            Get
                Return False
            End Get
        End Property
    End Class
End Class
