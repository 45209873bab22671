' The OWIN startup entry point, which hands all pipeline setup to
' ValvoVex.DMZ.WebApi.Startup.Configuration with the same app builder.
Imports ValvoVex.DMZ.WebApi
Imports Microsoft.Owin
Imports Owin
Imports Microsoft.Owin.Host.SystemWeb

Public Class OwinStartup
    Public Sub Configuration(app As IAppBuilder)
        ' OwinHttpHandler below is thrown away variable, BSC-1068
        Dim MicrosoftOwinHostSystemWeb_OwinHttpHandler_DoesNotGetTrimmedAway = GetType(OwinHttpHandler)

        Call New ValvoVex.DMZ.WebApi.Startup().Configuration(app)
    End Sub
End Class
