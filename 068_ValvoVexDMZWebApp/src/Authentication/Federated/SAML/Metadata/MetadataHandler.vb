Namespace Authentication.Federated.SAML.Metadata
    ''' <summary>
    ''' The organization's SAML service provider metadata (SAML/Metadata.xml): its entity ID, signing
    ''' certificate and the sign-on and logout endpoints of this site. An organization without a
    ''' service provider gets 404 and says SAML is not configured.
    ''' </summary>
    Public Class MetadataHandler
        Inherits OrgUrlHttpHandler

        Private Const MetadataNS As String = "urn:oasis:names:tc:SAML:2.0:metadata"

        Public Overrides ReadOnly Property IsReusable As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)
            MyBase.ProcessRequest(context)
            Globals.InitVariables(True)
            Globals.GetOrgID(UrlOrgID)
            Dim orgId As Integer
            Dim sp As ClassLib.Authentication.Federated.SPInformation = Nothing
            If Integer.TryParse(Globals.OrgID, orgId) Then
                Globals.objUser.ActAsAnonymousInInst(orgId)
                sp = Globals.objEngine.orgEngine.InstGetSAMLSP()
            End If
            If sp Is Nothing Then
                context.Response.StatusCode = 404
                context.Response.ContentType = "text/plain"
                context.Response.Write("SAML is not configured for this organization")
                Return
            End If

            Dim doc As New System.Xml.XmlDocument()
            Dim entity = doc.AppendChild(doc.CreateElement("md", "EntityDescriptor", MetadataNS))
            CType(entity, System.Xml.XmlElement).SetAttribute("entityID", sp.EntityID)
            Dim descriptor = CType(entity.AppendChild(doc.CreateElement("md", "SPSSODescriptor", MetadataNS)), System.Xml.XmlElement)
            descriptor.SetAttribute("protocolSupportEnumeration", "urn:oasis:names:tc:SAML:2.0:protocol")
            Dim certinfo = sp.getFirstSigningCertificate(True)
            If certinfo IsNot Nothing Then
                Dim key = CType(descriptor.AppendChild(doc.CreateElement("md", "KeyDescriptor", MetadataNS)), System.Xml.XmlElement)
                key.SetAttribute("use", "signing")
                key.AppendChild(doc.CreateElement("ds", "KeyInfo", System.Security.Cryptography.Xml.SignedXml.XmlDsigNamespaceUrl)) _
                   .AppendChild(doc.CreateElement("ds", "X509Data", System.Security.Cryptography.Xml.SignedXml.XmlDsigNamespaceUrl)) _
                   .AppendChild(doc.CreateElement("ds", "X509Certificate", System.Security.Cryptography.Xml.SignedXml.XmlDsigNamespaceUrl)).InnerText = Convert.ToBase64String(certinfo.Cert.RawData)
            End If
            ' The endpoints of this site, beside this handler's own path.
            Dim base As String = context.Request.Url.GetLeftPart(UriPartial.Path)
            base = base.Substring(0, base.Length - "Metadata.xml".Length)
            For Each service In {Tuple.Create("SingleLogoutService", "HTTP-POST", "SLO/HTTP-Post"), Tuple.Create("SingleLogoutService", "HTTP-Redirect", "SLO/HTTP-Redirect"),
                                 Tuple.Create("AssertionConsumerService", "HTTP-POST", "SSO/HTTP-Post"), Tuple.Create("AssertionConsumerService", "HTTP-Artifact", "SSO/HTTP-Artifact")}
                Dim endpoint = CType(descriptor.AppendChild(doc.CreateElement("md", service.Item1, MetadataNS)), System.Xml.XmlElement)
                endpoint.SetAttribute("Binding", "urn:oasis:names:tc:SAML:2.0:bindings:" & service.Item2)
                endpoint.SetAttribute("Location", base & service.Item3)
                If service.Item1 = "AssertionConsumerService" Then
                    endpoint.SetAttribute("index", descriptor.GetElementsByTagName("AssertionConsumerService", MetadataNS).Count - 1)
                End If
            Next
            context.Response.ContentType = "application/samlmetadata+xml"
            context.Response.Write(doc.OuterXml)
        End Sub
    End Class
End Namespace
