Namespace Authentication.Federated.SAML.SingleLogout
    ''' <summary>
    ''' SAML single logout over the HTTP-POST binding (SAML/SLO/HTTP-Post): the base64 SAMLRequest or
    ''' SAMLResponse form field, with its RelayState, handed to the base handler.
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
            setRelayState(context.Request.Form("RelayState"))
            Dim isRequest As Boolean = Not String.IsNullOrEmpty(context.Request.Form("SAMLRequest"))
            Dim message As String = If(isRequest, context.Request.Form("SAMLRequest"), context.Request.Form("SAMLResponse"))
            ProcessLogoutMessage(ReadMessage(message, False), isRequest OrElse String.IsNullOrEmpty(message))
        End Sub

        ''' <summary>The message XML of a base64 (deflated for the redirect binding) field, or Nothing when it holds none.</summary>
        Friend Shared Function ReadMessage(ByVal message As String, ByVal deflated As Boolean) As System.Xml.XmlElement
            If String.IsNullOrEmpty(message) Then
                Return Nothing
            End If
            Try
                Dim bytes As Byte() = Convert.FromBase64String(message)
                If deflated Then
                    Using input As New System.IO.Compression.DeflateStream(New System.IO.MemoryStream(bytes), System.IO.Compression.CompressionMode.Decompress),
                          output As New System.IO.MemoryStream()
                        input.CopyTo(output)
                        bytes = output.ToArray()
                    End Using
                End If
                Dim doc As New System.Xml.XmlDocument With {.PreserveWhitespace = True, .XmlResolver = Nothing}
                doc.LoadXml(System.Text.Encoding.UTF8.GetString(bytes))
                Return doc.DocumentElement
            Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is System.Xml.XmlException OrElse TypeOf ex Is System.IO.InvalidDataException
                Return Nothing
            End Try
        End Function
    End Class
End Namespace
