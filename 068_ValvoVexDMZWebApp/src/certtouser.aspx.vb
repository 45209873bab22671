' Once SILCertToUser.Main succeeds, redirects to the URL it returns, adding orgid and quiet
' parameters when OrgID or LoginName is set. On failure it writes the error description instead.
Option Strict On
Option Explicit On

Imports System
Imports ValvoVex.DMZ.ClassLib

Public Class certtouser
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim U As String, objguestaccess As New SILCertToUser
        Call objguestaccess.Main(Request, Response, Session, Application, Page)
        If objguestaccess.ErrorCode = ErrNum.NoErr Then
            U = objguestaccess.GetRedirectUrl()
            Dim cparams As String = String.Empty
            If (objguestaccess.OrgID <> String.Empty) Then
                cparams = SILUtility.DelimitAppend(cparams, "orgid=" + objguestaccess.OrgID, "&")
            End If
            If (objguestaccess.LoginName <> String.Empty) Then
                ' Only whether LoginName is non-empty matters; its value is not put into the URL.
                cparams = SILUtility.DelimitAppend(cparams, "quiet=1", "&")
            End If
            If (cparams <> String.Empty) Then
                U = U + "?" + cparams
            End If
            ' Response.Redirect with one argument ends the response, so nothing after it runs.
            Response.Redirect(U)
        Else
            Response.Write("Error reconciling client certificate: " + objguestaccess.ErrorDescription)
        End If
    End Sub

End Class
