' Handles an incoming SAML 2.0 Single Logout message for one organisation; derived classes supply
' the binding type and call setRelayState and then ProcessLogoutMessage. ProcessRequest sets up
' the per-request globals and loads the service provider configuration, and ProcessLogoutMessage
' checks the XML and routes it to the request or the response path. A logout request is checked
' for destination, issuer and signature, the named user's matching sessions are removed, and a
' LogoutResponse is sent back over the IdP's first enabled endpoint. A logout response is matched
' to an outstanding request, checked the same way, and the browser is redirected to the base URL
' with a status flag. The validation helpers record their failure text in shared fields that later
' steps read.
Imports System.Web
Imports ComponentSpace.SAML2.Assertions
Imports System.IO
Imports System.Xml
Imports ComponentSpace.SAML2.Protocols
Imports System.Security.Cryptography.Xml
Imports ComponentSpace.SAML2
Imports ComponentSpace.SAML2.Exceptions
Imports ComponentSpace.SAML2.Bindings
Imports System.Collections.Generic
Imports ValvoVex.DMZ.Core
Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.DMZ.ClassLib.Authentication.Federated
Imports System.Text
Imports System.Security.Cryptography.X509Certificates
Imports System.Runtime.Remoting.Metadata.W3cXsd2001

Namespace Authentication.Federated.SAML.SingleLogout
''' <summary>
''' Abstract base for one logout handler per SAML binding; every field below holds state for a
''' single request, which is why IsReusable returns False.
''' </summary>
Public MustInherit Class BindingHandler
    Inherits OrgUrlHttpHandler

    ''' <summary>
    ''' Name of the binding the derived handler serves; here it is only logged at the start of
    ''' ProcessRequest.
    ''' </summary>
    Public MustOverride ReadOnly Property BindingType As String

    ''' <summary>
    ''' Relay state exactly as received, possibly Nothing; it is echoed back unchanged when a logout
    ''' response is sent to the IdP.
    ''' </summary>
    Private m_relaystate As String
    ''' <summary>
    ''' Relay state parsed as a query string; the status methods add transaction=showstatus to it,
    ''' and it becomes the query of the final redirect.
    ''' </summary>
    Private m_relaystatequeryhash As Specialized.NameValueCollection
    Private m_sp As SPInformation
    Private m_idp As IdPInformation
    ''' <summary>
    ''' Description of the most recent validation failure; each call to SetSAMLResponseError
    ''' overwrites it, so the last failure wins.
    ''' </summary>
    Private m_statusdesc As String = String.Empty
    Public Overrides ReadOnly Property IsReusable As Boolean
        Get
            ' A new instance per request is needed because the fields carry per-request state.
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Prepares the shared Globals for this request and loads the SP configuration; SPInfo is
    ''' Nothing until this has run.
    ''' </summary>
    Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)
        MyBase.ProcessRequest(context)
        Globals.InitVariables(True)
        Globals.objDebug.Log(50, "---------- SAML Single Logout Binding Handler starting ----------")
        Globals.objDebug.Log(50, String.Format("Binding type: {0}", BindingType))

        Globals.GetIncomingAgentInfo()

        ' The org ID comes from the URL; Integer.Parse throws if the resolved OrgID is not
        ' numeric, which ends the request before any SAML processing.
        Globals.GetOrgID(UrlOrgID)
        Globals.objUser.ActAsAutomation(Integer.Parse(Globals.OrgID), True)

        m_sp = Globals.objEngine.orgEngine.InstGetSAMLSP()
    End Sub

    ''' <summary>
    ''' Must run before ProcessLogoutMessage, because the response path and both status setters
    ''' write into the parsed collection. Nothing or empty gives an empty collection; for example
    ''' "a=1&amp;b=2" gives keys a and b.
    ''' </summary>
    Protected Sub setRelayState(ByVal RelayState As String)
        m_relaystate = RelayState
        If String.IsNullOrEmpty(RelayState) Then
            RelayState = String.Empty
        End If
        m_relaystatequeryhash = HttpUtility.ParseQueryString(RelayState)
    End Sub

    ''' <summary>
    ''' Checks the XML with the library's validity test for the expected message kind; if that
    ''' fails, a plain-text error is written instead of any SAML reply.
    ''' </summary>
    Protected Sub ProcessLogoutMessage(ByVal MessageXML As XmlElement, ByVal IsRequest As Boolean)
        If IsRequest Then
            If LogoutRequest.IsValid(MessageXML) Then
                ProcessLogoutRequest(MessageXML)
            Else
                Globals.objDebug.Log(30, "BindingHandler.ProcessLogoutMessage: Invalid SAML logout request XML")
                Globals.MyResponse.Write("Invalid SAML logout request")
            End If
        Else
            If LogoutResponse.IsValid(MessageXML) Then
                ProcessLogoutResponse(MessageXML)
            Else
                Globals.objDebug.Log(30, "BindingHandler.ProcessLogoutMessage: Invalid SAML logout response XML")
                Globals.MyResponse.Write("Invalid SAML logout response")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Validates the request, removes the matching local sessions and replies to the IdP; a reply
    ''' is attempted even after a failure, as long as an IdP is known.
    ''' </summary>
    Protected Sub ProcessLogoutRequest(ByVal requestXml As XmlElement)

        Dim logoutReq As New LogoutRequest(requestXml)
        Dim logoutResp As New Status

        ' AndAlso stops at a destination mismatch, so DetermineIdP does not run; unless IdPInfo
        ' was set elsewhere, the method then writes the "Could not determine" error showing "SAML
        ' message destination mismatch" from m_statusdesc.
        If ValidateDestination(logoutReq.Destination) AndAlso DetermineIdP(logoutReq.Issuer) Then
            ' A failed check leaves its reason in m_statusdesc, which the Else branch copies into
            ' the Requester status message.
            If ValidateSignature(requestXml, True) Then
                Dim name As NameID = Nothing
                ' An encrypted ID takes priority over a plain NameID; it is decrypted with the
                ' private key of the SP's first encryption certificate.
                If logoutReq.EncryptedID IsNot Nothing Then
                    Dim certinfo As CertificateInformation = SPInfo.getFirstEncryptionCertificate(True)
                    If certinfo IsNot Nothing Then
                        Try
                            name = logoutReq.EncryptedID.Decrypt(certinfo.Cert.PrivateKey, Nothing)
                        Catch ex As SAMLEncryptionException
                            Globals.objDebug.Log(30, "BindingHandler.ProcessLogoutRequest: Error decrypting encrypted name ID: " & ex.Message)
                            logoutResp.StatusCode = New StatusCode("urn:oasis:names:tc:SAML:2.0:status:Requester")
                            logoutResp.StatusMessage = New StatusMessage("Unable to decrypt encrypted SAML logout request Name ID")
                        End Try
                    Else
                        Globals.objDebug.Log(30, "BindingHandler.ProcessLogoutRequest: Logout request contains encrypted name ID, but no encryption cert found in Service Provider configuration")
                        logoutResp.StatusCode = New StatusCode("urn:oasis:names:tc:SAML:2.0:status:Requester")
                        logoutResp.StatusMessage = New StatusMessage("Unable to decrypt encrypted SAML logout request Name ID: No encryption certificate found in Service Provider configuration")
                    End If

                ElseIf logoutReq.NameID IsNot Nothing Then
                    name = logoutReq.NameID
                End If

                If name IsNot Nothing Then
                    ' Copies the session indexes into a list of their string values; indexes _a
                    ' and _b give ["_a","_b"], logged as "_a,_b", and no indexes give an empty
                    ' list.
                    Dim sessionindexes As List(Of String) = New List(Of SessionIndex)(logoutReq.SessionIndexes).ConvertAll(Of String)(Function(idx) idx.Index)
                    Globals.objDebug.Log(60, String.Format("BindingHandler.ProcessLogoutRequest: Processed logout request ok; NameID='{0}', Session indexes={1}", name.NameIdentifier, SILUtility.ListJoin(sessionindexes, ",")))

                    ' The session lookup is scoped to the resolved IdP's database ID, the name
                    ' identifier and the indexes; each returned session ID is removed.
                    Dim sessions As IEnumerable(Of String) = Globals.objEngine.SAMLFindSAMLSessions(IdPInfo.DatabaseID, name.NameIdentifier, sessionindexes)
                    For Each sessionid As String In sessions
                        Globals.objEngine.ErrorDescription = "Session removed by SAML Identity Provider Single Logout request"
                        Globals.objEngine.sessionEngine.SessionRemove(sessionid)
                    Next
                    ' Success is reported even when no session matched and the loop ran zero
                    ' times.
                    logoutResp.StatusCode = New StatusCode("urn:oasis:names:tc:SAML:2.0:status:Success")

                Else
                    Globals.objDebug.Log(30, "BindingHandler.ProcessLogoutRequest: No encrypted name ID or name ID found in SAML logout request")
                    logoutResp.StatusCode = New StatusCode("urn:oasis:names:tc:SAML:2.0:status:Requester")
                    logoutResp.StatusMessage = New StatusMessage("Unable to locate SAML session Name ID in logout request")
                End If
            Else
                ' Signature failure: the reply carries Requester plus the reason that
                ' ValidateSignature stored.
                logoutResp.StatusCode = New StatusCode("urn:oasis:names:tc:SAML:2.0:status:Requester")
                logoutResp.StatusMessage = New StatusMessage(m_statusdesc)
            End If
        End If
        ' IdPInfo is set only when an issuer was resolved, so an unknown or missing issuer gets a
        ' plain-text error rather than a SAML reply.
        If IdPInfo IsNot Nothing Then
            ' List.Find returns the first enabled endpoint in configured order.
            Dim responseendpoint As EndpointInformation = IdPInfo.SingleLogoutEndpoints.Find(Function(endpoint) endpoint.Enabled)
            If responseendpoint IsNot Nothing Then
                'always respond even if there was an error
                Dim responseXml As XmlElement
                Dim logoutResponse As New LogoutResponse()
                logoutResponse.Issuer = New Issuer(SPInfo.EntityID)
                logoutResponse.Status = logoutResp
                logoutResponse.Destination = responseendpoint.EndPoint.ToString()
                ' InResponseTo ties the reply to the request's ID so the IdP can match it.
                logoutResponse.InResponseTo = logoutReq.ID
                responseXml = logoutResponse.ToXml()

                Dim certificate As X509Certificate2
                Dim privatekey As System.Security.Cryptography.AsymmetricAlgorithm
                ' With no SP signing certificate, certificate and private key stay Nothing; the
                ' POST case then sends the reply unsigned.
                Dim certinfo As CertificateInformation = SPInfo.getFirstSigningCertificate(True)
                If certinfo Is Nothing Then
                    certificate = Nothing
                    privatekey = Nothing
                Else
                    certificate = certinfo.Cert
                    privatekey = certificate.PrivateKey
                End If

                ' Both strings start empty and are handed, with the certificate (possibly
                ' Nothing), to SILUtility.SetXmlDigestSignatureAlgorithmsFromCert; the results
                ' feed the signing calls below.
                Dim SigningMethodStr As String = String.Empty
                Dim DigestMethodStr As String = String.Empty
                SILUtility.SetXmlDigestSignatureAlgorithmsFromCert(certificate, SigningMethodStr, DigestMethodStr)

                ' Binding 1 is HTTP-POST and 2 is HTTP-Redirect, as the log messages state; any
                ' other value writes a plain-text error and sends no reply.
                Select Case responseendpoint.Binding
                    Case 1
                        If certificate IsNot Nothing Then
                            ' For POST, the signature is embedded in the XML itself, so it must be
                            ' generated before the form is written.
                            SAMLMessageSignature.Generate(responseXml, privatekey, certificate, Nothing, SigningMethodStr, DigestMethodStr)
                        End If
                        Globals.objDebug.Log(60, String.Format("BindingHandler.ProcessLogoutRequest: Sending logout response with ID '{0}' to IdP endpoint '{1}' using HTTP-POST", logoutResponse.ID, responseendpoint.EndPoint.ToString()))
                        HTTPPostBinding.SendResponse(Globals.MyResponse, responseendpoint.EndPoint.ToString(), responseXml, m_relaystate)

                    Case 2
                        Globals.objDebug.Log(60, String.Format("BindingHandler.ProcessLogoutRequest: Sending logout response with ID '{0}' to IdP endpoint '{1}' using HTTP-Redirect", logoutResponse.ID, responseendpoint.EndPoint.ToString()))
                        ' For Redirect, the private key and digest method are passed to the
                        ' binding instead of embedding an XML signature.
                        HTTPRedirectBinding.SendResponse(Globals.MyResponse, responseendpoint.EndPoint.ToString(), responseXml, m_relaystate, privatekey, DigestMethodStr)
                    Case Else
                        Globals.objDebug.Log(30, String.Format("BindingHandler.ProcessLogoutRequest: Unsupported SAML logout service binding '{0}'", responseendpoint.Binding))
                        Globals.MyResponse.Write(String.Format("Unsupported SAML logout service binding '{0}'", responseendpoint.Binding))
                End Select

            Else
                Globals.objDebug.Log(30, "BindingHandler.ProcessLogoutRequest: No enabled Single Logout endpoints found in IdP configuration")
                Globals.MyResponse.Write("Could not locate SAML Identity Provider Single Logout service endpoint to respond to")
            End If
        Else
            Globals.MyResponse.Write("Could not determine SAML Identity Provider to respond to: " & HttpUtility.HtmlEncode(m_statusdesc))
        End If
    End Sub

    ''' <summary>
    ''' Handles the IdP's answer to a logout that this SP started; whatever the outcome, it ends by
    ''' redirecting the browser to the base URL.
    ''' </summary>
    Protected Sub ProcessLogoutResponse(ByVal responseXml As XmlElement)
        Dim logoutResp As New LogoutResponse(responseXml)
        If ValidateDestination(logoutResp.Destination) Then
            Dim inRelayTo As String = logoutResp.InResponseTo
            ' InResponseTo must name a stored message reference of type 3. The reference is
            ' deleted as soon as it matches, before the issuer and signature checks, so a second
            ' response with the same ID takes the error branch.
            If Not String.IsNullOrEmpty(inRelayTo) AndAlso Globals.objEngine.SAMLMessageReferenceExists(inRelayTo, 3, True) Then
                Globals.objEngine.SAMLDeleteMessageReference(inRelayTo, 3)
                If DetermineIdP(logoutResp.Issuer) Then
                    If ValidateSignature(responseXml, False) Then
                        ' Only a success status records the success message; a failed signature
                        ' check has already recorded its own error inside ValidateSignature.
                        If logoutResp.IsSuccess() Then
                            SetSAMLResponseSuccess()
                        Else
                            'log the contents 
                            Dim statmsg As New StringBuilder("Code:" & logoutResp.Status.StatusCode.Code)
                            ' Builds "Code:x; Message:y" for the log, leaving out the message part
                            ' when the status has none.
                            If logoutResp.Status.StatusMessage IsNot Nothing Then
                                statmsg.Append("; Message:" & logoutResp.Status.StatusMessage.Message)
                            End If
                            Globals.objDebug.Log(30, String.Format("BindingHandler.ProcessLogoutResponse: Logout not successful: {0}", statmsg.ToString))
                            ' Each status detail node is logged as raw XML on its own line, at
                            ' level 60 through LogLarge.
                            If logoutResp.Status.StatusDetail IsNot Nothing Then
                                statmsg = New StringBuilder()
                                Dim detail As XmlNodeList = logoutResp.Status.StatusDetail.Details
                                For detailcount As Integer = 0 To detail.Count - 1
                                    statmsg.Append(Environment.NewLine & detail.Item(detailcount).OuterXml)
                                Next
                                Globals.objDebug.LogLarge(60, String.Format("BindingHandler.ProcessLogoutResponse: Response contained details:{0}", statmsg.ToString))
                            End If
                            ' The session status shown to the user uses the generic message 62002;
                            ' this description only lands in m_statusdesc.
                            SetSAMLResponseError("Sign off of Identity Provider session failed: " & logoutResp.Status.StatusCode.Code)
                        End If

                    End If
                End If
            Else
                Globals.objDebug.Log(30, String.Format("BindingHandler.ProcessLogoutResponse: Response InResponseTo ID ({0}) did not match any outstanding logout requests", inRelayTo))
                SetSAMLResponseError("SAML logout response did not correspond to an outstanding logout request")
            End If
        End If

        ' Every path above calls SetSAMLResponseSuccess or SetSAMLResponseError, so the collection
        ' holds at least transaction=showstatus. For example, relay state "page=2" ends as the
        ' query "page=2&transaction=showstatus", which replaces any query the base URL had.
        Dim returnUrl As New UriBuilder(Globals.objUtility.GetURLHuman(Globals.objUser.InstBaseURL))
        If m_relaystatequeryhash.Count > 0 Then
            returnUrl.Query = m_relaystatequeryhash.ToString()
        End If
        Globals.objDebug.Log(60, String.Format("BindingHandler.ProcessLogoutResponse: Redirecting to url '{0}'", returnUrl.Uri.ToString))
        Globals.MyResponse.Redirect(returnUrl.Uri.ToString())
    End Sub
    ''' <summary>
    ''' Records a failure: it keeps the description for the request path and the plain-text errors,
    ''' puts a warning status (message 62002) in the session, and flags the redirect to show it.
    ''' </summary>
    Protected Sub SetSAMLResponseError(ByVal Description As String)
        m_statusdesc = Description
        Globals.objSession.SetValue("MyStatus", Globals.objUtility.MakeStatusHTML("Warning", Globals.objI11N.GetMsg(62002)))
        m_relaystatequeryhash("transaction") = "showstatus"
    End Sub

    ''' <summary>
    ''' Success counterpart: it sets an info status from message 62001 and the same redirect flag,
    ''' and leaves m_statusdesc unchanged.
    ''' </summary>
    Protected Sub SetSAMLResponseSuccess()
        Globals.objSession.SetValue("MyStatus", Globals.objUtility.MakeStatusHTML("Info", Globals.objI11N.GetMsg(62001)))
        m_relaystatequeryhash("transaction") = "showstatus"
    End Sub
    ' need to return false if not validated
    Protected Overridable Function ValidateSignature(ByVal MessageXML As XmlElement, ByVal IsRequest As Boolean) As Boolean
        ' Unsigned messages are rejected. A signed message passes if any of the IdP's signing
        ' certificates verifies it, and Exists stops at the first one that does; each failure
        ' branch records its reason before the final False.
        If SAMLMessageSignature.IsSigned(MessageXML) Then
            If IdPInfo IsNot Nothing Then
                Dim certinfolst As List(Of CertificateInformation) = IdPInfo.getSigningCertificates(True)
                If certinfolst.Count > 0 Then
                    If certinfolst.Exists(Function(certinfo) (SAMLMessageSignature.Verify(MessageXML, certinfo.Cert))) Then
                        Return True
                    Else
                        Globals.objDebug.Log(30, "BindingHandler.ValidateSignature: Unable to verify SAML logout message signature")
                        SetSAMLResponseError("Unable to verify SAML logout message signature")
                    End If
                Else
                    Globals.objDebug.Log(30, "BindingHandler.ValidateSignature: SAML logout message is signed, but no valid signing certificate found in Identity Provider configuration")
                    SetSAMLResponseError("Unable to verify SAML logout message signature: No valid signing certificate found in Identity Provider configuration")
                End If
            Else
                Globals.objDebug.Log(30, "BindingHandler.ValidateSignature: Unable to determine Identity Provider configuration")
                SetSAMLResponseError("Unable to verify SAML logout message signature: Unable to determine Identity Provider configuration")
            End If
        Else
            Globals.objDebug.Log(30, "BindingHandler.ValidateSignature: SAML logout message is not signed")
            SetSAMLResponseError("SAML logout message is not signed")
        End If
        Return False
    End Function


    Private Function ValidateDestination(ByVal MessageDestination As String) As Boolean
        Dim handlerUrl As String = Globals.MyRequest.Url.GetLeftPart(UriPartial.Path)
        If MessageDestination IsNot Nothing AndAlso MessageDestination.ToLower = handlerUrl.ToLower Then
            Return True
        End If
        Globals.objDebug.Log(30, String.Format("BindingHandler.ValidateDestination: SAML message destination ({0}) does not match this handler ({1})", MessageDestination, handlerUrl))
        SetSAMLResponseError("SAML message destination mismatch")
        Return False
    End Function

    ''' <summary>
    ''' Resolves the issuer's entity ID to a registered IdP and stores it in m_idp, which the
    ''' signature check, session lookup and reply endpoint all read. A missing or unknown issuer
    ''' leaves m_idp as it was and records the error.
    ''' </summary>
    Private Function DetermineIdP(ByVal MessageIssuer As Issuer) As Boolean
        If MessageIssuer IsNot Nothing Then
            Dim idp As IdPInformation = Globals.objEngine.orgEngine.InstGetSAMLIdPByEntityID(MessageIssuer.NameIdentifier)
            If idp IsNot Nothing Then
                Globals.objDebug.Log(60, String.Format("BindingHandler.DetermineIdP: Found IdP ID {0} for Issuer '{1}'", idp.DatabaseID, MessageIssuer.NameIdentifier))
                m_idp = idp
                Return True
            Else
                Globals.objDebug.Log(30, String.Format("BindingHandler.DetermineIdP: No SAML Identity Provider registered with entity ID '{0}'", MessageIssuer.NameIdentifier))
                SetSAMLResponseError(String.Format("Unrecognized SAML Identity Provider entity ID '{0}'", MessageIssuer.NameIdentifier))
            End If
        Else
            Globals.objDebug.Log(30, "BindingHandler.DetermineIdP: SAML message missing Issuer value")
            SetSAMLResponseError("SAML message missing Issuer value")
        End If
        Return False
    End Function

    Protected ReadOnly Property SPInfo As SPInformation
        Get
            Return m_sp
        End Get
    End Property

    ''' <summary>
    ''' The protected setter lets derived classes assign the IdP; DetermineIdP writes the backing
    ''' field directly.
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
