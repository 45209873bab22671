' Resolves the TLS client certificate on a request to a login name and organization ID by trying a
' fixed chain of lookups, then hands the result to the shared SILGlobals state. The lookups run in
' order: the certificate thumbprint in certinfo, the subject CN in certinfo, the CN as a login
' name, the subject alternative name as a login name, and finally each enabled LDAP auth source.
' The first lookup that yields exactly one user jumps to FoundUser and skips the rest. A found
' user is set up for the signon transaction; otherwise the InitialPage cookie points at a guest
' page chosen by GetRedirectUrl, which depends on Main having set ClientCertWrapper first.
Imports System.Web
Imports System.Web.SessionState
Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.DMZ.Core

Public Class SILCertToUser

    '------------------------------------
    '--       P U B L I C
    '------------------------------------

    Private siGlobs As SILGlobals
    ''' <summary>
    ''' Used only as the prefix of MethodName in log lines.
    ''' </summary>
    Private ClassName As String = "SILCert2User"
    ''' <summary>
    ''' Results for the caller to read after Main; an empty LoginName means no user was resolved and
    ''' the guest path was taken.
    ''' </summary>
    Public LoginName As String = String.Empty
    Public OrgID As String = String.Empty
    ''' <summary>
    ''' Stays 0 unless Main sets it, either to 3202 for an untrusted gateway address or to
    ''' ConnectorError.DBReadError when the authsources read fails.
    ''' </summary>
    Public ErrorCode As Integer = 0
    Public ErrorDescription As String = String.Empty
    ''' <summary>
    ''' Assigned only inside Main, and GetRedirectUrl dereferences it, so Main must run before
    ''' GetRedirectUrl.
    ''' </summary>
    Public ClientCertWrapper As SILClientCert

    ''' <summary>
    ''' Control reaches FoundUser either by GoTo from a lookup that found exactly one row, or by
    ''' falling through every lookup, so the code after the label must handle both an empty and a
    ''' filled LoginName.
    ''' </summary>
    Public Sub Main(ByRef parmRequest As HttpRequest, ByRef parmResponse As HttpResponse, ByRef parmSession As HttpSessionState, ByRef parmApplicationState As HttpApplicationState, ByRef parmPage As System.Web.UI.Page)
        Dim myPrefix As String = "certtouser.aspx"
        Dim MethodName As String = ClassName & ".Main"
        Dim authViaLDAPClientCert As Boolean = False

        ' InitGlobals must run before the logger is wired up, because objDebug is read from the
        ' initialized globals.
        siGlobs = New SILGlobals
        siGlobs.InitGlobals(parmRequest, parmResponse, parmSession, parmApplicationState)
        LogUtility.Logger = siGlobs.objDebug
        siGlobs.InitVariables(True)

        siGlobs.objDebug.Log(DebugLevel.DEBUGINFO, "---------------------- " & myPrefix & " starting ------------------------")
        ' The full raw header block goes only to the finest debug level.
        siGlobs.objDebug.Log(DebugLevel.DEBUGFINE, myPrefix & " HTTP request headers:" & vbNewLine & siGlobs.MyRequest.ServerVariables.Get("ALL_RAW"))

        ' Built from siGlobs.MyRequest; every later certificate value (hash, subject, issuer, SAN)
        ' comes from this wrapper.
        ClientCertWrapper = SILUtility.MakeCertWrapperFromRequest(siGlobs.MyRequest)
        Dim httpRequestClientCert As HttpClientCertificate = parmRequest.ClientCertificate
        ' With no certificate, every lookup is skipped, LoginName stays empty, and the request
        ' falls through to the guest cookie.
        If ClientCertWrapper.IsPresent Then

            ' When a gateway certificate is present, the connecting address must pass IsIPTrusted;
            ' otherwise error 3202 is set and all lookups are skipped, leaving LoginName empty.
            If ClientCertWrapper.IsGateWayCertificatePresent _
                AndAlso Not siGlobs.objUser.IsIPTrusted(0, parmRequest.UserHostAddress) Then
                ErrorDescription = "The Gateway IP address is not trusted"
                ErrorCode = 3202
                siGlobs.objDebug.Log(DebugLevel.DEBUGINFO, MethodName + ": " & ErrorDescription)
            Else
                ' GetCertHashString returns the SHA-1 hash as a hex string, and that string is
                ' what certinfo rows of the thumbprint data type store in CertData.
                Dim httpRequestClientCert2 As System.Security.Cryptography.X509Certificates.X509Certificate2 = ClientCertWrapper.GetX509Certificate2()
                Dim certSubject As String = httpRequestClientCert2.Subject
                Dim certHashString As String = httpRequestClientCert2.GetCertHashString()
                siGlobs.objDebug.Log(DebugLevel.DEBUGFINE, MethodName + ": Got client cert from browser with hash string '" + certHashString + "' and subject '" + certSubject + "'")

                '---- Look for DB match on the cert thumbprint
                Dim adoRS As ADORecordset = Nothing
                ' Lookup 1 matches the thumbprint. The WHERE test on
                ' institutions.AllowUsernameFromClientCert means a certinfo row only counts when
                ' its institution exists and has that flag set to '1', despite the LEFT JOIN.
                Dim query As String = "SELECT users.LoginName,certinfo.InstID FROM certinfo" & _
                    " LEFT JOIN institutions ON certinfo.InstID=institutions.ID" & _
                    " LEFT JOIN users ON certinfo.Username=users.Username" & _
                    " WHERE institutions.AllowUsernameFromClientCert='1' AND certinfo.CertType='" & CertType.WebClientCert & "' AND certinfo.DataType='" & CertDataType.CertThumbprint & "' AND certinfo.CertData='" & certHashString & "'"
                ' The return value is not checked here; the branch relies only on adoRS being set
                ' and not at EOF.
                siGlobs.objWrap.DoReadQuery(query, adoRS, True, True) ' LoadCertInfo=True
                If adoRS IsNot Nothing AndAlso Not adoRS.EOF Then
                    ' Exactly one row is required. For example, the same thumbprint stored under
                    ' two institutions gives RecordCount 2, which is logged as ambiguous and falls
                    ' through to the CN lookup.
                    If adoRS.RecordCount = 1 Then
                        LoginName = CStr(adoRS("LoginName").Value)
                        OrgID = CStr(adoRS("InstID").Value)
                        siGlobs.objDebug.Log(DebugLevel.DEBUGINFO, MethodName & ": Found matching client cert thumbprint in database for user '" & LoginName & "', orgID '" & OrgID & "'")
                        ' Skips every later lookup, so authViaLDAPClientCert stays False and
                        ' FromCertToUser records the web client cert path.
                        GoTo FoundUser
                    Else
                        siGlobs.objDebug.Log(DebugLevel.DEBUGINFO, MethodName & ": Found " & adoRS.RecordCount.ToString & " matching client cert thumbprints in database. Unable to determine single username from database.")
                    End If
                Else
                    siGlobs.objDebug.Log(DebugLevel.DEBUGINFO, MethodName & ": No matching client cert thumbprint found in database")
                End If

                '--- Look for database match on just CN
                query = "SELECT users.LoginName,certinfo.InstID FROM certinfo" & _
                    " LEFT JOIN institutions ON certinfo.InstID=institutions.ID" & _
                    " LEFT JOIN users ON certinfo.Username=users.Username" & _
                    " WHERE institutions.AllowUsernameFromClientCert='1' AND certinfo.CertType='" & CertType.WebClientCert & "' AND certinfo.DataType='" & CertDataType.CertCN & "' AND certinfo.CertData='" & SqlEscape(siGlobs.objUtility.ExtractFieldFromCertSubject(certSubject, "CN")) & "'"
                ' Lookup 2 uses the same query shape keyed on the subject CN, which is extracted
                ' and quote-escaped. adoRS is passed ByRef and replaced by this read.
                siGlobs.objWrap.DoReadQuery(query, adoRS, True, True) ' LoadCertInfo=True
                If adoRS IsNot Nothing AndAlso Not adoRS.EOF Then
                    If adoRS.RecordCount = 1 Then
                        LoginName = CStr(adoRS("LoginName").Value)
                        OrgID = CStr(adoRS("InstID").Value)
                        siGlobs.objDebug.Log(DebugLevel.DEBUGINFO, MethodName + ": Found matching client cert CN in database for user '" & LoginName & "', orgID '" & OrgID & "'")
                        GoTo FoundUser
                    Else
                        siGlobs.objDebug.Log(DebugLevel.DEBUGINFO, MethodName + ": Found " & adoRS.RecordCount.ToString & " matching client cert CNs in database. Unable to determine single username from database.")
                    End If
                Else
                    siGlobs.objDebug.Log(DebugLevel.DEBUGINFO, MethodName + ": No matching client cert CN found in database")
                End If

                '--- Look for DB match based on ldap field from CN
                query = "SELECT users.LoginName, users.Username, users.InstID FROM institutions" & _
                    " LEFT JOIN users ON users.InstID = institutions.ID" & _
                    " WHERE institutions.HTTPSingleSignOn='1' AND institutions.HTTPSingleSignOnField='" & HTTPSingleSignOnField.UseLDAPField & "' AND users.Deleted = '0'" & _
                    "AND users.LoginName='" & SqlEscape(siGlobs.objUtility.ExtractFieldFromCertSubject(certSubject, "CN")) & "'" & _
                    " AND institutions.ID IN (SELECT InstID FROM certinfo WHERE CertType='" + 2.ToString() + "' AND DataType='" + 2.ToString() + "' AND CertData='" + SqlEscape(siGlobs.objUtility.ExtractFieldFromCertSubject(httpRequestClientCert2.Issuer, "CN")) + "');"
                ' Lookup 3 treats the CN as a users.LoginName. It only applies to institutions
                ' with HTTP single sign-on on and the UseLDAPField field setting, skips deleted
                ' users, and requires the issuer's CN to be listed in certinfo for that
                ' institution. Here OrgID comes from users.InstID.
                siGlobs.objWrap.DoReadQuery(query, adoRS, True, True) ' LoadCertInfo=True
                If adoRS IsNot Nothing AndAlso Not adoRS.EOF Then
                    If adoRS.RecordCount = 1 Then
                        LoginName = CStr(adoRS("LoginName").Value)
                        OrgID = CStr(adoRS("InstID").Value)
                        siGlobs.objDebug.Log(DebugLevel.DEBUGINFO, MethodName + ": Found username matching client cert CN in database: '" & LoginName & "', orgID '" & OrgID & "'")
                        Dim Username As String = CStr(adoRS("Username").Value)
                        ' Checks whether this user already has this thumbprint stored, so repeated
                        ' logins do not add duplicate certinfo rows.
                        Dim theRecord As SILDictionary(Of String, String) = siGlobs.objWrap.DoReadQueryRow("SELECT ID FROM certinfo WHERE Username='" + SqlEscape(Username) + "' AND CertData='" + certHashString + "' AND DataType='" + CertDataType.CertThumbprint.ToString() + "' AND CertType='" + CertType.WebClientCert.ToString() + "';", True)
                        If theRecord Is Nothing Then
                            Dim newCertID As String = ""
                            ' MakeNewCertID fills newCertID through its ByRef argument before the
                            ' insert uses it.
                            siGlobs.objUtility.MakeNewCertID(newCertID)
                            'Store the cert thumbprint in the certinfo table for future lookup
                            Dim certDml As New DMLRecord(siGlobs, "certinfo")
                            ' The stored row has the same CertType, DataType and CertData shape
                            ' that lookup 1 queries, so a later login can match on the thumbprint
                            ' directly when the institution also allows a username from a client
                            ' cert.
                            certDml.AddColumn("ID", newCertID, False)
                            certDml.AddColumn("Username", Username, False)
                            certDml.AddColumn("InstID", OrgID, False)
                            certDml.AddColumn("CertType", CertType.WebClientCert.ToString(), False)
                            certDml.AddColumn("DataType", CertDataType.CertThumbprint.ToString(), False)
                            ' Timestamp uses server local time.
                            certDml.AddColumn("Timestamp", DateTime.Now, False)
                            certDml.AddColumn("CertData", certHashString, False)
                            certDml.DoInsert()
                        End If
                        ' Taken whether or not a row was inserted, because the user is already
                        ' identified.
                        GoTo FoundUser
                    Else
                        siGlobs.objDebug.Log(DebugLevel.DEBUGINFO, MethodName + ": Found " & adoRS.RecordCount.ToString & " usernames matching client cert CN in database. Unable to determine single user from database.")
                    End If
                Else
                    siGlobs.objDebug.Log(DebugLevel.DEBUGINFO, MethodName + ": Cert was not trusted or no users found which matched the given cert CN")
                End If

                '--- Look for DB match based on ldap field from SAN
                query = "SELECT users.LoginName, users.Username, users.InstID FROM institutions" & _
                    " LEFT JOIN users ON users.InstID = institutions.ID" & _
                    " WHERE institutions.HTTPSingleSignOn='1' AND institutions.HTTPSingleSignOnField='" & HTTPSingleSignOnField.UseLDAPField2 & "' AND users.Deleted = '0'" & _
                    "AND users.LoginName='" & SqlEscape(siGlobs.objUtility.ExtractSubjectAlternativeNameFromCert(httpRequestClientCert2)) & "'" & _
                    " AND institutions.ID IN (SELECT InstID FROM certinfo WHERE CertType='" + 2.ToString() + "' AND DataType='" + 2.ToString() + "' AND CertData='" + SqlEscape(siGlobs.objUtility.ExtractFieldFromCertSubject(httpRequestClientCert2.Issuer, "CN")) + "');"
                ' Lookup 4 matches lookup 3 but compares the subject alternative name to
                ' LoginName, for institutions whose single sign-on field is UseLDAPField2. It
                ' stores the thumbprint the same way.
                siGlobs.objWrap.DoReadQuery(query, adoRS, True, True) ' LoadCertInfo=True
                If adoRS IsNot Nothing AndAlso Not adoRS.EOF Then
                    If adoRS.RecordCount = 1 Then
                        LoginName = CStr(adoRS("LoginName").Value)
                        OrgID = CStr(adoRS("InstID").Value)
                        Dim Username As String = CStr(adoRS("Username").Value)
                        siGlobs.objDebug.Log(DebugLevel.DEBUGINFO, MethodName + ": Found username matching client cert SAN in database: '" & LoginName & "', orgID '" & OrgID & "'")
                        ' Same duplicate check as in lookup 3 before the thumbprint insert.
                        Dim theRecord As SILDictionary(Of String, String) = siGlobs.objWrap.DoReadQueryRow("SELECT ID FROM certinfo WHERE Username='" + SqlEscape(Username) + "' AND CertData='" + certHashString + "' AND DataType='" + CertDataType.CertThumbprint.ToString() + "' AND CertType='" + CertType.WebClientCert.ToString() + "';", True)
                        If theRecord Is Nothing Then
                            Dim newCertID As String = ""
                            siGlobs.objUtility.MakeNewCertID(newCertID)
                            'Store the cert thumbprint in the certinfo table for future lookup
                            Dim certDml As New DMLRecord(siGlobs, "certinfo")
                            certDml.AddColumn("ID", newCertID, False)
                            certDml.AddColumn("Username", Username, False)
                            certDml.AddColumn("InstID", OrgID, False)
                            certDml.AddColumn("CertType", CertType.WebClientCert.ToString(), False)
                            certDml.AddColumn("DataType", CertDataType.CertThumbprint.ToString(), False)
                            certDml.AddColumn("Timestamp", DateTime.Now, False)
                            certDml.AddColumn("CertData", certHashString, False)
                            certDml.DoInsert()
                        End If
                        ' Like the CN path, this finishes the lookup chain even when the
                        ' thumbprint was already on file.
                        GoTo FoundUser
                    Else
                        siGlobs.objDebug.Log(DebugLevel.DEBUGINFO, MethodName + ": Found " & adoRS.RecordCount.ToString & " usernames matching client cert SAN in database. Unable to determine single user from database.")
                    End If
                Else
                    siGlobs.objDebug.Log(DebugLevel.DEBUGINFO, MethodName + ": Cert was not trusted or no users found which matched the given cert SAN")
                End If

                '-- If we make it this far, loop through all LDAP servers and look for UPN of user using info from client cert
                query = "SELECT authsources.* FROM authsources" & _
                    " LEFT JOIN institutions ON authsources.InstID=institutions.ID" & _
                    " WHERE institutions.AllowUsernameFromClientCert='1' AND institutions.AuthMethod IN ('" & 20 & "','" & 10 & "')" & _
                    " AND authsources.SourceType='" & AuthenticationType.LDAP & "' AND authsources.LDAPAuthType='" & LDAPAuthType.Standard & "' AND authsources.LDAPClientCertField!='' AND authsources.Enabled='1' ORDER BY authsources.InstID ASC, authsources.Priority ASC;"
                ' Lookup 5 reads enabled standard LDAP auth sources that have a client cert field,
                ' ordered by InstID and then Priority. Sources are tried in that order and the
                ' first that returns a name wins. Unlike the earlier reads, a failed read here is
                ' detected and reported as DBReadError.
                If siGlobs.objWrap.DoReadQuery(query, adoRS, False, True) Then
                    ' With zero rows, LoginName stays empty and the request goes to the guest
                    ' cookie.
                    If Not adoRS.EOF() Then
                        Do While Not adoRS.EOF()
                            Dim LDAPServerType As String = CStr(adoRS("LDAPServerType").Value)
                            Dim PrimaryServer As String = SILUtility.XHTMLUnClean(SILDBWrap.MakeNonNull(adoRS("PrimaryServer").Value, ""))
                            ' Admin credentials are decrypted with the row's own InstID, so each
                            ' organization's sources use that organization's key.
                            Dim PrimaryAdminLogin As String = SILUtility.XHTMLUnClean(siGlobs.objUtility.DBFieldDecryptByOrg(SILDBWrap.MakeNonNull(adoRS("PrimaryAdminLogin").Value, ""), CInt(adoRS("InstID").Value)))
                            Dim PrimaryAdminPassword As String = SILUtility.XHTMLUnClean(siGlobs.objUtility.DBFieldDecryptByOrg(SILDBWrap.MakeNonNull(adoRS("PrimaryAdminPassword").Value, ""), CInt(adoRS("InstID").Value)))
                            Dim BackupServer As String = SILUtility.XHTMLUnClean(SILDBWrap.MakeNonNull(adoRS("BackupServer").Value, ""))
                            Dim BackupAdminLogin As String = SILUtility.XHTMLUnClean(siGlobs.objUtility.DBFieldDecryptByOrg(SILDBWrap.MakeNonNull(adoRS("BackupAdminLogin").Value, ""), CInt(adoRS("InstID").Value)))
                            Dim BackupAdminPassword As String = SILUtility.XHTMLUnClean(siGlobs.objUtility.DBFieldDecryptByOrg(SILDBWrap.MakeNonNull(adoRS("BackupAdminPassword").Value, ""), CInt(adoRS("InstID").Value)))
                            Dim LDAPUserObjClass As String = SILUtility.XHTMLUnClean(SILDBWrap.MakeNonNull(adoRS("LDAPUserObjClass").Value, ""))
                            Dim LDAPUsernameField As String = SILDBWrap.MakeNonNull(adoRS("LDAPUsernameField").Value, "").ToLower
                            Dim LDAPClientCertField As String = SILDBWrap.MakeNonNull(adoRS("LDAPClientCertField").Value, "")
                            Dim LDAPClientCertMatching_CertValue As Integer = CInt(SILDBWrap.MakeNonNull(adoRS("LDAPClientCertMatching_CertValue").Value, ""))
                            Dim LDAPClientCertMatching_LDAPField As String = SILDBWrap.MakeNonNull(adoRS("LDAPClientCertMatching_LDAPField").Value, "")
                            ' Only the exact value "1" enables the subject-must-match check;
                            ' anything else is False.
                            Dim SSOClientCertSubjectMustMatchLDAPCert As Boolean = IIf(adoRS("SSOClientCertSubjectMustMatchLDAPCert").Value = "1", True, False)
                            ' Returns a login name or an empty string, and the empty string makes
                            ' the loop move to the next source.
                            LoginName = siGlobs.objEngine.FindLDAPUserWithCertAndBackupServer(CInt(LDAPServerType), PrimaryServer, PrimaryAdminLogin, PrimaryAdminPassword, BackupServer, BackupAdminLogin, BackupAdminPassword, LDAPUserObjClass, LDAPUsernameField, LDAPClientCertField, LDAPClientCertMatching_CertValue, LDAPClientCertMatching_LDAPField, httpRequestClientCert2, SSOClientCertSubjectMustMatchLDAPCert)
                            If LoginName <> "" Then
                                ' The flag switches FromCertToUser to the LDAP marker. The
                                ' recordset is cleaned up before Exit Do because the loop's
                                ' MoveNext path is skipped.
                                authViaLDAPClientCert = True
                                OrgID = CStr(adoRS("InstID").Value)
                                adoRS.CleanUp()
                                Exit Do
                            Else
                                adoRS.MoveNext()
                            End If
                        Loop
                    Else
                        siGlobs.objDebug.Log(DebugLevel.DEBUGINFO, MethodName + ": No useable auth sources found")
                        ' No auth source exists that has AllowUsernameFromClientCert enabled
                    End If
                Else
                    ' ErrorCode is set, but LoginName stays empty, so the guest path still runs
                    ' after this.
                    ErrorCode = ConnectorError.DBReadError
                    ErrorDescription = "Error reading database table 'authsources'"
                    siGlobs.objDebug.Log(DebugLevel.DEBUGERROR, MethodName & ": " & ErrorDescription)
                End If
            End If
        Else
            siGlobs.objDebug.Log(DebugLevel.DEBUGINFO, MethodName & ": No client cert present")
        End If
FoundUser:
        ' The outcome is decided only by whether LoginName is non-empty, whichever lookup or GoTo
        ' led here. With no name, the InitialPage cookie gets GetRedirectUrl's guest page and no
        ' expiry is set.
        If LoginName <> "" Then
            ' login with this username
            siGlobs.objDebug.Log(DebugLevel.DEBUGFINE, MethodName & ": Redirecting to signon transaction with login name '" & LoginName & "' and OrgID '" & OrgID & "'...")
            ' These three values make the shared globals start the signon transaction for the
            ' resolved user and organization.
            siGlobs.LoginName = LoginName
            siGlobs.Transaction = "signon"
            siGlobs.OrgID = OrgID

            'This cookie is set because, since we are entering at this point and not from the signon,
            'We set the InitialPage back to Certtouser.aspx since certtouser.aspx is
            'The constant entry point that handles it's responsibility to return you
            'somewhere after you have successfully logged in
            siGlobs.MyResponse.Cookies("InitialPage").Value = "certtouser.aspx"
            ' A long-term expiry keeps certtouser.aspx as the entry point across browser sessions.
            siGlobs.MyResponse.Cookies("InitialPage").Expires = siGlobs.objUtility.MakeCookieExpireDate(siGlobs.LongTermCookieDuration)
        Else
            ' just autologin as guest
            siGlobs.MyResponse.Cookies("InitialPage").Value = GetRedirectUrl()
        End If
        ' IIf evaluates both arguments; only the boolean decides which marker is stored.
        siGlobs.FromCertToUser = IIf(authViaLDAPClientCert, AuthenticationType.LDAP.ToString(), CertType.WebClientCert.ToString())

        '*******************
        'Note: Calling the save arguments directly instead of checking
        siGlobs.SaveArgumentsToSessionForRedirect(False) 'This stores Query string args and cookie args in session if enabled and type is allowed
        ' Runs after the session save so the arguments are stored before the per-request variables
        ' are released.
        siGlobs.CleanupVariables()
        siGlobs.objDebug.Log(DebugLevel.DEBUGINFO, myPrefix & " finished")
    End Sub

    ''See if user is cached, if so - extract cert
    Private Function GetCertFromUserHash(ByRef UserHash As Hashtable, ByVal CertField As String) As System.Security.Cryptography.X509Certificates.X509Certificate2
        ' The key is lowercased before the lookup. The value must be an Object array whose first
        ' element holds the certificate bytes; if the key is missing or the array is empty, the
        ' function returns Nothing.
        If UserHash.ContainsKey(CertField.ToLower()) Then
            Dim certValues As Object() = CType(UserHash(CertField.ToLower()), Object())
            If UBound(certValues) >= 0 Then
                Dim ByteString As Byte() = CType(certValues(0), Byte())
                Dim cert = New System.Security.Cryptography.X509Certificates.X509Certificate2(ByteString)
                If cert IsNot Nothing Then
                    Return cert
                End If

            End If
        End If
        Return Nothing
    End Function

    ''Get default redirection URL depending on cert status
    Public Function GetRedirectUrl() As String
        ' Picks humancc.aspx when the wrapper reports a client certificate, otherwise human.aspx.
        Return IIf(ClientCertWrapper.IsClientCertificatePresent, "humancc.aspx", "human.aspx")
    End Function

    ''Double single quotes so a value can be placed inside a quoted SQL literal
    Private Shared Function SqlEscape(ByVal value As String) As String
        ' Nothing is returned unchanged. Otherwise each quote is doubled, so O'Neil becomes
        ' O''Neil and stays inside a quoted SQL literal.
        If value Is Nothing Then Return value
        Return value.Replace("'", "''")
    End Function

End Class
