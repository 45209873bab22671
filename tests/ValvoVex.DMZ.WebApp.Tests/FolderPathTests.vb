''' <summary>Machine transactions over folder paths: files in the folders of a wildcard path, a path relative to a folder (also through a virtual folder) as its ID; behind the licence check.</summary>
<Collection("Site")>
Public Class FolderPathTests

    Private ReadOnly m_data As SiteData

    Public Sub New(data As SiteData)
        m_data = data
    End Sub

    Private Function Ids(payload As XmlNode) As IEnumerable(Of String)
        Return payload.SelectNodes("Result/ID").Cast(Of XmlNode).Select(Function(n) n.InnerText).ToList()
    End Function

    <Fact>
    Public Sub FilesFound_InTheFoldersOfAWildcardPath_EachWildcardWithinOneName()
        Dim tag = Guid.NewGuid().ToString("N").Substring(0, 6)
        Dim subId = MachinePayload.Of(m_data, "folderaddbypath", m_data.FolderPath & "/Wild" & tag).InnerText
        Assert.True(CLng(subId) > 0)
        Dim fileId = CStr(CLng(MachinePayload.Db("SELECT MAX(ID)+1 AS V FROM files")))
        MachinePayload.Db("INSERT INTO files (ID, InstID, FolderID, Name, OriginalFilename, FileSize, Deleted, UploadStamp, UploadUsername) VALUES (" &
                          fileId & "," & m_data.OrgId & "," & subId & ",'w" & tag & ".txt','w" & tag & ".txt',3,0,NOW(),'" & m_data.UserId & "')")
        Dim parent = m_data.FolderPath.Replace("/", "//")
        Assert.Equal({fileId}, Ids(MachinePayload.Of(m_data, "folderfindfilesinwildcardpath", "w" & tag & "*", parent & "//W?ld*", "0")))
        Assert.Equal({fileId}, Ids(MachinePayload.Of(m_data, "folderfindfilesinwildcardpath", "w" & tag & ".txt", "/*/*", "0")))
        ' A * does not reach over a separator: the file lies one folder deeper than this path.
        Assert.Empty(Ids(MachinePayload.Of(m_data, "folderfindfilesinwildcardpath", "w" & tag & ".txt", "/*", "0")))
    End Sub

    <Fact>
    Public Sub RelativePath_ResolvedFromAFolder_OnThroughAVirtualFolder()
        Dim tag = Guid.NewGuid().ToString("N").Substring(0, 6)
        Dim target = m_data.FolderPath & "/Target" & tag
        Assert.True(CLng(MachinePayload.Of(m_data, "folderaddbypath", target).InnerText) > 0)
        Dim innerId = MachinePayload.Of(m_data, "folderaddbypath", target & "/Inner").InnerText
        Assert.True(CLng(innerId) > 0)
        Dim linkId = MachinePayload.Of(m_data, "folderaddvirtualbypath", m_data.FolderPath & "/Link" & tag, target, "0").InnerText
        Assert.True(CLng(linkId) > 0)

        Assert.Equal(innerId, MachinePayload.Of(m_data, "folderrelativepathtoid", m_data.FolderPath, "Target" & tag & "/Inner", "0").InnerText)
        ' Beneath the virtual folder the path goes on in its target; ".." climbs back along the path taken.
        Assert.Equal(innerId, MachinePayload.Of(m_data, "folderrelativepathtoid", CStr(m_data.FolderId), "Link" & tag & "/inner", "0").InnerText)
        Assert.Equal(linkId, MachinePayload.Of(m_data, "folderrelativepathtoid", m_data.FolderPath & "/Link" & tag & "/Inner", "..", "0").InnerText)
        Assert.Equal("0", MachinePayload.Of(m_data, "folderrelativepathtoid", m_data.FolderPath, "Link" & tag & "/Nothing", "0").InnerText)
    End Sub
End Class
