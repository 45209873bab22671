' Serves the guest access page. It checks a guest's package access code and validation code, keeps
' the guest's session up to date, runs the posted transaction and renders the page through XSL
' templates. GetHTML drives each request: it builds the shared SILGlobals, settles any existing
' session and validates the codes, then either redirects to human.aspx or picks a form name in
' m_nextform. It then calls PerformAction, DisplayFreshData, MakeHeader and MakePageHTML in that
' order, because each one reads fields the one before it set. Finally it writes cookies and saves
' the package info back to the session.
Imports System.Web
Imports System.Web.SessionState
Imports System.Text.RegularExpressions
Imports System.Xml
Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.DMZ.ClassLib.Dto
Imports ValvoVex.DMZ.Crosscutting
Imports ValvoVex.DMZ.Crosscutting.Contracts
Imports ValvoVex.DMZ.Crosscutting.Features
Imports ValvoVex.DMZ.Application.Contracts.Packages
Imports ValvoVex.DMZ.Application.Contracts.Users.Enum
Imports ValvoVex.DMZ.WebApi
Imports ValvoVex.DMZ.WebApp.Features

''' <summary>
''' One instance holds the state of one request. GetHTML fills the fields below, the page builders
''' read them, and only ClearVariables resets some of them.
''' </summary>
Public Class SILGuestAccess
  ''' <summary>
  ''' Request context created anew in every GetHTML call. Every other method goes through it, so
  ''' none of them may run before GetHTML has initialized it.
  ''' </summary>
  Private siGlobs As SILGlobals = Nothing
  ''' <summary>
  ''' Handed to SILGlobals as its session, and used on its own to issue a new session ID after a
  ''' successful guest sign-on.
  ''' </summary>
  Private httpSession As SILHttpSessionWrapper
  ''' <summary>
  ''' True once an existing guest session is confirmed for the package. It lets a later request skip
  ''' code validation, and together with m_sessioninstid it turns on guest mode in MakeHeader.
  ''' </summary>
  Private m_foundactivesession As Boolean = False
  ''' <summary>
  ''' True when the confirmed session belongs to a self-provisioned guest, whose package info was
  ''' loaded from the access code into m_temppkginfo instead of from the session.
  ''' </summary>
  Private m_sessionfromdb As Boolean = False
  ''' <summary>
  ''' OrgID at the moment the guest session was confirmed; MakeHeader compares it with the current
  ''' OrgID.
  ''' </summary>
  Private m_sessioninstid As String = String.Empty
  ''' <summary>
  ''' The access code this page works with, taken from Arg06 (or Arg02) rather than from m_pkginfo.
  ''' When it is empty, the access-code prompt is shown.
  ''' </summary>
  Private m_accesscode As String = String.Empty
  ''' <summary>
  ''' The validation code accepted in this request. When it is empty, the code is not yet verified,
  ''' which leads to the password prompt or to the redirect.
  ''' </summary>
  Private m_validationcode As String = String.Empty
  ''' <summary>
  ''' Restored from the session at the start of GetHTML and saved back to it at the end, so it is
  ''' the package info that persists between requests.
  ''' </summary>
  Private m_pkginfo As SILGuestPackageInfo
  ''' <summary>
  ''' Scratch copy for a lookup by another access code. It is copied into m_pkginfo only after the
  ''' lookup and the host check pass.
  ''' </summary>
  Private m_temppkginfo As SILGuestPackageInfo
  ''' <summary>
  ''' Set only after a successful send. The self-provision done page reports it as PackageSent.
  ''' </summary>
  Private m_pkgsent As Boolean = False
  ''' <summary>
  ''' When set, DisplayFreshData ignores m_nextform and shows only the self-provision done page.
  ''' </summary>
  Private m_gotoselfprovisiondone As Boolean = False
  ''' <summary>
  ''' Chosen in the Finally block of GetHTML. PerformAction and DisplayFreshData may override it
  ''' before content is built.
  ''' </summary>
  Private m_nextform As String = String.Empty
  ''' <summary>
  ''' Set when a reply form is built, so the non-JavaScript compose path strips tags from the quoted
  ''' body.
  ''' </summary>
  Private m_isreply As Boolean = False
  ''' <summary>
  ''' Set by whichever page builder ran last, and appended by GetOnLoadCode. MakePageHTML must
  ''' therefore run after DisplayFreshData.
  ''' </summary>
  Private m_onloadcode As String = String.Empty
  Private m_header As String = String.Empty
  ''' <summary>
  ''' Holds only the most recent SetStatus output, so a later status message replaces an earlier
  ''' one.
  ''' </summary>
  Private m_status As String = String.Empty
  Private m_content As String = String.Empty
  Private _features As IFeatureDiscoveryService

  ''' <summary>
  ''' Returns the full page HTML. The ByRef parameters are only passed on to the globals. Validation
  ''' failures inside the inner Try are thrown and caught on purpose, so that its Finally can still
  ''' choose between a redirect and the next form.
  ''' </summary>
  Public Function GetHTML(ByRef parmRequest As HttpRequest, ByRef parmResponse As HttpResponse, ByRef parmSession As HttpSessionState, ByRef parmApplicationState As HttpApplicationState) As String

    Dim AnonymousLanguage As String = String.Empty
    Dim sPageSource As String = String.Empty

    Try
      ' The feature service and globals are created per call; InitGlobals must receive the request
      ' objects before the variables and XSL path are set.
      _features = New Crosscutting.FeatureDiscoveryService.FeatureDiscoveryService()
      siGlobs = New SILGlobals

      httpSession = New SILHttpSessionWrapper(siGlobs, parmSession)

      siGlobs.InitGlobals(parmRequest, parmResponse, httpSession, parmApplicationState)
      siGlobs.InitVariables(True)
      siGlobs.objUtility.XSLPath = Core.SystemSettings.XSLPathRoot
      'page specific


      siGlobs.objDebug.Log(LogEventSeverity.Minor, "---------------------- guestaccess.aspx starting ------------------------")
      ' The session ID is logged only at Detailed severity.
      siGlobs.objDebug.Log(LogEventSeverity.Detailed, "Session ID: " & siGlobs.objSession.SessionId)

      ' A session with permission at or above User belongs to a registered user. It is cleared so
      ' the guest page never runs with those rights. A non-numeric value makes Integer.Parse
      ' throw, and the outer Catch turns that into the exception page.
      If siGlobs.objSession.GetValue("MyPermission") <> String.Empty Then
        If Integer.Parse(siGlobs.objSession.GetValue("MyPermission")) >= UserPermissionType.User Then
          siGlobs.objDebug.Log(LogEventSeverity.Major, "Found existing registered user session; clearing for guest use....")
          siGlobs.objUser.ClearSession()
        End If
      End If

      'Initialize vars
      m_pkginfo = New SILGuestPackageInfo(siGlobs)
      ' Starts empty and is filled only by LoadPackageInfoFromAccessCode below.
      m_temppkginfo = New SILGuestPackageInfo(siGlobs)
      ' Must run before the next line, which reads FromSignon and Arg06.
      siGlobs.GetIncomingVariables(False)



      ' True when arriving from sign-on or when Arg06 is empty. The access code is then taken from
      ' Arg02, and if no validation code is accepted the Finally redirects to human.aspx. For
      ' example, FromSignon false and Arg06 "abc" gives False, so "abc" is used directly and a
      ' failure shows the prompts on this page.
      Dim bAccessCodeInURL As Boolean = (SILUtility.StrToBool(siGlobs.FromSignon) Or (String.IsNullOrEmpty(siGlobs.Arg06)))

      ' Reads what SaveToSession stored at the end of the previous request.
      m_pkginfo.LoadFromSession()

      'Get the inst info and lang
      siGlobs.GetOrgID(m_pkginfo.InstID)

      ' Use guest's lang preference from email link because the package might
      ' have changed since we last looked at it (and it may no longer have the
      ' HttpLang property.)
      ' IMPORTANT: Set language before calling ReadRegistryHuman().
      AnonymousLanguage = siGlobs.GetLangCode()
      ' The language is changed only when the request carries one; otherwise the default from the
      ' globals stays.
      If Not String.IsNullOrWhiteSpace(AnonymousLanguage) Then
        siGlobs.objI11N.SetLang(AnonymousLanguage)
      End If


      ' The two feature flags are read here and passed in when the registry settings are loaded.
      siGlobs.ReadRegistryHuman(_features.IsFeatureEnabled(ReactFileUploaderFeature.Name), _features.IsFeatureEnabled(MultipleDownloadAsZipFeature.Name))

      ' Keeps the original Arg06 when Arg02 replaces it, so the redirect can pass it on for
      ' msgpassword.
      Dim TempArg06 As String = String.Empty

      Try
        'Find out if we are signed on here
        'This will remove a guest session if our acct name no longer matches

        Dim Usn As String = siGlobs.objSession.GetValue("MyUsername")
        ' Filled by reference in LookupActiveSession. A non-empty org ID marks the
        ' self-provisioned case handled below.
        Dim AnonymousOrgID As String = String.Empty
        Dim AnonymousAccessCode As String = String.Empty

        ' A "Guest" session name with no access code in the restored package info is looked up
        ' with an empty name instead.
        If Usn = "Guest" AndAlso m_pkginfo.AccessCode = String.Empty Then
          Usn = String.Empty
        End If

        ' The returned name decides the branch: "Guest" is checked against its package,
        ' "Anonymous" or empty is kept, and any other name is cleared.
        Usn = siGlobs.objUser.LookupActiveSession(Usn, siGlobs.objSession.SessionId, AnonymousOrgID, AnonymousAccessCode)

        If (Usn = "Guest") Then
          'Current session is for a Guest account.
          ' Now determine if that guest package has since been removed or unpacked.
          If AnonymousOrgID = String.Empty Then
            ' For an ordinary guest, the session-restored package info is trusted. Its codes are
            ' recorded so the check further down can compare them with Arg06.
            m_foundactivesession = True
            m_sessioninstid = siGlobs.OrgID
            m_accesscode = m_pkginfo.AccessCode
            m_validationcode = m_pkginfo.ValidationCode
          Else
            'Current Guest session is for a self-provisioned user
            siGlobs.OrgID = AnonymousOrgID
            ' OrElse skips the lookup when no access code is recorded. Either an empty code or a
            ' failed lookup clears the session, leaving m_foundactivesession False.
            If AnonymousAccessCode = String.Empty OrElse m_temppkginfo.LoadPackageInfoFromAccessCode(AnonymousAccessCode) = False Then
              siGlobs.objUser.ClearSession()
            Else
              ' The package now belongs to another org. OrgID follows it, the scratch info is
              ' discarded and the session cleared, so no active session is found.
              If m_temppkginfo.InstID <> AnonymousOrgID Then
                siGlobs.OrgID = m_temppkginfo.InstID
                m_temppkginfo = New SILGuestPackageInfo(siGlobs)
                siGlobs.objUser.ClearSession()
              Else
                ' Confirmed self-provisioned guest and the package is still intact.
                ' m_temp contains user login info
                m_foundactivesession = True
                ' The self-provisioned package info lives in m_temppkginfo and is copied into
                ' m_pkginfo further down, before the session timer is reset.
                m_sessionfromdb = True
                m_sessioninstid = siGlobs.OrgID
                m_accesscode = m_temppkginfo.AccessCode
                m_validationcode = m_temppkginfo.ValidationCode
              End If
            End If
          End If
        ElseIf Usn <> "Anonymous" AndAlso Usn <> "" Then
          'OK for an Anonymous user to navigate to this page directly
          siGlobs.objDebug.Log(LogEventSeverity.Major, "Found existing registered user session; clearing for guest use....")
          ' Any other named user is signed out of this session before guest use.
          siGlobs.objUser.ClearSession()
        End If

        ' Signoff is checked on both package infos before ClearVariables replaces m_pkginfo.
        ' Afterwards the codes are empty and the Finally redirects to human.aspx. Self-provisioned
        ' guests instead get the done page through m_gotoselfprovisiondone.
        If siGlobs.Transaction.ToLower = "signoff" Then
          If (m_pkginfo.IsSelfProvisioned OrElse m_temppkginfo.IsSelfProvisioned) Then
            m_gotoselfprovisiondone = True
          Else
            SetInfoStatus(siGlobs.objI11N.GetMsg(MsgID.E29000_SIGNOFF_SUCCESS))
          End If
          siGlobs.objUser.RemoveSession()
          ClearVariables()
        End If

        ' Session reuse is skipped for msgpassword, so an explicit password sign-on is always
        ' checked again.
        If m_foundactivesession AndAlso (siGlobs.Transaction.ToLower <> "msgpassword") Then
          ' An empty Arg06, or one equal to the session's code, keeps the session. Exit Try jumps
          ' to the Finally with both codes already set, so the next form is chosen without
          ' checking the codes again.
          If siGlobs.Arg06 = String.Empty OrElse siGlobs.Arg06 = m_accesscode Then
            'We're good, so do nothing and go ahead to the page
            'ok, restore the m_pkginfo if necessary
            If m_sessionfromdb Then
              ' Brings the database-loaded self-provisioned info into m_pkginfo.
              m_pkginfo.CopyFromPackageInfo(m_temppkginfo)
            End If

            'Reset the activity timer
            siGlobs.objUser.ActAsGuestInInst(siGlobs.OrgID, m_pkginfo.EmailAddr, m_sessionfromdb)
            ' Refreshes the stored session so its activity timer restarts.
            siGlobs.objUser.UpdateSession()
            Exit Try
          End If
        End If

        'Reset user to anonymous
        siGlobs.objUser.ActAsAnonymousInInst(siGlobs.OrgID)

        ' From here on the request runs as anonymous. A guest identity is granted again only after
        ' a validation code is accepted below.
        siGlobs.objSession.SetValue("MyUsername", "Anonymous")

        ' Store the Arg06 code into a temporary variable as the Arg06 is later overwritten with the accessCode.
        ' <bug 26525>
        If bAccessCodeInURL Then
          ' When bAccessCodeInURL is set, Arg02 carries the access code and replaces Arg06.
          TempArg06 = siGlobs.Arg06
          siGlobs.Arg06 = siGlobs.Arg02
        End If
        ' </bug 26525>

        'Get access code
        m_accesscode = siGlobs.Arg06
        ' These exceptions are control flow. The Catch logs the message, and the Finally shows the
        ' access-code prompt because m_accesscode is empty.
        If (m_accesscode = String.Empty) Then
          Throw New Exception("No access code specified")
        End If

        'Get package info based on access code
        If (m_accesscode <> m_pkginfo.AccessCode) Then
          'Access code is different, so look up the package info based on the new access code, and put it in m_temppkginfo
          If (m_temppkginfo.LoadPackageInfoFromAccessCode(m_accesscode) = False) Then
            ' On an unknown code, the warning is set, the code is cleared, the attempt is audited
            ' and counted as a failed access, and the thrown exception ends validation.
            SetWarningStatus(siGlobs.objI11N.GetMsg(MsgID.E29001_INVALID_PKG_ACCESS_CODE))
            m_accesscode = String.Empty
            siGlobs.objEngine.LogAuditLong(Core.AuditLogActions.Security.GuestPackageAuthentication, siGlobs.OrgID, "Anonymous", "", "", "", "", "", "", siGlobs.objUser.IPAddress, AuditLogMessages.E2025_Invalid_Package_Access_Code, "", "", "", "", "Invalid package access code.", "", "", "", 0, "", "", "", "")
            siGlobs.objUser.LogAccessFail("Anonymous", siGlobs.OrgID, siGlobs.objUser.IPAddress)
            Throw New Exception("Invalid package access code")
          End If

          'got m_temppkginfo okay
          If (m_temppkginfo.InstID <> siGlobs.OrgID) Then
            ' The request moves to the package's org and acts as anonymous there before the host
            ' check, so the check runs in that org's context.
            siGlobs.OrgID = m_temppkginfo.InstID
            siGlobs.objUser.ActAsAnonymousInInst(siGlobs.OrgID)
          End If

          ' Any failure clears m_accesscode, so the Finally falls back to the access-code prompt.
          If (CheckIfAllowedAtHost() = False) Then
            SetWarningStatus(siGlobs.objI11N.GetMsg(MsgID.E29001_INVALID_PKG_ACCESS_CODE))
            m_accesscode = String.Empty
            siGlobs.objEngine.LogAuditLong(Core.AuditLogActions.Security.GuestPackageAuthentication, siGlobs.OrgID, "Anonymous", "", "", "", "", "", "", siGlobs.objUser.IPAddress, AuditLogMessages.E2976_Not_Allowed_To_Access, "", "", "", "", siGlobs.objUser.ErrorDescription, "", "", "", 0, "", "", "", "")
            siGlobs.objUser.LogAccessFail("Anonymous", siGlobs.OrgID, siGlobs.objUser.IPAddress)
            Throw New Exception("Not allowed to access this host")
          End If

          'ok, we can use the new temppkginfo
          m_pkginfo.CopyFromPackageInfo(m_temppkginfo)

          'm_pkginfo now contains the correct variables
        End If

        ' This check also runs when the code matched the restored package and the lookup block
        ' above was skipped. Here m_accesscode is kept, so a failure leads to the password prompt
        ' or the redirect.
        If (CheckIfAllowedAtHost() = False) Then
          SetWarningStatus(siGlobs.objI11N.GetMsg(MsgID.E29002_NO_SECURE_SSL_CONNECTION))
          siGlobs.objEngine.LogAuditLong(Core.AuditLogActions.Security.GuestPackageAuthentication, siGlobs.OrgID, "Anonymous", "", "", "", "", "", "", siGlobs.objUser.IPAddress, AuditLogMessages.E2976_Not_Allowed_To_Access, "", "", "", "", siGlobs.objUser.ErrorDescription, "", "", "", 0, "", "", "", "")
          siGlobs.objUser.LogAccessFail("Anonymous", siGlobs.OrgID, siGlobs.objUser.IPAddress)
          Throw New Exception("Not allowed to access this host")
        End If

        'Verify validation code
        m_validationcode = String.Empty
        ' Only msgpassword can set a validation code. For other transactions without a confirmed
        ' session it stays empty, so the password prompt or the redirect follows. Three cases are
        ' accepted or refused: Arg07 equals the stored code; Arg07 is empty and a code built from
        ' the access code and Arg01 matches; anything else fails.
        If (siGlobs.Transaction.ToLower = "msgpassword") Then
          'It needs to be set and correct
          m_validationcode = siGlobs.Arg07
          If (m_validationcode = m_pkginfo.ValidationCode) Then
            ' A success is audited under the name "Guest:" followed by the package's email
            ' address.
            siGlobs.objEngine.LogAuditLong(Core.AuditLogActions.Security.GuestPackageAuthentication, siGlobs.OrgID, String.Format("{0}:{1}", "Guest", m_pkginfo.EmailAddr), "", "", m_pkginfo.PkgID, "", "", "", siGlobs.objUser.IPAddress, Core.AuditLogMessages.E0, "", "", "", "", "", "", "", "", 0, "", "", "", "")

          ElseIf (m_validationcode = String.Empty) Then
            'Could be a oneclickaccess link
            If (siGlobs.objEngine.msgEngine.MsgMakeGuestFileValidationCode(m_accesscode, siGlobs.Arg01) <> m_pkginfo.ValidationCode) Then
              'Nope
              SetWarningStatus(siGlobs.objI11N.GetMsg(MsgID.E29002_NO_SECURE_SSL_CONNECTION))
              siGlobs.objEngine.LogAuditLong(Core.AuditLogActions.Security.GuestPackageAuthentication, siGlobs.OrgID, "Anonymous", "", "", m_pkginfo.PkgID, "", "", "", siGlobs.objUser.IPAddress, AuditLogMessages.E2025_Invalid_Package_Access_Code, "", "", "", "", "Incorrect password.", "", "", "", 0, "", "", "", "")
              siGlobs.objUser.LogAccessFail("Anonymous", siGlobs.OrgID, siGlobs.objUser.IPAddress)
              Throw New Exception("Incorrect password")
            Else
              'Ok, I guess it is a validation code

              'Save this value for later
              m_validationcode = m_pkginfo.ValidationCode
              siGlobs.objEngine.LogAuditLong(Core.AuditLogActions.Security.GuestPackageAuthentication, siGlobs.OrgID, String.Format("{0}:{1}", "Guest", m_pkginfo.EmailAddr), "", "", m_pkginfo.PkgID, "", "", "", siGlobs.objUser.IPAddress, Core.AuditLogMessages.E0, "", "", "", "", "", "", "", "", 0, "", "", "", "")
            End If
          Else
            'Bad password
            m_validationcode = String.Empty

            SetWarningStatus(siGlobs.objI11N.GetMsg(MsgID.E29002_NO_SECURE_SSL_CONNECTION))
            siGlobs.objEngine.LogAuditLong(Core.AuditLogActions.Security.GuestPackageAuthentication, siGlobs.OrgID, "Anonymous", "", "", m_pkginfo.PkgID, "", "", "", siGlobs.objUser.IPAddress, AuditLogMessages.E2025_Invalid_Package_Access_Code, "", "", "", "", "Incorrect validation code.", "", "", "", 0, "", "", "", "")
            siGlobs.objUser.LogAccessFail("Anonymous", siGlobs.OrgID, siGlobs.objUser.IPAddress)
            Throw New Exception("Incorrect validation code")
          End If

          ' <bug 26143>
          If m_foundactivesession Then
            'Delete current guest session.
            siGlobs.objUser.ClearSession()
          End If
          ' </bug 26143>

          'Sign on as guest (create a session)
          siGlobs.objUser.ActAsGuestInInst(siGlobs.OrgID, m_pkginfo.EmailAddr, True)
          ' Reached only after a validation code was accepted. The new session records the access
          ' code.
          siGlobs.objUser.InsertSession(0, "", m_accesscode, Nothing)

          ' A failure to issue a new session ID is only logged; the request continues with the old
          ' ID.
          If (httpSession.ReIssueNewSessionID() = False) Then
            siGlobs.objDebug.Log(LogEventSeverity.Major, "GuestAccess: failed to re-issue new session ID upon successful signon. Using old session ID instead.")
          End If
        End If


      Catch ex As Exception

        ' Every validation failure above ends here. The user-facing warning was already set by
        ' SetWarningStatus, and this only logs the message.
        siGlobs.objDebug.Log(LogEventSeverity.Normal, "SILGuestAccess.GetHTML: " & ex.Message)

      Finally
        'Either pass control to human.aspx, or decide which form this page shows next.

        If (((bAccessCodeInURL) AndAlso (m_validationcode = String.Empty)) OrElse (siGlobs.Transaction.ToLower = "signoff")) Then
          Dim val As String = siGlobs.MyRequest.ServerVariables.Get("PATH_INFO")
          ' String.Replace is case-sensitive, so only that exact spelling of the page name is
          ' swapped.
          val = val.Replace("guestaccess.aspx", "human.aspx")
          'Add org ID
          val &= "?OrgID=" & siGlobs.OrgID
          val &= "&Language=" & siGlobs.objI11N.GetLang
          If Not (siGlobs.LoginName = String.Empty) Then
            ' Only the user name is URL-encoded; Arg12 and Arg06 are appended exactly as they are.
            val &= "&Username=" & HttpUtility.UrlEncode(siGlobs.LoginName)
          End If
          'preserve Arg12 so human page can decide what to do
          If Not (siGlobs.Arg12 = String.Empty) Then
            val &= "&Arg12=" & siGlobs.Arg12
          End If
          ' <bug 26525>
          If ((siGlobs.Transaction.ToLower = "msgpassword") AndAlso (TempArg06 <> String.Empty)) Then
            val &= "&Arg06=" & TempArg06
          End If
          ' </bug 26525>

          siGlobs.objDebug.Log(LogEventSeverity.Normal, "GuestAccess_GetHTML: Redirecting to human.aspx, the common sign-on page: " & val)

          ' Cleanup runs before Redirect because Redirect ends the response with a
          ' ThreadAbortException, which the outer Catch handles.
          siGlobs.CleanupVariables()

          siGlobs.MyResponse.Redirect(val)
        Else
          'we'll show a login screen here
          If m_accesscode = String.Empty Then
            m_nextform = "promptaccesscode"
          ElseIf m_validationcode = String.Empty Then
            m_nextform = "promptpassword"
          ElseIf (siGlobs.Arg12 = String.Empty) OrElse (siGlobs.Arg12 = "message") Then
            m_nextform = "pkgview"
          Else
            m_nextform = siGlobs.Arg12
          End If


        End If
        siGlobs.objDebug.Log(LogEventSeverity.Detailed, "SILGuestAccess.GetHTML: Input access code: " & m_accesscode)
        ' The validation code itself is never written to the log.
        siGlobs.objDebug.Log(LogEventSeverity.Detailed, "SILGuestAccess.GetHTML: Input validation code: " & IIf(m_validationcode = String.Empty, String.Empty, "(suppressed)"))
        siGlobs.objDebug.Log(LogEventSeverity.Detailed, "SILGuestAccess.GetHTML: Nextform: " & m_nextform)

      End Try


      'run the action here
      PerformAction()

      'get the latest data
      DisplayFreshData()

      'make the header
      MakeHeader()

      'draw the page
      sPageSource = MakePageHTML()

    Catch ex As Threading.ThreadAbortException
      'do nothing
      siGlobs.CleanupVariables()

    Catch ex As Exception

      ' Any other failure is logged and replaced by an exception page. If building that page also
      ' fails, a fixed text is returned and the cookie and session steps below are skipped.
      siGlobs.objDebug.LogException("SILGuestAccess.GetHTML", ex)
      Try
        sPageSource = siGlobs.objUtility.MakeExceptionPage(ex, "")
      Catch ex2 As Exception
        siGlobs.objDebug.Log(LogEventSeverity.Critical, "SILGuestAccess: Caught exception attempting to generate an error report")
        siGlobs.objDebug.LogException("SILGuestAccess.GetHTML", ex2)

        Return "A serious error occurred while trying to generate an error report. Please contact technical support for assistance."
      End Try

    End Try
    ' A non-zero OrgID is stored in a long-term cookie with the same lifetime as the language
    ' cookie.
    If siGlobs.OrgID <> 0 Then
      siGlobs.objDebug.Log(LogEventSeverity.Detailed, "Setting long-term COOKIE to hold Inst #" & siGlobs.OrgID)
      siGlobs.MyResponse.Cookies("siLockLongTermInstID").Value = siGlobs.OrgID
      siGlobs.MyResponse.Cookies("siLockLongTermInstID").Expires = siGlobs.objUtility.MakeCookieExpireDate(siGlobs.LongTermCookieDuration)
    End If

    siGlobs.objDebug.Log(LogEventSeverity.Detailed, "Setting COOKIE MIDMZLang to " & siGlobs.objI11N.GetLang())
    siGlobs.MyResponse.Cookies("MIDMZLang").Value = siGlobs.objI11N.GetLang()
    siGlobs.MyResponse.Cookies("MIDMZLang").Expires = siGlobs.objUtility.MakeCookieExpireDate(siGlobs.LongTermCookieDuration)

    ' These test cookies are reset to "0" on every response.
    siGlobs.MyResponse.Cookies("JavascriptTest").Value = "0"
    siGlobs.MyResponse.Cookies("DesignModeTest").Value = "0"
    siGlobs.MyResponse.Cookies("NoWiz").Value = CStr(siGlobs.NoWiz)

    'this allows browser to figure out if wiz activex needs to be refreshed
    If (siGlobs.objSession.GetValue("WizVerCookieSent") = "") Then
      Const WizVersionList As String = "3.1.5.0#4BD31B20-D5CB-45c6-94B5-EA50678F0A48#3.1.5|3.1.7.0#BAACAF97-A065-46f0-BB6F-C8EDD4C00761#3.1.7|3.2.0.0#CF71EA6C-6ABF-4bb7-B140-BBB26F9BD65D#3.2.0|3.3.0.0#CD72F011-CDD1-4c44-86D4-37E97CCED9BC#3.3.0|3.3.1.0#FB5FF2C3-B7EB-4394-804A-F5820554B59A#3.3.1|3.4.0.0#A81DF11E-14EB-48f6-B7CF-8D06AB608DE3#3.4.0|3.4.2.0#C5C02C87-534E-4bcd-A007-54975CF8BBAF#3.4.2|4.0.0.0#9D27C3FA-6662-4d29-99FB-A58A405FD584#4.0.0|4.5.0.0#03DED275-9DA6-450e-8A34-26684B2DDC78#4.5.0|5.0.0.0#02E58850-DBD8-40d9-8897-1F9F9471023C#5.0.0|5.1.0.0#DC811A54-8FE7-4653-9DB6-49CEABCE705A#5.1.0|5.5.0.0#0E409091-0585-415e-88B9-820BDC57094C#5.5.0|6.0.0.0#9C5FFF8F-0FE6-47ac-A0E6-85EF424F9D32#6.0.0|6.5.0.0#F589CCFE-5DCE-4009-844F-61433375F69B#6.5.0|7.0.0.0#B25AB9F1-B8A2-4072-8964-00C7EDF99750#7.0.0|7.1.0.0#CE335477-C2B3-4b59-8305-5D9A77D1F133#7.1.0|7.1.1.0#F88513AE-2CEB-4f9a-A863-CDC9913E3308#7.1.1|7.5.0.0#B2BF7972-1410-4501-8D5E-E42445D6D6E5#7.5.0|7.5.1.0#AFD262A2-9495-44de-B08A-D721B0D0D767#7.5.1|8.0.0.0#53A13770-347C-46e5-8C8E-54F514346BED#8.0.0|8.1.0.0#32E1ADD2-BE60-450e-9DF3-7CAAD1291A26#8.1.0|8.2.0.0#D5E8967C-C451-406e-AA2F-62DB81D47CF9#8.2.0|8.3.0.0#49B0CB30-31EB-4907-8312-4EA4B02DB4E1#8.3.0|9.0.0.0#72DBA6B5-BDCD-4622-959B-9C9BD959C764#9.0.0|9.5.0.0#58804433-7A99-4f6c-A95A-38D721B7E57D#9.5.0|9.6.0.0#5C6BA75D-7888-4F07-BAB1-080C59F88D11#9.6.0|10.0.0.0#7DF2666E-F78E-4905-8368-199D92FB014F#10.0.0|10.1.0.0#dcb786c7-4210-43d1-8944-55a2dcf9c3dc#10.1.0"
      Dim wizvercookie As String = siGlobs.objUtility.GetMinWizVersionNumeric(siGlobs.MinWizVersion, WizVersionList) & ("^" & WizVersionList)
      siGlobs.MyResponse.Cookies("WizardVersions").Value = wizvercookie
      siGlobs.objSession.SetValue("WizVerCookieSent", "1")
    End If

    'New cookie for expiration date used in javascript
    siGlobs.MyResponse.Cookies("LongTermCookieExpireDate").Value = siGlobs.objUtility.FormatDateForJS(siGlobs.objUtility.MakeCookieExpireDate(siGlobs.LongTermCookieDuration))

    ' Persists m_pkginfo for the next request's LoadFromSession. After signoff this stores the
    ' empty info set by ClearVariables.
    m_pkginfo.SaveToSession()
    siGlobs.CleanupVariables()
    siGlobs.SetHTTPToNoCaching()
    siGlobs.SetHTTPSecurityHeaders()

    ' The bytes C2 A0 are the UTF-8 form of U+00A0, the no-break space. Every such character in
    ' the page is written out as the &nbsp; entity.
    Return sPageSource.Replace(System.Text.Encoding.UTF8.GetString(New Byte() {&HC2, &HA0}), "&nbsp;")

  End Function

  ' <Jira: Issue 18650>
  Private Sub SetStatus(ByVal statustype As String,
                        ByVal msg As String)
    ' Wraps severity and message (the message in CDATA) in a root element and renders it through
    ' status25.xsl. Each call overwrites m_status.
    Dim i As String
    i = SILUtility.MakeTag("root",
                           SILUtility.MakeTag("Severity", statustype),
                           SILUtility.MakeCDataTag("Message", msg))
    m_status = siGlobs.objUtility.XMerge(i, "status25.xsl")
  End Sub

  Private Sub SetInfoStatus(ByVal msg As String)
    SetStatus("Info", msg)
  End Sub

  Private Sub SetWarningStatus(ByVal msg As String)
    SetStatus("Warning", msg)
  End Sub
  ' </Jira: Issue 18650>

  Private Function CheckIfAllowedAtHost() As Boolean
    ' Delegates to the user object, which acts in the org set earlier in GetHTML.
    Return siGlobs.objUser.IsGuestAllowedAtHost()
  End Function

  Private Function MakeStandards() As String
    Dim pi As String = siGlobs.MyRequest.ServerVariables.Get("PATH_INFO")
    ' A random number in the Target query string makes each form target URL differ.
    Dim randomnum As String = siGlobs.objCrypt.MakeRandomInt(Int32.MaxValue).ToString()
    Dim basepath As String = SILUtility.GetBasePathFromPathInfo(pi)
    ' The current access and validation codes and the script nonce are handed to every template
    ' that includes these standards.
    Dim retval As String = SILUtility.MakeTag("Target", String.Format("{0}?r={1}", pi, randomnum)) &
                           SILUtility.MakeTag("BasePath", basepath) &
                           SILUtility.MakeTag("Browser", siGlobs.AgentBrand) &
                           SILUtility.MakeTag("BrowserVersion", siGlobs.AgentVersion) &
                           SILUtility.MakeTag("AccessCode", m_accesscode) &
                           SILUtility.MakeTag("ValidationCode", m_validationcode) &
                           SILUtility.MakeTag("ScriptStyleNonce", siGlobs.Nonce) &
                           SILUtility.MakeTag("LocalDoc", Core.RegUtility.GetSILRegValueDef("LocalDoc", "0"))
    Return retval
  End Function

  Private Function MakePassThrough() As String
    Dim retval As String
    ' Wraps the request arguments as XML under a PassThrough element.
    retval = SILUtility.MakeTag("PassThrough", siGlobs.MakeArgumentXML())
    Return retval
  End Function

  Private Function MakeFeatures() As String
    ' All feature flags, serialized as XML for the templates.
    Return _features.GetAllFeaturesXml(Nothing).OuterXml
  End Function


  ''' <summary>
  ''' Runs the posted transaction and may change m_nextform and m_status. It depends on the
  ''' authentication GetHTML did first.
  ''' </summary>
  Private Sub PerformAction()

    'This page uses the variable m_accesscode tied to parm06 on the URL
    '  instead of m_pkginfo.accesscode like most other pages

    'Simple checks
    If siGlobs.Transaction <> "" _
      AndAlso siGlobs.Transaction <> "dummy" _
      AndAlso siGlobs.Transaction <> "msgpassword" _
      AndAlso siGlobs.Transaction <> "signoff" _
      AndAlso siGlobs.objUtility.GetCT <> siGlobs.CsrfTokenIncoming Then

      ' Empty, dummy, msgpassword and signoff run without a token check. These comparisons are
      ' case-sensitive, unlike the ToLower checks below, so for example "MsgPassword" needs a
      ' valid token.
      siGlobs.objDebug.Log(LogEventSeverity.Minor, "Invalid CsrfToken value; will not run the transaction.")
      SetWarningStatus(siGlobs.objI11N.GetMsg(MsgID.E20271_INVALID_CSRF))
      Exit Sub
    End If

    ' Anonymous users may run only the transactions that lead to sign-on. Anything else gets a
    ' warning and cleared arguments, and goes back to the access-code prompt unless the password
    ' prompt was already chosen.
    If DirectCast(siGlobs.objUser, SILUser).IsAnonymous _
      AndAlso siGlobs.Transaction <> "" _
      AndAlso siGlobs.Transaction.ToLower <> "signoff" _
      AndAlso siGlobs.Transaction.ToLower <> "dummy" _
      AndAlso siGlobs.Transaction.ToLower <> "msgpassword" Then

      SetWarningStatus(siGlobs.objI11N.GetMsg(MsgID.W29003_NO_CHANGE_IN_GUEST_ACCESS))
      siGlobs.ClearArguments()
      If (m_nextform.ToLower <> "promptpassword") Then
        'Send them back to enter the access code
        m_nextform = "promptaccesscode"
      End If

      Exit Sub
    End If

    Select Case siGlobs.Transaction.ToLower


      Case "msgpassword"
        'This transaction allows guests to sign on with an access code and password.
        '1. GetHTML() verifies the credentials by the ValidationCode
        '   matching what is stored in the DB.
        '2. If yes, go on to the next page.
        '3. If no, show the login form again with an error message

        siGlobs.Arg01 = String.Empty    'Zero the password arg.  Doesn't matter on this page.

        ' When the wizard start page is due, the intended form is kept in Arg11 and wizinitial is
        ' shown first.
        If siGlobs.objUtility.ShouldSendToWizInitial(True) Then
          siGlobs.Arg11 = m_nextform
          m_nextform = "wizinitial"
        End If

      Case "secmsgreply"
        ' DisplayFreshData builds the reply form from this name.
        m_nextform = "pkgreply"

      Case "secmsgpost"
        'Recipients may also be sent via opt10, with what went wrong in opt11
        Const DELIM As String = ","
        Dim NotSent As String = siGlobs.Opt10

        ' A value longer than one character is appended to Arg09 with commas. Opt11 supplies the
        ' warning text when set; otherwise an info message is shown.
        If NotSent.Length > 1 Then
          siGlobs.Arg09 = SILUtility.DelimitAppend(siGlobs.Arg09, NotSent, DELIM)
          If siGlobs.Opt11 = String.Empty Then
            SetInfoStatus(siGlobs.objI11N.GetMsg(MsgID.I20016_ADDRESS_REMOVED))
          Else
            SetWarningStatus(siGlobs.Opt11)
          End If
        Else
          If siGlobs.Opt11.Length > 0 Then
            SetWarningStatus(siGlobs.Opt11)
          End If
        End If

        siGlobs.objEngine.msgEngine.MsgGetSubjectAndBodyIfNec(siGlobs.Arg01, siGlobs.Arg04, siGlobs.Arg05.ToLower)
        'Clean the body at the server.
        Dim cleanedMsg As CleanedMessage = New CleanedMessage(siGlobs.Arg04, True)
        siGlobs.Arg04 = cleanedMsg.Value
        If (cleanedMsg.IsChanged) Then
          'Message was cleaned. Just signal this to the client
          SetWarningStatus(siGlobs.objI11N.GetMsg(MsgID.W29004_MSGBODY_AUTOCLEANED))
          siGlobs.Arg05 = "edit"
        End If
        Select Case siGlobs.Arg05.ToLower
          Case "edit"
            ' When moving to a wizard page, the draft subject, body and Arg08/Arg09 are kept in
            ' the session, and CheckForArgInSession restores them when compose is shown again.
            ' Exit Sub leaves m_nextform as the Finally set it from Arg12.
            If siGlobs.Arg12.ToLower = "wizchangejava" Or siGlobs.Arg12.ToLower = "wizchangeactivex" Or siGlobs.Arg12.ToLower = "wizchangejs" Then
              siGlobs.objSession.SetValue("MyArgs_Arg01", SILUtility.XHTMLClean(siGlobs.Arg01, True))
              siGlobs.objSession.SetValue("MyArgs_Arg04", siGlobs.Arg04)
              siGlobs.objSession.SetValue("MyArgs_Arg08", siGlobs.Arg08)
              siGlobs.objSession.SetValue("MyArgs_Arg09", siGlobs.Arg09)
              Exit Sub
            Else
              m_nextform = "pkgcompose"
            End If

          Case "removeattch"
            If siGlobs.Opt06 <> String.Empty Then
              ' Removal runs only when Opt06 names an attachment; the compose form is shown again
              ' either way.
              siGlobs.objEngine.msgEngine.MsgRemoveAttachment(siGlobs.Opt06, siGlobs.Arg09)
              SetInfoStatus(siGlobs.objI11N.GetMsg(MsgID.I20013_ATTACHMENT_REMOVED))
            End If
            m_nextform = "pkgcompose"

          Case "send", "sendauto"
            ' <Jira: Issue 20585>
            Dim lClassificationTypeId As Integer = 0
            ' An invalid classification stops the send and returns to compose with a warning.
            If Not ValidateClassificationTypeId(siGlobs.Opt04, lClassificationTypeId) Then
              SetWarningStatus(siGlobs.objI11N.GetMsg(MsgID.W20309_INVALID_CLASSIFICATION_TYPE_SELECTED))
              m_nextform = "pkgcompose"
              Exit Sub
            End If

            ' sendauto is treated exactly like send.
            siGlobs.Arg05 = "send"
            Dim result As String = siGlobs.objEngine.msgEngine.MsgPostForGuest(m_pkginfo, siGlobs.Arg01, cleanedMsg, siGlobs.Arg09, siGlobs.Arg08, siGlobs.Opt19, lClassificationTypeId)
            ' </Jira: Issue 20585>
            'We know its always failure if package ID is "0"

            If result = "0" Then
              SetWarningStatus(siGlobs.objEngine.ErrorDescription)

              'If its error 4405 (file already viewed) just show package view
              If siGlobs.objEngine.ErrorCode = 4405 Then
                m_nextform = "pkgview"
                siGlobs.Arg01 = String.Empty
                siGlobs.Arg04 = String.Empty
                siGlobs.Arg09 = String.Empty

              Else
                m_nextform = "pkgcompose"
              End If
            Else
              m_pkgsent = True

              'When self-provisioned, this is a one-time template for uploading ONE
              'file only.  Once the user uploads the file (sending the message),
              'we invalidate the access code and sign them off.
              If (m_pkginfo.IsSelfProvisioned) Then
                ' The parameterized update marks this access code as viewed, then the guest is
                ' signed off. ClearVariables leaves m_gotoselfprovisiondone set, so the done page
                ' follows.
                siGlobs.objWrap.DoUpdateQuery("UPDATE guestfileaccess SET Viewed=1 WHERE AccessCode=@AccessCode", New Dictionary(Of String, Object) From {{"@AccessCode", m_accesscode}})
                m_gotoselfprovisiondone = True
                siGlobs.objUser.RemoveSession()
                ClearVariables()
              Else
                'Set the next page to be package view, for further upload to this same pkg
                SetInfoStatus(siGlobs.objI11N.GetMsg(MsgID.I20060_PKG_WAS_SENT, result))
                m_nextform = "pkgview"
                siGlobs.Arg01 = String.Empty
                siGlobs.Arg04 = String.Empty
                siGlobs.Arg09 = String.Empty
              End If
            End If

          Case "cancel"
            ' Cancel removes all attachments listed in Arg09 and clears the draft. m_nextform is
            ' left as the Finally chose it.
            siGlobs.objEngine.msgEngine.MsgRemoveAllAttachments(siGlobs.Arg09)

            siGlobs.Arg01 = String.Empty
            siGlobs.Arg04 = String.Empty
            siGlobs.Arg09 = String.Empty

        End Select

      Case Else

    End Select

  End Sub


  ''' <summary>
  ''' Builds m_content for the final form. The self-provision done page comes first, then the
  ''' anonymous restriction, then the self-provisioned redirect, and only then the form switch.
  ''' </summary>
  Private Sub DisplayFreshData()

    If m_gotoselfprovisiondone = True Then
      m_content = MakePageSelfProvisionDone()
      Return
    End If

    ' An anonymous user can see only the two prompt forms; any other form becomes the access-code
    ' prompt with cleared arguments.
    If DirectCast(siGlobs.objUser, SILUser).IsAnonymous Then
      If (m_nextform.ToLower <> "promptaccesscode") AndAlso (m_nextform.ToLower <> "promptpassword") Then
        siGlobs.ClearArguments()
        m_content = MakePagePromptAccessCode()
        Return
      End If
    End If

    'Do not allow self-provisioned guests to see view page.
    If (m_pkginfo.IsSelfProvisioned) Then
      If (m_nextform.ToLower = "pkgview" OrElse m_nextform.ToLower = "pkgreply") Then
        m_nextform = "pkgcompose"
      End If
    End If

    Select Case m_nextform.ToLower
      Case "promptaccesscode"
        m_content = MakePagePromptAccessCode()
      Case "promptpassword"
        m_content = MakePagePromptPassword()
      Case "pkgview"
        m_content = MakePagePackageView()
      Case "pkgreply"
        Dim doc As XmlDocument = siGlobs.objEngine.msgEngine.MsgGetDoc(m_pkginfo.PkgID, False)
        ' Any value other than 2 allows a reply. With 2, a warning is shown along with the package
        ' view.
        If siGlobs.objEngine.msgEngine.MsgGetNoReplyAllFromDoc(doc) <> 2 Then
          siGlobs.Arg01 = SILUtility.XHTMLUnClean(siGlobs.objEngine.msgEngine.MsgGetSubject(m_pkginfo.PkgID))
          siGlobs.Arg04 = siGlobs.objEngine.msgEngine.MsgMakeForwardReplyBody(m_pkginfo.PkgID, siGlobs.objEngine.msgEngine.MsgGetBodyFromDoc(doc))
          siGlobs.Arg08 = m_pkginfo.EmailAddr
          ' The check is case-sensitive, so "Re:" is added only when it is not already the exact
          ' prefix.
          If Not siGlobs.Arg01.StartsWith("Re:") Then
            siGlobs.Arg01 = "Re: " & siGlobs.Arg01
          End If
          m_isreply = True
          m_content = MakePagePackageCompose()
        Else
          SetWarningStatus(siGlobs.objI11N.GetMsg(MsgID.W20269_REPLY_FORBIDDEN))
          m_content = MakePagePackageView()
        End If
      Case "pkgcompose"
        'Check to see if args were passed in via session
        CheckForArgInSession("MyArgs_Arg01")
        CheckForArgInSession("MyArgs_Arg04")
        CheckForArgInSession("MyArgs_Arg08")
        CheckForArgInSession("MyArgs_Arg09")
        siGlobs.Arg01 = SILUtility.XHTMLUnClean(siGlobs.Arg01)
        siGlobs.Arg08 = SILUtility.XHTMLUnClean(siGlobs.Arg08)
        ' With no recipient given, the reply goes to the package's email address.
        If siGlobs.Arg08 = "" Then siGlobs.Arg08 = m_pkginfo.EmailAddr
        'compose a new message
        m_content = MakePagePackageCompose()

      Case "wizinitial"
        ' Each wizard page falls back to the package view when its wizard type is not available.
        If siGlobs.objUtility.WizardAvailableActiveX OrElse siGlobs.objUtility.WizardAvailableJava Then
          m_content = MakePageWizInitial()
        Else
          m_content = MakePagePackageView()
        End If
      Case "wizchangejava"

        If siGlobs.objUtility.WizardAvailableJava Then
          m_content = MakePageWizChangeJava()
        Else
          m_content = MakePagePackageView()
        End If

      Case "wizinstalljava"
        If siGlobs.objUtility.WizardAvailableJava Then
          m_content = MakePageWizInstallJava()
        Else
          m_content = MakePagePackageView()
        End If

      Case "wizchangeactivex"
        If siGlobs.objUtility.WizardAvailableActiveX Then
          m_content = MakePageWizChangeActiveX()
        Else
          m_content = MakePagePackageView()
        End If

      Case "wizinstallactivex"
        ' <bug 25841>
        If siGlobs.objUtility.WizardAvailableActiveX AndAlso SILUtility.IsValidActiveXWizardInfo(siGlobs.Arg04, siGlobs.Arg05) Then
          m_content = MakePageWizInstallActiveX(siGlobs.Arg04, siGlobs.Arg05)
        Else
          m_content = MakePagePackageView()
        End If
        ' </bug 25841>
      Case "wizchangejs"
        If siGlobs.objUtility.WizardAvailableJS Then
          m_content = MakePageWizChangeJS()
        Else
          m_content = MakePagePackageView()
        End If

      Case Else
        SetWarningStatus(siGlobs.objI11N.GetMsg(MsgID.W20270_UNKOWN_XSL))
        m_content = MakePagePackageView()
    End Select
  End Sub

  ''' <summary>
  ''' Guest mode applies to a confirmed session whose user is still anonymous in the same org.
  ''' Permission is raised to Guest only while the identity XML is built, then set back, so later
  ''' code still sees Anonymous.
  ''' </summary>
  Private Sub MakeHeader()
    'Also make the window header here
    Dim bAnonymousGuestMode As Boolean = (m_foundactivesession AndAlso DirectCast(siGlobs.objUser, SILUser).IsAnonymous AndAlso siGlobs.OrgID = m_sessioninstid)
    If (bAnonymousGuestMode) Then
      'Don't allow any function that would allow user to change password or enable self-provisioning access.
      DirectCast(siGlobs.objUser, Application.Contracts.Users.UserDto).Permission = UserPermissionType.Guest
    End If

    Dim h As String
    h = SILUtility.MakeTag("root",
                           MakeStandards,
                           siGlobs.objUser.XMLIdentity(""))

    If (bAnonymousGuestMode) Then
      DirectCast(siGlobs.objUser, Application.Contracts.Users.UserDto).Permission = UserPermissionType.Anonymous
    End If
    ' Stored for MakePageHTML, which embeds it as CDATA.
    m_header = siGlobs.objUtility.XMerge(h, "guestheader.xsl")
  End Sub

  ''' <summary>
  ''' Last step. It embeds header, status and content as CDATA, and the onload script from the
  ''' builder that ran in DisplayFreshData.
  ''' </summary>
  Private Function MakePageHTML() As String
    Dim mainpage As String = SILUtility.MakeTag("root",
                               MakeStandards(),
                               siGlobs.objUser.XMLIdentity(""),
                               SILUtility.MakeTag("LayoutWidth", siGlobs.objUser.InstLayoutWidth),
                               SILUtility.MakeTag("LayoutWidthUnit", siGlobs.objUser.InstLayoutWidthUnit),
                               SILUtility.MakeTag("LayoutAlignment", siGlobs.objUser.InstLayoutAlignment),
                               SILUtility.MakeCDataTag("BodyOnLoadCode", GetOnLoadCode()),
                               SILUtility.MakeCDataTag("Header", m_header),
                               SILUtility.MakeCDataTag("Status", m_status),
                               SILUtility.MakeCDataTag("Content", m_content)
                               )

    Return siGlobs.objUtility.XMerge(mainpage, "guestaccessmain.xsl")
  End Function

  Private Function GetOnLoadCode() As String
    Dim sBodyOnLoadCode As String = String.Empty

    Try
      ' The script joins three parts with ';': the frame check, the pageLoaded flag, and then the
      ' page's own onload code when one is set.
      sBodyOnLoadCode = (SILUtility.DelimitAppend(sBodyOnLoadCode, "if(top!=self)top.location.href=location.href", ";"))
    Catch
      ' do nothing- needed to bypass security error from non-top windows
    End Try
    sBodyOnLoadCode = (SILUtility.DelimitAppend(sBodyOnLoadCode, "try{ pageLoaded=true; } catch(e) {}", ";"))
    If m_onloadcode <> String.Empty Then
      sBodyOnLoadCode = (SILUtility.DelimitAppend(sBodyOnLoadCode, m_onloadcode, ";"))
    End If
    Return sBodyOnLoadCode
  End Function

  ''' <summary>
  ''' Prepares Arg04 for the editor. The body is cleaned here unless the transaction is secmsgpost,
  ''' which cleaned it in PerformAction.
  ''' </summary>
  Private Function MakePagePackageCompose() As String

    'Clean when placing on the page
    If siGlobs.Transaction <> "secmsgpost" Then
      siGlobs.Arg04 = CleanedMessage.GetCleanedValue(siGlobs.Arg04, True)
    End If

    If siGlobs.objUser.JavascriptEnabled Then
      'Partial fix for bug 14971: Use siGlobs.Opt12 to determine if we are
      'coming from WYSIWYG editor, in which case don't replace the newlines with '<br/>'.
      If siGlobs.Opt12 = "1" Then
        siGlobs.objDebug.Log(LogEventSeverity.Detailed, "MakePagePackageCompose: coming from the WYSIWYG editor")
        ' Throw away any extra \n\r sent by the browser
        siGlobs.Arg04 = Replace(siGlobs.Arg04, vbCrLf, " ")
        siGlobs.Arg04 = Replace(siGlobs.Arg04, vbCr, String.Empty)
        siGlobs.Arg04 = Replace(siGlobs.Arg04, vbLf, String.Empty)
      End If

      'Swap in <br/> for \r+\n.  Mark xhtml, server makes it perfect
      siGlobs.Arg04 = Replace(siGlobs.Arg04, vbCrLf, "<br/>")
      siGlobs.Arg04 = Replace(siGlobs.Arg04, vbCr, "<br/>")
      siGlobs.Arg04 = Replace(siGlobs.Arg04, vbLf, "<br/>")

      siGlobs.Arg04 = Replace(siGlobs.Arg04, "'", "\'")
    Else
      'reverse of jscript with slight cleaning
      siGlobs.Arg04 = System.Text.RegularExpressions.Regex.Replace(siGlobs.Arg04, "<br/?>", vbCrLf, RegexOptions.IgnoreCase)
      siGlobs.Arg04 = System.Text.RegularExpressions.Regex.Replace(siGlobs.Arg04, "^\s*<p>", "", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
      siGlobs.Arg04 = System.Text.RegularExpressions.Regex.Replace(siGlobs.Arg04, "</p>", "", RegexOptions.IgnoreCase)
      siGlobs.Arg04 = System.Text.RegularExpressions.Regex.Replace(siGlobs.Arg04, "</?p/?>", vbCrLf & vbCrLf, RegexOptions.IgnoreCase)
      If m_isreply Then
        siGlobs.Arg04 = SILUtility.StripTags(siGlobs.Arg04, "")
      End If
    End If

    Dim sSendInfo As String = String.Empty
    If m_pkginfo.IsSelfProvisioned Then
      sSendInfo = (SILUtility.MakeTag("SelfProvisionEmail", m_pkginfo.EmailAddr) & SILUtility.MakeTag("SelfProvisionRecips", m_pkginfo.SelfProvisionedRecips))
    Else
      sSendInfo = (siGlobs.objEngine.msgEngine.MsgGetMessageInfo(m_pkginfo.PkgID, "", "", True, False))
    End If

    'create new ID for attachments
    If siGlobs.Opt09 = "" OrElse Not IsNumeric(siGlobs.Opt09) Then
      siGlobs.Opt09 = siGlobs.objEngine.fileEngine.FileMakeNewID()
    End If


    Dim attachList As String = siGlobs.objEngine.msgEngine.MsgMakeAttachmentListXML(siGlobs.Arg09, "", siGlobs.Opt09)

    m_onloadcode = "try{ SetObjectHTMLAccount(); } catch(e) {}; try{ SetObjectHTMLAttach(); } catch(e) {}"

    Dim composeinfo As String = SILUtility.MakeTag("root",
                                MakeStandards(),
                                MakeFeatures(),
                                MakePassThrough(),
                                MakeFeatures(),
                                siGlobs.objUser.XMLIdentity(""),
                                sSendInfo,
                                attachList,
                                SILUtility.MakeTag("TempPackageID", siGlobs.Opt09),
                                SILUtility.MakeTag("url", SILUtility.XHTMLClean(siGlobs.MyRequest.ServerVariables.Get("URL"), True)),
                                SILUtility.MakeTag("IsSelfProvisioned", IIf(m_pkginfo.IsSelfProvisioned, "1", "0")),
                                SILUtility.MakeTag("PackageTypeAllowChange", IIf(SILUtility.BitIsSet(siGlobs.objUser.InstPackageFlags, 1), "1", "0")),
                                SILUtility.MakeTag("SecureBody", SILUtility.BoolToStr(SILUtility.BitIsSet(siGlobs.objUser.InstPackageFlags, 0))),
                                siGlobs.objEngine.GetWizardXML(),
                                siGlobs.objEngine.GetJSWizardEnabledXML(),
                                siGlobs.objEngine.GetActiveXWizardEnabledXml(),
                                siGlobs.objEngine.GetWizardStatusXML(False, True),
                                siGlobs.objEngine.orgEngine.GetClassificationTypesXml(-1)
                                )

    Return (siGlobs.objUtility.XMerge(composeinfo, "guestpkgcompose.xsl"))
  End Function


  Private Function MakePagePackageView() As String
    ' Arg11 records the view as the page to return to.
    siGlobs.Arg11 = "pkgview"

    m_onloadcode = "try{ SetObjectHTMLAccount(); } catch(e) {}; try{ SetDownloadAttachmentsDivIfWizard(); } catch(e) {}"

    Dim viewinfo As String = SILUtility.MakeTag("root",
                             MakeStandards,
                             MakeFeatures(),
                             siGlobs.objUser.XMLIdentity(""),
                             siGlobs.objEngine.msgEngine.MsgGetMessageForGuestXml(m_accesscode, True),
                             siGlobs.objEngine.GetWizardXML(),
                             siGlobs.objEngine.GetWizardStatusXML(False, True))
    ' The engine error code is checked after all parts are built. Any non-zero code gives a
    ' warning and empty content.
    If siGlobs.objEngine.ErrorCode = 0 Then
      Return siGlobs.objUtility.XMerge(viewinfo, "guestpkgview.xsl")
    Else
      SetWarningStatus(siGlobs.objEngine.ErrorDescription)
      Return String.Empty
    End If

  End Function

  Private Function MakePagePromptAccessCode() As String
    m_onloadcode = "try{ FirstFieldFocus(); } catch(e) {}"

    ' The prompt needs only the standards and the identity XML.
    Dim codeprompt As String = SILUtility.MakeTag("root", MakeStandards, siGlobs.objUser.XMLIdentity(""))

    Return siGlobs.objUtility.XMerge(codeprompt, "guestpromptaccesscode.xsl")

  End Function

  Private Function MakePagePromptPassword() As String
    ' Self-provisioning does not need msg info.
    Dim sCurrentMsgInfo As String = String.Empty

    ' Non-self-provisioned packages need message info. When it is empty, the engine error is shown
    ' and the access-code prompt is returned instead.
    If Not m_pkginfo.IsSelfProvisioned Then
      sCurrentMsgInfo = siGlobs.objEngine.msgEngine.MsgGetMessageInfo(m_pkginfo.PkgID, "", "", True, False)
      If sCurrentMsgInfo = String.Empty Then
        SetWarningStatus(siGlobs.objEngine.ErrorDescription)
        Return MakePagePromptAccessCode()
      End If
    End If

    m_onloadcode = "try{ FirstFieldFocus(); } catch(e) {}"

    Dim codeprompt As String = SILUtility.MakeTag("root",
                               MakeStandards,
                               siGlobs.objUser.XMLIdentity(""),
                               sCurrentMsgInfo,
                               SILUtility.MakeTag("IsSelfProvisioned", IIf(m_pkginfo.IsSelfProvisioned, "1", "0"))
                               )
    Return siGlobs.objUtility.XMerge(codeprompt, "guestpromptpassword.xsl")

  End Function

  Private Function MakePageSelfProvisionDone() As String

    Dim provisiondoneinfo As String = SILUtility.MakeTag("root",
      MakeStandards(),
      siGlobs.objUser.XMLIdentity(""),
      SILUtility.MakeTag("PackageSent", IIf(m_pkgsent, "1", "0")),
      SILUtility.MakeTag("GuestAccessSelfProvisionType", siGlobs.objUser.InstGuestAccessSelfProvisionType),
      SILUtility.MakeTag("HumanTarget", "human.aspx?r=" & siGlobs.objCrypt.MakeRandomInt(Int32.MaxValue).ToString())
    )

    Return siGlobs.objUtility.XMerge(provisiondoneinfo, "guestselfprovisiondone.xsl")
  End Function

  Private Function MakePageWizInitial() As String
    Dim WizInitialInfo As String = SILUtility.MakeTag("root",
                MakeStandards,
                siGlobs.objUser.XMLIdentity(""),
                siGlobs.objEngine.GetWizardStatusXML(False, True))
    ' Each wizard page below sets its own onload call (this one sets none) and merges the same
    ' wizard status XML into its template.
    Return siGlobs.objUtility.XMerge(WizInitialInfo, "wizinitial3.xsl")
  End Function

  Private Function MakePageWizChangeJava() As String
    m_onloadcode = "try{ SetHTMLWizChangeJava(); } catch(e) {};"
    Dim WizChangeJavaInfo As String = SILUtility.MakeTag("root",
                MakeStandards,
                siGlobs.objUser.XMLIdentity(""),
                siGlobs.objEngine.GetWizardStatusXML(False, True))
    Return siGlobs.objUtility.XMerge(WizChangeJavaInfo, "wizchangejava.xsl")
  End Function

  Private Function MakePageWizInstallJava() As String
    m_onloadcode = "try{ JavaInstallPart1(); } catch(e) {};"
    Dim strWizInstallJavaInfo As String = SILUtility.MakeTag("root",
                MakeStandards,
                siGlobs.objUser.XMLIdentity(""),
                siGlobs.objEngine.GetWizardStatusXML(False, True))
    Return siGlobs.objUtility.XMerge(strWizInstallJavaInfo, "wizinstalljava.xsl")
  End Function

  Private Function MakePageWizChangeActiveX() As String
    m_onloadcode = "try{ SetHTMLWizChangeActiveX(); } catch(e) {};"
    Dim strWizChangeActiveXInfo As String = SILUtility.MakeTag("root",
                MakeStandards,
                siGlobs.objUser.XMLIdentity(""),
                siGlobs.objEngine.GetWizardStatusXML(False, True))
    Return siGlobs.objUtility.XMerge(strWizChangeActiveXInfo, "wizchangeactivex.xsl")
  End Function

  ''' <summary>
  ''' The class ID and object name come from Arg04/Arg05, already checked in DisplayFreshData.
  ''' </summary>
  Private Function MakePageWizInstallActiveX(ByVal WizClassID As String, ByVal WizObjectName As String) As String
    m_onloadcode = "try{ SetHTMLWizInstallActiveX(); } catch(e) {};"
    Dim strWizInstallActiveXInfo As String = SILUtility.MakeTag("root",
                MakeStandards,
                siGlobs.objUser.XMLIdentity(""),
                SILUtility.MakeTag("ObjectClassID", WizClassID),
                SILUtility.MakeTag("ObjectName", WizObjectName),
                siGlobs.objEngine.GetWizardStatusXML(False, True))
    Return siGlobs.objUtility.XMerge(strWizInstallActiveXInfo, "wizinstallactivex.xsl")
  End Function

  Private Function MakePageWizChangeJS() As String
    m_onloadcode = "try{ SetHTMLWizChangeJS(); } catch(e) {};"
    Dim WizChangeJSInfo As String = SILUtility.MakeTag("root",
                MakeStandards,
                siGlobs.objUser.XMLIdentity(""),
                siGlobs.objEngine.GetWizardStatusXML(False, True))
    Return siGlobs.objUtility.XMerge(WizChangeJSInfo, "wizchangejs.xsl")
  End Function

  ''' <summary>
  ''' Resets the session and code fields and replaces m_pkginfo with empty info. m_temppkginfo,
  ''' m_nextform, m_pkgsent and m_gotoselfprovisiondone are left as they are.
  ''' </summary>
  Private Sub ClearVariables()
    m_foundactivesession = False
    m_sessionfromdb = False
    m_sessioninstid = String.Empty
    m_accesscode = String.Empty
    m_validationcode = String.Empty
    m_pkginfo = New SILGuestPackageInfo(siGlobs)
  End Sub

  ''' <summary>
  ''' Copies a non-empty session value into the matching ArgNN and then removes it from the session.
  ''' Empty values and names outside MyArgs_Arg01 to MyArgs_Arg12 are left in the session.
  ''' </summary>
  Private Sub CheckForArgInSession(ByVal ArgName As String)
    If ArgName IsNot Nothing Then
      Dim tlen As Integer
      Dim ArgVal As String

      ArgVal = siGlobs.objSession.GetValue(ArgName)
      If ArgVal IsNot Nothing Then
        tlen = Len(ArgVal)
        If tlen > 0 Then
          'session argument exists; only arg01-12 are processed here
          Select Case ArgName
            Case "MyArgs_Arg01"
              siGlobs.Arg01 = ArgVal
            Case "MyArgs_Arg02"
              siGlobs.Arg02 = ArgVal
            Case "MyArgs_Arg03"
              siGlobs.Arg03 = ArgVal
            Case "MyArgs_Arg04"
              siGlobs.Arg04 = ArgVal
            Case "MyArgs_Arg05"
              siGlobs.Arg05 = ArgVal
            Case "MyArgs_Arg06"
              siGlobs.Arg06 = ArgVal
            Case "MyArgs_Arg07"
              siGlobs.Arg07 = ArgVal
            Case "MyArgs_Arg08"
              siGlobs.Arg08 = ArgVal
            Case "MyArgs_Arg09"
              siGlobs.Arg09 = ArgVal
            Case "MyArgs_Arg10"
              siGlobs.Arg10 = ArgVal
            Case "MyArgs_Arg11"
              siGlobs.Arg11 = ArgVal
            Case "MyArgs_Arg12"
              siGlobs.Arg12 = ArgVal
            Case Else
              Exit Sub
          End Select
          siGlobs.objSession.RemoveValue(ArgName)
        End If

      End If
    End If
  End Sub

  ''' <summary>
  ''' An empty value skips parsing and keeps parsedValue as the caller set it (0 from
  ''' PerformAction). A non-numeric value fails. When the field is required, the ID must be in the
  ''' org's list. Otherwise 0 is accepted and any other ID must be listed. For example, "7" when not
  ''' listed gives False.
  ''' </summary>
  Private Function ValidateClassificationTypeId(ByVal value As String, ByRef parsedValue As Integer) As Boolean
      If Not String.IsNullOrEmpty(value) AndAlso Not Integer.TryParse(value, parsedValue) Then
          Return False
      End If

      Dim availableClassifications = siGlobs.objEngine.orgEngine.GetClassificationTypes()
      Dim isClassificationValid = availableClassifications.Select(Function(item) item.Id).Contains(parsedValue)

      If siGlobs.objEngine.orgEngine.IsClassificationFieldRequired(DirectCast(siGlobs.objUser, SILUser).InstID) Then
          Return isClassificationValid
      End If

      If parsedValue <> 0 And Not isClassificationValid Then
          ' a specified classification must be one of the available ones
          Return False
      End If

      Return True
  End Function

End Class
