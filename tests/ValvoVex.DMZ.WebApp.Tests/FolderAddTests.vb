''' <summary>Folders added by the machine interface: under a parent folder, and a virtual folder showing another's files; behind the licence check.</summary>
<Collection("Site")>
Public Class FolderAddTests

    Private ReadOnly m_data As SiteData

    Public Sub New(data As SiteData)
        m_data = data
    End Sub

    <Fact>
    Public Sub FolderUnderAParent_AndAVirtualFolder()
        Dim name = "Sub" & Guid.NewGuid().ToString("N").Substring(0, 6)
        ' Name, -, type (4 or 19 only), -, owner login, notes, parent folder ID, access control.
        Dim id = MachinePayload.Of(m_data, "folderadd", name, "", "4", "", m_data.Login, "", CStr(m_data.FolderId), "2").InnerText
        Assert.True(CLng(id) > 0)
        Assert.Equal(id, MachinePayload.Of(m_data, "folderpathtoid", m_data.FolderPath & "/" & name).InnerText)
        Assert.Equal("0", MachinePayload.Of(m_data, "folderadd", name & "x", "", "7", "", "", "", CStr(m_data.FolderId), "2").InnerText)

        Dim virtualPath = m_data.FolderPath & "/" & name & "/Mirror"
        Dim virtualId = MachinePayload.Of(m_data, "folderaddvirtualbypath", virtualPath, m_data.FolderPath, "0").InnerText
        Assert.True(CLng(virtualId) > 0)
        Assert.Contains(m_data.KeptFileId, MachinePayload.Of(m_data, "folderlistfilesinshort", virtualPath).SelectNodes("File/ID").Cast(Of XmlNode).Select(Function(n) n.InnerText))
    End Sub
End Class
