' Base HTTP handler that turns an incoming SAML authentication response into a signon and a
' redirect. ProcessRequest sets up the request globals, the organization and the service provider
' info. A derived class supplies BindingType and must call SetRelayState before
' AuthenticateSAMLResponse, because that method reads and extends the parsed relay-state
' collection. AuthenticateSAMLResponse checks the XML, destination, outstanding request ID and
' signature, and builds a success or failure SAMLAuthenticator. It then redirects a native client
' to a deep link, or signs the browser user on and sends them on through RedirectToHuman.
' SetSAMLResponseError keeps the error text in m_statusdesc and marks the relay state so the
' landing page learns the signon failed.
Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.DMZ.ClassLib.Authentication
Imports ValvoVex.DMZ.ClassLib.Authentication.Federated
Imports ValvoVex.DMZ.ClassLib.Authentication.Federated.SAML
Imports ValvoVex.DMZ.WebApp.Authentication.MultiFactor
Imports ValvoVex.DMZ.Application.Contracts.Users
Imports ComponentSpace.SAML2
Imports ComponentSpace.SAML2.Assertions
Imports ComponentSpace.SAML2.Bindings
Imports ComponentSpace.SAML2.Protocols
Imports ValvoVex.DMZ.Core.ListUtility
Imports System.Security.Cryptography
Imports System.IO
Imports System.Security.Cryptography.Xml
Imports System.Text
Imports System.Web
Imports System.Xml
Imports System.Security.Cryptography.X509Certificates

Namespace Authentication.Federated.SAML.SingleSignon
    Public MustInherit Class BindingHandler
        Inherits OrgUrlHttpHandler

#Region "Class variables"
        ''' <summary>
        ''' Parsed relay state, which also becomes the query string of the final browser redirect,
        ''' so entries added during processing are forwarded.
        ''' </summary>
        Private m_relaystatequeryhash As Specialized.NameValueCollection
        ''' <summary>
        ''' -1 means the relay state carried no instid or orgid; AuthenticateSAMLResponse then falls
        ''' back to Globals.OrgID.
        ''' </summary>
        Private relayStateOrgId As Integer = -1
        Private m_sp As SPInformation
        Private m_idp As IdPInformation
        ''' <summary>
        ''' Non-empty means a failure is recorded; if set before AuthenticateSAMLResponse runs,
        ''' response parsing is skipped and a failure authenticator is built.
        ''' </summary>
        Private m_statusdesc As String = String.Empty
#End Region

#Region "MustInherit things"
        Public MustOverride ReadOnly Property BindingType As String

#End Region

#Region "IHttpHandler Members"
        ''' <summary>
        ''' False makes ASP.NET create a handler per request, which the per-request fields above
        ''' require.
        ''' </summary>
        Public Overrides ReadOnly Property IsReusable() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)

            MyBase.ProcessRequest(context)
            Globals.InitVariables(True)

            Globals.objDebug.Log(DebugLevels.Level50_APIInfo, "---------- SAML SSO Binding Handler starting ----------")
            Globals.objDebug.Log(DebugLevels.Level50_APIInfo, String.Format("Binding type: {0}", BindingType))
            Globals.GetIncomingAgentInfo()
            ' OrgID must be resolved before the next line parses it; Integer.Parse throws if it is
            ' not numeric.
            Globals.GetOrgID(UrlOrgID)
            Globals.objUser.GetInstInfo(Integer.Parse(Globals.OrgID), True)

            ' Only the SP is loaded here; m_idp comes later from the response Issuer unless a
            ' derived class sets IdPInfo first.
            m_sp = Globals.objEngine.orgEngine.InstGetSAMLSP()

        End Sub
#End Region


        Protected Sub SetRelayState(RelayState As String)
            If String.IsNullOrEmpty(RelayState) Then
                RelayState = String.Empty
            End If
            ' An empty string still yields an empty collection, so later lookups return Nothing
            ' rather than failing on a null collection.
            m_relaystatequeryhash = HttpUtility.ParseQueryString(RelayState)
            For Each key In m_relaystatequeryhash.AllKeys
                ' Keys match case-insensitively and the first match wins; for example
                ' "OrgID=12&client=app" sets relayStateOrgId to 12, while a non-numeric value
                ' makes CInt throw.
                If Not String.IsNullOrEmpty(key) AndAlso InList(key.ToLower(), {"instid", "orgid"}) Then
                    relayStateOrgId = CInt(m_relaystatequeryhash(key))
                    Exit Sub
                End If
            Next
        End Sub

        ''' <summary>
        ''' SignatureVerified may arrive True from the caller; here it only becomes True when a
        ''' signed response verifies.
        ''' </summary>
        Protected Sub AuthenticateSAMLResponse(ByVal responsexml As System.Xml.XmlElement, Optional ByVal SignatureVerified As Boolean = False)

            Dim myauthenticator As IAuthenticator = Nothing
            Dim myassertion As Object = Nothing
            Dim relayStateInstId As Object

            ' if no status description was already set, then try to process the SAML response
            If String.IsNullOrEmpty(m_statusdesc) Then
                If Not responsexml Is Nothing Then
                    If ComponentSpace.SAML2.Protocols.SAMLResponse.IsValid(responsexml) Then

                        Dim samlresponse As New ComponentSpace.SAML2.Protocols.SAMLResponse(responsexml)

                        ' verify destination
                        Dim myurllocation = Globals.MyRequest.Url.GetLeftPart(UriPartial.Path)
                        ' The comparison ignores case, scheme/host/path only, and a response
                        ' without a Destination is accepted.
                        If samlresponse.Destination Is Nothing OrElse samlresponse.Destination.ToLower() = myurllocation.ToLower() Then

                            ' verify match to an outstanding request (or none if IdP init)
                            Dim InResponseTo As String = samlresponse.InResponseTo
                            ' A response naming InResponseTo must match a stored outstanding login
                            ' request, which is deleted once matched; no InResponseTo is allowed
                            ' through.
                            If String.IsNullOrEmpty(InResponseTo) OrElse Globals.objEngine.SAMLMessageReferenceExists(InResponseTo, SAMLWebMessageReference.SAMLMessageReferenceType.OutstandingLoginRequest, True) Then
                                If String.IsNullOrEmpty(InResponseTo) Then
                                    Globals.objDebug.Log(DebugLevels.Level60_Diagnostic, "BindingHandler.AuthenticateSAMLResponse: SAML response has no InResponseTo attribute; likely an IdP-initiated signon attempt")
                                Else
                                    Globals.objEngine.SAMLDeleteMessageReference(InResponseTo, SAMLWebMessageReference.SAMLMessageReferenceType.OutstandingLoginRequest)
                                End If

                                ' load IdP
                                If m_idp Is Nothing AndAlso Not samlresponse.Issuer Is Nothing Then
                                    m_idp = Globals.objEngine.orgEngine.InstGetSAMLIdPByEntityID(samlresponse.Issuer.NameIdentifier)
                                End If

                                ' verify signature
                                If ComponentSpace.SAML2.Protocols.SAMLMessageSignature.IsSigned(responsexml) Then
                                    If Not m_idp Is Nothing Then
                                        Dim certinfos As List(Of CertificateInformation) = m_idp.getSigningCertificates(True)
                                        If certinfos.Count > 0 Then
                                            If certinfos.Exists(Function(certinfo) ComponentSpace.SAML2.Protocols.SAMLMessageSignature.Verify(responsexml, certinfo.Cert)) Then
                                                SignatureVerified = True
                                            Else
                                                ' Clearing samlresponse skips assertion extraction,
                                                ' so myassertion stays Nothing and a failure
                                                ' authenticator results.
                                                samlresponse = Nothing
                                                Globals.objDebug.Log(DebugLevels.Level30_TaskFailure, "BindingHandler.AuthenticateSAMLResponse: Unable to verify SAML response signature")
                                                SetSAMLResponseError("Unable to verify SAML response signature")
                                            End If
                                        Else
                                            samlresponse = Nothing
                                            Globals.objDebug.Log(DebugLevels.Level30_TaskFailure, "BindingHandler.AuthenticateSAMLResponse: SAML response is signed, but no valid signing certificate found in Identity Provider configuration")
                                            SetSAMLResponseError("Unable to verify SAML response signature: No valid signing certificate found in Identity Provider configuration")
                                        End If
                                    Else
                                        samlresponse = Nothing
                                        Globals.objDebug.Log(DebugLevels.Level30_TaskFailure, "BindingHandler.AuthenticateSAMLResponse: Unable to determine Identity Provider configuration")
                                        SetSAMLResponseError("Unable to verify SAML response signature: Unable to determine Identity Provider configuration")
                                    End If
                                End If

                                ' save name assertion
                                If Not samlresponse Is Nothing Then
                                    If samlresponse.IsSuccess() Then
                                        If samlresponse.Assertions.Count > 0 Then
                                            ' Only the first assertion is used; any others are
                                            ' ignored.
                                            myassertion = samlresponse.Assertions(0)

                                        Else
                                            Globals.objDebug.Log(DebugLevels.Level30_TaskFailure, "BindingHandler.AuthenticateSAMLResponse: Response contained no assertions")
                                            SetSAMLResponseError("SAML response contained no assertions")
                                        End If

                                    Else
                                        ' report unsuccessful status
                                        Dim statusdetails As New StringBuilder("Code:" & samlresponse.Status.StatusCode.Code)
                                        If Not samlresponse.Status.StatusMessage Is Nothing Then
                                            statusdetails.Append("; Message:" & samlresponse.Status.StatusMessage.Message)
                                        End If

                                        Globals.objDebug.Log(DebugLevels.Level30_TaskFailure, String.Format("BindingHandler.AuthenticateSAMLResponse: Authentication not successful: {0}", statusdetails.ToString))

                                        ' statusdetails is reused to collect the detail elements,
                                        ' one per line, for a separate diagnostic log entry.
                                        If Not samlresponse.Status.StatusDetail Is Nothing Then
                                            statusdetails = New StringBuilder
                                            Dim details As XmlNodeList = samlresponse.Status.StatusDetail.Details
                                            For i = 0 To details.Count - 1
                                                statusdetails.Append(Environment.NewLine & details.Item(i).OuterXml)
                                            Next
                                            Globals.objDebug.LogLarge(DebugLevels.Level60_Diagnostic, String.Format("BindingHandler.AuthenticateSAMLResponse: Response contained details:{0}", statusdetails.ToString))
                                        End If
                                        SetSAMLResponseError("Authentication with Identity Provider failed: " & samlresponse.Status.StatusCode.Code)
                                    End If
                                End If

                            Else
                                ' log unrecognized inresponseto
                                Globals.objDebug.Log(DebugLevels.Level30_TaskFailure, String.Format("BindingHandler.AuthenticateSAMLResponse: Response InResponseTo ID ({0}) did not match any outstanding authentication requests", InResponseTo))
                                SetSAMLResponseError("SAML response did not correspond to an outstanding authentication request")
                            End If
                        Else
                            ' log destination mismatch
                            Globals.objDebug.Log(DebugLevels.Level30_TaskFailure, String.Format("BindingHandler.AuthenticateSAMLResponse: Response destination ({0}) does not match this handler ({1})", samlresponse.Destination, myurllocation))
                            SetSAMLResponseError("SAML response destination mismatch")
                        End If
                    Else
                        Globals.objDebug.Log(DebugLevels.Level30_TaskFailure, "BindingHandler.AuthenticateSAMLResponse: Invalid response XML")
                        SetSAMLResponseError("Invalid SAML response")
                    End If
                Else
                    Globals.objDebug.Log(DebugLevels.Level30_TaskFailure, "BindingHandler.AuthenticateSAMLResponse: Unable to parse SAML response")
                    SetSAMLResponseError("Unable to parse SAML response")
                End If
            End If

            ' m_statusdesc holds the last error recorded, either set by the checks above or
            ' already present on entry.
            If myassertion Is Nothing Then
                ' failed
                myauthenticator = SAMLAuthenticator.MakeFailureAuthenticator(m_statusdesc)
            Else
                ' success.  Create safe authenticator
                myauthenticator = New SAMLAuthenticator(Globals, myassertion, m_sp, m_idp, SignatureVerified)
            End If
            ' An org from the relay state wins over the URL's; for example relay "orgid=7" with
            ' URL org 3 gives 7.
            relayStateInstId = If(relayStateOrgId = -1, Globals.OrgID, relayStateOrgId)


            ' MFT4530: extract client-side request info for native SSO, if relevant
            If IsValidClientRequest() Then
                ' client mode
                Dim client As String = m_relaystatequeryhash("client")
                Dim cc As String = m_relaystatequeryhash("code_challenge") ' SPA (PKCE)
                Dim dl As New DeepLinkPKCE(Globals, client)
                Dim redirectUrl As String
                ' Native mode returns the outcome through a deep link, signing on without the
                ' session handling of browser mode; signon uses Globals.OrgID while the deep link
                ' carries relayStateInstId.
                If myauthenticator.StatusCode = IAuthenticator.AuthStatus.Success Then
                    Dim samlauthenticator = CType(myauthenticator, SAMLAuthenticator)
                    If Globals.objUser.SignonWithAuthenticator(samlauthenticator, False, Globals.OrgID, "", MFACompletionRequestedFrom.CustomLoginpage, 1, True, False, False, False) Then
                        ' success
                        redirectUrl = dl.GenerateSuccess(CInt(relayStateInstId), cc, samlauthenticator.LoginName, samlauthenticator.GetAssertionExpiration())
                    Else
                        ' auth was externally successful but internal signon failed
                        redirectUrl = dl.GenerateError(Globals.objUser.ErrorDescription)
                    End If
                Else
                    ' external failure
                    redirectUrl = dl.GenerateError(myauthenticator.StatusDescription)
                End If
                Globals.objDebug.Log(DebugLevels.Level60_Diagnostic, $"{NameOf(AuthenticateSAMLResponse)}: Redirecting to native deep link for '{client}'")
                Globals.MyResponse.Redirect(redirectUrl)

            Else
                ' browser mode

                If Globals.objUser.SignonWithAuthenticator(myauthenticator, True, Globals.OrgID, "", MFACompletionRequestedFrom.DefaultSignonPage, -1, True, False, False, True) Then

                    'set session variable used by ICM
                    If Not HttpSession.ReIssueNewSessionID() Then
                        Globals.objDebug.Log(DebugLevels.Level20_AppError, "BindingHandler.AuthenticateSAMLResponse: failed to re-issue new session ID upon successful signon. Using old session ID instead.")
                    End If
                    Globals.objSession.SetValue("MyUsername", Globals.objUser.Username)
                    Globals.MyResponse.Cookies("InitialPage").Value = "samlsignon.aspx"
                    Globals.MyResponse.Cookies("InitialPage").Expires = Globals.objUtility.MakeCookieExpireDate(Globals.LongTermCookieDuration)
                Else
                    ' A failed internal signon adds the same failure markers to the relay state as
                    ' a failed response.
                    SetSAMLResponseError(myauthenticator.StatusDescription)
                End If

                ' "rd=1" is always appended, and orgid only when the relay state lacked one; for
                ' example relay "orgid=7" after success becomes "orgid=7&rd=1".
                Dim relayStateAdditional As New Specialized.NameValueCollection()
                relayStateAdditional.Add("rd", "1")
                If relayStateOrgId = -1 Then
                    relayStateAdditional.Add("orgid", Globals.OrgID)
                End If
                m_relaystatequeryhash.Add(relayStateAdditional)
                RedirectToHuman()
            End If

        End Sub

        Protected Sub RedirectToHuman()
            'Redirect to default human page from the sitegroup
            Dim urlbuilder As New UriBuilder(Globals.objUtility.GetURLHuman(Globals.objUser.InstBaseURL))
            ' The collection from ParseQueryString renders itself URL-encoded, so it can be used
            ' directly as the query.
            If m_relaystatequeryhash.Count > 0 Then
                urlbuilder.Query = m_relaystatequeryhash.ToString()
            End If
            Globals.objDebug.Log(DebugLevels.Level60_Diagnostic, String.Format("BindingHandler.RedirectToHuman: Redirecting to url '{0}'", urlbuilder.Uri.ToString()))
            Globals.MyResponse.Redirect(urlbuilder.Uri.ToString())
        End Sub

        Protected Function IsValidClientRequest() As Boolean
            ' Native client mode needs both a client name and a PKCE code challenge; either one
            ' alone falls back to browser mode.
            Return (Not String.IsNullOrEmpty(m_relaystatequeryhash("client")) AndAlso
                    Not String.IsNullOrEmpty(m_relaystatequeryhash("code_challenge")))
        End Function

        Protected Sub SetSAMLResponseError(Description As String)
            m_statusdesc = Description
            ' Stores a localized warning in the session for the redirected page, independent of
            ' the specific Description.
            SILHuman.SetWarningStatusInSession(Globals.objSession, Globals.objI11N.GetMsg(62000))
            ' Indexer assignment replaces existing values, so repeated errors do not duplicate
            ' these keys.
            m_relaystatequeryhash("fromsignon") = "1"
            m_relaystatequeryhash("transaction") = "signonfail"
        End Sub

        Protected ReadOnly Property SPInfo As SPInformation
            Get
                Return m_sp
            End Get
        End Property

        ''' <summary>
        ''' Settable so a derived class can preload the IdP, which skips the lookup by Issuer entity
        ''' ID.
        ''' </summary>
        Protected Property IdPInfo As IdPInformation
            Get
                Return m_idp
            End Get
            Set(value As IdPInformation)
                m_idp = value
            End Set
        End Property

    End Class
End Namespace
