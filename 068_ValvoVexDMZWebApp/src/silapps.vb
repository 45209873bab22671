' Runs administrator-only connection tests for external authentication sources (LDAP, RADIUS) and
' for a Syslog host, and returns the outcome as a small HTML page.
' SILTestSettings.ReturnTestResultsHTML checks the session user, org-admin rights and the CSRF
' token. It then copies the transaction arguments into private fields, picks one test method by
' test type, and passes that method's plain-text report to AddHTMLFramework. The fields are the
' shared state: every test method and the final HTML builder read them, so they must be filled
' before any test runs. SILThinPoll only builds a fixed "no longer supported" response.
Imports System
Imports System.IO
Imports System.Text
Imports System.Web
Imports System.Web.HttpUtility
Imports System.Collections
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports ValvoVex.DMZ.ClassLib
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports System.Math
Imports System.Net.Dns
Imports System.Net.IPAddress
Imports System.Drawing
Imports System.Drawing.Image
Imports System.Drawing.Graphics
Imports System.Drawing.Color
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices.Marshal
Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Core
Imports System.Security.Cryptography
Imports InterEnc
Imports InterCrypto
Imports ComponentSpace.SAML2
Imports ValvoVex.Net.Ldap
Imports ValvoVex.Net.Radius
Imports ValvoVex.Net.Syslog


''' <summary>
''' Runs one settings test per request. ReturnTestResultsHTML is the only public entry point, and
''' every private method depends on the siGlobs instance and the argument fields that it sets up
''' first.
''' </summary>
Public Class SILTestSettings
    

    ''' <summary>
    ''' Created fresh in each ReturnTestResultsHTML call. The private test methods use it for
    ''' logging, utilities, database access and the current user, so they only work after that call
    ''' has initialised it.
    ''' </summary>
    Private siGlobs As SILGlobals
    ''' <summary>
    ''' Stays 0 unless a check fails: 2020 means the user lacks permission and 2050 means the user
    ''' could not be loaded or the CSRF token was wrong. AddHTMLFramework chooses between the result
    ''' page and the error page by this value.
    ''' </summary>
    Public ErrorCode As Integer = 0
    ''' <summary>
    ''' Localised message that matches ErrorCode; it is HTML-escaped before it is shown.
    ''' </summary>
    Public ErrorDescription As String

    ' Transaction arguments
    Private testType As String          ' arg01
    Private server As String            ' arg02
    Private loginString As String       ' arg03
    Private loginPass As String         ' arg04
    Private sourceID As String          ' arg05
    Private sourceType As String        ' arg06
    Private ldapUserClass As String     ' arg07
    Private ldapUsernameField As String ' arg08
    Private radiusPort As String        ' arg09
    Private radiusSecret As String      ' arg10
    Private ldapUserLoginTemplate As String ' arg11
    ''' <summary>
    ''' The Syslog fields reuse the argument slots of the testextauth fields, because the two
    ''' transactions are handled in separate branches.
    ''' </summary>
    Private sysloghost As String        ' arg02
    Private syslogport As String        ' arg03
    Private syslogfacility As String    ' arg04
    
    ''' <summary>
    ''' Builds the complete HTML result page. It loads globals and the session user, checks
    ''' permissions and the CSRF token, dispatches on Transaction and test type, and always wraps
    ''' the result with AddHTMLFramework, even when a check failed and no test ran.
    ''' </summary>
    Function ReturnTestResultsHTML(ByRef parmRequest As System.Web.HttpRequest, ByRef parmResponse As System.Web.HttpResponse, ByRef parmSession As System.Web.SessionState.HttpSessionState, ByRef parmApplicationState As System.Web.HttpApplicationState, ByRef parmPage As System.Web.UI.Page) As String
        Dim MyMarker As String = "SILTestSettings:Main:"
        Dim TestResultsHTML As String = String.Empty

        Dim MyBrowserType As String = String.Empty
        Dim MyBrowserVersion As String = String.Empty
        Dim MyClientOS As String = String.Empty
        Dim MyBrowserLang As String = String.Empty

        ' These steps must run in this order: InitGlobals binds the request objects, InitVariables
        ' prepares state, and GetIncomingVariables fills Transaction, Arg01..Arg11 and the
        ' incoming CSRF token that are read below.
        siGlobs = New SILGlobals
        siGlobs.InitGlobals(parmRequest, parmResponse, parmSession, parmApplicationState)
        siGlobs.InitVariables(True)

        siGlobs.objDebug.Log(50, "---------------------- testsettings.aspx starting ------------------------")

        siGlobs.GetIncomingVariables(False)
        Dim MyUsername As String = siGlobs.objSession.GetValue("MyUsername")
        ' With no username in the session, the user object acts as anonymous in the institution
        ' from the long-term cookie. MyUsername stays empty, though, so the blank-username branch
        ' below still sets error 2050.
        If MyUsername = "" Then
            Dim MyInstID As Integer = 0
            Try
                ' A missing cookie or a non-numeric value throws, and the empty Catch leaves
                ' MyInstID at 0.
                MyInstID = System.Convert.ToInt32(siGlobs.MyRequest.Cookies("siLockLongTermInstID").Value)
            Catch
            End Try
            siGlobs.objUser.ActAsAnonymousInInst(MyInstID)
        End If

        siGlobs.objUtility.DetectBrowser(siGlobs.MyRequest.ServerVariables("HTTP_USER_AGENT"), MyBrowserType, MyBrowserVersion, MyClientOS, MyBrowserLang, False)

        ' Log prefix reused by both the success and the failure log lines below.
        Dim FillInUserLogChunk As String = MyMarker & "Filling In User Object for Username '" & MyUsername & "':"

        ' Make sure the username is not blank
        If Trim(MyUsername) <> "" Then
            ' Get the user information
            If siGlobs.objUser.fillInfo(MyUsername, False, "", False) = SILError.e_NoError Then
                siGlobs.objDebug.Log(60, FillInUserLogChunk & "OK: Username:" & siGlobs.objUser.Username & " InstID:" & siGlobs.objUser.InstID)
                ' Loading the user is not enough: only org admins or higher may run tests,
                ' otherwise the request is refused with 2020.
                If Not siGlobs.objUser.IsOrgAdminOrHigher() Then
                    ErrorCode = 2020
                    ErrorDescription = siGlobs.objI11N.GetMsg(60026)
                    siGlobs.objDebug.Log(30, MyMarker + ": Access denied; administrator permissions required")
                End If
            Else
                ErrorDescription = siGlobs.objI11N.GetMsg(42000)
                ErrorCode = 2050
                siGlobs.objDebug.Log(20, FillInUserLogChunk & "ERROR: " & ErrorDescription)
            End If
        Else
            ' A blank or whitespace-only username reaches this branch, so anonymous callers never
            ' get past it.
            ErrorDescription = siGlobs.objI11N.GetMsg(42001)
            ErrorCode = 2050
        End If

        'PP-483
        If siGlobs.objUtility.GetCT <> siGlobs.CsrfTokenIncoming Then
            ' Runs even when an earlier check already failed, and it overwrites ErrorDescription
            ' and ErrorCode with the CSRF message and 2050, so a token mismatch takes priority on
            ' the error page.
            siGlobs.objDebug.Log(50, "SILTestSettings: Invalid CsrfToken value; will not run the transaction.")
            ErrorDescription = siGlobs.objI11N.GetMsg(20271)
            ErrorCode = 2050
        End If

        ' Tests run only when every check above passed. A Transaction value other than the two
        ' handled ones leaves TestResultsHTML empty, and AddHTMLFramework then reports an unknown
        ' test type.
        If ErrorCode = 0 Then
            Select Case siGlobs.Transaction
                Case "testextauth"
                    ' The test type and source type are lowercased so the Select Case labels below
                    ' match regardless of the case sent by the client.
                    testType = LCase(siGlobs.Arg01)
                    ' Free-text values are XHTML-unescaped here so the clients receive the raw
                    ' strings. AddHTMLFramework escapes the displayed ones again before output.
                    server = siGlobs.objUtility.XHTMLUnClean(siGlobs.Arg02)
                    loginString = siGlobs.objUtility.XHTMLUnClean(siGlobs.Arg03)
                    loginPass = siGlobs.objUtility.XHTMLUnClean(siGlobs.Arg04)
                    sourceID = siGlobs.Arg05
                    sourceType = LCase(siGlobs.Arg06)
                    ldapUserClass = siGlobs.objUtility.XHTMLUnClean(siGlobs.Arg07)
                    ldapUsernameField = siGlobs.Arg08
                    radiusPort = siGlobs.Arg09
                    radiusSecret = siGlobs.Arg10
                    ldapUserLoginTemplate = siGlobs.Arg11
                    ' A blank port, or one that fails the range check, is replaced by "0" before
                    ' RadiusClient receives it.
                    If radiusPort = "" OrElse Not siGlobs.objUtility.isValidValueInRange(radiusPort, 1, 65536) Then
                        radiusPort = "0"
                    End If

                    ' retrieve the existing password if the password place holder value (10 x's) came back.
                    If loginPass = "XXXXXXXXXX" Then
                        ' Needs sourceID and sourceType, which are set above, to find the stored
                        ' row.
                        loginPass = GetPassword()
                    End If

                    ' retrieve the existing secret if the secret place holder value (10 x's) came back.
                    If radiusSecret = "XXXXXXXXXX" Then
                        radiusSecret = GetSecret()
                    End If

                    ' An unmatched test type runs nothing; TestResultsHTML stays empty and the
                    ' page shows "Unknown LDAP Test Type".
                    Select Case testType
                        Case "simpleldap_connect"
                            TestResultsHTML = SimpleLDAP_TestConnect()
                        Case "simpleradius_connect"
                            TestResultsHTML = SimpleRADIUS_TestConnect()
                        Case "advldap_connect"
                            TestResultsHTML = AdvLDAP_TestConnect()
                        Case "advldap_search"
                            TestResultsHTML = AdvLDAP_TestSearch()
                    End Select

                Case "testsyslog"
                    ' Syslog tests need system-admin rights on top of the org-admin check that was
                    ' already passed.
                    If siGlobs.objUser.IsSysAdmin Then
                        testType = LCase(siGlobs.Arg01)
                        sysloghost = siGlobs.objUtility.XHTMLUnClean(siGlobs.Arg02)
                        syslogport = siGlobs.objUtility.XHTMLUnClean(siGlobs.Arg03)
                        syslogfacility = siGlobs.objUtility.XHTMLUnClean(siGlobs.Arg04)
                        ' Blank values fall back to port "514" and facility "11", so
                        ' BsdSyslogSender always receives non-empty strings.
                        If syslogport = "" Then syslogport = "514"
                        If syslogfacility = "" Then syslogfacility = "11"

                        ' The page header for this test appears only if Arg01 was
                        ' "syslog_connect", because AddHTMLFramework selects its layout by
                        ' testType.
                        TestResultsHTML = Syslog_TestConnect()
                    Else
                        ErrorCode = 2020
                        ErrorDescription = siGlobs.objI11N.GetMsg(60026)
                        siGlobs.objDebug.Log(30, MyMarker + ": testsyslog acccess denied; org admin permission denied")
                    End If
            End Select
        End If

        ' Called before the page is assembled, while AddHTMLFramework still reads siGlobs.objUser
        ' and objUtility afterwards.
        siGlobs.CleanupVariables()

        siGlobs.objDebug.Log(50, "testsettings.aspx finished")

        Return AddHTMLFramework(TestResultsHTML)

    End Function

    ''' <summary>
    ''' Wraps a test report in a page whose layout depends on testType, or builds an error block
    ''' when ErrorCode is non-zero. The report and the echoed settings are XHTML-escaped first, so
    ''' LDAP paths or diagnostic text containing markup show as literal text.
    ''' </summary>
    Private Function AddHTMLFramework(ByVal content As String) As String
        Dim RetVal As String = String.Empty

        ' Re-escapes the fields that were unescaped for the test, so they can be placed into the
        ' page. The password and secret are never echoed; only whether a password was given.
        server = siGlobs.objUtility.XHTMLClean(server, True)
        loginString = siGlobs.objUtility.XHTMLClean(loginString, True)
        ldapUserClass = siGlobs.objUtility.XHTMLClean(ldapUserClass, True)
        sysloghost = siGlobs.objUtility.XHTMLClean(sysloghost, True)
        syslogport = siGlobs.objUtility.XHTMLClean(syslogport, True)
        syslogfacility = siGlobs.objUtility.XHTMLClean(syslogfacility, True)
        ' Escaping the report before it goes into <pre> keeps characters such as '<' in diagnostic
        ' messages from being read as tags.
        content = siGlobs.objUtility.XHTMLClean(content, True)


        If ErrorCode = 0 Then

            Select Case testType
                Case "simpleldap_connect"
                    ' RemoveQuotes keeps the stylesheet file name from closing the single-quoted
                    ' href attribute early.
                    RetVal = "<html><head><title>LDAP Test Results</title><link rel='stylesheet' type='text/css' href='templates/" + siGlobs.objUtility.RemoveQuotes(siGlobs.objUser.InstStylesheetFile) + "'/></head>"
                    RetVal = RetVal + "<body>"
                    RetVal = RetVal + "<div class='textbig'>LDAP Connection Test Results</div>"
                    RetVal = RetVal + "<div class='texttiny'><b>Method</b>=Authentication Only</div>"
                    RetVal = RetVal + "<div class='texttiny'><b>Path</b>=" & server & "</div>"
                    RetVal = RetVal + "<div class='texttiny'><b>Login</b>=" & loginString & "</div>"
                    RetVal = RetVal + "<div class='texttiny'><b>Password</b>="
                    ' Shows only whether a password was supplied, never its value.
                    If loginPass = "" Then RetVal = RetVal + "No</div>" Else RetVal = RetVal + "Yes</div>"
                    RetVal = RetVal + "<hr/>"
                    RetVal = RetVal + "<pre>" & content & "</pre>"                    

                Case "simpleradius_connect"
                    RetVal = "<html><head><title>RADIUS Test Results</title><link rel='stylesheet' type='text/css' href='templates/" + siGlobs.objUtility.RemoveQuotes(siGlobs.objUser.InstStylesheetFile) + "'/></head>"
                    RetVal = RetVal + "<body>"
                    RetVal = RetVal + "<div class='textbig'>RADIUS Connection Test Results</div>"
                    RetVal = RetVal + "<div class='texttiny'><b>Method</b>=Authentication Only</div>"
                    RetVal = RetVal + "<div class='texttiny'><b>Host</b>=" & server & "</div>"
                    RetVal = RetVal + "<div class='texttiny'><b>Port</b>=" & radiusPort & "</div>"
                    ' RADIUS and simple LDAP tests authenticate as siGlobs.LoginName, so that name
                    ' is shown here instead of loginString.
                    RetVal = RetVal + "<div class='texttiny'><b>Login</b>=" & siGlobs.objUtility.XHTMLClean(siGlobs.LoginName, True) & "</div>"
                    RetVal = RetVal + "<div class='texttiny'><b>Password</b>="
                    If loginPass = "" Then RetVal = RetVal + "No</div>" Else RetVal = RetVal + "Yes</div>"
                    RetVal = RetVal + "<hr/>"
                    RetVal = RetVal + "<pre>" & content & "</pre>"                    

                Case "advldap_connect"
                    RetVal = "<html><head><title>LDAP Test Results</title><link rel='stylesheet' type='text/css' href='templates/" + siGlobs.objUtility.RemoveQuotes(siGlobs.objUser.InstStylesheetFile) + "'/></head>"
                    RetVal = RetVal + "<body>"
                    RetVal = RetVal + "<div class='textbig'>LDAP Connection Test Results</div>"
                    RetVal = RetVal + "<div class='texttiny'><b>Method</b>=Lookup + Authentication</div>"
                    RetVal = RetVal + "<div class='texttiny'><b>Path</b>=" & server & "</div>"
                    RetVal = RetVal + "<div class='texttiny'><b>AdminLogin</b>=" & loginString & "</div>"
                    RetVal = RetVal + "<div class='texttiny'><b>AdminPassword</b>="
                    If loginPass = "" Then RetVal = RetVal + "No</div>" Else RetVal = RetVal + "Yes</div>"
                    RetVal = RetVal + "<hr/>"
                    RetVal = RetVal + "<pre>" & content & "</pre>"

                Case "advldap_search"
                    RetVal = "<html><head><title>LDAP Test Results</title><link rel='stylesheet' type='text/css' href='templates/" + siGlobs.objUtility.RemoveQuotes(siGlobs.objUser.InstStylesheetFile) + "'/></head>"
                    RetVal = RetVal + "<body>"
                    RetVal = RetVal + "<div class='textbig'>LDAP Search Test Results</div>"
                    RetVal = RetVal + "<div class='texttiny'><b>Method</b>=Lookup + Authentication</div>"
                    RetVal = RetVal + "<div class='texttiny'><b>Path</b>=" & server & "</div>"
                    RetVal = RetVal + "<div class='texttiny'><b>AdminLogin</b>=" & loginString & "</div>"
                    RetVal = RetVal + "<div class='texttiny'><b>AdminPassword</b>="
                    If loginPass = "" Then RetVal = RetVal + "No</div>" Else RetVal = RetVal + "Yes</div>"
                    RetVal = RetVal + "<div class='texttiny'><b>UserClass</b>=" & ldapUserClass & "</div>"
                    RetVal = RetVal + "<div class='texttiny'><b>UsernameField</b>=" & ldapUsernameField & "</div>"
                    RetVal = RetVal + "<div class='texttiny'><b>User Login Template</b>=" & ldapUserLoginTemplate & "</div>"
                    RetVal = RetVal + "<hr/>"
                    RetVal = RetVal + "<pre>" & content & "</pre>"

                ' Matches only when the testsyslog transaction sent Arg01 as "syslog_connect".
                Case "syslog_connect"
                    RetVal = "<html><head><title>Syslog Test Results</title><link rel='stylesheet' type='text/css' href='templates/" + siGlobs.objUtility.RemoveQuotes(siGlobs.objUser.InstStylesheetFile) + "'/></head>"
                    RetVal = RetVal + "<body>"
                    RetVal = RetVal + "<div class='textbig'>Syslog Connect Test Results</div>"
                    RetVal = RetVal + "<div class='texttiny'><b>Host</b>=" & sysloghost & "</div>"
                    RetVal = RetVal + "<div class='texttiny'><b>Port</b>=" & syslogport & "</div>"
                    RetVal = RetVal + "<div class='texttiny'><b>Facility</b>=" & syslogfacility & "</div>"
                    RetVal = RetVal + "<hr/>"
                    RetVal = RetVal + "<pre>" & content & "</pre>"
                

                ' Reached for an empty or unrecognised test type, including a testsyslog request
                ' whose Arg01 is not "syslog_connect".
                Case Else
                    RetVal += "<div class='textbig'>Unknown LDAP Test Type</div>"

            End Select

        Else    ' error code > 0
            ' ErrorCode is non-zero, so no test ran and content is ignored; only the code and the
            ' escaped description are shown.
            RetVal += "<div class='textbig'><font color='#ff0000'>Error Encountered Before Test</font></div>"
            RetVal = RetVal + "<div class='textsmall'>Error Code: " & ErrorCode & "</div>"
            RetVal = RetVal + "<div class='textsmall'>Error Description: " & siGlobs.objUtility.XHTMLClean(ErrorDescription, True) & "</div>"

        End If

        ' The separator, close link and closing tags are appended in both branches.
        RetVal += "<hr/>"
        RetVal += "<div align='center'><a href='javascript:window.close()'>Close Window</a></div>"

        RetVal += "</body></html>"

        AddHTMLFramework = RetVal

    End Function         ' end of AddHTMLFramework()

    ''' <summary>
    ''' Binds with the admin credentials and reports the client's diagnostics. Any exception is
    ''' turned into a "Test Failed" report that also carries the client's error messages, so the
    ''' page always gets text back.
    ''' </summary>
    Private Function AdvLDAP_TestConnect() As String
        Dim RetStr As String
        Dim macroList As New ArrayList

        siGlobs.objDebug.Log(40, "Running advanced LDAP connect test")

        Dim adminClient = New LdapAdminClient(server, loginString, loginPass)
        ' Only the username field is placed in the macro list for the connect test.
        macroList.Add(ldapUsernameField)
        adminClient.MacroList = macroList
        Try
            adminClient.TestConnect()
            ' Success means TestConnect returned without throwing; no other result value is
            ' checked.
            RetStr = "Test Successful" & vbCrLf & vbCrLf
            RetStr += "Be sure to save your authentication source settings if you have not already." & vbCrLf & vbCrLf
            RetStr += "Diagnostic messages" & vbCrLf
            RetStr += "-------------------" & vbCrLf
            RetStr += adminClient.DiagnosticMessages
        Catch ex As Exception
            RetStr = "Test Failed: " & adminClient.ErrorMessage & vbCrLf & vbCrLf
            RetStr += "Exception message" & vbCrLf
            RetStr += "-----------------" & vbCrLf
            RetStr += ex.Message & vbCrLf & vbCrLf
            RetStr += "Errors reported" & vbCrLf
            RetStr += "---------------" & vbCrLf
            RetStr += adminClient.ErrorMessages & vbCrLf & vbCrLf
            RetStr += "Diagnostic messages" & vbCrLf
            RetStr += "-------------------" & vbCrLf
            RetStr += adminClient.DiagnosticMessages
        End Try

        ' The full report, diagnostics included, is also written to the debug log at level 40.
        siGlobs.objDebug.Log(40, RetStr)

        AdvLDAP_TestConnect = RetStr

    End Function     ' end of AdvLDAP_TestConnect()

    ''' <summary>
    ''' Looks up a user with the admin credentials, then derives a login string from the user login
    ''' template using that user's attributes. The three result texts tell apart no user found,
    ''' template not resolvable, and success.
    ''' </summary>
    Private Function AdvLDAP_TestSearch() As String
        Dim macroList As ArrayList
        Dim RetStr As String = ""
        Dim UserHashTable As Hashtable

        siGlobs.objDebug.Log(40, "Running advanced LDAP search test")

        Dim searchClient = New LdapAdminClient(server, loginString, loginPass)
        searchClient.UserObjClass = ldapUserClass
        searchClient.UsernameField = ldapUsernameField
        ' The username field is appended as a "[field]" macro so it is requested along with the
        ' template's macros. For template "uid=[uid],ou=x" and field "uid" the string passed in is
        ' "uid=[uid],ou=x[uid]".
        macroList = siGlobs.objUtility.GetMacroList(ldapUserLoginTemplate & "[" & ldapUsernameField & "]")
        searchClient.MacroList = macroList

        Try
            ' A result of Nothing is reported as success with no results, not as a failure.
            UserHashTable = searchClient.SearchForUserAll

            If Not (UserHashTable Is Nothing) Then
                ' Fills the template's bracketed macros with values from the found user's
                ' attribute table.
                Dim mLoginString = siGlobs.objUtility.ProcessMacros(ldapUserLoginTemplate, UserHashTable, SILUtility.ProcessMacros_UseMask.All, False)

                ' An empty result means the template could not be resolved from the found
                ' attributes.
                If mLoginString <> "" Then
                    RetStr = "Test Successful" & vbCrLf & vbCrLf
                    ' Fills the single "[field]" macro to show which username the search matched.
                    RetStr += "Found username '" & siGlobs.objUtility.ProcessMacros("[" & ldapUsernameField & "]", UserHashTable, SILUtility.ProcessMacros_UseMask.None, False) & "'" & vbCrLf
                    RetStr += "Derived login string '" & mLoginString & "'" & vbCrLf & vbCrLf
                    RetStr += "Be sure to save your authentication source settings if you have not already." & vbCrLf & vbCrLf
                Else
                    RetStr = "Test Successful but unable to derive login string from User Login Template" & vbCrLf & vbCrLf
                End If
            Else
                RetStr = "Test Successful but found no results" & vbCrLf & vbCrLf
            End If

            RetStr += "Diagnostic messages" & vbCrLf
            RetStr += "-------------------" & vbCrLf
            RetStr += searchClient.DiagnosticMessages

        Catch ex As Exception
            ' Uses += because RetStr may already hold text written before the exception, and the
            ' failure report is then appended after it.
            RetStr += "Test Failed: " & searchClient.ErrorMessage & vbCrLf & vbCrLf
            RetStr += "Exception message" & vbCrLf
            RetStr += "-----------------" & vbCrLf
            RetStr += ex.Message & vbCrLf & vbCrLf
            RetStr += "Errors reported" & vbCrLf
            RetStr += "---------------" & vbCrLf
            RetStr += searchClient.ErrorMessages & vbCrLf & vbCrLf
            RetStr += "Diagnostic messages" & vbCrLf
            RetStr += "-------------------" & vbCrLf
            RetStr += searchClient.DiagnosticMessages
        End Try

        siGlobs.objDebug.Log(40, RetStr)

        AdvLDAP_TestSearch = RetStr

    End Function     ' end of AdvLDAP_TestSearch()

    ''' <summary>
    ''' Tries to authenticate siGlobs.LoginName with loginPass against the given server. It
    ''' separates a bind that works but rejects the user from an exception, which is reported as a
    ''' full failure with the exception text.
    ''' </summary>
    Private Function SimpleLDAP_TestConnect() As String
        Dim RetStr As String
        Dim ldapClient = New LdapClient(server, Replace(loginString, "/", "\"))

        siGlobs.objDebug.Log(40, "Running simple LDAP connect test")

        Dim isAuthenticated As Boolean
        Try
            ' The Boolean return decides the outcome; isAuthenticated is filled but not read.
            If ldapClient.IsAuthenticated(siGlobs.LoginName, loginPass, isAuthenticated) Then
                RetStr = "Test Successful" & vbCrLf & vbCrLf
                RetStr += "Be sure to save your authentication source settings if you have not already." & vbCrLf & vbCrLf
            Else
                ' No exception but a False result means the server answered and the credentials
                ' were rejected, so the client's error messages are added.
                RetStr = "Connection successful, but unable to authenticate user" & vbCrLf & vbCrLf
                RetStr += "Errors reported" & vbCrLf
                RetStr += "---------------" & vbCrLf
                RetStr += ldapClient.ErrorMessages & vbCrLf & vbCrLf
            End If
            RetStr += "Diagnostic messages" & vbCrLf
            RetStr += "-------------------" & vbCrLf
            RetStr += ldapClient.DiagnosticMessages
        Catch ex As Exception
            RetStr = "Test Failed: " & ldapClient.ErrorMessage & vbCrLf & vbCrLf
            RetStr += "Exception message" & vbCrLf
            RetStr += "-----------------" & vbCrLf
            RetStr += ex.Message & vbCrLf & vbCrLf
            RetStr += "Errors reported" & vbCrLf
            RetStr += "---------------" & vbCrLf
            RetStr += ldapClient.ErrorMessages & vbCrLf & vbCrLf
            RetStr += "Diagnostic messages" & vbCrLf
            RetStr += "-------------------" & vbCrLf
            RetStr += ldapClient.DiagnosticMessages
        End Try

        siGlobs.objDebug.Log(40, RetStr)

        SimpleLDAP_TestConnect = RetStr

    End Function     ' end of SimpleLDAP_TestConnect()

    ''' <summary>
    ''' Sends one authentication request for siGlobs.LoginName with loginPass, using the port and
    ''' shared secret chosen earlier. Only the exception message is reported on failure; no
    ''' diagnostics are collected.
    ''' </summary>
    Private Function SimpleRADIUS_TestConnect() As String
        Dim RetStr As String
        ' radiusPort is "0" here when the submitted port was blank or failed the range check.
        Dim client = New ValvoVex.Net.Radius.RadiusClient(server, radiusPort, radiusSecret)

        siGlobs.objDebug.Log(40, "Running simple RADIUS connect test")

        Dim isAuthenticated As Boolean
        Try
            If client.AuthenticateUser(siGlobs.LoginName, loginPass, isAuthenticated) Then
                RetStr = "Test Successful" & vbCrLf & vbCrLf
                RetStr += "Be sure to save your authentication source settings if you have not already."
            Else
                ' A False return without an exception is reported as a reachable server that
                ' rejected the credentials.
                RetStr = "Connection successful, but authentication failed" & vbCrLf & vbCrLf
            End If
        Catch ex As Exception
            RetStr = "Test Failed: " & ex.Message
        End Try

        siGlobs.objDebug.Log(40, RetStr)

        SimpleRADIUS_TestConnect = RetStr

    End Function     ' end of SimpleRADIUS_TestConnect()

    ''' <summary>
    ''' Reads the stored admin password of the primary or backup auth source and decrypts it with
    ''' the current user's institution key. It is used when the form sent back the placeholder
    ''' instead of a new password.
    ''' </summary>
    Private Function GetPassword() As String
        Dim MySQL As String = String.Empty

        Dim safeSourceID As String = sourceID
        ' Any sourceID containing characters other than letters, digits and '-' is replaced by an
        ' empty ID before it goes into the query. If(sourceID, "") turns Nothing into "" so
        ' IsMatch gets a string.
        If Not System.Text.RegularExpressions.Regex.IsMatch(If(sourceID, ""), "^[A-Za-z0-9\-]*$") Then safeSourceID = ""

        ' A sourceType other than "primary" or "backup" leaves MySQL empty.
        Select Case sourceType
            Case "primary"
                MySQL = "SELECT PrimaryAdminPassword AS MyPass FROM AuthSources WHERE ID='" & safeSourceID & "';"
            Case "backup"
                MySQL = "SELECT BackupAdminPassword AS MyPass FROM AuthSources WHERE ID='" & safeSourceID & "';"
        End Select

        Dim encryptedPassword As String = siGlobs.objWrap.GetValue(MySQL, "MyPass", False)
        ' The decrypted password is XHTML-unescaped, matching how the submitted password was
        ' unescaped above. GetSecret does not do this step.
        GetPassword = siGlobs.objUtility.XHTMLUnClean(siGlobs.objUtility.DBFieldDecryptByOrg(encryptedPassword, siGlobs.objUser.InstID))

    End Function              ' end of GetPassword()

    ''' <summary>
    ''' Works like GetPassword but reads the RADIUS shared secret columns, and returns the decrypted
    ''' value without XHTML-unescaping.
    ''' </summary>
    Private Function GetSecret() As String
        Dim MySQL As String = String.Empty

        Dim safeSourceID As String = sourceID
        If Not System.Text.RegularExpressions.Regex.IsMatch(If(sourceID, ""), "^[A-Za-z0-9\-]*$") Then safeSourceID = ""

        Select Case sourceType
            Case "primary"
                MySQL = "SELECT PrimarySecret AS MySecret FROM AuthSources WHERE ID='" & safeSourceID & "';"
            Case "backup"
                MySQL = "SELECT BackupSecret AS MySecret FROM AuthSources WHERE ID='" & safeSourceID & "';"
        End Select

        Dim encryptedSecret As String = siGlobs.objWrap.GetValue(MySQL, "MySecret", False)
        ' Decrypted with the key of the current user's institution, as in GetPassword.
        GetSecret = siGlobs.objUtility.DBFieldDecryptByOrg(encryptedSecret, siGlobs.objUser.InstID)

    End Function              ' end of GetSecret()

    ''' <summary>
    ''' Builds a BSD Syslog sender for the chosen host, port and facility and sends one
    ''' Informational test message. It returns instructions to check the remote host, because
    ''' success here only means the send did not throw.
    ''' </summary>
    Private Function Syslog_TestConnect() As String
        Dim RetStr As String

        siGlobs.objDebug.Log(40, "Running SYSLOG connect test")

        ' initialize connection
        Dim client As Net.Syslog.BsdSyslogSender

        ' A constructor failure returns at once, so that outcome is not written to the debug log.
        Try
            client = New Net.Syslog.BsdSyslogSender(sysloghost, syslogport, syslogfacility, "ValvoVexDMZ_13.0.3.41")
        Catch tempExc As Exception
            RetStr = "Test Failed: Unable to initialize connection to Syslog host: " & tempExc.Message
            Return RetStr
        End Try

        ' send test message
        If client Is Nothing Then
            RetStr = "Test Failed: Syslog object was not instantiated properly"
        Else
            ' A non-numeric facility makes CInt throw inside this Try, and the error is reported
            ' as a send failure.
            Try
                ' create the message
                Dim message As String = "This is a test message sent by ValvoVex Transfer using the following configuration: " & _
                                        "Host='" & sysloghost & "', Port='" & syslogport & "', " & _
                                        "Facility='" & System.Enum.GetName(GetType(Net.Syslog.Facility), CInt(syslogfacility)) & " (" & syslogfacility & ")'"
                ' The facility name comes from Enum.GetName. A number with no matching Facility
                ' member gives Nothing, which adds nothing to the text, so only the number in
                ' parentheses shows.
                client.SendMessage(Net.Syslog.Severity.Informational, DateTime.Now, message)
                RetStr = "A test message has been sent to the Syslog host '" & sysloghost & "'." & vbCrLf
                RetStr += "You should check this host to verify that the message has been received." & vbCrLf
                RetStr += "Be sure to save your Syslog settings if you have not done so already."
            Catch tempExc As Exception
                RetStr = "Test Failed: Unable to send test Syslog message: " & tempExc.Message
            End Try
        End If

        ' Logs both the success and the send-failure texts, but not the early constructor failure.
        siGlobs.objDebug.Log(40, RetStr)

        Return RetStr

    End Function     ' end of Syslog_TestConnect

End Class                         ' end of SILTestSettings class


''' <summary>
''' Stands in for a retired polling endpoint: whatever the request, HTML holds a fixed error
''' response.
''' </summary>
Public Class SILThinPoll

    Private _HTML As String

    ''' <summary>
    ''' The request, response, session and page arguments are not used; the response is the same for
    ''' every call.
    ''' </summary>
    Sub New(ByRef parmRequest As System.Web.HttpRequest, ByRef parmResponse As System.Web.HttpResponse, ByRef parmSession As System.Web.SessionState.HttpSessionState, ByRef parmPage As System.Web.UI.Page)
        ' Nests tags into an siLockResponse with ErrorCode 100, a not-supported description and an
        ' empty Payload.
        _HTML = SILUtility.MakeTag("siLockResponse", SILUtility.MakeTag("ErrorCode", 100.ToString) & _
                                            SILUtility.MakeTag("ErrorDescription", "ThinPoll is no longer supported. If you need assistance, please contact ValvoVex support at https://community.example/s/") & _
                                            SILUtility.MakeTag("Payload", ""))
    End Sub
    ''' <summary>
    ''' Builds the same three-element envelope by hand, with ErrorDescription "OK" and the return
    ''' code in both ErrorCode and Payload.
    ''' </summary>
    Private Function MakeBriefResponse(ByVal ReturnCode As Integer) As String
        MakeBriefResponse = "<siLockResponse>" & _
                               "<ErrorCode>" & ReturnCode & "</ErrorCode>" & _
                               "<ErrorDescription>OK</ErrorDescription>" & _
                               "<Payload>" & ReturnCode & "</Payload>" & _
                               "</siLockResponse>"
    End Function
    ''' <summary>
    ''' Read-only access to the response text built in the constructor.
    ''' </summary>
    Public ReadOnly Property HTML() As String
        Get
            Return _HTML
        End Get
    End Property

    '-Convert username to decimal value
    Private Function UsernameToNumber(ByVal OrigUsername As String) As Integer
        ' Folds the lowercased username into one integer: each character adds (256 - its code)
        ' times its 1-based position. For "ab" that is (256-97)*1 + (256-98)*2 = 159 + 316 = 475.
        Dim workStr As String
        Dim i As Integer
        Dim UserDecimal As Integer = 0
        ' The cap is 2^30. Whenever the running total exceeds it, one cap is subtracted, which
        ' keeps the sum within Integer range for ordinary names.
        Dim MyCap As Integer = 1073741824

        ' Lowercasing first makes "Bob" and "bob" give the same number.
        workStr = LCase(OrigUsername)

        For i = 1 To Len(workStr)
            UserDecimal = UserDecimal + ((256 - Asc(Mid(workStr, i, 1))) * i)
            If UserDecimal > MyCap Then
                UserDecimal = UserDecimal - MyCap
            End If
        Next

        ' An empty username skips the loop and returns 0.
        UsernameToNumber = UserDecimal

    End Function   'of UsernameToNumber

End Class                         ' end of SILThinPoll class
