''' <summary>/monitor: an organization's administrator who is signed on sees the monitor's page.</summary>
Public Class MonitorTests
    Implements IClassFixture(Of PagesData)

    Private ReadOnly m_data As PagesData

    Public Sub New(data As PagesData)
        m_data = data
    End Sub

    <Fact>
    Public Sub Monitor_ShowsItsPage_ToASignedOnAdministrator()
        Dim browser As New Browser()
        browser.Signon(m_data, m_data.AdminLogin)
        Dim c = browser.Context("monitor", "")
        Call New WebApp.Monitor.MonitorHandler().ProcessRequest(c)
        Dim page = browser.Written(c)
        Assert.True(page.Contains("<title>Monitor - Pages org " & m_data.Tag & "</title>") AndAlso page.Contains("Signed on as " & m_data.AdminLogin & " name"), page)
    End Sub
End Class
