Imports System.Text
Imports System.Xml
Imports ValvoVex.DMZ.Cryptography
Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.DMZ.ClassLib.SAML
Imports ValvoVex.DMZ.Core
Imports ValvoVex.DMZ.Application.Contracts
Imports ValvoVex.DMZ.Application.Contracts.[Enum]
Imports ValvoVex.DMZ.Application.Contracts.Users
Imports ValvoVex.DMZ.Application.Contracts.Users.[Enum]
Imports ValvoVex.DMZ.Application.Contracts.Users.Profiles
Imports ValvoVex.DMZ.WebApp.Logic

Partial Public Class SILMachine

	Private siGlobs As SILGlobals
	Private RemoteIP As String          'IP address of the package requestor
	Private ErrorCode As Integer
	Private ErrorDescription As String
	Private objXMLDoc As XmlDocument
	Private CertKey As Object

	Public Function Version() As String
		Return (".NET version 0.2.0.0")
	End Function

	Public ReadOnly Property XMLResult As String = ""
	Public ReadOnly OutputEncoding As Encoding = Encoding.UTF8

	Public Function ParseXMLList(ByVal sXML As String, ByRef arrText() As String, ByRef arrSize As Integer) As Boolean
		siGlobs.objDebug.Log(40, "ParseXMLList: start, sXML = " & sXML)
		Dim i As Integer
		Dim ReturnBool As Boolean = False

		Try
			Dim oXMLDoc As XmlDocument
			Dim oRoot As XmlElement

			oXMLDoc = Core.Xml.GetSafeNonValidatingXmlDocumentFromString(sXML)
			oRoot = oXMLDoc.DocumentElement
			' Now pull the page info we need to display
			ReDim arrText(oRoot.ChildNodes.Count)
			arrSize = oRoot.ChildNodes.Count
			siGlobs.objDebug.Log(40, "ParseXMLList: array length = " & arrSize)
			For i = 0 To oRoot.ChildNodes.Count - 1
				arrText(i) = Trim(SILUtility.XHTMLClean((oRoot.ChildNodes.Item(i).InnerText), True))
				siGlobs.objDebug.Log(40, "ParseXMLList: array(" & i & ") = " & arrText(i))
			Next
			ReturnBool = True
		Catch
			' No valid error handler available
		End Try
		siGlobs.objDebug.Log(40, "ParseXMLList: end; returning " & ReturnBool)
		Return ReturnBool
	End Function

	Public Function WarnBadID(ByVal ID As String) As String
		ErrorCode = 2056
		ErrorDescription = siGlobs.objI11N.GetMsg(60000, ID)
		Return ("")
	End Function

	Public Function IsAllowedExternal(ByVal InterfaceName As String) As Boolean
		Dim sSQL As String
		Dim UserData As SILDictionary(Of String, String)

		sSQL = "SELECT Authmethod,DefaultFTPCertRequired,DefaultSSHCertRequired FROM Institutions WHERE DefaultInst=1;"
		UserData = siGlobs.objWrap.DoReadQueryRow(sSQL, True)
		If UserData Is Nothing Then
			Return (False)
		Else
			If UserData("Authmethod") = 0 Then
				' If internal-only is allowed, then no external access is allowed at all.
				Return (False)
			End If
			If (InterfaceName = "SSH") And (UserData("DefaultSSHCertRequired") = 1) Then
				' If cert is system default, then external login is not allowed.
				Return (False)
			End If
			If (InterfaceName = "FTP") And (UserData("DefaultFTPCertRequired") = 1) Then
				' If cert is system default, then external login is not allowed.
				Return (False)
			End If
		End If
		' Still here?  Then external login is OK here.
		Return (True)
	End Function

	' Called from a standalone Web Service
	Public Function HandleFTPClientCertCheck(ByVal LoginName As String, ByVal CertCN As String, ByVal KeyHash As String, ByVal IssuerCN As String, Optional ByVal InstID As String = "") As String
		Dim Reply As String = ""
		Dim Challenge As String
		Dim PasswordRequired As Boolean
		Dim PasswordOptional As Boolean
		Dim TempUserGUID As String = String.Empty

		LoginName = LoginName.ToLower
		siGlobs.objUser.InstID = siGlobs.objUser.DiscoverInstID(LoginName, InstID, TempUserGUID, False)
		If siGlobs.objUser.Username = "" Then
			If IsAllowedExternal("FTP") Then
				PasswordOptional = True
			Else
				ErrorCode = 2050
				ErrorDescription = siGlobs.objI11N.GetMsg(60001)
				siGlobs.objEngine.LogAuditLong(AuditLogActions.Security.SecurityFTPLoginFail, siGlobs.objUser.InstID.ToString, LoginName, "", "", "", "", "", "", siGlobs.objUser.IPAddress, ErrorCode, "FTP", "", "", "", ErrorDescription, "", "", "", 0, "", "", "", "")
				siGlobs.objUser.LogAccessFail(LoginName, siGlobs.objUser.InstID, siGlobs.objUser.IPAddress)
			End If
		Else
			If siGlobs.objUser.Permission = UserPermissionType.Guest Then
				' A Guest account.  STOP HERE.
				ErrorCode = 2417
				ErrorDescription = siGlobs.objI11N.GetMsg(60039)  ' A guest account is logged in.
				siGlobs.objEngine.LogAuditLong(AuditLogActions.Security.SecurityFTPLoginFail, siGlobs.objUser.InstID.ToString, siGlobs.objUser.Username, "", "", "", "", "", "", siGlobs.objUser.IPAddress, ErrorCode, "FTP", "", "", "", ErrorDescription, "", "", "", 0, "", "", "", "")
				siGlobs.objUser.LogAccessFail(siGlobs.objUser.Username, siGlobs.objUser.InstID, siGlobs.objUser.IPAddress)
			Else
				' OK, user is not a Guest here.
				' Get institution-level defaults.
				siGlobs.objUser.GetInstInfo(siGlobs.objUser.InstID, True)
				If (siGlobs.objEngine.userEngine.UserCheckClientCert(siGlobs.objUser.Username, 3,
				                                                     True, Nothing, CertCN, KeyHash, IssuerCN,
				                                                     PasswordRequired, PasswordOptional)) = False Then
					siGlobs.objEngine.LogAuditLong(AuditLogActions.Security.SecurityFTPCertFail, siGlobs.objUser.InstID.ToString, siGlobs.objUser.Username, "", "", "", "", "", "", siGlobs.objUser.IPAddress, siGlobs.objEngine.ErrorCode, KeyHash, CertCN, IssuerCN, "", siGlobs.objEngine.ErrorDescription, "", "", "", 0, "", "", "", "")
					siGlobs.objUser.LogAccessFail(siGlobs.objUser.Username, siGlobs.objUser.InstID, siGlobs.objUser.IPAddress)
					If PasswordRequired Then
						ErrorCode = siGlobs.objEngine.ErrorCode
						ErrorDescription = siGlobs.objEngine.ErrorDescription
					Else
						PasswordOptional = True
					End If
				End If
			End If
		End If
		If ErrorCode = 0 Then
			siGlobs.objEngine.ClearError()
			Challenge = ClassLib.Authentication.ServiceAuthenticator.CreateChallenge(siGlobs.objSession.SessionId)
			Reply = SILUtility.MakeTag("Challenge", Challenge) & SILUtility.MakeTag("PWRequired", SILUtility.BoolToStr(PasswordOptional))
			siGlobs.objSession.SetValue("MyChallenge", Challenge)
		End If
		' Pass back the XML-compliant reply
		Return Reply
	End Function

	' Called from a standalone Web Service
	Public Function HandleSSHKeyCheck(ByVal LoginName As String, ByVal KeyHash As String, Optional ByVal InstID As String = "") As String
		Dim Reply As String = ""
		Dim Challenge As String
		Dim UserID As String = Nothing
		LoginName = LoginName.ToLower
		Dim KeyOK As String = "0"
		ErrorCode = 0
		Dim TempUserGUID As String = String.Empty

		siGlobs.objUser.InstID = siGlobs.objUser.DiscoverInstID(LoginName, InstID, TempUserGUID, False)
		siGlobs.objUser.SetIPAddressIfTrusted(siGlobs.IPAddressExplicitFromUser)
		If siGlobs.objUser.Username = "" Then
			If IsAllowedExternal("SSH") Then
				KeyOK = "1"
			Else
				ErrorCode = 2050
				ErrorDescription = siGlobs.objI11N.GetMsg(60001)
			End If
		Else
			If siGlobs.objUser.Permission = UserPermissionType.Guest Then
				' A Guest account.  STOP HERE.
				ErrorCode = 2417
				ErrorDescription = siGlobs.objI11N.GetMsg(60039) ' A guest account is logged in.
				siGlobs.objEngine.LogAuditLong(AuditLogActions.Security.SecurityFTPLoginFail, siGlobs.objUser.InstID.ToString, siGlobs.objUser.Username, "", "", "", "", "", "", siGlobs.objUser.IPAddress, ErrorCode, "SSH", "", "", "", ErrorDescription, "", "", "", 0, "", "", "", "")
				siGlobs.objUser.LogAccessFail(siGlobs.objUser.Username, siGlobs.objUser.InstID, siGlobs.objUser.IPAddress)
			Else
				KeyOK = siGlobs.objUser.SSHCertPlusPW
				If KeyHash = "missing" Then
					If siGlobs.objUser.SSHCertRequired = 1 Then
						ErrorCode = 2416	'SSH Client public key check fail: No key provided by the SSH client
						ErrorDescription = siGlobs.objI11N.GetMsg(60038)
						siGlobs.objEngine.LogAuditLong(AuditLogActions.Security.SecuritySSHLoginFail2, siGlobs.objUser.InstID.ToString, siGlobs.objUser.Username, "", "", "", "", "", "", siGlobs.objUser.IPAddress, ErrorCode, KeyHash, "", "", "", ErrorDescription, "", "", "", 0, "", "", "", "")
						siGlobs.objUser.LogAccessFail(siGlobs.objUser.Username, siGlobs.objUser.InstID, siGlobs.objUser.IPAddress)
					Else
						' Access is allowed WITHOUT a key, but a password is then required.
						KeyOK = "1"
					End If
				ElseIf siGlobs.objWrap.Exists("SELECT 1 FROM Certinfo WHERE Username='" & Replace(siGlobs.objUser.Username, "'", "''") & "' AND CertType=1 AND DataType=4 AND CertData='" & Replace(KeyHash, "'", "''") & "'", False) Then
					' Good key!  We're done!
					ErrorCode = 0
				Else
					' !! KLUDGE ALERT !!
					' If we get a Client connection with an unknown key, we create a new (unverified) Client public key entry for this user.
					' This lets users with a Client public key (but for whom we don't have one on file) be able to automatically re-register their
					' key(s) when changing machines, for instance when entering the Enterprise using a new SSH client machine.
					' However, the reply will still not be verified, so (ideally, anyway!) the connecting entity will have no way to determine that this key has been registered.
					' Again, this is a convenience to the users only, and any errors here are not considered a security violation.

					' We try to register a new key if there is no key on file now that matches this one.
					If siGlobs.objWrap.Exists("SELECT 1 FROM Certinfo WHERE Username='" & Replace(siGlobs.objUser.Username, "'", "''") & "' AND CertType=3 AND DataType=4 AND CertData='" & Replace(KeyHash, "'", "''") & "'", False) = False Then
						siGlobs.objUtility.MakeNewCertID(UserID)
						Dim CertInfoRecord As New DMLRecord(siGlobs, "certinfo")
						CertInfoRecord.AddColumn("ID", UserID, False)
						CertInfoRecord.AddColumn("Username", siGlobs.objUser.Username, False)
						CertInfoRecord.AddColumn("InstID", siGlobs.objUser.InstID, False)
						CertInfoRecord.AddColumn("CertType", 3, False)
						CertInfoRecord.AddColumn("DataType", 4, False)
						CertInfoRecord.AddColumn("Timestamp", Date.Now, False)
						CertInfoRecord.AddColumn("CertData", KeyHash, False)
						CertInfoRecord.DoInsert()
					End If
					' Since they're not in here now, no matter where we put this key (new or pre-existing) it's not a good thing.
					If siGlobs.objWrap.Exists("SELECT 1 FROM Certinfo WHERE Username='" & Replace(siGlobs.objUser.Username, "'", "''") & "' AND CertType=1 AND DataType=4;", False) Then
						' User has an SSH public key on file somewhere, but this one isn't it!  Bad Client!  Bad Client!
						ErrorCode = 2414
						ErrorDescription = siGlobs.objI11N.GetMsg(60003)
					Else
						ErrorCode = 2415
						ErrorDescription = siGlobs.objI11N.GetMsg(60002)
					End If
					siGlobs.objEngine.LogAuditLong(AuditLogActions.Security.SecuritySSHLoginFail2, siGlobs.objUser.InstID.ToString, siGlobs.objUser.Username, "", "", "", "", "", "", siGlobs.objUser.IPAddress, ErrorCode, KeyHash, "", "", "", ErrorDescription & ".  " & siGlobs.objI11N.GetMsg(60036, KeyHash), "", "", "", 0, "", "", "", "")
					siGlobs.objUser.LogAccessFail(siGlobs.objUser.Username, siGlobs.objUser.InstID, siGlobs.objUser.IPAddress)

					If siGlobs.objUser.SSHCertRequired = 0 Then
						' Access is allowed WITHOUT a key, but a password is then required.
						ErrorCode = 0
						KeyOK = "1"
					End If
				End If
			End If
		End If
		If ErrorCode = 0 Then
			Challenge = ClassLib.Authentication.ServiceAuthenticator.CreateChallenge(siGlobs.objSession.SessionId)
			Reply = SILUtility.MakeTag("Challenge", Challenge) & SILUtility.MakeTag("PWRequired", KeyOK)
			siGlobs.objSession.SetValue("MyChallenge", Challenge)
		End If
		' Pass back the XML-compliant reply
		Return (Reply)
	End Function

	Public Function UserCheck(ByVal LoginName As String, ByVal InterfaceName As String, Optional ByVal InstID As String = "") As String
		Dim Reply As String = ""
		Dim PasswordRequired As String = "0"
		Dim CertRequired As String = "0"
		Dim Allowed As String = "1"
		Dim SecureRequired As String = "0"
		Dim TempUserGUID As String

		ErrorCode = 0
		LoginName = LoginName.ToLower
		TempUserGUID = String.Empty
		siGlobs.objUser.InstID = siGlobs.objUser.DiscoverInstID(LoginName, InstID, TempUserGUID, False)
		siGlobs.objUser.SetIPAddressIfTrusted(siGlobs.IPAddressExplicitFromUser)
		If siGlobs.objUser.AllowedAtHost(LoginName) Then
			If siGlobs.objUser.Username = String.Empty Then
				If IsAllowedExternal(InterfaceName) Then
					PasswordRequired = "1"
				Else
					ErrorCode = 2050
					ErrorDescription = siGlobs.objI11N.GetMsg(60001)
					siGlobs.objEngine.LogAuditLong(AuditLogActions.Security.SecurityFTPLoginFail, siGlobs.objUser.InstID.ToString, LoginName, "", "", "", "", "", "", siGlobs.objUser.IPAddress, ErrorCode, InterfaceName, "", "", "", ErrorDescription, "", "", "", 0, "", "", "", "")
					siGlobs.objUser.LogAccessFail(LoginName, siGlobs.objUser.InstID, siGlobs.objUser.IPAddress)
				End If
			Else
				If siGlobs.objUser.Permission = UserPermissionType.Guest Then
					' A Guest account.
					Allowed = "0" 			' don't even list them as a module.
					siGlobs.objEngine.LogAuditLong(AuditLogActions.Security.SecurityFTPLoginFail, siGlobs.objUser.InstID.ToString, siGlobs.objUser.Username, "", "", "", "", "", "", siGlobs.objUser.IPAddress, 2417, InterfaceName, "", "", "", siGlobs.objI11N.GetMsg(60039), "", "", "", 0, "", "", "", "")
					siGlobs.objUser.LogAccessFail(siGlobs.objUser.Username, siGlobs.objUser.InstID, siGlobs.objUser.IPAddress)
				Else
					Select Case LCase(InterfaceName)
						Case "ssh"
							If siGlobs.objUser.IsAllowedFromInterface(4) Then
								CertRequired = siGlobs.objUser.SSHCertRequired
								PasswordRequired = siGlobs.objUser.SSHCertPlusPW
							Else
								Allowed = "0"
							End If
						Case "ftp"
							If siGlobs.objUser.IsAllowedFromInterface(3) Then
								If siGlobs.objUser.IsAllowedFromInterface(2) Then
									SecureRequired = "0"
								Else
									SecureRequired = "1"
								End If
								CertRequired = siGlobs.objUser.FTPCertRequired
								PasswordRequired = siGlobs.objUser.FTPCertPlusPW
							Else
								Allowed = "0"
							End If
					End Select
				End If
			End If
		Else
			ErrorCode = siGlobs.objUser.ErrorCode
			ErrorDescription = siGlobs.objUser.ErrorDescription
		End If
		If ErrorCode = 0 Then
			Reply = SILUtility.MakeTag("PWRequired", PasswordRequired) & SILUtility.MakeTag("CertRequired", CertRequired) & SILUtility.MakeTag("SecureRequired", SecureRequired) & SILUtility.MakeTag("InterfaceAllowed", Allowed)
		End If

		' Pass back the XML-compliant reply
		Return Reply
	End Function

	Public Sub IndicateCannotCleanSecMsg()
		ErrorCode = 4400
		ErrorDescription = siGlobs.objI11N.GetMsg(60048)
	End Sub

	Public Function ProcessPreAuthXMLRequest(ByVal CallingPage As String, ByVal RequestLang As String) As Boolean
		Select Case siGlobs.Transaction.ToLower
			Case "wakeup"
				siGlobs.objDebug.Log(50, "------- " & CallingPage & " called for wakeup.  DSN=" & siGlobs.TheDSN)
				ErrorCode = 0
				ErrorDescription = "Woke up OK.  DSN=" & siGlobs.TheDSN
				objXMLDoc = MakeXMLReplySkeleton(ErrorCode, ErrorDescription)
				Return (True)
			Case "liccheckgw"
				siGlobs.objDebug.Log(50, "------- " & CallingPage & " called for Gateway licence check")
				ErrorCode = 0
				ErrorDescription = String.Empty
				objXMLDoc = MakeXMLReplySkeleton(ErrorCode, ErrorDescription)
				Dim oPayload As XmlElement = objXMLDoc.CreateElement("Payload")
				oPayload.InnerXml = siGlobs.objEngine.sysEngine.SysCheckLicenseGw
				objXMLDoc.DocumentElement.AppendChild(oPayload)
				Return (True)
			Case "sitegetsecbanner"
				siGlobs.objDebug.Log(50, "------- " & CallingPage & " called for site security banner.")

				ErrorCode = 0
				ErrorDescription = ""
				objXMLDoc = MakeXMLReplySkeleton(ErrorCode, ErrorDescription)
				Dim oPayload As XmlElement = objXMLDoc.CreateElement("Payload")
				If IsNumeric(siGlobs.Arg01) Then
					oPayload.InnerText = siGlobs.objEngine.orgEngine.InstGetDefaultInstSecInfo(siGlobs.Arg01)
				Else
					oPayload.InnerText = siGlobs.objEngine.orgEngine.InstGetDefaultInstSecInfo(0)
				End If
				objXMLDoc.DocumentElement.AppendChild(oPayload)
				Return (True)
			Case "sitegetorginfo"
				siGlobs.objDebug.Log(50, "------ " & CallingPage & " called for site org info.")
				ErrorCode = 0
				ErrorDescription = ""
				objXMLDoc = MakeXMLReplySkeleton(ErrorCode, ErrorDescription)
				Dim oPayload As XmlElement = objXMLDoc.CreateElement("Payload")

				Dim OrgID As String = siGlobs.Arg01
				Dim OrgHostname As String = siGlobs.Arg02
				If (OrgID = String.Empty) And (OrgHostname <> String.Empty) Then OrgID = siGlobs.objEngine.orgEngine.InstGetIDFromHostname(OrgHostname)

				oPayload.AppendChild(siGlobs.objEngine.orgEngine.InstGetInstPublicInfoXML(OrgID, objXMLDoc, RequestLang))
				objXMLDoc.DocumentElement.AppendChild(oPayload)
				Return (True)
			Case "instgetsamlsignoninfo"
				siGlobs.objDebug.Log(50, "------ " & CallingPage & " called for org SAML signon info.")
				Dim OrgID As String = siGlobs.Arg01
				If String.IsNullOrEmpty(OrgID) Then OrgID = siGlobs.OrgID
				Dim ParsedOrgID As Integer = 0
				Integer.TryParse(OrgID, ParsedOrgID)
				siGlobs.objUser.GetInstInfo(ParsedOrgID, False)
				objXMLDoc = MakeXMLReplySkeleton(0, String.Empty)
				Dim oPayload As XmlElement = objXMLDoc.CreateElement("Payload")

				oPayload.AppendChild(siGlobs.objEngine.orgEngine.InstGetSAMLEntitiesXML(True, True, objXMLDoc))

				objXMLDoc.DocumentElement.AppendChild(oPayload)
				Return (True)
			Case "passchangerequest"
				siGlobs.objDebug.Log(50, "------ " & CallingPage & " called for password change request.")
				Integer.TryParse(siGlobs.OrgID, siGlobs.objUser.InstID)
				siGlobs.objEngine.userEngine.UserProcessPassChangeRequest(siGlobs.LoginName, siGlobs.Arg01)
				objXMLDoc = MakeXMLReplySkeleton(0, String.Empty)
				Return (True)
			Case Else
				Return (False)
		End Select
	End Function

	Private Function FixUndefinedArg(ByVal Arg As String)
		Return (IIf(Arg.ToLower = "undefined", "", Arg))
	End Function

End Class
