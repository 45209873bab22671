' Page that writes whatever SILAjax.GetResponse returns for the current request as the response
' body.
Imports ValvoVex.DMZ.ClassLib


Public Class ajax
	Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) _
            Handles Me.Load
        Dim ajax As New SILAjax
        Response.Write(ajax.GetResponse(Request, Response, Session, Application))
    End Sub

End Class
