' Converts every institution whose AuthMethod is RADIUS, LDAP bind, LDAP admin bind or LDAP
' compare to the external-auth model, as a one-time upgrade step. Each selected Institutions row
' produces one new AuthSources row copied from its RADIUS or LDAP columns (compare mode produces
' none), and then its AuthMethod is set to amExternal. The scriptsrun string is the shared state.
' ScriptHasNotBeenRun checks it first, and MarkScriptAsRun records the script name only after the
' whole loop succeeds, so a failed run is tried again later.
Imports ValvoVex.DMZ.Application.Contracts
Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.DMZ.Core
Imports ValvoVex.DMZ.DB

Partial Module CreateTables

#Region "Convert ExternalAuth"
    ''' <summary>
    '''     Converts all orgs to new external auth structure
    ''' </summary>
    ''' <param name="scriptsrun">Delimited string is updated with name of script once it runs</param>
    Public Function Convert_ExternalAuth(ByRef scriptsrun As String, SkipRun As Boolean) As Boolean
        ' The name is stored in the delimited scriptsrun string, so it must not change once
        ' shipped.
        Const ScriptName = "convert_externalauth"
        ' With SkipRun the step is recorded as done without touching any data, so later calls
        ' return at the already-run check.
        If SkipRun Then
            MarkScriptAsRun(scriptsrun, ScriptName)
            Return True
        End If

        Dim strSQL As String
        Dim objRS As ADORecordset = Nothing
        ' This variable is filled by MakeNewAuthSourceID for each row and reused as the new
        ' AuthSources ID.
        Dim strAuthSourceID As String = vbNullString

        ' only do this once
        If Not ScriptHasNotBeenRun(scriptsrun, ScriptName) Then
            ' Returning True here lets the caller carry on with its other scripts as if this one
            ' had just succeeded.
            Return True
        End If

        ' Alert
        Call ShowStatusMsg("Convert_ExternalAuth...")

        ' pull any orgs that have AuthMethod of 2 (RADIUS), 1 (LDAP bind), 4 (LDAP auth) or 3 (LDAP compare)
        strSQL = "SELECT ID," &
                 "AuthMethod," &
                 "DefaultExtUserAuthSetting," &
                 "RadiusServer," &
                 "RadiusPort," &
                 "RadiusSecret," &
                 "RadiusBackupServer," &
                 "RadiusBackupPort," &
                 "RadiusBackupSecret," &
                 "RadiusMaxAttempts," &
                 "RadiusTimeoutSecs," &
                 "RadiusAutoCreateUser," &
                 "RadiusUserFullname," &
                 "RadiusUserEmail," &
                 "RadiusUserNotes," &
                 "RadiusUserClone," &
                 "LDAPPath," &
                 "LDAPLoginTemplate," &
                 "LDAPBackupPath," &
                 "LDAPBackupLoginTemplate," &
                 "LDAPAutoCreateUser," &
                 "LDAPUserFullname," &
                 "LDAPUserEmail," &
                 "LDAPUserNotes," &
                 "LDAPMaxAttempts," &
                 "LDAPTimeoutSecs," &
                 "LDAPUserClone" &
                 " FROM Institutions" &
                 " WHERE AuthMethod" & " IN (" & EAuthMethod.amRADIUS & "," & EAuthMethod.amLDAP_Bind & "," & EAuthMethod.amLDAP_AdminBind & "," & EAuthMethod.amLDAP_Compare & ");"
        siGlobs.objWrap.DoReadQuery(strSQL, objRS, True, True)

        ' With no recordset the function returns True but leaves the script unmarked, so the
        ' conversion is attempted again on a later run.
        If objRS Is Nothing Then
            Return True
        End If

        ' Each institution goes through the same steps: get a new ID, insert its auth source, then
        ' switch its AuthMethod. The insert comes first, so an institution whose insert failed
        ' still has its old method and is selected again on a rerun.
        While Not objRS.EOF
            ' get a new AuthSourceID
            If siGlobs.objUtility.MakeNewAuthSourceID(strAuthSourceID) <> 40 Then
                ' Any result other than 40 aborts the whole conversion with False. Rows already
                ' switched to amExternal fall outside the WHERE filter and are not converted
                ' twice.
                Return False
            End If

            Select Case Convert.ToInt32(objRS("AuthMethod").Value)
                ' Secrets are decrypted with RADIUSDecrypt and encrypted again with
                ' DBFieldEncryptByOrg, keyed by this institution's ID. Null text columns become
                ' empty strings through MakeNonNull.
                Case EAuthMethod.amRADIUS

                    ' insert new Radius auth source
                    strSQL =
                        "INSERT INTO AuthSources SET ID='" & strAuthSourceID & "'," &
                        "Name='Existing RADIUS Auth Source',InstID='" & objRS("ID").Value & "'," &
                        "SourceType='" & 1 & "'," &
                        "Priority='1'," &
                        "Enabled='1'," &
                        "PrimaryServer='" & SILDBWrap.MakeNonNull(objRS("RadiusServer").Value, "") & "'," &
                        "PrimaryPort='" & objRS("RadiusPort").Value & "'," &
                        "PrimarySecret='" & SILUtility.DBFieldEncryptByOrg(siGlobs.objUtility.RADIUSDecrypt(SILDBWrap.MakeNonNull(objRS("RadiusSecret").Value, "")), CInt(objRS("ID").Value)) & "'," &
                        "BackupServer='" & SILDBWrap.MakeNonNull(objRS("RadiusBackupServer").Value, "") & "'," &
                        "BackupPort='" & objRS("RadiusBackupPort").Value & "'," &
                        "BackupSecret='" & SILUtility.DBFieldEncryptByOrg(siGlobs.objUtility.RADIUSDecrypt(SILDBWrap.MakeNonNull(objRS("RadiusBackupSecret").Value, "")), CInt(objRS("ID").Value)) & "'," &
                        "MaxAttempts='" & objRS("RadiusMaxAttempts").Value & "'," &
                        "TimeoutSecs='" & objRS("RadiusTimeoutSecs").Value & "'," &
                        "AutoCreateUserSignon='" & objRS("RadiusAutoCreateUser").Value & "'," &
                        "UserFullname='" & SILDBWrap.MakeNonNull(objRS("RadiusUserFullname").Value, "") & "'," &
                        "UserEmail='" & SILDBWrap.MakeNonNull(objRS("RadiusUserEmail").Value, "") & "'," &
                        "UserNotes='" & SILDBWrap.MakeNonNull(objRS("RadiusUserNotes").Value, "") & "'," &
                        "UserClone='" & SILDBWrap.MakeNonNull(objRS("RadiusUserClone").Value, "") & "'," &
                        "DefaultUserAuthMethod='" & objRS("DefaultExtUserAuthSetting").Value & "'" & ";"

                ' Both bind modes map to the same LDAP source with SourceType 2. Backslashes in
                ' login templates become forward slashes, so a stored "a\b" is written as "a/b".
                Case EAuthMethod.amLDAP_Bind, EAuthMethod.amLDAP_AdminBind

                    ' insert new ldap auth source
                    strSQL =
                        "INSERT INTO AuthSources SET ID='" & strAuthSourceID & "'," &
                        "Name='Existing LDAP Auth Source',InstID='" & objRS("ID").Value & "'," &
                        "SourceType='" & 2 & "'," &
                        "Priority='1'," &
                        "Enabled='1'," &
                        "PrimaryServer='" & SILDBWrap.MakeNonNull(objRS("LDAPPath").Value, "") & "'," &
                        "PrimaryLoginTemplate='" & Replace(SILDBWrap.MakeNonNull(objRS("LDAPLoginTemplate").Value, ""), "\", "/") & "'," &
                        "BackupServer='" & SILDBWrap.MakeNonNull(objRS("LDAPBackupPath").Value, "") & "'," &
                        "BackupLoginTemplate='" & Replace(SILDBWrap.MakeNonNull(objRS("LDAPBackupLoginTemplate").Value, ""), "\", "/") & "'," &
                        "MaxAttempts='" & objRS("LDAPMaxAttempts").Value & "'," &
                        "TimeoutSecs='" & objRS("LDAPTimeoutSecs").Value & "'," &
                        "AutoCreateUserSignon='" & objRS("LDAPAutoCreateUser").Value & "'," &
                        "UserFullname='" & SILDBWrap.MakeNonNull(objRS("LDAPUserFullname").Value, "") & "'," &
                        "UserEmail='" & SILDBWrap.MakeNonNull(objRS("LDAPUserEmail").Value, "") & "'," &
                        "UserNotes='" & SILDBWrap.MakeNonNull(objRS("LDAPUserNotes").Value, "") & "'," &
                        "UserClone='" & SILDBWrap.MakeNonNull(objRS("LDAPUserClone").Value, "") & "'," &
                        "LDAPServerType='" & 0 & "'," &
                        "LDAPAuthType='" & 0 & "'," &
                        "DefaultUserAuthMethod='" & objRS("DefaultExtUserAuthSetting").Value & "'" & ";"
                ' Compare mode is only logged, and no AuthSources row is created for it.
                Case EAuthMethod.amLDAP_Compare
                    ' LDAP compare mode is no longer supported, set strSQL to blank so nothing will happen
                    siGlobs.objDebug.Log(EX_LOGLEVELS.ERROR, "Convert_ExternalAuth: Invalid AuthMethod: " & objRS.Fields("AuthMethod").Value)
                    ' The empty string makes the insert check below skip this row, while the
                    ' institution is still switched to external auth further down.
                    strSQL = ""
            End Select

            If strSQL <> "" Then
                ' A failed insert closes the recordset and returns False before this institution's
                ' AuthMethod changes.
                If Not siGlobs.objWrap.DoUpdateQuery(strSQL, Nothing) Then
                    objRS.CleanUp()
                    Return False
                End If
            End If

            ' The WHERE filter admits only these four methods, so one of the branches always sets
            ' strSQL to the UPDATE. The insert text from this row is never run a second time.
            Select Case Convert.ToInt32(objRS("AuthMethod").Value)
                Case EAuthMethod.amLDAP_AdminBind, EAuthMethod.amLDAP_Compare
                    ' switch to ExternalAuth
                    strSQL = "UPDATE Institutions SET AuthMethod='" & EAuthMethod.amExternal & "' WHERE ID='" & objRS("ID").Value & "';"
                Case EAuthMethod.amLDAP_Bind, EAuthMethod.amRADIUS
                    ' switch to ExternalAuth
                    strSQL = "UPDATE Institutions SET AuthMethod='" & EAuthMethod.amExternal & "' WHERE ID='" & objRS("ID").Value & "';"
            End Select

            ' If this update fails after the insert succeeded, the institution keeps its old
            ' method, and a rerun selects it again.
            If Not siGlobs.objWrap.DoUpdateQuery(strSQL, Nothing) Then
                objRS.CleanUp()
                Return False
            End If

            ' The cursor is advanced only after both statements for the row have succeeded.
            objRS.MoveNext()
        End While

        ' The recordset is released before the script is marked, on the success path.
        objRS.CleanUp()

        ' mark the script as run
        MarkScriptAsRun(scriptsrun, ScriptName)

        ' True is returned only after every selected institution has been converted and the script
        ' name recorded.
        Return True
    End Function

#End Region
End Module
