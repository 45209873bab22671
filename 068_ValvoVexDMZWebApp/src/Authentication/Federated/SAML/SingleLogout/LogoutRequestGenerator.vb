' Builds a SAML logout request for one user session and sends it from this service provider to an
' identity provider's single logout endpoint. The constructor loads the SP and the named IdP
' configuration and stores the caller's NameID XML, the session index, and whether the user or an
' admin started the logout. SendLogoutRequestAsync picks an enabled endpoint and has
' BuildLogoutRequest assemble the message. It then records the message ID as an outstanding logout
' request and writes the message into the current response through the HTTP-POST or HTTP-Redirect
' binding. It returns True only when one of those two bindings sent the message.
Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.DMZ.ClassLib.Authentication.Federated
Imports ValvoVex.DMZ.ClassLib.Authentication.Federated.SAML
Imports ComponentSpace.SAML2
Imports ComponentSpace.SAML2.Assertions
Imports ComponentSpace.SAML2.Bindings
Imports ComponentSpace.SAML2.Protocols
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml
Imports System.Web

Namespace Authentication.Federated.SAML.SingleLogout
    Public Class LogoutRequestGenerator
        Protected m_globals As SILGlobals
        Protected m_sp As SPInformation
        Protected m_idp As IdPInformation
        Protected m_nameidxml As System.Xml.XmlElement
        Protected m_sessionindex As String
        Protected m_isprincipal As Boolean

        Public Sub New(ByVal siGlobs As SILGlobals, ByVal IdPID As String, ByVal NameIDXml As System.Xml.XmlElement, ByVal SessionIndex As String, Optional ByVal IsPrincipal As Boolean = True)
            m_globals = siGlobs
            ' Either lookup may leave its field Nothing; SendLogoutRequestAsync checks both, logs
            ' the failure and returns False instead of throwing.
            m_sp = siGlobs.objEngine.orgEngine.InstGetSAMLSP()

            m_idp = siGlobs.objEngine.orgEngine.InstGetSAMLIdP(IdPID)

            m_nameidxml = NameIDXml
            m_sessionindex = SessionIndex
            m_isprincipal = IsPrincipal
        End Sub

        Public Function SendLogoutRequestAsync() As Boolean

            If (Not m_sp Is Nothing) Then
                If Not m_idp Is Nothing Then

                    ' Only the first enabled endpoint in list order is used; with none enabled,
                    ' dest is Nothing and the method logs and returns False.
                    Dim dest As EndpointInformation = m_idp.SingleLogoutEndpoints.Find(Function(endpoint) endpoint.Enabled = True)
                    If Not dest Is Nothing Then

                        Dim LReq As LogoutRequest = BuildLogoutRequest(dest)

                        Dim elem As System.Xml.XmlElement = LReq.ToXml()

                        Dim certinfo = m_sp.getFirstSigningCertificate(True)
                        Dim Certificate As X509Certificate2 = Nothing
                        Dim PrivateKey As AsymmetricAlgorithm = Nothing


                        ' Without a signing certificate both stay Nothing: the POST branch then
                        ' skips signing, and the Redirect branch passes the Nothing key on to the
                        ' binding.
                        If Not certinfo Is Nothing Then
                            Certificate = certinfo.Cert
                            PrivateKey = certinfo.Cert.PrivateKey
                        End If

                        ' Recorded before sending because each binding branch writes the message
                        ' into the response and returns at once.
                        m_globals.objEngine.SAMLSaveMessageReference(LReq.ID, SAMLWebMessageReference.SAMLMessageReferenceType.OutstandingLogoutRequest, DateTime.MinValue)

                        Dim signaturetype As String = String.Empty
                        Dim digesttype As String = String.Empty
                        ' Signature and digest algorithm names are derived from the certificate,
                        ' even when it is Nothing, and both bindings reuse them.
                        SILUtility.SetXmlDigestSignatureAlgorithmsFromCert(Certificate, signaturetype, digesttype)

                        Select Case dest.Binding

                            Case EndpointInformation.SamlMessageBinding.HTTPPOST
                                If Not PrivateKey Is Nothing Then
                                    ' POST carries an enveloped XML signature, so it must be added
                                    ' to elem before sending; the Redirect binding instead
                                    ' receives the key and signs the query string itself.
                                    SAMLMessageSignature.Generate(elem, PrivateKey, Certificate, Nothing, signaturetype, digesttype)
                                End If

                                m_globals.objDebug.Log(60, String.Format("LogoutRequestGenerator.SendLogoutRequestAsync: Sending logout request with ID '{0}' to IdP endpoint '{1}' using HTTP-POST", LReq.ID, dest.EndPoint.ToString))
                                HTTPPostBinding.SendRequest(m_globals.MyResponse, dest.EndPoint.ToString(), elem, BuildRelayState())
                                Return True

                            Case EndpointInformation.SamlMessageBinding.HTTPREDIRECT

                                m_globals.objDebug.Log(60, String.Format("LogoutRequestGenerator.SendLogoutRequestAsync: Sending logout request with ID '{0}' to IdP endpoint '{1}' using HTTP-Redirect", LReq.ID, dest.EndPoint.ToString))
                                HTTPRedirectBinding.SendRequest(m_globals.MyResponse, dest.EndPoint.ToString(), elem, BuildRelayState(), PrivateKey, digesttype)
                                Return True

                            ' Any other binding falls through to Return False without sending.
                            Case Else
                                m_globals.objDebug.Log(30, String.Format("LogoutRequestGenerator.SendLogoutRequestAsync: Unsupported single logout service endpoint binding type '{0}'", dest.Binding))
                        End Select
                    Else
                        m_globals.objDebug.Log(30, "LogoutRequestGenerator.SendLogoutRequestAsync: Unable to determine Identity Provider single logout service endpoint")
                    End If
                Else
                    m_globals.objDebug.Log(30, "LogoutRequestGenerator.SendLogoutRequestAsync: Unable to load Identity Provider info")
                End If
            Else
                m_globals.objDebug.Log(30, "LogoutRequestGenerator.SendLogoutRequestAsync: Unable to load Service Provider info")
            End If


            Return False
        End Function

        Protected Function BuildLogoutRequest(ByVal destination As EndpointInformation) As LogoutRequest

            Dim lr As New LogoutRequest
            lr.Issuer = New Issuer(m_sp.EntityID)
            lr.Destination = destination.EndPoint.ToString()

            ' Exactly one of EncryptedID or NameID is set: with an IdP encryption certificate the
            ' NameID is AES-256 encrypted under its public key, otherwise it is sent in clear.
            Dim certinfo = m_idp.getFirstEncryptionCertificate(True)
            If Not certinfo Is Nothing Then
                'include encrypted userid!
                Dim NID As New NameID(m_nameidxml)
                lr.EncryptedID = New EncryptedID(NID, certinfo.Cert.PublicKey.Key, New EncryptionMethod(EncryptedXml.XmlEncAES256Url), Nothing)
            Else
                lr.NameID = New NameID(m_nameidxml)
            End If

            ' A session index is optional; an empty one leaves SessionIndexes empty.
            If Not String.IsNullOrEmpty(m_sessionindex) Then
                lr.SessionIndexes.Add(New SessionIndex(m_sessionindex))
            End If
            ' The reason separates a user-initiated logout from one forced by an administrator, as
            ' chosen by the constructor's IsPrincipal.
            If m_isprincipal Then
                lr.Reason = "urn:oasis:names:tc:SAML:2.0:logout:user"
            Else
                lr.Reason = "urn:oasis:names:tc:SAML:2.0:logout:admin"
            End If

            Return lr
        End Function

        Protected Function BuildRelayState() As String
            ' For example, InstID 42 gives "orgid=42", the key that BindingHandler.SetRelayState
            ' also recognizes.
            Return "orgid=" + CType(m_globals.objUser.InstID, String)
        End Function
    End Class
End Namespace
