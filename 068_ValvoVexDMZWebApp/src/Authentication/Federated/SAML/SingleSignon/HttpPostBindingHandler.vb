Namespace Authentication.Federated.SAML.SingleSignon
    ''' <summary>
    ''' SAML single sign-on over the HTTP-POST binding (SAML/SSO/HTTP-Post): the base64 SAMLResponse
    ''' form field, with its RelayState, authenticated by the base handler.
    ''' </summary>
    Public Class HttpPostBindingHandler
        Inherits BindingHandler

        Public Overrides ReadOnly Property BindingType As String
            Get
                Return "HTTP-POST"
            End Get
        End Property

        Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)
            MyBase.ProcessRequest(context)
            SetRelayState(context.Request.Form("RelayState"))
            AuthenticateSAMLResponse(SingleLogout.HttpPostBindingHandler.ReadMessage(context.Request.Form("SAMLResponse"), False))
        End Sub
    End Class
End Namespace
