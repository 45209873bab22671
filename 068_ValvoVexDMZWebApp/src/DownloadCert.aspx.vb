' Page that hands the request, response, session and application to SILDownloadCert.Main to
' produce its output.
Imports ValvoVex.DMZ.ClassLib


Public Class DownloadCert
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim objSILDownloadCert As New SILDownloadCert
        objSILDownloadCert.Main(Request, Response, Session, Application)
    End Sub

End Class
