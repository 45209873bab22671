''' <summary>reportruncustom of machine.aspx: a custom report that is not saved, run for an administrator; behind the licence check.</summary>
<Collection("Site")>
Public Class ReportCustomTests

    Private ReadOnly m_data As SiteData

    Public Sub New(data As SiteData)
        m_data = data
    End Sub

    <Fact>
    Public Sub CustomReport_RunsInTheGivenFormat()
        Dim csv = MachinePayload.Of(m_data, "reportruncustom", "Username, Email", "users", "Username='" & m_data.UserId & "'", "", "Username", "", "CSV").InnerText
        Assert.Contains(m_data.UserId, csv)
        Assert.Contains(m_data.Login & "@example.com", csv)
        Assert.Equal("", MachinePayload.Of(m_data, "reportruncustom", "Username", "users", "", "", "", "", "PDF")?.InnerText)
    End Sub
End Class
