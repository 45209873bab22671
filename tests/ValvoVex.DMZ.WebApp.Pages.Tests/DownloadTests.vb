''' <summary>download.aspx / DownloadFile.aspx: files handed to the native transfer extension through its encrypted parameter file.</summary>
Public Class DownloadTests
    Implements IClassFixture(Of PagesData)

    Private ReadOnly m_data As PagesData

    Public Sub New(data As PagesData)
        m_data = data
    End Sub

    Private Shared Function Download(browser As Browser, query As String, ByRef filename As String) As WebApp.SILDownload
        Dim c = browser.Context("DownloadFile.aspx", query)
        Dim d As New WebApp.SILDownload()
        Dim contents As String = Nothing, type As String = Nothing
        d.Main(c.Request, c.Response, c.Session, Nothing, Nothing, contents, filename, type)
        Return d
    End Function

    <Fact>
    Public Sub Download_NeedsASignedOnUser_AndStopsAtTheHiddenKeyOfTheParameterFile()
        Dim filename As String = Nothing
        Assert.Equal(2050, Download(New Browser(), "Arg01=1", filename).ErrorCode)

        Dim g As New SILGlobals("WebAppPagesTests")
        g.InitGlobals(CType(Nothing, ValvoVex.DMZ.Core.ILogger))
        g.InitVariables(False)
        Assert.True(g.objUser.ActAsUser(m_data.AdminId))
        Dim newId = 0, type = 50, parentNumber = 0, inherit = 0, path = "", mail = "", parent = g.objEngine.folderEngine.FolderAddRoot()
        Dim disableAutoDelete = True, inheritFolderUserPerms = False, notifyDelete = False, caseInsensitive = False
        Dim folderId = g.objEngine.folderEngine.FolderAdd("Downloads " & m_data.Tag, newId, type, parentNumber, path, mail, disableAutoDelete, parent, inheritFolderUserPerms, notifyDelete, caseInsensitive, inherit, True)
        Dim fileId = ""
        Assert.Equal(40, g.objEngine.fileEngine.FileSaveBuffer(folderId, "", "", "0", "0", "report.txt", 0, "", "", "figures", fileId, False, False))
        g.CleanupVariables()

        Dim admin As New Browser()
        admin.Signon(m_data, m_data.AdminLogin)
        ' The file is the administrator's; the hand-over to the transfer extension needs the key the
        ' code keeps to itself, so the download fails plainly there.
        Dim d = Download(admin, "Arg01=" & fileId & "&Arg02=31&Arg04=0", filename)
        Assert.Equal(100, d.ErrorCode)
        Assert.True(String.IsNullOrEmpty(filename))
        Assert.Equal(2058, Download(admin, "Arg01=not-a-file&Arg02=31&Arg04=0", filename).ErrorCode)
    End Sub

    <Fact>
    Public Sub Bundle_InAFormatOtherThanCsvOrXml_IsRefused()
        Dim admin As New Browser()
        admin.Signon(m_data, m_data.AdminLogin)
        Dim filename As String = Nothing
        Assert.Equal(2060, Download(admin, "Arg01=1&Arg02=5&Arg04=1", filename).ErrorCode)
    End Sub
End Class
