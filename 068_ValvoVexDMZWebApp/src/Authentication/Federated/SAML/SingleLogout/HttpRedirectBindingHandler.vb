Namespace Authentication.Federated.SAML.SingleLogout
    ''' <summary>
    ''' SAML single logout over the HTTP-Redirect binding (SAML/SLO/HTTP-Redirect): the deflated
    ''' base64 SAMLRequest or SAMLResponse of the query. Its signature is over the query
    ''' (SigAlg, Signature), checked against the identity provider's signing certificates.
    ''' </summary>
    Public Class HttpRedirectBindingHandler
        Inherits BindingHandler

        Private m_query As String = String.Empty

        Public Overrides ReadOnly Property BindingType As String
            Get
                Return "HTTP-Redirect"
            End Get
        End Property

        Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)
            MyBase.ProcessRequest(context)
            m_query = context.Request.Url.Query.TrimStart("?"c)
            setRelayState(context.Request.QueryString("RelayState"))
            Dim isRequest As Boolean = Not String.IsNullOrEmpty(context.Request.QueryString("SAMLRequest"))
            Dim message As String = If(isRequest, context.Request.QueryString("SAMLRequest"), context.Request.QueryString("SAMLResponse"))
            ProcessLogoutMessage(HttpPostBindingHandler.ReadMessage(message, True), isRequest OrElse String.IsNullOrEmpty(message))
        End Sub

        ''' <summary>The signed part of the query (message, RelayState, SigAlg as sent) verified with an RSA signing certificate of the identity provider.</summary>
        Protected Overrides Function ValidateSignature(ByVal MessageXML As System.Xml.XmlElement, ByVal IsRequest As Boolean) As Boolean
            Dim parts As New Dictionary(Of String, String)
            For Each pair As String In m_query.Split("&"c)
                Dim eq As Integer = pair.IndexOf("="c)
                If eq > 0 Then parts(pair.Substring(0, eq)) = pair
            Next
            Dim field As String = If(IsRequest, "SAMLRequest", "SAMLResponse")
            If Not parts.ContainsKey(field) OrElse Not parts.ContainsKey("SigAlg") OrElse Not parts.ContainsKey("Signature") Then
                Return MyBase.ValidateSignature(MessageXML, IsRequest)
            End If
            Dim signedText As String = parts(field) & If(parts.ContainsKey("RelayState"), "&" & parts("RelayState"), "") & "&" & parts("SigAlg")
            Dim sigAlg As String = System.Web.HttpUtility.UrlDecode(parts("SigAlg").Substring(7))
            Dim hash As System.Security.Cryptography.HashAlgorithmName = If(sigAlg.EndsWith("rsa-sha1"), System.Security.Cryptography.HashAlgorithmName.SHA1, System.Security.Cryptography.HashAlgorithmName.SHA256)
            Dim signature As Byte()
            Try
                signature = Convert.FromBase64String(System.Web.HttpUtility.UrlDecode(parts("Signature").Substring(10)))
            Catch ex As FormatException
                signature = New Byte() {}
            End Try
            If IdPInfo IsNot Nothing AndAlso IdPInfo.getSigningCertificates(True).Exists(
                Function(certinfo)
                    Dim rsa = System.Security.Cryptography.X509Certificates.RSACertificateExtensions.GetRSAPublicKey(certinfo.Cert)
                    Return rsa IsNot Nothing AndAlso rsa.VerifyData(System.Text.Encoding.UTF8.GetBytes(signedText), signature, hash, System.Security.Cryptography.RSASignaturePadding.Pkcs1)
                End Function) Then
                Return True
            End If
            Return MyBase.ValidateSignature(MessageXML, IsRequest)
        End Function
    End Class
End Namespace
