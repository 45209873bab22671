''' <summary>Machine transactions over the files of several folders (find, short list, writable folders, deleting a selection), behind the licence check.</summary>
<Collection("Site")>
Public Class FolderFileTests

    Private ReadOnly m_data As SiteData

    Public Sub New(data As SiteData)
        m_data = data
    End Sub

    Private Function Ids(payload As XmlNode, path As String) As IEnumerable(Of String)
        Return payload.SelectNodes(path).Cast(Of XmlNode).Select(Function(n) n.InnerText).ToList()
    End Function

    <Fact>
    Public Sub FilesFound_Listed_AndASelectionDeleted()
        Assert.Contains(m_data.KeptFileId, Ids(MachinePayload.Of(m_data, "folderfindfiles", "KEPT*", "", "0"), "Result/ID"))
        Assert.Contains(m_data.KeptFileId, Ids(MachinePayload.Of(m_data, "folderfindfiles", "k?pt.txt", m_data.FolderPath.Replace("/", "//"), "0"), "Result/ID"))
        Assert.Empty(Ids(MachinePayload.Of(m_data, "folderfindfiles", "kept*", "/no*", "0"), "Result/ID"))
        Assert.Empty(Ids(MachinePayload.Of(m_data, "folderfindfiles", "kept%", "", "0"), "Result/ID"))
        Assert.Contains(m_data.KeptFileId, Ids(MachinePayload.Of(m_data, "folderlistfilesinshort", m_data.FolderPath), "File/ID"))
        Assert.Contains(m_data.FolderPath, Ids(MachinePayload.Of(m_data, "folderlistwritable"), "Folder/FolderPath"))

        Dim subPath = m_data.FolderPath & "/Old" & Guid.NewGuid().ToString("N").Substring(0, 6)
        Dim subId = MachinePayload.Of(m_data, "folderaddbypath", subPath).InnerText
        Assert.True(CLng(subId) > 0)
        Dim fileId = CStr(CLng(MachinePayload.Db("SELECT MAX(ID)+1 AS V FROM files")))
        MachinePayload.Db("INSERT INTO files (ID, InstID, FolderID, Name, OriginalFilename, FileSize, Deleted, UploadStamp, UploadUsername) VALUES (" &
                          fileId & "," & m_data.OrgId & "," & m_data.FolderId & ",'old.txt','old.txt',3,0,NOW(),'" & m_data.UserId & "')")
        ' A folder that is not there: refused (no payload of success).
        Assert.NotEqual("True", MachinePayload.Of(m_data, "folderfilelistdelete", "", "999999999")?.InnerText)
        Assert.Equal("True", MachinePayload.Of(m_data, "folderfilelistdelete", fileId, subId).InnerText)
        Assert.DoesNotContain(fileId, Ids(MachinePayload.Of(m_data, "folderfindfiles", "old.txt", m_data.FolderPath, "0"), "Result/ID"))
        Assert.Equal("0", MachinePayload.Of(m_data, "folderpathtoid", subPath).InnerText)

        ' folderdelete (no lists given): the folder and its subfolder go, each deletion audited.
        Dim gone = m_data.FolderPath & "/Gone" & Guid.NewGuid().ToString("N").Substring(0, 6)
        Assert.True(CLng(MachinePayload.Of(m_data, "folderaddbypath", gone & "/Inner").InnerText) > 0)
        Assert.Equal("True", MachinePayload.Of(m_data, "folderdelete", gone).InnerText)
        Assert.Equal("2", MachinePayload.Db("SELECT COUNT(*) AS V FROM log WHERE Action='folder_delete' AND FolderPath LIKE '" & gone & "%'"))
    End Sub

    <Fact>
    Public Sub NewUploads_AndAFolderByID()
        Dim since = Date.Now.AddDays(-1).ToString("yyyy-MM-dd HH:mm:ss")
        Assert.Contains(m_data.KeptFileId, Ids(MachinePayload.Of(m_data, "folderlistnewuploads", since), "File/ID"))
        ' The test folder is no web post folder.
        Assert.DoesNotContain(m_data.KeptFileId, Ids(MachinePayload.Of(m_data, "folderlistnewwebposts", since), "File/ID"))
        Dim view = MachinePayload.Of(m_data, "folderview", CStr(m_data.FolderId), "kept")
        Assert.Equal(m_data.FolderPath, view.SelectSingleNode("Folder/FolderPath").InnerText)
        Assert.Equal({m_data.KeptFileId}, Ids(view, "File/ID"))
        Assert.Equal({m_data.KeptFileId}, Ids(MachinePayload.Of(m_data, "folderfilelist", m_data.FolderPath, "kept"), "File/ID"))
        ' The files of the folder, and with "1" those of the folders below it too.
        Dim parent = m_data.FolderPath.Substring(0, m_data.FolderPath.LastIndexOf("/"c))
        Assert.DoesNotContain(m_data.KeptFileId, Ids(MachinePayload.Of(m_data, "folderlistfilesany", parent, "0"), "File/ID"))
        Assert.Contains(m_data.KeptFileId, Ids(MachinePayload.Of(m_data, "folderlistfilesany", parent, "1"), "File/ID"))
    End Sub

    <Fact>
    Public Sub FoldersListed_WithTheirFilesAndSubfolders_ToADepth()
        Dim subPath = m_data.FolderPath & "/Deep" & Guid.NewGuid().ToString("N").Substring(0, 6)
        Assert.True(CLng(MachinePayload.Of(m_data, "folderaddbypath", subPath).InnerText) > 0)
        ' The ID list in its escaped form (as the dispatcher also reads it).
        Dim list = "&lt;list&gt;&lt;id&gt;" & m_data.FolderId & "&lt;/id&gt;&lt;/list&gt;"
        Dim one = MachinePayload.Of(m_data, "folderlistrecursive", list, "1", "kept")
        Assert.Equal({m_data.KeptFileId}, Ids(one, "Folder/File/ID"))
        Assert.Empty(Ids(one, "Folder/Folder/FolderPath"))
        Assert.Contains(subPath, Ids(MachinePayload.Of(m_data, "folderlistrecursive", list, "2", "kept"), "Folder/Folder/FolderPath"))
    End Sub
End Class
