' Two page handlers serve downloads to signed-in organisation admins. SILDownloadCert checks the
' session user, looks up a certificate from Arg01 and streams it as a .cer attachment; any
' SILException becomes a 403 response. SILDownloadReport does the same kind of setup and user
' check, then checks the CSRF token and either builds an XML export or runs a report. Rather than
' writing to the response, it leaves its result in public fields for the caller to read. Each
' handler creates its own SILGlobals, fills it from the request objects before using it, and calls
' CleanupVariables at the end.
Imports System.Security.Cryptography.X509Certificates
Imports ValvoVex.DMZ.Application.Contracts.Reports
Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.DMZ.Core

Public Class SILDownloadCert
    ''' <summary>
    ''' A new instance is created on each Main call; both the Catch block and the Finally block use
    ''' it.
    ''' </summary>
    Private m_globs As SILGlobals

    ''' <summary>
    ''' The result goes straight to the response. The ByRef parameters are only passed on to
    ''' InitGlobals.
    ''' </summary>
    Public Sub Main(ByRef parmRequest As Web.HttpRequest,
                    ByRef parmResponse As Web.HttpResponse,
                    ByRef parmSession As Web.SessionState.HttpSessionState,
                    ByRef parmApplicationState As Web.HttpApplicationState)

        Dim LangCode As String = String.Empty
        ' InstGetEntireCert fills this in, and the Select Case below uses it to choose the
        ' download file name.
        Dim Retval As Integer

        Try
            ' The unavoidable boilerplate here
            m_globs = New SILGlobals()
            m_globs.InitGlobals(parmRequest, parmResponse, parmSession, parmApplicationState)
            m_globs.InitVariables(True)
            m_globs.objUtility.XSLPath = SystemSettings.XSLPathRoot
            m_globs.objDebug.Log(DebugLevels.Level50_ProcessDiagnostic, "----------------------" &
                " DownloadCert.aspx starting ------------------------")
            m_globs.objDebug.Log(DebugLevels.Level60_VariableDetail, "Session ID: " & m_globs.objSession.SessionId)

            m_globs.GetOrgID("")
            LangCode = m_globs.GetLangCode()
            If LangCode <> String.Empty Then
                ' The language is set before any GetMsg call, so every error message below uses
                ' the requested language.
                m_globs.objI11N.SetLang(LangCode)
            End If
            ' This runs before Arg01 is read in the certificate lookup.
            m_globs.GetIncomingVariables(False)

            Dim MyUsername As String = m_globs.objUser.LookupActiveSession(m_globs.objSession.GetValue("MyUsername"),
                m_globs.objSession.SessionId, "", "")
            ' A blank user and the literal "Anonymous" are both rejected with code 2050, which the
            ' Catch block turns into a 403.
            If (MyUsername = String.Empty) Or (MyUsername = "Anonymous") Then
                Throw New SILException(2050, m_globs.objI11N.GetMsg(42001))
            End If

            ' The user must be loaded here, because the admin check and the InstID used in the
            ' file name both read from this user object.
            If m_globs.objUser.fillInfo(MyUsername, False, "", False) <> SILError.e_NoError Then
                Throw New SILException(2050, m_globs.objI11N.GetMsg(42000))
            End If

            ' Check permissions: must be at least a admin to do this page.
            If Not CType(m_globs.objUser, SILUser).IsOrgAdminOrHigher() Then
                Throw New SILException(2020, m_globs.objI11N.GetMsg(50014))
            End If

            Dim certBytes As Byte()

            ' A Nothing result means the engine's ErrorCode and ErrorDescription say why, and
            ' those become the 403 message.
            Dim cert As X509Certificate2 = m_globs.objEngine.orgEngine.InstGetEntireCert(m_globs.Arg01, Retval)

            If cert Is Nothing Then
                Throw New SILException(m_globs.objEngine.ErrorCode, m_globs.objEngine.ErrorDescription)
            End If
            ' X509ContentType.Cert exports only the DER-encoded public certificate, with no
            ' private key.
            certBytes = cert.Export(X509ContentType.Cert)

            ' Set some variables for various certificate types
            Dim strFileNameWithoutExtension As String
            ' Code 10 gives a signing-cert name and 11 gives an encryption-cert name; any other
            ' code gives "Cert". For example, a user in InstID 5 with Retval 10 downloads
            ' Org5_ServiceProvider_SigningCert.cer. The number in the name comes from the user's
            ' InstID, not from Arg01.
            Select Case Retval
                Case 10
                    strFileNameWithoutExtension =
                        String.Format("Org{0}_ServiceProvider_SigningCert", CType(m_globs.objUser, SILUser).InstID)
                Case 11
                    strFileNameWithoutExtension =
                        String.Format("Org{0}_ServiceProvider_EncryptionCert", CType(m_globs.objUser, SILUser).InstID)
                Case Else
                    strFileNameWithoutExtension = "Cert"
            End Select

            ' Prepare the response
            m_globs.SetHTTPToNoCaching()
            ' All headers are set before BinaryWrite sends the body.
            m_globs.SetHTTPSecurityHeaders()

            m_globs.MyResponse.ContentType = "application/pkix-cert"
            ' The doubled quotes put literal quote marks around the file name in the header.
            m_globs.MyResponse.AddHeader("Content-Disposition", $"attachment; filename=""{strFileNameWithoutExtension}.cer""")

            ' Send the certificate file
            m_globs.MyResponse.BinaryWrite(certBytes)

            m_globs.objDebug.Log(DebugLevels.Level60_VariableDetail, $"DownloadCert: Wrote {certBytes.Length} bytes for filename '{strFileNameWithoutExtension}.cer'")
        Catch ex As SILException
            ' Indicate that there was an error
            m_globs.MyResponse.StatusCode = 403
            ' Only SILException is caught here; any other exception leaves Main once the Finally
            ' block has run.
            m_globs.MyResponse.StatusDescription = ex.Message

        Finally
            ' This runs on success and on error alike.
            m_globs.CleanupVariables()
        End Try
    End Sub

End Class

Public Class SILDownloadReport
    ''' <summary>
    ''' A value of 0 means success. Every failure path sets a nonzero code and a description, and
    ''' the caller reads them after Main returns.
    ''' </summary>
    Public ErrorCode As Integer = 0
    Public ErrorDescription As String
    Public OutputFormat As ReportOutputFormats?
    Public ReportContent As String
    ''' <summary>
    ''' This is set either from Arg02 or by ReportRun, and it is only exposed through
    ''' GetCleanedReportFilename.
    ''' </summary>
    Private ReportFilename As String

    Public Function GetCleanedReportFilename(ByRef siGlobs As SILGlobals) As String
        ' The stored name goes through CRLFClean before the caller uses it.
        Return siGlobs.objUtility.CRLFClean(ReportFilename, True)
    End Function

    ''' <summary>
    ''' Because siGlobs is ByRef and is replaced below, the caller's variable points at the new
    ''' instance afterwards, which GetCleanedReportFilename then needs.
    ''' </summary>
    Public Sub Main(ByRef siGlobs As SILGlobals,
                    ByRef parmRequest As Web.HttpRequest,
                    ByRef parmResponse As Web.HttpResponse,
                    ByRef parmSession As Web.SessionState.HttpSessionState,
                    ByRef parmApplicationState As Web.HttpApplicationState,
                    ByRef parmPage As UI.Page)

        Dim strUN As String = String.Empty
        Dim browserType As String = String.Empty
        Dim browserVersion As String = String.Empty
        Dim browserPlatform As String = String.Empty
        Dim browserExtra As String = String.Empty

        ' Used for displaying errors in the debug log when debug is turned on.
        Dim myName As String = "SILDownloadReport:Main:"
        Dim msg As String

        ' The unavoidable boilerplate here
        siGlobs = New SILGlobals()
        siGlobs.InitGlobals(parmRequest, parmResponse, parmSession, parmApplicationState)
        siGlobs.objDebug.Log(DebugLevels.Level50_ProcessDiagnostic,
                             "------------- DownloadReport.aspx starting -------------")
        siGlobs.InitVariables(True)
        siGlobs.GetIncomingVariables(False)

        ' Get the user object
        strUN = siGlobs.objSession.GetValue("MyUsername")

        Dim anonymousInstId As Integer

        ' With no session user, the long-term cookie chooses the institution to act in. A missing
        ' or non-numeric cookie leaves the value at 0. The empty username still fails the check
        ' below with code 2050.
        If strUN = "" Then
            Try
                anonymousInstId = Convert.ToInt32(siGlobs.MyRequest.Cookies("siLockLongTermInstID").Value)
            Catch
            End Try

            siGlobs.objUser.ActAsAnonymousInInst(anonymousInstId)
        End If

        siGlobs.objUtility.DetectBrowser(siGlobs.MyRequest.ServerVariables("HTTP_USER_AGENT"), browserType, browserVersion, browserPlatform, browserExtra, False)

        ' OK, we're in business, try to fill in the user info
        msg = myName & "Filling In User Object for Username '" & strUN & "':"
        ' A username of only spaces skips the anonymous setup above but fails here, so it gets
        ' message 42001.
        If Trim(strUN) <> "" Then
            If siGlobs.objUser.fillInfo(strUN, False, "", False) = SILError.e_NoError Then
                siGlobs.objDebug.Log(DebugLevels.Level60_VariableDetail, msg & "OK: Username:" & siGlobs.objUser.Username & " InstID:" & CType(siGlobs.objUser, SILUser).InstID)

                ' Make sure the user is allowed to access this report (access is limited to admin or higher)
                If Not CType(siGlobs.objUser, SILUser).IsOrgAdminOrHigher() Then
                    ' This failure uses fixed text, not a GetMsg lookup.
                    ErrorCode = 2020
                    ErrorDescription = "You are not allowed to view or run reports."
                End If
            Else
                ErrorDescription = siGlobs.objI11N.GetMsg(42000)
                ErrorCode = 2050
                siGlobs.objDebug.Log(DebugLevels.Level20_VerboseErrormessages, msg & "ERROR: " & ErrorDescription)
            End If
        Else
            ErrorDescription = siGlobs.objI11N.GetMsg(42001)
            ErrorCode = 2050
        End If

        ' Now we should be known, so we can get things out of the global object and deal with them
        If ErrorCode = 0 Then
            ' The token computed on the server must exactly equal the incoming one, or nothing is
            ' run.
            If siGlobs.objUtility.GetCT() <> siGlobs.CsrfTokenIncoming Then
                siGlobs.objDebug.Log(DebugLevels.Level50_ProcessDiagnostic, msg & "Invalid CsrfToken value; will not run the transaction.")
                ErrorDescription = siGlobs.objI11N.GetMsg(20271)
                ErrorCode = 2050
            Else
                Select Case siGlobs.Transaction
                    ' The "reportexport" transaction always produces XML. Every other transaction
                    ' value runs a report.
                    Case "reportexport"
                        OutputFormat = ReportOutputFormats.Xml
                        ReportContent = siGlobs.objEngine.reportEngine.ReportMakeExport(siGlobs.Arg01)
                        ReportFilename = siGlobs.Arg02

                        ' Arg02 can name the download, but an empty value falls back to
                        ' ReportExport.xml.
                        If ReportFilename = "" Then
                            ReportFilename = "ReportExport.xml"
                        End If

                        ' Empty content counts as failure, and the engine's error code and
                        ' description are copied.
                        If ReportContent = "" Then
                            ErrorCode = siGlobs.objEngine.ErrorCode
                            ErrorDescription = siGlobs.objEngine.ErrorDescription
                        End If

                    Case Else
                        ' orgId starts at 0 when it is passed to ReportRun below.
                        Dim orgId As Integer
                        Dim reportId As Integer

                        ' An empty or non-numeric Arg01 leaves the ID at 0, so the engine reports
                        ' the failure below.
                        Integer.TryParse(siGlobs.Arg01, reportId)

                        ' OutputFormat and ReportFilename are passed as they currently are, and
                        ' ContentType and GetCleanedReportFilename read them afterwards.
                        ReportContent = siGlobs.objEngine.reportEngine.ReportRun(
                            reportId,
                            OutputFormat,
                            String.Empty,
                            ReportFilename,
                            orgId,
                            String.Empty,
                            True,
                            False,
                            "",
                            Nothing,
                            -1,
                            -1,
                            "",
                            False,
                            Nothing)

                        If ReportContent = "" Then
                            ErrorCode = siGlobs.objEngine.ErrorCode
                            ErrorDescription = siGlobs.objEngine.ErrorDescription
                        End If
                End Select
            End If
        End If

        ' Every branch reaches this line, because errors are stored in fields rather than thrown.
        siGlobs.CleanupVariables()
    End Sub

    Public Function ContentType() As String
        ' OutputFormat is nullable, so when it is Nothing every comparison is false and the result
        ' is text/plain.
        If OutputFormat = ReportOutputFormats.Csv Then
            ContentType = "text/csv"
        ElseIf OutputFormat = ReportOutputFormats.Xml Then
            ContentType = "text/xml"
        ElseIf OutputFormat = ReportOutputFormats.HTMLNAKED OrElse OutputFormat = CType(3, ReportOutputFormats) Then
            ContentType = "text/html"
        Else
            ContentType = "text/plain"
        End If
    End Function
End Class
