Imports System.Collections.Generic
Imports System.Collections.Specialized
Imports System.Text
Imports System.Web
Imports ComponentSpace.SAML2.Assertions
Imports ComponentSpace.SAML2.Bindings
Imports ComponentSpace.SAML2.Profiles.SSOBrowser
Imports ComponentSpace.SAML2.Protocols
Imports ValvoVex.DMZ.ClassLib.Authentication.Federated
Imports ValvoVex.DMZ.Core
Imports System.Xml
Namespace Authentication.Federated.SAML.SingleSignon
''' <summary>
''' Starts SAML single sign-on. It sends an AuthnRequest to one IdP, shows an IdP chooser page, or
''' redirects to the human login page when the org has no IdP.
''' </summary>
Public Class SignonPage
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Holds a copy of the incoming query string, forwarded as RelayState or appended to the
    ''' human-page redirect. The IdP-selection keys are removed from it so they are not passed
    ''' along.
    ''' </summary>
    Private m_relaystatequeryhash As NameValueCollection

#Region " Event handlers "
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        ' When RedirectIfPathInfo returns True the response has already been redirected, and
        ' nothing else on this page runs.
        If Not ClassLib.SILUtility.RedirectIfPathInfo(Request, Response, Context.ApplicationInstance) Then
            ' ParseQueryString gives a collection that can be changed and whose ToString
            ' re-encodes it as a query string. Request.QueryString itself is read-only.
            m_relaystatequeryhash = HttpUtility.ParseQueryString(Request.QueryString.ToString())

            ' Initialize global variables
            Dim objGlobals As New ClassLib.SILGlobals                                        ' get the global variables class
            objGlobals.InitGlobals(Request, Response, Session, Application)               ' set up a few things
            objGlobals.InitVariables(True)
            objGlobals.objUtility.XSLPath = SystemSettings.XSLPathRoot
            objGlobals.objDebug.Log(50, "---------------------- samlsignon.aspx starting ------------------------")

            'Set up the LangCode from the cookie, form, or querystring value (SESSION.VB only knows about cookies)

            If Not String.IsNullOrEmpty(objGlobals.objSession.GetValue("MyUsername")) AndAlso Not String.IsNullOrEmpty(objGlobals.objSession.GetValue("MyPermission")) Then
                objGlobals.objDebug.Log(20, "Found existing authenticated session; clearing for SAML signon....")
                ' Any signed-in session is cleared, so the identity comes from the SAML response
                ' and not from an earlier login.
                objGlobals.objSession.Clear()
            End If

            objGlobals.GetIncomingVariables(True)

            objGlobals.GetOrgID("")
            ' Integer.Parse throws if OrgID is not an integer string.
            objGlobals.objUser.ActAsAnonymousInInst(Integer.Parse(objGlobals.OrgID))

            ' The session cookie is marked HttpOnly and Secure only when it is already in this
            ' response's cookies.
            If objGlobals.objUtility.CookiesContains(objGlobals.MyResponse.Cookies, "ASP.NET_SessionId") Then
                Dim aspnetcookie As HttpCookie = objGlobals.MyResponse.Cookies("ASP.NET_SessionId")
                aspnetcookie.HttpOnly = True
                aspnetcookie.Secure = True
            End If

            Dim langcode As String = objGlobals.GetLangCode()
            If langcode <> "" Then
                objGlobals.objI11N.SetLang(langcode)
            End If

            ' Try to get a chosen IdP from the client.  There are two sources 
            ' for this value - a cookie (persistent storage, i.e. they 
            ' indicated they wanted it saved) and a query string variable 
            ' (ephemeral) to override it.  In either case, use the given 
            ' value, and write it to a cookie if that is indicated.  If we
            ' have a remembered IdP ID we can use the SAML metadata to 
            ' automatically redirect to the given IdP instead of having the 
            ' user choose.
            Dim idpid As String = String.Empty
            Dim dosaveidp As Boolean = False

            ' The cookie value is used as it is. Only the query-string value below goes through
            ' CustomClean.
            If Array.IndexOf(Request.Cookies.AllKeys, "SAMLIdPID") >= 0 Then
                idpid = Request.Cookies("SAMLIdPID").Value
                ' A cookie-sourced ID is written back on use, which renews its expiry.
                dosaveidp = True
                objGlobals.objDebug.Log(60, $"Found IdP ID {idpid} in persistent cookie")
            End If

            Dim idpid_query As String = Request.QueryString("idpid")
            If Not String.IsNullOrEmpty(idpid_query) Then
                ' A query-string ID overrides the cookie and is passed through CustomClean with
                ' the digit set before use.
                idpid = ClassLib.SILUtility.CustomClean("0123456789", idpid_query)
                If Request.QueryString("idpidstore") = "1" Then
                    dosaveidp = True
                End If
                objGlobals.objDebug.Log(60, $"Found IdP ID {idpid} in query string")
                ' These keys are removed so the IdP selection is not echoed back in RelayState.
                m_relaystatequeryhash.Remove("idpid")
                m_relaystatequeryhash.Remove("idpidstore")
            End If

            Dim allentities As List(Of EntityInformation) = objGlobals.objEngine.orgEngine.InstGetSAMLEntities(True, True)

            ' The first SP entry supplies the issuer and the signing certificate.
            Dim spinfo As SPInformation = allentities.Find(Function(entity) TypeOf entity Is SPInformation)
            Dim idps As List(Of IdPInformation) = allentities.FindAll(Function(entity) TypeOf entity Is IdPInformation).ConvertAll(Of IdPInformation)(Function(entity) CType(entity, IdPInformation))

            'check counts instead of throwing exceptions to detect lack of configured IdPs
            If idps.Count > 0 Then
                ' Is the IdP ID "idpid" among the list of IdPs the user gave us?
                Dim idp As IdPInformation = Nothing

                ' With exactly one IdP it is used whatever idpid holds, so a stale cookie or query
                ' value cannot block signon.
                If idps.Count = 1 Then
                    idp = idps(0)
                ElseIf Not String.IsNullOrEmpty(idpid) Then
                    ' The match is an exact string comparison on DatabaseID. An unknown ID falls
                    ' through to the chooser page.
                    idp = idps.Find(Function(idp_element) idp_element.DatabaseID.Equals(idpid))
                End If

                If idp IsNot Nothing Then
                    objGlobals.objDebug.Log(60, "Using Identity Provider ID: " & idp.DatabaseID)

                    If dosaveidp Then
                        'save ID for next time
                        Response.Cookies("SAMLIdPID").Value = idpid
                        Response.Cookies("SAMLIdPID").Expires = objGlobals.objUtility.MakeCookieExpireDate(objGlobals.LongTermCookieDuration)
                    End If

                    ' The first enabled endpoint wins, so the order of SingleSignonEndpoints
                    ' decides which one is used.
                    Dim endpoint As EndpointInformation = idp.SingleSignonEndpoints.Find(Function(endpointinfo) endpointinfo.Enabled)
                    If endpoint Is Nothing Then
                        objGlobals.objDebug.Log(30, "No enabled SSO endpoint for the selected IdP; redirecting to human interface")
                        RedirectToHuman()
                        Return
                    End If

                    ' Create an authentication request.
                    Dim authnRequest As New AuthnRequest()

                    ' Set the issuer of the authentication request.
                    authnRequest.Issuer = New Issuer(spinfo.EntityID)

                    ' Specify the destination - the IdP single signon service. The destination
                    ' is used by the SAML processor when sending the authentication request.
                    authnRequest.Destination = endpoint.EndPoint.ToString()

                    ' The request is serialized once. The POST branch signs this element, and the
                    ' redirect branch is given the key to sign its query-string form.
                    Dim samlDoc As XmlElement = authnRequest.ToXml()

                    ' Get certificate and private key for signing.
                    Dim certInfo As CertificateInformation = spinfo.getFirstSigningCertificate(True)
                    Dim cert As System.Security.Cryptography.X509Certificates.X509Certificate2 = Nothing
                    Dim priv As System.Security.Cryptography.AsymmetricAlgorithm = Nothing

                    ' Without a signing certificate, cert and priv stay Nothing and the request is
                    ' sent unsigned.
                    If certInfo IsNot Nothing Then
                        cert = certInfo.Cert
                        priv = cert.PrivateKey
                    End If

                    ' The request ID is recorded before the message is sent, so it already exists
                    ' by the time any response arrives.
                    objGlobals.objEngine.SAMLSaveMessageReference(authnRequest.ID, MessageDirection.Outbound, DateTime.MinValue)
                    Dim certSignatureDigest As String = String.Empty
                    Dim certXmlDigest As String = String.Empty
                    ' The digest and signature algorithm names come from the certificate and are
                    ' used by both bindings.
                    ClassLib.SILUtility.SetXmlDigestSignatureAlgorithmsFromCert(cert, certSignatureDigest, certXmlDigest)
                    Select Case endpoint.Binding
                        Case Saml20Constants.ProtocolBinding.HttpPost
                            ' Sign the authentication request.
                            If cert IsNot Nothing Then
                                SAMLMessageSignature.Generate(samlDoc, priv, cert, Nothing, certSignatureDigest, certXmlDigest)
                            End If

                            ' Send the authentication request. Used to send the SAML document
                            ' using the HTTP-POST binding.
                            objGlobals.objDebug.Log(60, $"Sending SAML authentication request with ID '{authnRequest.ID}' to IdP endpoint '{endpoint.EndPoint.ToString()}' using HTTP-POST")
                            ' RelayState carries the original query, minus idpid and idpidstore,
                            ' so the user's parameters survive the round trip.
                            ServiceProvider.SendAuthnRequestByHTTPPost(New HttpResponseWrapper(Response), endpoint.EndPoint.ToString(), samlDoc, m_relaystatequeryhash.ToString())
                        Case Saml20Constants.ProtocolBinding.HttpRedirect
                            ' Send the authentication request. Used to send the authentication request
                            ' using the HTTP-Redirect binding. The SAML document and relay state are
                            ' passed on the query string.
                            objGlobals.objDebug.Log(60, $"Sending SAML authentication request with ID '{authnRequest.ID}' to IdP endpoint '{endpoint.EndPoint.ToString()}' using HTTP-Redirect")
                            ' In the redirect binding the signature covers the query string, so
                            ' the key and digest are passed instead of a signed samlDoc.
                            ServiceProvider.SendAuthnRequestByHTTPRedirect(New HttpResponseWrapper(Response), endpoint.EndPoint.ToString(), samlDoc, m_relaystatequeryhash.ToString(), priv, certXmlDigest)
                        Case Else
                            objGlobals.objDebug.Log(30, $"Unknown SSO endpoint binding type {endpoint.Binding}; redirecting to human interface")
                            ' Response.Redirect(url) ends the response, so the cleanup after the
                            ' Select is not reached on this path.
                            RedirectToHuman()
                    End Select

                    objGlobals.CleanupVariables()
                    ' Response.End ends the request, so Return is not reached in practice.
                    Response.[End]()
                    Return
                Else

                    ' This is a shared owner document for the IdP XML fragments; only their
                    ' OuterXml is kept.
                    Dim xmldoc As New XmlDocument

                    Dim idp_list As New StringBuilder
                    Dim userstr As String = objGlobals.objUser.XMLIdentity("")
                    idp_list.Append(userstr)
                    ClassLib.SILUtility.MakeTag(idp_list, "Browser", objGlobals.AgentBrand)
                    ClassLib.SILUtility.MakeTag(idp_list, "BrowserVersion", objGlobals.AgentVersion)
                    ' The header is rendered separately with its own stylesheet and embedded as
                    ' CDATA.
                    Dim xmlheader As String = objGlobals.objUtility.XMerge(ClassLib.SILUtility.MakeTag("root", userstr, ClassLib.SILUtility.MakeTag("ForceNoSkipRepetitiveNavigation", "1")), "tabsanon25.xsl")
                    ClassLib.SILUtility.MakeCDataTag(idp_list, "Header", xmlheader)

                    For Each idpinfo As IdPInformation In idps
                        idp_list.Append(idpinfo.ToXML(xmldoc, False).OuterXml)
                    Next

                    ' include any extra query params to pass to the Login page, such as Lang=zh
                    Dim query_dict As SILDictionary(Of String, String) = objGlobals.MakeQueryDict(Integer.MaxValue)
                    For Each query_param As String In query_dict.Keys
                        ClassLib.SILUtility.MakeTag(idp_list, "QueryParam",
                                                    ClassLib.SILUtility.MakeTag("Name", query_param),
                                                    ClassLib.SILUtility.MakeTag("Value", query_dict(query_param)))
                    Next

                    ClassLib.SILUtility.WrapWithTag(idp_list, "root")
                    Dim str As String = objGlobals.objUtility.XMerge(idp_list.ToString(), "samlsignonchooseidp.xsl")
                    objGlobals.CleanupVariables()

                    ' Print the form and produce the output for the XSL
                    objGlobals.SetHTTPToNoCaching()
                    objGlobals.SetHTTPSecurityHeaders()

                    Response.Write(str.Replace(System.Text.Encoding.UTF8.GetString(New Byte() {194, 160}), "&nbsp;"))                    ' It is a little hokey to replace the result of UTF8.GetString(0xc2a0) with "&nbsp;", but it is much simpler than replacing the char at char code 160 directly, which requires changes to the structure of SILUtility.Trans()
                    Response.[End]()
                    Return
                End If
            Else
                ' RedirectToHuman ends the response, so the final cleanup is not reached on this
                ' path.
                objGlobals.objDebug.Log(30, "No SAML Identity Providers configured in this org, redirecting to human interface")
                RedirectToHuman()
            End If

            ' Normalize environment and end the script's execution.

            objGlobals.CleanupVariables()
        End If
    End Sub

    ''' <summary>
    ''' Sends the user to the form login page, choosing the certificate variant when the request
    ''' carried a client certificate. The remaining query is passed along.
    ''' </summary>
    Private Sub RedirectToHuman()
        'Check for presence of cert to determine the desired page on redirect | CERTSUPP
        Dim redirectPage As String = IIf(Request.ClientCertificate.IsPresent, "humancc.aspx", "human.aspx")

        'Prepare RelayState for next request
        Response.Cookies("InitialPage").Value = redirectPage
        ' The query is appended even when empty, which leaves a trailing "?".
        Dim RedirectUrl As String = redirectPage & "?" & m_relaystatequeryhash.ToString
        Response.Redirect(RedirectUrl)
    End Sub
#End Region

End Class
End Namespace
