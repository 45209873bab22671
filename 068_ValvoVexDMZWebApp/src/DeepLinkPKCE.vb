' Builds app deep links that carry either an authorization code or an error. GenerateSuccess asks
' GenerateAuthorizationCode for a code, and that method first stores a row through
' SaveAuthorizationCode. It then encrypts the challenge, login name, expiration and nonce with the
' org's key. If the insert fails, no code is made and GenerateSuccess returns an error link
' instead. Each link starts with the scheme chosen in the constructor and carries its data in the
' query string.
Imports System.Text
Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.DMZ.Core
Imports Thinktecture.IdentityModel.Extensions
Imports Thinktecture.IdentityModel.Http.Hawk.Core.Helpers
Imports Thinktecture.IdentityModel.Tokens
Imports Web = System.Web

Public Class DeepLinkPKCE
    Private ReadOnly _globals As SILGlobals
    Private ReadOnly _deepLinkUrl As String

    Sub New(globals As SILGlobals, client As String)
        _globals = globals

        _deepLinkUrl = If(client = "mobile", "com.syrelia.valvovex://", "valvovex://")
    End Sub

    Public Function GenerateSuccess(orgId As Integer, codeChallenge As String, loginName As String, codeAssertionExpiration As Date) As String
        Dim authorizationCode As String = GenerateAuthorizationCode(orgId, loginName, codeChallenge, codeAssertionExpiration)
        ' GenerateAuthorizationCode returns Nothing when the database insert fails, so that case
        ' ends up here.
        If (String.IsNullOrWhiteSpace(authorizationCode)) Then
            Return GenerateError("Authorization code generation error")
        End If

        Dim deepLink As New StringBuilder(_deepLinkUrl)
        ' The code comes from UrlTokenEncode, so it is already URL-safe and is appended without
        ' further escaping.
        deepLink.Append($"?authorization_code={authorizationCode}&orgid={orgId}")
        _globals.objDebug.Log(60, $"{NameOf(GenerateSuccess)} Success link generated for deep link url '{_deepLinkUrl}'")

        Return deepLink.ToString()
    End Function

    Public Function GenerateError(errorDescription As String) As String
        Dim deepLink As New StringBuilder(_deepLinkUrl)
        ' errorDescription is escaped before it is placed in the link.
        deepLink.Append($"?error={Uri.EscapeDataString(If(errorDescription, ""))}")
        _globals.objDebug.Log(60, $"{NameOf(GenerateError)}: Error link generated for deep link url '{_deepLinkUrl}' Error '{errorDescription}'")
        Return deepLink.ToString()
    End Function

    Private Function GenerateAuthorizationCode(orgId As Integer, loginName As String, codeChallenge As String, codeAssertionExpiration As Date) As String
        ' The same nonce is written to the stored row and embedded in the encrypted code, which
        ' links the two.
        Dim nonce = NonceGenerator.Generate(6)
        If Not SaveAuthorizationCode(orgId, loginName, nonce, codeAssertionExpiration) Then
            Return Nothing
        End If

        ' Fields are joined with "!@#" in the order challenge, login name, expiration, nonce. The
        ' Date is turned into text by interpolation, so the current culture sets its format.
        Dim authorizationCode = SILUtility.DBFieldEncryptByOrg($"{codeChallenge}{"!@#"}{loginName}{"!@#"}{codeAssertionExpiration}{"!@#"}{nonce}", orgId)
        ' The encrypted text is taken as UTF-8 bytes and token-encoded for safe use in the query
        ' string.
        Return Web.HttpServerUtility.UrlTokenEncode(Encoding.UTF8.GetBytes(authorizationCode))
    End Function

    Private Function SaveAuthorizationCode(orgId As Integer, loginName As String, nonce As String, codeAssertionExpiration As Date) As Boolean
        Dim errmsg As String = ""
        ' Execute's result is what gets returned; errmsg only feeds the log below.
        Dim saved As Boolean = (New SqlInsertBuilder(_globals.objWrap, SqlTable.PkceAuthorizationCode)).AddColumnValue("OrgId", orgId, True).AddColumnValue("LoginName", loginName, True).AddColumnValue("Nonce", nonce, True).AddColumnValue("Expiration", SILDBWrap.DateTimeToSNIFormat(codeAssertionExpiration), True).Execute(errmsg)
        If Not String.IsNullOrEmpty(errmsg) Then _globals.objDebug.Log(60, $"{NameOf(SaveAuthorizationCode)} error '{errmsg}'")

        Return saved
    End Function
End Class
