Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports Microsoft.VisualBasic.FileIO
Imports System.IO
Imports System.Text.RegularExpressions

Imports ValvoVex.DMZ.Application.Contracts
Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.DMZ.Core


Partial Module CreateTables

	Function Convert_UserActionLogEntries(ByRef scriptsrun As String, ByVal SkipRun As Boolean) As Boolean
		' NOTE: this must run before migrating certs and sshkeys because if it runs after the certs have been migrated into the certinfo table, all the cert entries that do not happen to have a matching Users.ID (because they were deleted, and not all the fields stayed the same
		'  such that they could be matched) will have their targetIDs converted to the username.  Then, if they are put as values into the set of entries like "CreateUser 'CreateUserID s created ...' then the statement will not match and thus not update the right TargetID.

		Const ThisScriptName As String = "convert_useractionlogentries"
		If SkipRun Then MarkScriptAsRun(scriptsrun, ThisScriptName) : Return True

		Dim SQLstring As String

		Dim objRS As ValvoVex.DMZ.Core.ADORecordset = Nothing

		If ScriptHasNotBeenRun(scriptsrun, ThisScriptName) Then
			ShowStatusMsg("Convert_UserActionLogEntries...")

			Dim hUsernameRealName As New Hashtable

			SQLstring = "SELECT Username,RealName FROM Users;"
			siGlobs.objWrap.DoReadQuery(SQLstring, objRS, False)
			If Not (objRS Is Nothing) Then
				Do Until objRS.EOF
					hUsernameRealName.Add(ValvoVex.DMZ.ClassLib.SILDBWrap.MakeNonNull(objRS("Username").Value), ValvoVex.DMZ.ClassLib.SILDBWrap.MakeNonNull(objRS("RealName").Value))
					objRS.MoveNext()
				Loop
			End If

			Dim sFields As String
			sFields = "'user_add'" & _
			  ",'user_added'" & _
			  ",'user_addldap'" & _
			  ",'user_addradius'" & _
			  ",'user_addaddr'" & _
			  ",'user_deladdr'" & _
			  ",'user_delete'" & _
			  ",'user_deleted'" & _
			  ",'user_emailnote'" & _
			  ",'user_suspended'" & _
			  ",'user_xattch'" & _
			  ",'user_xdeffolder'" & _
			  ",'user_xdetails'" & _
			  ",'user_xemail'" & _
			  ",'user_xhostaccess'" & _
			  ",'user_xmultiso'" & _
			  ",'user_xpass'" & _
			  ",'user_xpassexempt'" & _
			  ",'user_xquota'" & _
			  ",'user_xsecurity'" & _
			  ",'user_xsetting'" & _
			  ",'user_xssh'" & _
			  ",'file_sentemail'" & _
			  ",'folder_adduser'" & _
			  ",'folder_deluser'" & _
			  ",'usrgrp_mbradd'" & _
			  ",'usrgrp_mbrdel'"

			SQLstring = "SELECT * FROM Log WHERE Action IN (" & sFields & ") GROUP BY ID;"
			siGlobs.objWrap.DoReadQuery(SQLstring, objRS, True)

			Dim RecID As String
			If Not (objRS Is Nothing) Then
				Do Until objRS.EOF
					RecID = CStr(objRS("ID").Value)
					SQLstring = String.Empty

					Select Case ValvoVex.DMZ.ClassLib.SILDBWrap.MakeNonNull(objRS("Action").Value)

						Case "user_add", "user_addaddr", "user_deladdr", "user_delete", "user_xattch", "user_xdetails", "user_xmultiso", _
						  "folder_adduser", "folder_deluser"
							SQLstring = "UPDATE Log SET TargetID='" & EscapeSqlText(ValvoVex.DMZ.ClassLib.SILDBWrap.MakeNonNull(objRS("Parm1").Value)) & "',TargetName='" & EscapeSqlText(ValvoVex.DMZ.ClassLib.SILDBWrap.MakeNonNull(objRS("Parm2").Value)) & "' WHERE ID='" & RecID & "';"

						' "...(user_emailnote, user_suspended)...new user's name, last day of grace period, username, e-mail address, institution, user (who did it)."
						' "...(user_xssh)...user's name, typeof key or blank if only some previously defined keys were deleted, username, institution, user (who did it)."
						' "...(folder_adduser)...user's name, folder virtualpath, username, institution, user (who did it)."
						Case "user_suspended", "user_xemail", "user_xhostaccess", "user_xpass", "user_xpassexempt", "user_xquota", "user_xsecurity", "user_xsetting", "user_xssh", "file_sentemail"
							' the name is at Parm1
							' does user exist already?
							If hUsernameRealName.ContainsKey(ValvoVex.DMZ.ClassLib.SILDBWrap.MakeNonNull(objRS("Parm1").Value)) Then
								' use realname
								SQLstring = "UPDATE Log SET TargetID='" & EscapeSqlText(ValvoVex.DMZ.ClassLib.SILDBWrap.MakeNonNull(objRS("Parm1").Value)) & "',TargetName='" & _
								  EscapeSqlText(hUsernameRealName(ValvoVex.DMZ.ClassLib.SILDBWrap.MakeNonNull(objRS("Parm1").Value))) & "' " & _
								  "WHERE ID='" & RecID & "'" & _
								  ";"
							Else
								SQLstring = "UPDATE Log SET TargetID='" & EscapeSqlText(ValvoVex.DMZ.ClassLib.SILDBWrap.MakeNonNull(objRS("Parm1").Value)) & "' WHERE ID='" & RecID & "';"
							End If

						' "...(usrgrp_mbradd, usrgrp_mbrdel)...usergroup name, username of user added or deleted, usergroup owner's username, usergroup's owner's institution, user (who did it)."
						Case "usrgrp_mbradd", "usrgrp_mbrdel"
							' the uname who was added is at Parm3
							SQLstring = "UPDATE Log SET TargetID='" & EscapeSqlText(ValvoVex.DMZ.ClassLib.SILDBWrap.MakeNonNull(objRS("Parm3").Value)) & "',TargetName='" & EscapeSqlText(ValvoVex.DMZ.ClassLib.SILDBWrap.MakeNonNull(objRS("Parm4").Value)) & "' WHERE ID='" & RecID & "';"

						' these Action types have the username at the Username column
						Case "user_addldap", "user_addradius"
							' does user exist already?
							If hUsernameRealName.ContainsKey(ValvoVex.DMZ.ClassLib.SILDBWrap.MakeNonNull(objRS("Username").Value)) Then
								' use realname
								SQLstring = "UPDATE Log SET TargetID='" & EscapeSqlText(ValvoVex.DMZ.ClassLib.SILDBWrap.MakeNonNull(objRS("Username").Value)) & "',TargetName='" & _
								  EscapeSqlText(hUsernameRealName(ValvoVex.DMZ.ClassLib.SILDBWrap.MakeNonNull(objRS("Username").Value))) & "' " & _
								  "WHERE ID='" & RecID & "'" & _
								  ";"
							Else
								SQLstring = "UPDATE Log SET TargetID='" & EscapeSqlText(ValvoVex.DMZ.ClassLib.SILDBWrap.MakeNonNull(objRS("Username").Value)) & "' WHERE ID='" & RecID & "';"
							End If

					End Select

					If SQLstring <> String.Empty AndAlso Not siGlobs.objWrap.DoUpdateQuery(SQLstring) Then
						objRS.CleanUp()
						Return False
					End If
					objRS.MoveNext()
				Loop
			End If

			SQLstring = "DELETE FROM Log WHERE Action IN ('user_added','user_deleted','usrgrp_mbradded','usrgrp_mbrdeled');"
			If Not siGlobs.objWrap.DoUpdateQuery(SQLstring) Then Return False

			MarkScriptAsRun(scriptsrun, ThisScriptName)
		End If

		Return True
	End Function

	Function Convert_UserSSHKeys(ByRef scriptsrun As String, ByVal SkipRun As Boolean) As Boolean

		' Make new entries in certinfo.

		Const ThisScriptName As String = "convert_usersshkeys"
		If SkipRun Then MarkScriptAsRun(scriptsrun, ThisScriptName) : Return True

		Dim SQLstring As String

		Dim objRS As ValvoVex.DMZ.Core.ADORecordset = Nothing

		Dim newCertID As String = String.Empty

		If ScriptHasNotBeenRun(scriptsrun, ThisScriptName) Then
			ShowStatusMsg("Convert_UserSSHKeys...")

			SQLstring = "SELECT Username,InstID,SSHFingerprint FROM Users WHERE SSHFingerprint<>'';"
			siGlobs.objWrap.DoReadQuery(SQLstring, objRS)
			If Not (objRS Is Nothing) Then
				Do Until objRS.EOF
					' make a GUID for this user
					siGlobs.objUtility.MakeNewCertID(newCertID)

					SQLstring = "INSERT INTO CertInfo " & _
					  "SET ID='" & newCertID & "'," & _
					  "Username='" & objRS("Username").Value & "'," & _
					  "InstID='" & objRS("InstID").Value & "'," & _
					  "CertType='" & 1 & "'," & _
					  "DataType='" & 4 & "'," & _
					  "Timestamp=" & siGlobs.objWrap.NiceNow & "," & _
					  "CertData='" & objRS("SSHFingerprint").Value & "';"

					If Not siGlobs.objWrap.DoUpdateQuery(SQLstring) Then
						objRS.CleanUp()
						Return False
					End If

					objRS.MoveNext()
				Loop

				SQLstring = "UPDATE Users SET SSHFingerprint='';"
				If Not siGlobs.objWrap.DoUpdateQuery(SQLstring) Then Return False
			End If


			MarkScriptAsRun(scriptsrun, ThisScriptName)
		End If

		Return True
	End Function

	Function Make_MessagingTemplatesDraftsMailboxes(ByRef scriptsrun As String, ByVal SkipRun As Boolean) As Boolean
		Const ThisScriptName As String = "make_messagingtemplatesdraftsmailboxes"
		If SkipRun Then MarkScriptAsRun(scriptsrun, ThisScriptName) : Return True

		Dim SQLstring As String
		Dim objRS As ValvoVex.DMZ.Core.ADORecordset = Nothing


		If ScriptHasNotBeenRun(scriptsrun, ThisScriptName) Then
			ShowStatusMsg("Make_MessagingTemplatesDraftsMailboxes...")

			SQLstring = "SELECT Username,InstID FROM Users ORDER BY InstID ASC;"
			siGlobs.objWrap.DoReadQuery(SQLstring, objRS)
			If Not (objRS Is Nothing) Then
				Do Until objRS.EOF
					SQLstring = "INSERT INTO Folders " &
					  "SET ID='" & siGlobs.objEngine.folderEngine.FolderNewID() & "'," &
					  "InstID='" & objRS("InstID").Value & "'," &
					  "Name='Drafts'," &
					  "Owner='" & objRS("Username").Value & "'," &
					  "SystemType='" & 1 & "'," &
					  "FolderType='" & 25 & "'," &
					  "FileType='" & 9 & "'," &
					  "FolderPath='Mailboxes/Drafts'," &
					  "CreateStamp=" & siGlobs.objWrap.NiceNow & ";"
					If Not siGlobs.objWrap.DoUpdateQuery(SQLstring) Then objRS.CleanUp() : Return False


					SQLstring = "INSERT INTO Folders " &
					  "SET ID='" & siGlobs.objEngine.folderEngine.FolderNewID() & "'," &
					  "InstID='" & objRS("InstID").Value & "'," &
					  "Name='Templates'," &
					  "Owner='" & objRS("Username").Value & "'," &
					  "SystemType='" & 1 & "'," &
					  "FolderType='" & 25 & "'," &
					  "FileType='" & 10 & "'," &
					  "FolderPath='Mailboxes/Templates'," &
					  "CreateStamp=" & siGlobs.objWrap.NiceNow & ";"
					If Not siGlobs.objWrap.DoUpdateQuery(SQLstring) Then objRS.CleanUp() : Return False

					objRS.MoveNext()
				Loop
			End If

			MarkScriptAsRun(scriptsrun, ThisScriptName)
		End If

		Return True
	End Function

	Function Populate_FolderStamps(ByRef scriptsrun As String, ByVal SkipRun As Boolean) As Boolean
		Const ThisScriptName As String = "populate_folderstamps"
		If SkipRun Then MarkScriptAsRun(scriptsrun, ThisScriptName) : Return True

		Dim SQLstring As String

		If ScriptHasNotBeenRun(scriptsrun, ThisScriptName) Then
			ShowStatusMsg("Populate_FolderStamps...")

			SQLstring = "UPDATE Folders SET CreateStamp='1980-01-01 00:00:00' WHERE CAST(CreateStamp AS CHAR)='0000-00-00 00:00:00' OR CreateStamp IS NULL;"
			If Not siGlobs.objWrap.DoUpdateQuery(SQLstring) Then Return False

			SQLstring = "UPDATE Folders SET LastChangeStamp=CreateStamp WHERE CAST(LastChangeStamp AS CHAR)='0000-00-00 00:00:00' OR LastChangeStamp IS NULL;"
			If Not siGlobs.objWrap.DoUpdateQuery(SQLstring) Then Return False

			MarkScriptAsRun(scriptsrun, ThisScriptName)
		End If

		Return True
	End Function

	Function Populate_FolderCreateStampsFromFS(ByRef scriptsrun As String, ByVal SkipRun As Boolean) As Boolean
		Const ThisScriptName As String = "populate_foldercreatestampsfromfs"
		If SkipRun Then MarkScriptAsRun(scriptsrun, ThisScriptName) : Return True

		Dim SQLstring As String = ""
		Dim objRS As ValvoVex.DMZ.Core.ADORecordset = Nothing

		Dim FolLCount As Integer = 0
		Dim FolSCount As Integer = 0
		Dim FullName As String = ""
		Dim FSCreate_dtm As DateTime
		Dim FSCreate_stamp As String = ""

		If ScriptHasNotBeenRun(scriptsrun, ThisScriptName) Then
			ShowStatusMsg("Populate_FolderCreateStampsFromFS...")

			SQLstring = "SELECT InstID, ID From Folders WHERE CreateStamp='1980-01-01 00:00:00';"
			siGlobs.objWrap.DoReadQuery(SQLstring, objRS)
			If Not (objRS Is Nothing) Then
				Do Until objRS.EOF
					FullName = FileUtility.ConcatDirs(SiteFilesDir, CStr(objRS("InstID").Value), CStr(objRS("ID").Value))
					Try
						If Not Directory.Exists(FullName) Then Throw New DirectoryNotFoundException(FullName)
						FSCreate_dtm = Directory.GetCreationTime(FullName)
						FSCreate_stamp = siGlobs.objWrap.FormatDate(FSCreate_dtm, False)

						SQLstring = "UPDATE folders SET CreateStamp=" & FSCreate_stamp & " WHERE ID='" & objRS("ID").Value & "';"
						If Not siGlobs.objWrap.DoUpdateQuery(SQLstring) Then
							ShowStatusMsg("    ...could not update creation stamp for folder #" & objRS("ID").Value)
						End If

						FolLCount += 1
					Catch ex As Exception
						ShowStatusMsg("    ...could not locate creation stamp for (virtual?) folder #" & objRS("ID").Value)
						FolSCount += 1
					End Try

					objRS.MoveNext()
				Loop
			End If


			SQLstring = "UPDATE Folders SET LastChangeStamp=CreateStamp WHERE LastChangeStamp='1980-01-01 00:00:00';"
			If Not siGlobs.objWrap.DoUpdateQuery(SQLstring) Then Return False

			ShowStatusMsg("    ...updated " & FolLCount & " folders OK.  (Skipped " & FolSCount & " folders.)")

			MarkScriptAsRun(scriptsrun, ThisScriptName)
		End If

		Return True
	End Function

    Function Convert_SetMIOnlyPassChangeStampInEAOrg(ByRef scriptsrun As String, ByVal SkipRun As Boolean) As Boolean
        ' exactly the same logic as in performEA()
        ' copy this block of logic to keep the conditions the same in the two places

        Const ThisScriptName As String = "convert_setmionlypasschangestampineaorg"
        If SkipRun Then MarkScriptAsRun(scriptsrun, ThisScriptName) : Return True

        Dim SQLstring As String = ""
        If ScriptHasNotBeenRun(scriptsrun, ThisScriptName) Then
            ShowStatusMsg("Convert_SetMIOnlyPassChangeStampInEAOrg...")

            SQLstring = "UPDATE users " &
                " LEFT JOIN institutions" &
                " ON users.InstID=institutions.ID " &
                " SET PasswordChangeStamp = CURRENT_TIMESTAMP " &
                " WHERE " &
                " PasswordAgeType != '" & 0 & "' AND " &
                " institutions.AuthMethod != '" & 0 & "' AND " &
                "  users.AuthMethod = '" & 20 & "' AND " &
                "  Deleted='" & 0 & "' AND " &
                "  Status='" & "Active" & "' AND " &
                "  ( " &
                "    CAST(PasswordChangeStamp AS CHAR) = '0000-00-00 00:00:00' " &
                "    OR " &
                "    IsNull(PasswordChangeStamp)  " &
                "  OR    PasswordChangeStamp + INTERVAL PasswordAgeTime DAY <= CURRENT_TIMESTAMP  " &
                "  OR    PasswordChangeStamp + INTERVAL PasswordAgeWarn DAY <= CURRENT_TIMESTAMP  " &
                ")" &
                "  ; "

            If Not siGlobs.objWrap.DoUpdateQuery(SQLstring) Then Return False

            MarkScriptAsRun(scriptsrun, ThisScriptName)
        End If

        Return True
    End Function

End Module
