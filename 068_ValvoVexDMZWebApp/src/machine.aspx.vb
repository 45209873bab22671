Imports System.Web
Imports System.Xml
Imports ValvoVex.DMZ.ClassLib
Imports System.Web.SessionState
Imports System.Threading
Imports ValvoVex.DMZ.ClassLib.Authentication
Imports ValvoVex.DMZ.ClassLib.Authentication.Federated.SAML
Imports ValvoVex.DMZ.Contracts.Users
Imports ValvoVex.DMZ.Contracts.Users.Permissions
Imports ValvoVex.DMZ.Contracts.Institutions

Imports ValvoVex.DMZ.Contracts
Imports ValvoVex.DMZ.Application.Contracts.Users
Imports ValvoVex.DMZ.Core
Partial Public Class SILMachine

    ''' <summary>
    ''' The order is fixed: identify the transaction, authenticate or resume the session, check the
    ''' certificate key size, check for a forced password change, then build the reply. A reply
    ''' stored in objXMLDoc with bReplyReady set stops later steps from running ProcessXMLRequest.
    ''' The certificate key check still runs and can replace that reply.
    ''' </summary>
    Public Sub MachineMain()

        Dim ThisPage As String

        Dim XMLResult As String = String.Empty

        Dim InterfaceType As Integer

        Dim bReplyReady As Boolean


        Try

            ' Start CPU reading for the timing log line near the end. Wakeup calls are not timed.
            Dim t0 = siGlobs.objSNIUtil.GetProcessCPUSecs()

            '# Force English Locale
            siGlobs.objUtility.SetCultureToEnglish()

            siGlobs.GetIncomingMachineVariables()

            Dim strTransaction As String = LCase(siGlobs.Transaction)

            Select Case strTransaction
                Case "wakeup"  ' transaction=wakeup is a special case used by autorefresh to keep user session alive
                    ' Wakeup only keeps the session alive, so argument variables and saved
                    ' redirect arguments are not loaded.
                    siGlobs.InitVariables(False) ' do not need to init argX variables here
                Case Else
                    siGlobs.InitVariables(True) ' doubly sure Arg05 is empty (sometimes a cookie is stored in this, eg in load balancing)
                    ' This restores arguments saved by SaveArgumentsToSessionForRedirect. That is
                    ' how a request redirected to machinecc.aspx gets back the same arguments.
                    siGlobs.LoadArgumentsFromSessionIfNeeded()
            End Select

            ErrorCode = 0
            ErrorDescription = ""
            siGlobs.AspName = "Machine:"

            ThisPage = CStr(siGlobs.MyRequest.ServerVariables.Get("PATH_INFO"))
            ' Keeps only the file name after the last slash, for example "/app/machine.aspx" gives
            ' "machine.aspx". With no slash, LastIndexOf returns -1 and the whole string is kept.
            Dim thispagetempstr = ThisPage.Substring(ThisPage.LastIndexOf("/") + 1)
            siGlobs.objSession.SetValue("MyCallingPage", thispagetempstr)

            ' Remember user's IP address
            RemoteIP = siGlobs.objUser.IPAddress

            ' make a guess at the user's IP address, since it isn't explitly provided in wakeup/logoff calls from Liveconnect
            siGlobs.objUser.ComputeIpAddress()

            ' Partners sometimes do a machine.asp?transaction=signon to "standard" DMZ, not necessarily expecting a web.config
            If strTransaction = "signon" _
            And siGlobs.InterfaceType = SILSessionStub.DMZ_Interfaces.eFileTransferClient Then siGlobs.objSession.SetValue("MyInstID", String.Empty)
            ' Runs after the MyInstID reset above, so a file transfer client signon does not pick
            ' up the organisation left from an earlier request.
            siGlobs.GetOrgID()

            Dim userLangCode As String = siGlobs.GetLangCode()
            If userLangCode <> String.Empty Then
                siGlobs.objI11N.SetLang(userLangCode)
            End If

            siGlobs.objDebug.Log(60, "MachineMain: DMZInterface=" & siGlobs.InterfaceType)

            '###############
            ' Convert DMZ Web interface value into the 0, 1, 2 series used by the ValvoVex.DMZ WA
            Dim intAccessType As Integer = -1 ' one impossible/invalid value to keep track of unintentionally leaving the value unconfigured in all paths
            ' InterfaceType is 4 for the registration wizard, 3 for the file transfer client and 1
            ' for everything else. Later, 3 becomes 2 for FTP signons. intAccessType stays at -1
            ' unless a branch sets it: 0 for msgsavebody on the web interface, or 2 for a resumed
            ' file transfer client session.
            Select Case siGlobs.InterfaceType
                Case SILSessionStub.DMZ_Interfaces.eRegWiz : InterfaceType = 4
                Case SILSessionStub.DMZ_Interfaces.eFileTransferClient : InterfaceType = 3
                Case Else
                    InterfaceType = 1
                    If strTransaction = "msgsavebody" Then
                        intAccessType = 0
                    End If
            End Select


            '# PreAuth Login of Client?
            If ProcessPreAuthXMLRequest(thispagetempstr, userLangCode) Then
                'FHC-2121: Only want to delete the current session if the user has successfully
                'signed on. It is possible to get to this point if the user has incorrectly entered
                'their org ID, email/username, and password. The user is not logged in so their current
                'DMZ session should not be torn down.
                If String.IsNullOrEmpty(siGlobs.objSession.GetValue("MyUsername")) Then
                    ' The session is dropped only when pre-auth left no username, so a failed
                    ' pre-auth attempt does not tear down a session that was already signed on.
                    siGlobs.objSession.Abandon()
                End If
                bReplyReady = True

            ElseIf Not InterfaceIsAllowed(InterfaceType) Then
                ' Interface refused for this institution. The error reply is built before the
                ' session is abandoned, and nothing after this branch signs the caller on.
                ErrorCode = 2417
                ErrorDescription = siGlobs.objI11N.GetMsg(60039)

                objXMLDoc = MakeXMLReplySkeleton(ErrorCode, ErrorDescription)
                bReplyReady = True
                siGlobs.objSession.Abandon()
            Else
                siGlobs.objDebug.Log(50, "-------------------- " & thispagetempstr & " starting -------------")

                siGlobs.objDebug.Log(60, thispagetempstr & " HTTP request headers:" & vbCrLf & siGlobs.MyRequest.ServerVariables.Get("ALL_RAW"))

                siGlobs.objDebug.Log(60, "SessionID: " & siGlobs.objSession.SessionId)
                siGlobs.objDebug.Log(60, "SessionUsername: " & siGlobs.objSession.GetValue("MyUsername"))

                ' Check for expected value allowed to be sent by remote ip address
                If strTransaction.InList("sshkeycheck", "clientcertcheck", "usercheck", "signonfailure") Then
                    ' These transactions are only allowed from localhost, because they allow checking for valid usernames
                    If Not siGlobs.objUser.IsIPLocal(siGlobs.MyRequest.ServerVariables("REMOTE_ADDR")) Then
                        ' From a local address these transactions skip sign-on and session lookup
                        ' entirely and go on to the certificate key check and ProcessXMLRequest.
                        siGlobs.objDebug.Log(30, "MachineMain: Attempted access by remote address: " & siGlobs.MyRequest.ServerVariables("REMOTE_ADDR"))
                        ErrorCode = 2976
                        ErrorDescription = siGlobs.objI11N.GetMsg(60032)
                        objXMLDoc = MakeXMLReplySkeleton(ErrorCode, ErrorDescription)
                        bReplyReady = True
                    End If
                Else
                    ' Explicit sign-on. Every other transaction goes to the established-session
                    ' branch below.
                    If strTransaction.InList("signon", "samlsignon", "guestsignon") Then

                        ' An FTP signon through the file transfer client interface is
                        ' authenticated as interface type 2, not 3.
                        If InterfaceType = 3 _
                        And siGlobs.Arg01 = "FTP" Then
                            InterfaceType = 2
                        End If

                        Dim isguestsignin As Boolean
                        Dim accesscode As String
                        Dim validpwd As String
                        'Authenticate with ACCESSCODE+PWD
                        isguestsignin = siGlobs.Transaction = "guestsignon"
                        accesscode = String.Empty
                        validpwd = String.Empty
                        ' We pass the access code in Arg01 and the pwd in Arg02
                        If isguestsignin Then
                            accesscode = siGlobs.Arg01
                            validpwd = siGlobs.Arg02
                        Else
                            ' We pass the validation code in Arg06 and the email in the login
                            ' in such case the accesscode is the retrieved from the MsgID defined in Arg06
                            ' and the Password is the access code
                            If siGlobs.Arg06 <> String.Empty _
                                AndAlso SILUtility.isValidEmail(siGlobs.LoginName, False) Then
                                ' An email login name plus a code in Arg06 can turn a normal
                                ' signon into a guest signon. This happens only when the lookup
                                ' returns an access code; if it returns nothing, the request falls
                                ' through to normal credential sign-on.
                                accesscode = siGlobs.objEngine.msgEngine.MsgGetGuestAccessCodeFromEmailMsgID(siGlobs.LoginName, siGlobs.Arg06)
                                If accesscode <> String.Empty Then
                                    isguestsignin = True
                                    validpwd = siGlobs.Password
                                End If
                            End If
                        End If
                        If isguestsignin Then
                            Dim objGuestPackageInfo As SILGuestPackageInfo
                            'Set Transaction to force refresh of SessionInfo_vw on all pages
                            siGlobs.Transaction = "guestsignon"
                            ' The package found by the access code supplies the institution, so
                            ' OrgID from the request is replaced before any guest check.
                            objGuestPackageInfo = New SILGuestPackageInfo(siGlobs)
                            If objGuestPackageInfo.LoadPackageInfoFromAccessCode(accesscode) Then
                                'We begin here to check the accesscode
                                siGlobs.OrgID = objGuestPackageInfo.InstID
                                'Set the THIS to OrgID otherwise the objUser.SignonWithAuthenticator (just below) will fail as the InstID = 0
                                siGlobs.objUser.InstID = siGlobs.OrgID
                                ' synchronize client IP address trust
                                siGlobs.objUser.SetIPAddressIfTrusted(siGlobs.IPAddressExplicitFromUser)
                                ' A refused host and a wrong password both return 2025 with
                                ' message 60047, the same reply as an unknown access code. Only
                                ' the audit log entry says which check failed.
                                If siGlobs.objUser.IsGuestAllowedAtHost() Then
                                    'We check the validity of the password
                                    If siGlobs.objEngine.msgEngine.MsgMakeGuestFileValidationCode(accesscode, validpwd) = objGuestPackageInfo.ValidationCode Then

                                        ' Since the MY variables are loaded, check that the user still has access
                                        siGlobs.objEngine.LogAuditLong(AuditLogActions.Security.GuestPackageAuthentication, siGlobs.OrgID,
                                                           String.Format("{0}:{1}", "Guest", objGuestPackageInfo.EmailAddr), "", "", objGuestPackageInfo.PkgID, "", "", "",
                                                           siGlobs.objUser.IPAddress, 0)
                                        ' The guest identity must be set before InsertSession, so
                                        ' that the session row is written for this guest and
                                        ' institution.
                                        siGlobs.objUser.ActAsGuestInInst(siGlobs.OrgID, objGuestPackageInfo.EmailAddr, True)
                                        siGlobs.objUser.InsertSession(1, "", accesscode, Nothing)
                                        ' Only update the cookie and package info from session after the user is successfully signed on.
                                        objGuestPackageInfo.SaveToSession()

                                    Else  ' password error
                                        siGlobs.objEngine.LogAuditLong(AuditLogActions.Security.GuestPackageAuthentication, siGlobs.OrgID,
                                                               "Anonymous", "", "", objGuestPackageInfo.PkgID, "", "", "",
                                                                siGlobs.objUser.IPAddress, 2025, , , , , "Incorrect password.")
                                        siGlobs.objUser.LogAccessFail("Anonymous", siGlobs.OrgID, siGlobs.objUser.IPAddress)
                                        ' A failed guest attempt is recorded both in the audit log
                                        ' and through LogAccessFail against "Anonymous".
                                        objXMLDoc = MakeXMLReplySkeleton(2025, siGlobs.objI11N.GetMsg(60047))
                                        bReplyReady = True
                                    End If
                                Else
                                    'check failed for guest user
                                    '# check for error
                                    siGlobs.objEngine.LogAuditLong(AuditLogActions.Security.GuestPackageAuthentication, siGlobs.OrgID,
                                                           "Anonymous", "", "", "", "", "", "",
                                                           siGlobs.objUser.IPAddress, 2976, , , , , siGlobs.objUser.ErrorDescription)
                                    siGlobs.objUser.LogAccessFail("Anonymous", siGlobs.OrgID, siGlobs.objUser.IPAddress)
                                    objXMLDoc = MakeXMLReplySkeleton(2025, siGlobs.objI11N.GetMsg(60047))
                                    bReplyReady = True
                                End If
                            Else ' Invalid Access Code
                                siGlobs.objEngine.LogAuditLong(AuditLogActions.Security.GuestPackageAuthentication, siGlobs.OrgID,
                                                               "Anonymous", "", "", "", "", "", "",
                                                               siGlobs.objUser.IPAddress, 2025, , , , , "Invalid package access code.")
                                siGlobs.objUser.LogAccessFail("Anonymous", siGlobs.OrgID, siGlobs.objUser.IPAddress)
                                objXMLDoc = MakeXMLReplySkeleton(2025, siGlobs.objI11N.GetMsg(60047))
                                bReplyReady = True
                            End If
                        Else
                            Dim ssoAuthenticator As IAuthenticator = Nothing
                            ' A password change code takes precedence over SAML. With it set, the
                            ' SAML assertion in Arg01 is never read.
                            If siGlobs.PasswordChangeCode <> "" Then
                                ssoAuthenticator = New PasswordChangeAuthenticator(siGlobs, siGlobs.OrgID, siGlobs.PasswordChangeCode)
                            ElseIf strTransaction = "samlsignon" Then
                                Dim samlAssertion As XmlDocument = Nothing
                                Try
                                    ' Any failure in this block is reported as 2850, "Invalid SAML
                                    ' assertion XML", and sign-on is skipped. That includes a
                                    ' failed decode, a failed organisation lookup from Arg02, and
                                    ' Integer.Parse on a non-numeric OrgID.
                                    samlAssertion = Compression.Xml.InflateXmlDocumentFromBase64String(siGlobs.Arg01)

                                    ' Arg02 can optionally contain the short name of the
                                    ' organisation to sign on to. If Arg02 contains a short name, Arg02
                                    ' will override siGlobs.OrgID (which would otherwise be the parameter
                                    ' contained in siGlobs.Arg05) and we want to sign on to that
                                    ' institution.
                                    If Not String.IsNullOrEmpty(siGlobs.Arg02) Then
                                        ' So for now, set siGlobs.OrgID to equal Arg02
                                        siGlobs.GetOrgID(siGlobs.Arg02)
                                    End If

                                    ' Forces the SILUser object to load its institution settings
                                    siGlobs.objUser.GetInstInfo(Integer.Parse(siGlobs.OrgID), False)

                                    ssoAuthenticator = New SAMLAuthenticator(siGlobs, samlAssertion.DocumentElement, False)
                                Catch ex As Exception
                                    siGlobs.objDebug.Log(30, "Invalid SAML assertion XML in samlsignon transaction")
                                    siGlobs.objDebug.LogException(30, ex)
                                    objXMLDoc = MakeXMLReplySkeleton(2850, "Invalid SAML assertion XML")
                                    bReplyReady = True
                                End Try
                            End If

                            ' At this point bReplyReady can only be true if the SAML block failed.
                            If Not bReplyReady Then

                                Dim bSignedOn As Boolean

                                '# Data access using object
                                If ssoAuthenticator Is Nothing Then
                                    ' Without an authenticator, the login name and password from
                                    ' the request are checked directly. The challenge argument is
                                    ' left at its default here.
                                    bSignedOn = siGlobs.objUser.SignonWithCredentials(siGlobs.LoginName, siGlobs.Password, False, siGlobs.OrgID, "", InterfaceType, intAccessType, , False, False, "")
                                Else
                                    bSignedOn = siGlobs.objUser.SignonWithAuthenticator(ssoAuthenticator, False, siGlobs.OrgID, "", InterfaceType, intAccessType, False, False, False, True)
                                End If

                                If bSignedOn Then
                                    '# No error
                                    siGlobs.objSession.SetValue("MyUsername", siGlobs.objUser.Username)

                                    '#  check if user is forced to change password on first login
                                    '#auth_password_change

                                    If (siGlobs.PasswordChangeCode <> "") Then
                                        ' After a sign-on through a password change code, the flag
                                        ' is written to both the session and the users row.
                                        siGlobs.objUser.MustChangePassword = 1
                                        siGlobs.objSession.SetValue("MyMustChangePassword", "1")
                                        siGlobs.objWrap.DoUpdateQuery("UPDATE users SET MustChangePassword=1 WHERE Username='" & Replace(siGlobs.objUser.Username, "'", "''") & "'")
                                    End If


                                Else

                                    '# check for error
                                    If siGlobs.objUser.ErrorCode = 2415 Then
                                        '# OK, what we really want to know is if we are about to SignonWithClientChecking in
                                        '# which case we should have stayed in machine.asp -- it wasn't sshkeycheck, clientcertcheck, or usercheck.
                                        '# and we didn't go to machinecc.asp because of an Enterprise license.  So we'd end up here with Error_ClientCertRequired.
                                        '# If we detect this, go to machinecc.asp now.
                                        '# Fix for bug 6973
                                        If Not siGlobs.objUtility.CurrentPageChecksClientCert(thispagetempstr) Then
                                            siGlobs.objDebug.Log(60, "MachineMain: Redirecting to machinecc.aspx for client cert check")
                                            siGlobs.objSession.SetValue("MyInstID", siGlobs.OrgID)

                                            siGlobs.SaveArgumentsToSessionForRedirect()
                                            siGlobs.CleanupVariables()
                                            ' Response.Redirect ends the request by throwing
                                            ' ThreadAbortException. No code after this line runs
                                            ' on this path, including the password change code
                                            ' deletion below. The arguments saved just before are
                                            ' reloaded when machinecc.aspx handles the request.
                                            siGlobs.MyResponse.Redirect(ThisPage.Replace("machine.aspx", "machinecc.aspx"))
                                        Else
                                            objXMLDoc = MakeXMLReplySkeleton(siGlobs.objUser.ErrorCode, siGlobs.objI11N.GetMsg(20214))
                                        End If
                                        bReplyReady = True

                                    ElseIf siGlobs.objUser.ErrorCode = 2974 Then
                                        '# don't disclose valid username by sending a 'need MFA' flag when LDAP credentials are invalid
                                        objXMLDoc = MakeXMLReplySkeleton(siGlobs.objUser.ErrorCode, siGlobs.objI11N.GetMsg(20005))
                                        bReplyReady = True
                                    ElseIf siGlobs.objUser.ErrorCode = 2027 Then
                                        '# Account is locked because password expired
                                        '# New user messages are handled by the arg11 "newuser" option
                                        If siGlobs.Arg11 = "newuser" _
                                            AndAlso SILUtility.StrToBool(siGlobs.objWrap.GetValue("SELECT AllowPassChangeRequests FROM Institutions Where ID='" & Replace(siGlobs.OrgID, "'", "''") & "';", "AllowPassChangeRequests")) = False Then
                                            '# dmz web app could not redirect user to change password page since no link sent via email due to AllowPassChangeRequests=0
                                            objXMLDoc = MakeXMLReplySkeleton(siGlobs.objUser.ErrorCode, siGlobs.objI11N.GetMsg(20249))
                                        Else
                                            '# "Your account is locked. This may occur after too many failed access attempts or because your password has expired."
                                            objXMLDoc = MakeXMLReplySkeleton(siGlobs.objUser.ErrorCode, siGlobs.objI11N.GetMsg(20200))
                                        End If
                                        bReplyReady = True
                                    ElseIf siGlobs.objUser.ErrorCode = 2977 Then
                                        '# user signon failed due to restricted IP address
                                        objXMLDoc = MakeXMLReplySkeleton(siGlobs.objUser.ErrorCode, siGlobs.objUser.ErrorDescription)
                                        bReplyReady = True
                                    ElseIf siGlobs.objUtility.CurrentPageChecksClientCert(thispagetempstr) Then
                                        '# only want to return this if bit 5 est. within the access type variable
                                        '# Redirect to go to be ClientCert checked
                                        objXMLDoc = MakeXMLReplySkeleton(siGlobs.objUser.ErrorCode, siGlobs.objI11N.GetMsg(20214))
                                        bReplyReady = True
                                    Else
                                        '# Unknown error
                                        objXMLDoc = MakeXMLReplySkeleton(2025, siGlobs.objI11N.GetMsg(20006))
                                        bReplyReady = True
                                    End If
                                End If

                                '# check for and delete password change confirmation code
                                If (siGlobs.PasswordChangeCode <> "") Then
                                    ' The change code is deleted whether sign-on succeeded or
                                    ' failed, so it can be used only once. The redirect path never
                                    ' reaches this line.
                                    siGlobs.objEngine.userEngine.UserDeletePasswordChangeConfirmation(siGlobs.PasswordChangeCode)
                                End If

                            End If
                        End If
                    Else
                        Dim currentInstID As String
                        Dim currentemail As String
                        Dim accesscode As String
                        Dim InitialUsername As String
                        Dim guestpackinfointitialized As Boolean
                        'Do something slightly different if user is signed in but did not provide data we could call a re-login
                        'Need to have a consistent code and review the remaing part of the code
                        guestpackinfointitialized = False
                        currentInstID = String.Empty
                        currentemail = String.Empty
                        accesscode = String.Empty
                        '# user is "established"
                        InitialUsername = siGlobs.objUser.LookupActiveSession(siGlobs.objSession.GetValue("MyUsername"), siGlobs.objSession.SessionId, currentInstID, accesscode)
                        ' A session counts as established only when the lookup returns a real
                        ' username, not empty and not "Anonymous". Otherwise the request must
                        ' carry credentials.
                        If InitialUsername <> "Anonymous" And InitialUsername <> "" Then
                            siGlobs.objDebug.Log(60, String.Format("MachineMain: Found username in session! Username: {0} Session: {1}", InitialUsername, siGlobs.objSession.SessionId))

                            If InterfaceType = 3 Then intAccessType = 2

                            Dim currentInterfaceCode As Integer = ValvoVex.DMZ.Contracts.eInterfaceType.WebUI
                            Integer.TryParse(siGlobs.objSession.GetValue("MyInterfaceCode"), currentInterfaceCode)

                            ' The interface recorded in the session decides which transactions a
                            ' resumed session may run.
                            If Not AccessAllowedForEstablishedSession(currentInterfaceCode, strTransaction) Then
                                objXMLDoc = MakeXMLReplySkeleton(2417, siGlobs.objI11N.GetMsg(60026))
                                bReplyReady = True
                            ElseIf InitialUsername = "Guest" Then
                                ' A guest session is resumed only when InterfaceType equals
                                ' eInterfaceType.WebUI. Every other interface gets 2520.
                                If InList(Of Integer)(InterfaceType, eInterfaceType.WebUI) Then

                                    ' If the session row has no institution, the institution and
                                    ' email come from session values.
                                    If currentInstID = String.Empty Then
                                        '#PM-1451: Package Prefix is not required to upload or download from Express and Web UI
                                        '#So empty instid is fine
                                        currentInstID = siGlobs.objSession.GetValue("MyInstID")
                                        currentemail = siGlobs.objSession.GetValue("MyEmail")
                                    Else
                                        Dim objGuestPackageInfo As New SILGuestPackageInfo(siGlobs)
                                        ' The access code stored with the session must still
                                        ' resolve to a package, and that package must belong to
                                        ' the same institution as the session.
                                        If objGuestPackageInfo.LoadPackageInfoFromAccessCode(accesscode) _
                                            AndAlso objGuestPackageInfo.InstID = currentInstID Then
                                            guestpackinfointitialized = True
                                            currentemail = objGuestPackageInfo.EmailAddr
                                            objGuestPackageInfo.SaveToSession()
                                        Else
                                            siGlobs.objDebug.Log(30, "machine: Invalid guest access code")
                                            objXMLDoc = MakeXMLReplySkeleton(2520, siGlobs.objI11N.GetMsg(60026))
                                            bReplyReady = True
                                        End If
                                    End If
                                    ' With no email, the guest is not re-established here and no
                                    ' error reply is built.
                                    If currentemail <> String.Empty Then
                                        siGlobs.objDebug.Log(60, String.Format("machine OK: Guest user in org {0}", currentInstID))
                                        siGlobs.objUser.ActAsGuestInInst(currentInstID, currentemail, guestpackinfointitialized)
                                        siGlobs.objUser.UpdateSession()
                                        'siGlobs.Transaction will be intact and no redirection will happen
                                    End If
                                Else
                                    objXMLDoc = MakeXMLReplySkeleton(2520, siGlobs.objI11N.GetMsg(60026))
                                    bReplyReady = True
                                End If
                            ElseIf Not siGlobs.objUser.ActAs(InitialUsername, , InterfaceType, intAccessType) Then
                                objXMLDoc = MakeXMLReplySkeleton(2520, siGlobs.objI11N.GetMsg(60026))
                                bReplyReady = True
                            Else
                                ' synchronize client IP address trust
                                siGlobs.objUser.SetIPAddress(siGlobs.objSession.GetValue("MyIPAddress"))
                                ' The IP address is taken from the session before UpdateSession
                                ' writes the session back.
                                siGlobs.objUser.UpdateSession()
                            End If

                        Else

                            '# user NOT "established", attempt full class library authentication
                            Dim bSignedOn As Boolean
                            '# Data access using object
                            bSignedOn = siGlobs.objUser.SignonWithCredentials(siGlobs.LoginName, siGlobs.Password, False, siGlobs.OrgID, "", InterfaceType, intAccessType, siGlobs.Challenge, False, False, "")

                            If bSignedOn Then
                                '# No error
                                siGlobs.objSession.SetValue("MyUsername", siGlobs.objUser.Username)

                            Else
                                '# check for error
                                If siGlobs.objUser.ErrorCode = 2415 Then
                                    '# OK, what we really want to know is if we are about to SignonWithClientChecking in
                                    '# which case we should have stayed in machine.asp -- it wasn't sshkeycheck, clientcertcheck, or usercheck.
                                    '# and we didn't go to machinecc.asp because of an Enterprise license.  So we'd end up here with Error_ClientCertRequired.
                                    '# If we detect this, go to machinecc.asp now.
                                    '# Fix for bug 6973
                                    If Not siGlobs.objUtility.CurrentPageChecksClientCert(thispagetempstr) Then
                                        siGlobs.objDebug.Log(60, "MachineMain: Redirecting to machinecc.aspx for client cert check")

                                        siGlobs.SaveArgumentsToSessionForRedirect()
                                        siGlobs.CleanupVariables()
                                        siGlobs.MyResponse.Redirect(ThisPage.Replace("machine.aspx", "machinecc.aspx"))
                                    Else
                                        objXMLDoc = MakeXMLReplySkeleton(siGlobs.objUser.ErrorCode, siGlobs.objI11N.GetMsg(20214))
                                    End If
                                    bReplyReady = True

                                ElseIf siGlobs.objUser.ErrorCode = 2974 Then
                                    '# don't disclose valid username by sending a 'need MFA' flag when LDAP credentials are invalid
                                    objXMLDoc = MakeXMLReplySkeleton(siGlobs.objUser.ErrorCode, siGlobs.objI11N.GetMsg(20005))
                                    bReplyReady = True
                                ElseIf siGlobs.objUser.ErrorCode = 2977 Then
                                    '# user signon failed due to restricted IP address
                                    objXMLDoc = MakeXMLReplySkeleton(siGlobs.objUser.ErrorCode, siGlobs.objUser.ErrorDescription)
                                    bReplyReady = True
                                ElseIf siGlobs.objUtility.CurrentPageChecksClientCert(thispagetempstr) Then
                                    '# only want to return this if bit 5 est. within the access type variable
                                    '# Redirect to go to be ClientCert checked
                                    objXMLDoc = MakeXMLReplySkeleton(siGlobs.objUser.ErrorCode, siGlobs.objI11N.GetMsg(20214))
                                    bReplyReady = True
                                Else
                                    '# Unknown error
                                    objXMLDoc = MakeXMLReplySkeleton(2025, siGlobs.objI11N.GetMsg(20006))
                                    bReplyReady = True
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            ' Local callers are exempt from the key size rule. For remote callers this check runs
            ' even when an earlier reply is ready and replaces it with 4100 on failure.
            If Not siGlobs.objUser.IsIPLocal(siGlobs.MyRequest.ServerVariables("REMOTE_ADDR")) Then

                CertKey = siGlobs.MyRequest.ServerVariables("CERT_KEYSIZE")
                ' A missing CERT_KEYSIZE counts as 0, so any InstMinCertKey above 0 refuses a
                ' request made without SSL. For example, a key size of 128 against a minimum of
                ' 256 gives 4100.
                If CertKey = "" Then CertKey = 0

                If CInt(CertKey) < siGlobs.objUser.InstMinCertKey Then
                    siGlobs.objDebug.Log(30, siGlobs.AspName & "CertKey Failed: Is " & CertKey & ", Needed " & siGlobs.objUser.InstMinCertKey)
                    ErrorCode = 4100
                    ErrorDescription = siGlobs.objI11N.GetMsg(60024)
                    objXMLDoc = MakeXMLReplySkeleton(ErrorCode, ErrorDescription)
                    bReplyReady = True
                Else
                    siGlobs.objDebug.Log(60, siGlobs.AspName & "CertKey Okay: Is " & CertKey & ", Needed " & siGlobs.objUser.InstMinCertKey)
                End If
            End If

            ' In some cases if the user MUST change password, do so
            If Not bReplyReady AndAlso siGlobs.Transaction.InList("signon", "signoff",
                                                                  "folderlistshort",
                                                                  "userchangepassword",
                                                                  "makerandompassword") = False Then

                ' Skipped when a reply is already built and for the listed transactions, so a user
                ' who must change a password can still sign on, sign off, list folders and change
                ' or generate the password.
                If siGlobs.objUser.IsRequiredChangePassword() Then
                    ' The session and users row are written only when the flag is not already set.
                    ' Reply 2020 is returned whenever a change is required.
                    If Not SILUtility.IntToBool(siGlobs.objUser.MustChangePassword) Then
                        siGlobs.objUser.MustChangePassword = 1
                        siGlobs.objSession.SetValue("MyMustChangePassword", "1")
                        siGlobs.objWrap.DoUpdateQuery("UPDATE users SET MustChangePassword='1'" &
                                                      " WHERE Username='" & Replace(siGlobs.objUser.Username, "'", "''") & "';")
                    End If

                    siGlobs.objDebug.Log(60, siGlobs.AspName & "MustChangePassword TRUE")

                    ErrorCode = 2020
                    ErrorDescription = siGlobs.objI11N.GetMsg(60025)

                    objXMLDoc = MakeXMLReplySkeleton(ErrorCode, ErrorDescription)
                    bReplyReady = True
                End If
            End If

            If Not bReplyReady Then

                XMLResult = ProcessXMLRequest()

            Else

                ' This relies on whichever branch set bReplyReady having also built objXMLDoc.
                XMLResult = objXMLDoc.OuterXml
            End If

            siGlobs.objDebug.Log(60, "MachineMain: XMLOut length: " & XMLResult.Length)

            ' Above debug level 40, the first 250 characters of the reply are logged.
            If siGlobs.objDebug.GetDebug() > 40 Then
                siGlobs.objDebug.Log(50, "machine.aspx returning " & Left(XMLResult, 250))
            End If

            If "wakeup" <> strTransaction Then
                Dim t = siGlobs.objSNIUtil.GetProcessCPUSecs() - t0
                siGlobs.objDebug.Log(50, "==machine.aspx trans " & siGlobs.Transaction & " took " & t & " CPU secs")
            End If

        Catch exAbort As ThreadAbortException
            ' A ThreadAbortException is raised again automatically at the end of this Catch, so
            ' cleanup must happen here. The CleanupVariables call after the Try block is never
            ' reached on a redirect.
            siGlobs.CleanupVariables()
        Catch ex As Exception
            ErrorCode = 100
            ' Exception text and stack trace go back to the caller only when
            ' ShowSystemErrorMessages is "1". Otherwise a fixed message is sent.
            If siGlobs.ShowSystemErrorMessages = "1" Then
                ErrorDescription = ex.Message & ": " & ex.StackTrace
            Else
                ErrorDescription = "An exception has occurred."
            End If
            siGlobs.objDebug.Log(10, "SILMachine: Caught exception: " & ex.Message)
            siGlobs.objDebug.Log(10, "SILMachine: Exception stack trace: " & vbCrLf & ex.StackTrace)

            ' Return an error xml description back to the user
            XMLResult = MakeEmptyXMLReply(ErrorCode, ErrorDescription)
        Finally
            'Ensure that the ASP.NET session cookie can only be read by the server if SSL is enabled
            Try
                ' Runs on every exit, including redirects. The AllKeys check keeps Cookies.Get
                ' from adding a session cookie the response did not already carry. It depends on
                ' InstMinCertKey from the institution loaded during this request.
                If _
                    siGlobs.objUser.InstMinCertKey > 0 AndAlso
                    Array.IndexOf(siGlobs.MyResponse.Cookies.AllKeys, "ASP.NET_SessionId") >= 0 _
                Then
                    siGlobs.MyResponse.Cookies.Get("ASP.NET_SessionId").Secure = True
                End If
            Catch ex As Exception
                siGlobs.objDebug.Log(10, "SILMachine: Caught exception attempting to mark ASP.NET session cookie as Secure: " & _
                                     ex.Message)
                siGlobs.objDebug.Log(10, "SILMachine: Exception stack trace: " & vbCrLf & ex.StackTrace)
            End Try
        End Try

        siGlobs.CleanupVariables()
        ' The caller reads the reply from _XMLResult. After an exception it holds the error reply
        ' from MakeEmptyXMLReply.
        _XMLResult = XMLResult
    End Sub
    '#-------------- MachineMain
    'hook to existing framework
    Sub MachineMain(ByRef parmRequest As HttpRequest, _
                    ByRef parmResponse As HttpResponse, _
                    ByRef parmSession As HttpSessionState, _
                    ByRef parmApplicationState As HttpApplicationState)
        ' Fresh globals for each request, so no state from an earlier request is carried over in
        ' this object.
        siGlobs = New SILGlobals()
        siGlobs.InitGlobals(parmRequest, parmResponse, parmSession, parmApplicationState)
        MachineMain()
    End Sub
End Class
