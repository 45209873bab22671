Namespace Authentication.Federated.SAML.SingleSignon
    ''' <summary>
    ''' SAML single sign-on over the HTTP-Artifact binding (SAML/SSO/HTTP-Artifact): the SAMLart
    ''' artifact would be resolved at the identity provider's artifact resolution service, which the
    ''' SAML stand-in does not talk to; the sign-on is refused with that reason.
    ''' </summary>
    Public Class HttpArtifactBindingHandler
        Inherits BindingHandler

        Public Overrides ReadOnly Property BindingType As String
            Get
                Return "HTTP-Artifact"
            End Get
        End Property

        Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)
            MyBase.ProcessRequest(context)
            SetRelayState(If(context.Request.Form("RelayState"), context.Request.QueryString("RelayState")))
            Globals.objDebug.Log(30, "HttpArtifactBindingHandler.ProcessRequest: SAML artifact resolution is not available")
            SetSAMLResponseError("SAML artifact resolution is not available")
            AuthenticateSAMLResponse(Nothing)
        End Sub
    End Class
End Namespace
