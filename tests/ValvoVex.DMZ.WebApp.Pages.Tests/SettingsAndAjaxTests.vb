''' <summary>testsettings, ThinPoll, ColorSchemePreview, viewaddrbook and ajax: at their paths on the running site, and signed on.</summary>
Public Class SettingsAndAjaxTests
    Implements IClassFixture(Of PagesData), IClassFixture(Of SiteHost)

    Private ReadOnly m_data As PagesData
    Private ReadOnly m_site As SiteHost

    Public Sub New(data As PagesData, site As SiteHost)
        m_data = data
        m_site = site
    End Sub

    <Fact>
    Public Sub Pages_AnswerAtTheirPaths()
        Assert.Contains("<ErrorCode>100</ErrorCode>", m_site.Get("ThinPoll.aspx"))
        ' The scheme the database set-up made (SCHEMES 100) with its stylesheet.
        Dim preview = m_site.Get("ColorSchemePreview.aspx?arg1=100&arg2=0")
        Assert.Contains("<title>Default</title>", preview)
        Assert.Contains("stylesheet_Default.css", preview)
        ' Nobody signed on: no test runs, the address book stays empty.
        Assert.Contains("Error Code: 2050", m_site.Get("testsettings.aspx?transaction=testsyslog"))
        Dim type As String = Nothing
        Assert.Equal("""""", m_site.Get("ajax.aspx?transaction=useraddressbooklist", type))
        Assert.StartsWith("application/json", type)
        ' A graph or a report needs a signed-on user; a web post names its organization.
        Assert.Contains("statusError", m_site.Get("ViewGraph.aspx?Arg01=cpugraph"))
        Assert.StartsWith("An error occurred: 2050", m_site.Get("DownloadReport.aspx?Arg01=1"))
        Assert.Contains("Invalid or blank Inst ID", m_site.Get("webpost.aspx"))
        ' apilink.aspx (052) hands a REST session on to the browser interface.
        Dim status = 0, location As String = Nothing
        m_site.Get("apilink.aspx?Arg12=filelist", Nothing, status, "SessionId=abc123def456", location)
        Assert.Equal(302, status)
        Assert.Contains("human.aspx?Arg12=filelist", location)
        ' certtouser.aspx: a browser without a client certificate goes on to the browser interface.
        m_site.Get("certtouser.aspx", Nothing, status, Nothing, location)
        Assert.Equal(302, status)
        Assert.EndsWith("human.aspx", location)
        ' download.aspx and DownloadFile.aspx without a user: the error page names the cause.
        Assert.Contains("You are not signed on.", m_site.Get("download.aspx?Arg01=1"))
        Assert.Contains("You are not signed on.", m_site.Get("DownloadFile.aspx?Arg01=1"))
    End Sub

    <Fact>
    Public Sub MissingPage_GetsTheSitesErrorPage()
        ' The error comes before the request has a session.
        Assert.Contains("<h1>Error</h1><p>The file &#39;/nosuchpage.aspx&#39; does not exist.</p>", m_site.Get("nosuchpage.aspx"))
    End Sub

    Private Function TestSettings(browser As Browser, query As String) As String
        Dim c = browser.Context("testsettings.aspx", query)
        Return New SILTestSettings().ReturnTestResultsHTML(c.Request, c.Response, c.Session, Nothing, Nothing)
    End Function

    <Fact>
    Public Sub TestSettings_NeedsAnAdministrator_AndTheSessionsCsrfToken()
        Dim user As New Browser()
        user.Signon(m_data, m_data.UserLogin)
        Dim token = user.Value("CsrfToken")
        Assert.Contains("Error Code: 2020", TestSettings(user, "transaction=testextauth&Arg01=nosuchtest&csrftoken=" & token))

        Dim admin As New Browser()
        admin.Signon(m_data, m_data.AdminLogin)
        token = admin.Value("CsrfToken")
        Assert.Contains("Error Code: 2050", TestSettings(admin, "transaction=testextauth&Arg01=nosuchtest&csrftoken=wrong"))
        Assert.DoesNotContain("Error Code", TestSettings(admin, "transaction=testextauth&Arg01=nosuchtest&csrftoken=" & token))
        ' The syslog test is for system administrators only.
        Assert.Contains("Error Code: 2020", TestSettings(admin, "transaction=testsyslog&Arg02=127.0.0.1&csrftoken=" & token))
    End Sub

    <Fact>
    Public Sub TestSettings_LdapReport_IsEscapedOnce()
        ' Nothing listens on the port: the connect test fails and reports its diagnostics.
        Dim admin As New Browser()
        admin.Signon(m_data, m_data.AdminLogin)
        Dim page = TestSettings(admin, "transaction=testextauth&Arg01=advldap_connect&Arg02=" & HttpUtility.UrlEncode("ldap://127.0.0.1:1/dc=example") &
            "&Arg03=" & HttpUtility.UrlEncode("cn=admin,dc=example") & "&Arg08=uid&csrftoken=" & admin.Value("CsrfToken"))
        Assert.Contains("Test Failed", page)
        Assert.Contains("Received MacroList: &#39;uid&#39;", page)
    End Sub

    <Fact>
    Public Sub AddressBookWindow_ForTheSignedOnUserOnly()
        Dim browser As New Browser()
        Dim c = browser.Context("viewaddrbook.aspx", "")
        Assert.DoesNotContain("<ul", New WebApp.SILViewAddrBook().GetHTML(c.Request, c.Response, c.Session, Nothing))
        browser.Signon(m_data, m_data.UserLogin)
        c = browser.Context("viewaddrbook.aspx", "Arg01=" & m_data.UserId)
        Dim page = New WebApp.SILViewAddrBook().GetHTML(c.Request, c.Response, c.Session, Nothing)
        Assert.Contains(m_data.UserLogin & " name", page)
        Assert.Contains("ajax.aspx?transaction=useraddressbooklist&amp;Arg01=" & m_data.UserId, page)
    End Sub

    Private Function Ajax(browser As Browser, query As String) As Newtonsoft.Json.Linq.JToken
        Dim c = browser.Context("ajax.aspx", query)
        Return Newtonsoft.Json.Linq.JToken.Parse(New WebApp.SILAjax().GetResponse(c.Request, c.Response, c.Session, Nothing))
    End Function

    <Fact>
    Public Sub Ajax_AddressBookOfTheSignedOnUser_NotOfOthers()
        Dim user As New Browser()
        Assert.Equal("", Ajax(user, "transaction=useraddressbooklist").ToString())
        user.Signon(m_data, m_data.UserLogin)
        Dim book = CType(Ajax(user, "transaction=useraddressbooklist"), Newtonsoft.Json.Linq.JArray)
        Assert.Contains(m_data.AdminLogin & "@example.com", book.Select(Function(e) CStr(e("email"))))
        Assert.All(book, Sub(e) Assert.Equal("user", CStr(e("type"))))
        ' An end user may not read the administrator's book; the administrator may read the user's.
        Assert.Equal("", Ajax(user, "transaction=useraddressbooklist&Arg01=" & m_data.AdminId).ToString())
        Dim admin As New Browser()
        admin.Signon(m_data, m_data.AdminLogin)
        Assert.IsType(Of Newtonsoft.Json.Linq.JArray)(Ajax(admin, "transaction=useraddressbooklist&Arg01=" & m_data.UserId))
    End Sub
End Class
