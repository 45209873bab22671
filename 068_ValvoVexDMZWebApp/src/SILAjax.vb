' Answers AJAX calls with JSON tokens, using the request, user, engine and debug logger held in
' the shared SILGlobals field. A "/csp-report" path is handled first: its body is parsed, each
' property of its "csp-report" object is logged, and an empty string value is returned. Any other
' request is routed by its lowercased transaction name. That name selects a user's address book as
' an array, wizard metadata, or an empty string for an unknown transaction.
Imports System.Collections.Generic
Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.DMZ.Core
Imports System.IO
Imports Newtonsoft.Json.Linq
Imports ValvoVex.DMZ.Application.Contracts.Users
Imports ValvoVex.DMZ.Application.Contracts.WizardMetadata


Public Class SILAjax
    Private m_globs As SILGlobals
    Private Function ProcessRequest() As JToken
        If m_globs.MyRequest.PathInfo.ToLower = "/csp-report" Then
            m_globs.objDebug.Log(60, "CSP length: " & m_globs.MyRequest.ContentLength.ToString)
            Dim json As String = ""
            ' Any read or parse failure, including a body with no "csp-report" object, is only
            ' logged, so the reply is still the empty value below.
            Try
                If m_globs.MyRequest.ContentLength > 0 Then
                    json = (New StreamReader(m_globs.MyRequest.GetBufferedInputStream)).ReadToEnd()
                    m_globs.objDebug.Log(60, "csp-report: " & json)
                    Dim MyReportObj As JObject = JObject.Parse(json)("csp-report")
                    For Each [property] As JProperty In MyReportObj.Properties
                        m_globs.objDebug.Log(60, "CSP-property: " & [property].Name & " " & [property].Value.ToString)
                    Next
                End If
            Catch ex As Exception
                m_globs.objDebug.Log(60, "Exception caught parsing JSON: " & ex.Message)
            End Try
            Return New JValue(String.Empty)
        End If

        Dim AjaxData As JToken
        Select Case m_globs.Transaction.ToLower
            Case "useraddressbooklist"
                Dim UserID As String
                ' An empty first argument means the caller's own address book is listed.
                If m_globs.Arg01 = "" Then
                    UserID = m_globs.objUser.Username
                Else
                    UserID = m_globs.Arg01
                End If

                ' If the caller lacks "sendas" rights on that user, the reply is an empty string
                ' rather than an empty array.
                If m_globs.objUser.MayXUser(UserID, m_globs.objUser.InstID, "sendas", 10) = False Then
                    AjaxData = New JValue(String.Empty)
                Else
                    AjaxData = New JArray()
                    Dim UserMappings As SILDictionary(Of String, String) = Nothing
                    ' The mapping dictionary is created only when the institution does not require
                    ' unique full names. It is passed to the address book call and otherwise stays
                    ' Nothing.
                    If SILUtility.IntToBool(m_globs.objUser.InstRequireUniqueFullNames) = False Then
                        UserMappings = New SILDictionary(Of String, String)(String.Empty)
                    End If
                    Dim MyStrings As List(Of SILDictionary(Of String, String)) = m_globs.objEngine.userEngine.UserListUserAddressBook(UserID, "", "Name", "asc", UserMappings)

                    For Each MyDict As SILDictionary(Of String, String) In MyStrings
                        Dim LoginName As String = String.Empty
                        If MyDict("Type") <> "unreg" Then
                            ' A login name is sent only for entries that are not "unreg" and whose
                            ' lowercased name is a key in the mappings. When unique full names are
                            ' required, loginname is always empty.
                            If Not UserMappings Is Nothing AndAlso UserMappings.ContainsKey(MyDict("Name").ToLower) Then
                                LoginName = MyDict("LoginName")
                            End If
                        End If

                        CType(AjaxData, JArray).Add(New JObject(New JProperty("type", MyDict("Type")),
                                                        New JProperty("id", MyDict("ID")),
                                                        New JProperty("fullname", MyDict("Name")),
                                                        New JProperty("email", MyDict("Email")),
                                                        New JProperty("loginname", LoginName)))
                    Next
                End If
            Case "wizardmetadata"
                ' The metadata is always for the logged-in user, whatever Arg01 holds.
                AjaxData = JToken.FromObject(CreateWizardMetadataService(m_globs.objEngine, m_globs.objUser).GetWizardMetadata(m_globs.objUser.Username))
            Case Else
                AjaxData = New JValue(String.Empty)
        End Select
        Return AjaxData
    End Function

    ''' <summary>
    ''' A new service is built on each call, with DAOs over the given user and engine.
    ''' </summary>
    Private Function CreateWizardMetadataService(objEngine As SILEngine, objUser As SILUser) As IWizardMetadataService
        Dim userInfoDao As SilUserUserInfoDAO = New SilUserUserInfoDAO(objUser)
        Dim foldersDao As IFoldersDAO = New SilEngineFoldersDAO(objEngine)
        Return New WizardMetadataService(userInfoDao, foldersDao)
    End Function

End Class
