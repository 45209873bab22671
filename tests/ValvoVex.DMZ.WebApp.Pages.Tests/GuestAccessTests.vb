''' <summary>guestaccess.aspx: a guest opens the package sent to its address by the package's access code.</summary>
Public Class GuestAccessTests
    Implements IClassFixture(Of PagesData)

    Private ReadOnly m_data As PagesData

    Public Sub New(data As PagesData)
        m_data = data
    End Sub

    Private Shared Function Page(browser As Browser, query As String) As String
        Dim c = browser.Context("guestaccess.aspx", query)
        Return New WebApp.SILGuestAccess().GetHTML(c.Request, c.Response, c.Session, Nothing)
    End Function

    ''' <summary>The test user posts a package to a guest address: its ID, and in code the guest's access code.</summary>
    Private Function PostToGuest(subject As String, guest As String, ByRef code As String) As String
        Dim g As New SILGlobals("WebAppPagesTests")
        g.InitGlobals(CType(Nothing, ValvoVex.DMZ.Core.ILogger))
        g.InitVariables(False)
        Assert.True(g.objUser.ActAsUser(m_data.UserId))
        Dim toList As New SILMsgRecipientList()
        toList.Add(New SILUnregMsgRecipient With {.ID = guest})
        Dim id = g.objEngine.msgEngine.MsgPost(subject, toList, "", New CleanedMessage("See you", True), "", "0", "", "0", "0", "0", "", "",
                                               False, False, False, Nothing, False, Nothing, "", 0)
        Assert.True(id <> "0", g.objEngine.ErrorDescription)
        code = g.objWrap.GetValue("SELECT AccessCode FROM guestmsgaccess WHERE MsgID=" & id, "AccessCode")
        g.CleanupVariables()
        Return id
    End Function

    <Fact>
    Public Sub Guest_OpensThePackageByItsAccessCode_AWrongCodeIsAskedAgain()
        Dim subject = "Plans " & m_data.Tag
        Dim code As String = Nothing
        Dim id = PostToGuest(subject, "guest-" & m_data.Tag & "@example.com", code)

        ' The code signs the guest on and opens the package; the guest's session then shows it.
        Dim guest As New Browser()
        Dim html = Page(guest, "transaction=msgpassword&Arg06=" & code)
        Assert.True(html.Contains("<h1 class=""subject"">" & subject & "</h1>") AndAlso Not html.Contains("Answer to: "), html)
        html = Page(guest, "Arg06=" & code)
        Assert.True(html.Contains("<h1 class=""subject"">" & subject & "</h1>"), html)

        ' Removing one attachment of the answer keeps the others listed on the compose form.
        Dim g As New SILGlobals("WebAppPagesTests")
        g.InitGlobals(CType(Nothing, ValvoVex.DMZ.Core.ILogger))
        g.InitVariables(False)
        Assert.True(g.objUser.ActAsUser(m_data.AdminId))
        Dim newId = 0, type = 50, parentNumber = 0, inherit = 0, path = "", mail = "", parent = g.objEngine.folderEngine.FolderAddRoot()
        Dim disableAutoDelete = True, inheritFolderUserPerms = False, notifyDelete = False, caseInsensitive = False
        Dim folderId = g.objEngine.folderEngine.FolderAdd("Attach " & m_data.Tag, newId, type, parentNumber, path, mail, disableAutoDelete, parent, inheritFolderUserPerms, notifyDelete, caseInsensitive, inherit, True)
        Dim firstFileId = "", secondFileId = ""
        Assert.Equal(40, g.objEngine.fileEngine.FileSaveBuffer(folderId, "", "", "0", "0", "first.txt", 0, "", "", "one", firstFileId, False, False))
        Assert.Equal(40, g.objEngine.fileEngine.FileSaveBuffer(folderId, "", "", "0", "0", "second.txt", 0, "", "", "two", secondFileId, False, False))
        g.objWrap.DoUpdateQuery("UPDATE files SET UploadUsername='Guest' WHERE ID IN (" & firstFileId & "," & secondFileId & ")", Nothing)
        g.CleanupVariables()
        html = Page(guest, "transaction=secmsgpost&Arg05=removeattch&Opt06=" & firstFileId & "&Arg09=" & firstFileId & "," & secondFileId)
        Assert.True(html.Contains("<li>second.txt</li>") AndAlso Not html.Contains("<li>first.txt</li>"), html)

        ' A package that only denies reply-all may still be answered (to its sender).
        g.InitVariables(False)
        g.objWrap.DoUpdateQuery("UPDATE messages SET NoReply=1 WHERE ID=" & id, Nothing)
        g.CleanupVariables()
        Page(guest, "transaction=secmsgpost&Arg05=send&Arg01=Thanks&Arg04=Fine&Arg09=" & secondFileId)
        g.InitVariables(False)
        Assert.Equal("1", CStr(g.objWrap.GetValue("SELECT COUNT(*) AS N FROM messages WHERE ParentID=" & id, "N")))
        g.CleanupVariables()

        Dim stranger As New Browser()
        html = Page(stranger, "transaction=msgpassword&Arg06=wrong" & code)
        Assert.DoesNotContain(subject, html)
        Assert.Contains("name=""Arg06""", html)

        ' A wrong password for a right code asks for the password again.
        html = Page(New Browser(), "transaction=msgpassword&Arg06=" & code & "&Arg01=wrong")
        Assert.Contains("name=""Arg06"" value=""" & code & """", html)
    End Sub

    <Fact>
    Public Sub Guest_WithTheJavaWizardOn_ChoosesToGoOnWithItOrWithout()
        Dim code As String = Nothing
        PostToGuest("Wizard " & m_data.Tag, "wiz-" & m_data.Tag & "@example.com", code)

        ' The registry is the server's: the setting is put back at once (through the key the site reads).
        Dim sil = ValvoVex.DMZ.Core.RegUtility.OpenSILRoot(True)
        Dim before = sil.GetValue("WizardJava")
        Dim html As String
        Try
            sil.SetValue("WizardJava", "1")
            html = Page(New Browser(), "transaction=msgpassword&Arg06=" & code)
        Finally
            If before Is Nothing Then sil.DeleteValue("WizardJava", False) Else sil.SetValue("WizardJava", before)
        End Try
        ' The guest signed on is offered the wizard first: on to the package with it, or without it.
        Assert.Matches("href=""\S*\?r=\d+&amp;NoWiz=1"">Continue without the wizard</a>", html)
    End Sub
End Class
