Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.DMZ.Core
Imports ValvoVex.DMZ.Application.Contracts.Infrastructure.Data
Imports System
Imports System.Data
Imports System.IO

Imports Microsoft.VisualBasic

Partial Module CreateTables

    'This is to populate the MobileLogo images for each organizations
    Public Function Populate_MobileLogoImages(ByRef scriptsrun As String, ByVal SkipRun As Boolean) As Boolean
        ' This key is what MarkScriptAsRun records in scriptsrun. Renaming it makes the routine
        ' run again on systems that already ran it.
        Dim scriptkey As String = "populate_mobilelogoimages"
        ' With SkipRun set, the step is recorded as done without touching any data, so it will
        ' never run later.
        If SkipRun Then
            MarkScriptAsRun(scriptsrun, scriptkey)
            Return True
        End If
        ' ScriptHasNotBeenRun is negated, so this returns True when the key is already recorded.
        If Not ScriptHasNotBeenRun(scriptsrun, scriptkey) Then Return True

        Dim tempStr As String
        tempStr = "Populate_MobileLogoImages..."
        ShowStatusMsg(tempStr)

        Dim instLogoPath As String = FileUtility.ConcatDirs(New String() {SystemSettings.WebRoot, "images", "InstLogos"})

        'Read all organizations and copy default mobile logo images for each organization
        Dim myReader As ADORecordset = Nothing
        ' Org 0 is excluded because its files are the copy source.
        Dim strSQL As String = "SELECT ID FROM institutions WHERE ID!=0"
        ' Returning False leaves the key unmarked, so the step runs again next time.
        If Not siGlobs.objWrap.DoReadQuery(strSQL, myReader) Then Return False
        While Not myReader.EOF

            Try
                'Copy default Mobile Logo Large image for each organization
                System.IO.File.Copy(System.IO.Path.Combine(instLogoPath, "mobilelogolarge_0.png"), System.IO.Path.Combine(instLogoPath, "mobilelogolarge_" & myReader("ID").Value & ".png"))
            Catch ex As Exception
                siGlobs.objDebug.Log(DebugLevels.DL_Errors, "Populate_MobileLogoImages: Ignoring error copying mobilelogolarge_0.png to mobilelogolarge_" & myReader("ID").Value & ".png: " & ex.Message)
            End Try

            Try
                'Copy default Mobile Logo medium image for each organization
                System.IO.File.Copy(System.IO.Path.Combine(instLogoPath, "mobilelogomedium_0.png"), System.IO.Path.Combine(instLogoPath, "mobilelogomedium_" & myReader("ID").Value & ".png"))
            Catch ex As Exception
                siGlobs.objDebug.Log(DebugLevels.DL_Errors, "Populate_MobileLogoImages: Ignoring error copying mobilelogomedium_0.png to mobilelogomedium_" & myReader("ID").Value & ".png: " & ex.Message)
            End Try

            Try
                'Copy default Mobile Logo small image for each organization
                System.IO.File.Copy(System.IO.Path.Combine(instLogoPath, "mobilelogosmall_0.png"), System.IO.Path.Combine(instLogoPath, "mobilelogosmall_" & myReader("ID").Value & ".png"))
            Catch ex As Exception
                siGlobs.objDebug.Log(DebugLevels.DL_Errors, "Populate_MobileLogoImages: Ignoring error copying mobilelogosmall_0.png to mobilelogosmall_" & myReader("ID").Value & ".png: " & ex.Message)
            End Try

            myReader.MoveNext()
        End While
        myReader.CleanUp()

        'Updating the scriptsrun key in the sil registry, it prevents the script from running next time on updating
        MarkScriptAsRun(scriptsrun, scriptkey)
        Return True
    End Function

    '9.1.3 Express adds organization-specific trusted hosts (previously there was only a maintainer-specific trusted hosts table for all orgs).
    '       By default, each org inherits the trusted hosts populated here.
    Public Function Convert_TrustedHostsToOrgSpecific(ByRef scriptsrun As String, ByVal SkipRun As Boolean) As Boolean
        Dim scriptkey As String = "convert_trustedhoststoorgspecific"
        If SkipRun Then
            MarkScriptAsRun(scriptsrun, scriptkey)
            Return True
        End If
        If Not ScriptHasNotBeenRun(scriptsrun, scriptkey) Then Return True

        Dim tempStr As String
        tempStr = "Convert_TrustedHostsToOrgSpecific..."
        ShowStatusMsg(tempStr)

        'Get all organizations
        Dim myReader As ADORecordset = Nothing
        Dim orgList As New List(Of Integer)
        siGlobs.objWrap.DoReadQuery("SELECT ID from institutions WHERE ID != 0;", myReader)
        Do While Not myReader.EOF
            orgList.Add(myReader("ID").Value)
            myReader.MoveNext()
        Loop
        myReader.CleanUp()

        'Read existing maintainer-specific trusted hosts
        Dim hostPermitList As New List(Of HostPermit)
        myReader = Nothing
        ' Rule is escaped as a column name because it is a reserved word in some SQL dialects.
        ' Only the maintainer-level rows (InstID 0) with PermitID 10 are copied.
        siGlobs.objWrap.DoReadQuery("SELECT " & siGlobs.objWrap.EscapeName("Rule") & ", Host, Comment, Priority FROM hostpermits WHERE PermitID=10 AND InstID=0;", myReader)
        Do While Not myReader.EOF
            Dim newHP As New HostPermit
            newHP.Rule = myReader("Rule").Value
            newHP.Host = myReader("Host").Value
            newHP.Comment = myReader("Comment").Value
            newHP.Priority = myReader("Priority").Value
            newHP.PermitID = 10
            hostPermitList.Add(newHP)
            myReader.MoveNext()
        Loop
        myReader.CleanUp()

        'Insert existing maintainer-specific trusted hosts as trusted hosts for each organization
        Dim cInsertSQL As String = "INSERT INTO hostpermits (InstID, " & siGlobs.objWrap.EscapeName("Rule") & ", Host, PermitID, Comment, Priority) VALUES ({0},{1},{2},{3},{4},{5});"
        For Each permit As HostPermit In hostPermitList
            For Each orgID As Integer In orgList
                ' InstID, Rule, PermitID and Priority go into the SQL unquoted, so they must be
                ' numeric. Host and Comment are quoted.
                Dim strSQL As String = String.Format(cInsertSQL,
                                                     orgID,
                                                     permit.Rule,
                                                     siGlobs.objWrap.QuoteForSQL(permit.Host),
                                                     permit.PermitID,
                                                     siGlobs.objWrap.QuoteForSQL(permit.Comment),
                                                     permit.Priority)
                If Not siGlobs.objWrap.DoUpdateQuery(strSQL) Then
                    siGlobs.objDebug.Log(DebugLevels.DL_Errors, scriptkey & ": Error inserting into hostpermits")
                    ' Rows inserted before a failure stay in place. The key is not marked, so a
                    ' rerun inserts those rows again.
                    Return False
                End If
            Next
        Next

        MarkScriptAsRun(scriptsrun, scriptkey)
        Return True
    End Function

    'Each entry in the custquestions.history field is a question+answer. Now each user password history entry
    '   consists of just the answer. These user password histories are stored in the users.passhistory field.
    Public Function Convert_UserPassHistory(ByRef scriptsrun As String, ByVal SkipRun As Boolean) As Boolean
        Dim scriptkey As String = "convert_userpasshistory"
        If SkipRun Then
            MarkScriptAsRun(scriptsrun, scriptkey)
            Return True
        End If
        If Not ScriptHasNotBeenRun(scriptsrun, scriptkey) Then Return True

        Dim tempStr As String
        tempStr = "Convert_UserPassHistory..."
        ShowStatusMsg(tempStr)

        Dim myReader As ADORecordset = Nothing
        Dim strSQL As String
        strSQL = "SELECT Username,PassHistory FROM users"
        If Not siGlobs.objWrap.DoReadQuery(strSQL, myReader, True) Then Return False
        While Not myReader.EOF
            Dim custHistory As String = myReader("PassHistory").Value

            ' Null or empty histories are left as they are.
            If Not String.IsNullOrEmpty(custHistory) Then

                'Separate the history blob into a list. Each history item is 32 characters (a GUID without dashes)
                Dim historyList As New List(Of String)
                ' History entries are fixed-width 32-character blocks. If a remainder shorter than
                ' 32 is left over, the whole list is dropped and the row is not updated. Example:
                ' 64 characters become "first,second" (65 characters). 70 characters change
                ' nothing.
                While custHistory.Length > 0

                    If custHistory.Length < 32 Then
                        historyList.Clear()
                        Exit While
                    End If

                    historyList.Add(custHistory.Substring(0, 32))
                    custHistory = custHistory.Remove(0, 32)
                End While

                If historyList.Count > 0 Then
                    'Updating the users table with new password history list
                    strSQL = String.Format("UPDATE users SET PassHistory={0} WHERE Username={1}", siGlobs.objWrap.QuoteForSQL(SILUtility.ListJoin(historyList, ",")), siGlobs.objWrap.QuoteForSQL(CStr(myReader("Username").Value)))
                    If Not siGlobs.objWrap.DoUpdateQuery(strSQL) Then
                        siGlobs.objDebug.Log(DebugLevels.DL_Errors, scriptkey & ": Error updating users table")
                        myReader.CleanUp()
                        Return False
                    End If
                End If

            End If

            myReader.MoveNext()
        End While
        myReader.CleanUp()

        'Updating the scriptsrun key in the sil registry, it prevents the script from running next time on updating
        MarkScriptAsRun(scriptsrun, scriptkey)
        Return True
    End Function

    Public Function Populate_VirusChecked(ByRef scriptsrun As String, ByVal SkipRun As Boolean) As Boolean
        Dim scriptkey As String = "populate_viruschecked"
        If SkipRun Then
            MarkScriptAsRun(scriptsrun, scriptkey)
            Return True
        End If
        If Not ScriptHasNotBeenRun(scriptsrun, scriptkey) Then Return True

        Dim tempStr As String
        tempStr = "Populate_VirusChecked..."
        ShowStatusMsg(tempStr)

        ' Files with a non-empty CScanName are taken as already scanned.
        Dim query As String = "UPDATE files SET VirusChecked=1 WHERE CScanName IS NOT NULL AND CScanName != ''"

        If Not siGlobs.objWrap.DoUpdateQuery(query) Then
            siGlobs.objDebug.Log(DebugLevels.DL_Errors, scriptkey & ": Error updating files table")
            Return False
        End If

        'Updating the scriptsrun key in the sil registry, it prevents the script from running next time on updating
        MarkScriptAsRun(scriptsrun, scriptkey)
        Return True
    End Function


    Public Function Convert_CertData(ByRef scriptsrun As String, ByVal SkipRun As Boolean) As Boolean
        Dim scriptkey As String = "convert_certdata"
        If SkipRun Then
            MarkScriptAsRun(scriptsrun, scriptkey)
            Return True
        End If
        If Not ScriptHasNotBeenRun(scriptsrun, scriptkey) Then Return True

        Dim tempStr As String
        tempStr = "Convert_CertData..."
        ShowStatusMsg(tempStr)

        Dim query As String =
            String.Format("UPDATE certinfo SET CertData = SUBSTRING(CertData,2,{0}(CertData)-2)" &
                          " WHERE (CertType=1 OR CertType=2 OR CertType=3) AND CertData IS NOT NULL AND {0}(CertData) > 1" &
                          " AND SUBSTRING(CertData,1,1) = '""' AND SUBSTRING(CertData,{0}(CertData),1) = '""'",
                          IIf(siGlobs.objWrap.Connection.Engine = SIDBEngine.SQLServer, "DATALENGTH", "CHAR_LENGTH"))

        If Not siGlobs.objWrap.DoUpdateQuery(query) Then
            siGlobs.objDebug.Log(DebugLevels.DL_Errors, scriptkey & ": Error updating certinfo table")
            Return False
        End If

        'Updating the scriptsrun key in the sil registry, it prevents the script from running next time on updating
        MarkScriptAsRun(scriptsrun, scriptkey)
        Return True
    End Function


    Public Function Populate_FedIdPCerts(ByRef ScriptsRun As String, ByVal SkipRun As Boolean) As Boolean
        Dim scriptkey As String = "populate_fedidpcerts"
        If SkipRun Then
            MarkScriptAsRun(ScriptsRun, scriptkey)
            Return True
        End If
        If Not ScriptHasNotBeenRun(ScriptsRun, scriptkey) Then Return True

        Dim tempStr As String
        tempStr = "Populate_FedIdPCerts..."
        ShowStatusMsg(tempStr)

        Dim fedidpcertsInserter As New DMLBulkInsert(siGlobs, "fedidpcerts", {"IdPID", "CertID"})

        '  add signing and encrypting certs to fedidpcerts as well
        Using recFedIdP As IRecordset = (New SQLBasicBuilder(siGlobs.objWrap, "fedidps").AddColumnToSelect("ID").AddColumnToSelect("SAMLSigningCertID").AddColumnToSelect("SAMLEncryptionCertID").SelectQuery)
            Do Until recFedIdP.EOF
                ' read SAMLSigningCertID and SAMLEncryptionCertID from fedidps.
                If Not IsDBNull(recFedIdP("SAMLSigningCertID").Value) Then

                    ' insert into fedidpcerts using the specified bulk insert DML class.
                    fedidpcertsInserter.AddRecord({recFedIdP("ID").Value, recFedIdP("SAMLSigningCertID").Value})
                End If

                If Not IsDBNull(recFedIdP("SAMLEncryptionCertID").Value) Then

                    ' insert into fedidpcerts using the specified bulk insert DML class.
                    fedidpcertsInserter.AddRecord({recFedIdP("ID").Value, recFedIdP("SAMLEncryptionCertID").Value})
                End If

                recFedIdP.MoveNext()
            Loop
        End Using

        '  add identity certs to fedidpcerts.
        Using recFedIdPEndpoints As IRecordset = ((New SQLBasicBuilder(siGlobs.objWrap, "fedidpendpoints")).AddColumnToSelect("IdPID").AddColumnToSelect("IdentityCertID").AddAndToWhere("IdentityCertID IS NOT NULL")).SelectQuery
            Do Until recFedIdPEndpoints.EOF
                ' read IdentityCertID from fedidpendpoints.

                ' insert into fedidpcerts using the specified bulk insert DML class.
                fedidpcertsInserter.AddRecord({recFedIdPEndpoints("IdPID").Value, recFedIdPEndpoints("IdentityCertID").Value})

                recFedIdPEndpoints.MoveNext()
            Loop
        End Using

        '  do pending inserts in one batch.
        If (fedidpcertsInserter.Count > 0) AndAlso Not (fedidpcertsInserter.DoInserts) Then
            siGlobs.objDebug.Log(DebugLevels.DL_Errors, scriptkey & ": Error updating fedidpcerts table")
            Return False
        End If

        'Updating the scriptsrun key in the sil registry, it prevents the script from running next time on updating
        MarkScriptAsRun(ScriptsRun, scriptkey)
        Return True
    End Function

    '  migrates data from log hash file to loglh database table.
    Public Function Populate_LogLH(ByRef scriptsrun As String, ByVal SkipRun As Boolean) As Boolean
        Dim scriptkey As String = "populate_loglh"
        If SkipRun Then
            MarkScriptAsRun(scriptsrun, scriptkey)
            Return True
        End If
        If Not ScriptHasNotBeenRun(scriptsrun, scriptkey) Then Return True

        Dim tempStr As String
        tempStr = "Running Populate_LogLH..."
        ShowStatusMsg(tempStr)
        Dim myReader As ADORecordset = Nothing
        Dim strSQL As String
        Dim allConverted As Boolean = True
        ' The LEFT JOIN returns every institution, including ID 0. Those without a loglh row come
        ' back with a null LastHash and are the ones converted.
        strSQL = "SELECT institutions.ID,loglh.LastHash FROM institutions LEFT JOIN loglh ON institutions.ID=loglh.InstID"
        siGlobs.objWrap.DoReadQuery(strSQL, myReader, True)
        While Not myReader.EOF
            Dim instID As String = myReader("ID").Value
            Dim lastHash As Object = myReader("LastHash").Value
            If SILDBWrap.MakeNonNull(lastHash) = "" Then  '  no database value for loglh.LastHash?
                Dim sniHash As New SNIHashBuilder(siGlobs)
                Dim instDir As String = sniHash.GetHDir(instID)
                Dim hashFileName As String = FileUtility.ConcatDirs(New String() {instDir, "LH"})
                Dim currentHash As String = ""
                siGlobs.objDebug.Log(DebugLevels.DL_Info, "Converting LH files for org " & instID & ", LH filename for this org is " & hashFileName)

                ' get the current hash from the existing log hash (LH) file, stored in currentHash.
                Try
                    Dim fs As New FileStream(hashFileName, FileMode.Open, FileAccess.Read)
                    Dim sr As New StreamReader(fs)
                    currentHash = sr.ReadLine
                    sr.Close()
                    fs.Close()
                Catch ex As Exception
                    siGlobs.objDebug.Log(DebugLevels.DL_Errors, "Exception trying to read LH file for org " & instID & ": " & ex.Message)
                    ' A missing or unreadable LH file counts as a failure and keeps the script
                    ' unmarked. An empty first line inserts nothing but is not counted as a
                    ' failure.
                    allConverted = False
                End Try
                If currentHash <> "" Then
                    ' store the current hash info to the database.
                    strSQL = "INSERT INTO loglh (InstID,LastHash) VALUES ('" & instID & "'," & siGlobs.objWrap.QuoteForSQL(currentHash) & ")"

                    If (siGlobs.objWrap.DoUpdateQuery(strSQL)) Then
                        ' remove physical LH file
                        siGlobs.objDebug.Log(DebugLevels.DL_Info, "Converted LH file for org " & instID & " into the database successfully")

                        ' The file is deleted only after the insert succeeds, so a failed insert
                        ' leaves it in place for the next run. On that run, orgs that already have
                        ' a loglh row are skipped.
                        File.Delete(hashFileName)
                    Else
                        siGlobs.objDebug.Log(DebugLevels.DL_Errors, "Failed to insert last hash value into database")
                        allConverted = False
                    End If
                End If
            Else
                siGlobs.objDebug.Log(DebugLevels.DL_Info, "Skipping LH conversion for org " & instID & " because a loglh database entry already exists")
            End If
            myReader.MoveNext()
        End While

        ' The key is marked only when every org converted, so a partial run is retried next time.
        If Not allConverted Then
            Return False
        End If

        MarkScriptAsRun(scriptsrun, scriptkey)
        Return True
    End Function

    ' converts PW Aging by Time (10).  PW Aging by Days (0) and no PW Aging (2) unaffected.
    Public Function Convert_PasswordAging(ByRef scriptsrun As String, ByVal SkipRun As Boolean) As Boolean
        Dim scriptkey As String = "convert_PasswordAging"
        If SkipRun Then
            MarkScriptAsRun(scriptsrun, scriptkey)
            Return True
        End If
        If Not ScriptHasNotBeenRun(scriptsrun, scriptkey) Then Return True

        Dim tempStr As String
        tempStr = "Running Convert_PasswordAging..."
        ShowStatusMsg(tempStr)
        ' Keep PasswordAgeWarn='0' as the last assignment. MySQL applies SET assignments left to
        ' right with updated values, so zeroing the warning earlier would subtract 0 and copy 0
        ' into the grace period. Example: Time 90, Warn 14 becomes Time 76, Grace 14, Warn 0.
        Dim strSQL As String = "UPDATE institutions SET PasswordAgeTime = PasswordAgeTime - PasswordAgeWarn, PasswordAgeGrace = PasswordAgeWarn, PasswordAgeWarn = '0' WHERE PasswordAgeType = '" & 10 & "' AND PasswordAgeWarnEnabled = '" & 1 & "'"

        If Not siGlobs.objWrap.DoUpdateQuery(strSQL) Then
            siGlobs.objDebug.Log(DebugLevels.DL_Errors, scriptkey & ": Error updating Password Aging")
            Return False
        End If
        MarkScriptAsRun(scriptsrun, scriptkey)
        Return True
    End Function

    Public Function Convert_PasswordPolicy(ByRef scriptsrun As String, ByVal SkipRun As Boolean) As Boolean
        Dim scriptkey As String = "convert_PasswordPolicy"
        If SkipRun Then
            MarkScriptAsRun(scriptsrun, scriptkey)
            Return True
        End If
        If Not ScriptHasNotBeenRun(scriptsrun, scriptkey) Then Return True

        Dim tempStr As String
        tempStr = "Running Convert_PasswordPolicy..."
        ShowStatusMsg(tempStr)

        Dim myReader As ADORecordset = Nothing
        Dim strSQL As String
        Dim strUpdateSql As String
        Dim strUserUpdateSql As String
        ' No ID filter is used, so every institution, including ID 0, gets a new policy row. Only
        ' type 10 institutions, and their users not exempt from aging, are switched to it below.
        strSQL = "SELECT ID,PasswordAgeType,PasswordAgeTime,PasswordAgeWarn,PasswordAgeWarnEnabled FROM institutions"
        siGlobs.objWrap.DoReadQuery(strSQL, myReader, True)

        strUpdateSql = "UPDATE institutions SET " &
            "AdminPasswordPolicy='{1}'," &
            "FileAdminPasswordPolicy='{1}'," &
            "UserPasswordPolicy='{1}'," &
            "TempUserPasswordPolicy='{1}' " &
            "WHERE ID={0}"

        strUserUpdateSql = "UPDATE USERS SET PasswordPolicy='{1}' WHERE InstId='{0}' AND ExemptFromPasswordAging='0';"

        While Not myReader.EOF
            Dim instID As String = myReader("ID").Value
            Dim passwordPolicyID As String = ""
            Dim passwordAgeType As String = myReader("PasswordAgeType").Value
            Dim passwordAgeTime As String = myReader("PasswordAgeTime").Value
            Dim passwordAgeWarn As String = myReader("PasswordAgeWarn").Value
            Dim passwordAgeWarnEnabled As String = myReader("PasswordAgeWarnEnabled").Value
            Dim passwordAgeGrace As String
            Dim passwordAgeGraceEnabled As String

            ' Type 0 orgs get a 30-day grace period and warnings turned on.
            If passwordAgeType = 0 Then
                'Use Age by # of Days. This corresponds to "Password Aging" being off
                passwordAgeGraceEnabled = "1"
                passwordAgeGrace = "30"
                passwordAgeWarnEnabled = "1"
            ElseIf passwordAgeWarnEnabled = 1 Then
                'Convert the expiration time into a grace period of the same duration, with the original warning time.
                passwordAgeTime = CInt(passwordAgeTime) - CInt(passwordAgeWarn)
                passwordAgeGraceEnabled = "1"
                passwordAgeGrace = passwordAgeWarn
                passwordAgeWarnEnabled = "1"
                passwordAgeWarn = "0"
            ElseIf passwordAgeWarnEnabled = 2 Then
                passwordAgeGraceEnabled = "0"
                passwordAgeGrace = "30"
                passwordAgeWarnEnabled = "1"
            Else
                passwordAgeGraceEnabled = "0"
                passwordAgeGrace = "30"
                passwordAgeWarnEnabled = "0"
            End If

            siGlobs.objUtility.MakeNewPasswordPolicyID(passwordPolicyID)
            Dim myRecord As New DMLRecord(siGlobs, "PasswordPolicies")

            myRecord.AddColumn("ID", passwordPolicyID)
            myRecord.AddColumn("InstID", myReader("ID").Value)
            myRecord.AddColumn("Name", "Default Password Policy")
            myRecord.AddColumn("Description", "Default Password Policy")
            myRecord.AddColumn("PasswordAgeTime", passwordAgeTime)
            myRecord.AddColumn("PasswordAgeWarnEnabled", passwordAgeWarnEnabled)
            myRecord.AddColumn("PasswordAgeGraceEnabled", passwordAgeGraceEnabled)
            myRecord.AddColumn("PasswordAgeWarn", passwordAgeWarn)
            myRecord.AddColumn("PasswordAgeGrace", passwordAgeGrace)

            If Not myRecord.DoInsert Then
                siGlobs.objDebug.Log(DebugLevels.DL_Errors, scriptkey & ": Error adding password policy")
                ' Policies inserted for earlier institutions stay in place. The key is not marked,
                ' so a later run inserts another default policy for them.
                myReader.CleanUp()
                Return False
            End If

            ' Only orgs aging by time (10) are assigned the new policy. Other orgs get the policy
            ' row but keep their current assignment.
            If passwordAgeType = 10 Then
                Dim strSQL2 As String
                strSQL2 = String.Format(strUpdateSql, instID, passwordPolicyID)
                If Not siGlobs.objWrap.DoUpdateQuery(strSQL2) Then
                    siGlobs.objDebug.Log(DebugLevels.DL_Errors, scriptkey & ": Error updating default password policy")
                    myReader.CleanUp()
                    Return False
                End If
                strSQL2 = String.Format(strUserUpdateSql, instID, passwordPolicyID)
                If Not siGlobs.objWrap.DoUpdateQuery(strSQL2) Then
                    siGlobs.objDebug.Log(DebugLevels.DL_Errors, scriptkey & ": Error updating user password policy")
                    myReader.CleanUp()
                    Return False
                End If
            End If
            myReader.MoveNext()
        End While
        myReader.CleanUp()

        MarkScriptAsRun(scriptsrun, scriptkey)
        Return True
    End Function

    Public Function Convert_ParentInheritRights(ByRef scriptsrun As String, ByVal SkipRun As Boolean) As Boolean
        Dim scriptkey As String = "convert_ParentInheritRights"
        If SkipRun Then
            MarkScriptAsRun(scriptsrun, scriptkey)
            Return True
        End If
        If Not ScriptHasNotBeenRun(scriptsrun, scriptkey) Then Return True

        Dim tempStr As String
        tempStr = "Running Convert_ParentInheritRights..."
        ShowStatusMsg(tempStr)

        ' clean up 5 -> 4 and 6 -> 4 references.
        siGlobs.objWrap.DoUpdateQuery(siGlobs.objWrap.GetUpdateWithJoinSQL("folders", "SET folders.ParentInheritRights=folders.ParentID", "LEFT JOIN folders AS p ON folders.ParentID=p.ID", "WHERE folders.ParentID > 0 AND folders.ParentInheritRights=1 AND p.ParentInheritRights=0 AND folders.FolderType NOT IN (" & FolderTypes.FTYPE_ORGROOT & "," & FolderTypes.FTYPE_DRAFT & ")"))

        ' clean up.. say ProjectA has ParentInheritRights of none, and ProjectB inherits from A.  Then the
        ' user changes A to inherit from parent.  Now we have a 4 -> pointing at a 5 or 6, which doesn't make
        ' sense.  Do the same thing and then point it at the root.
        While (siGlobs.objWrap.LastUpdateAffectedRows > 0)
            siGlobs.objWrap.DoUpdateQuery(siGlobs.objWrap.GetUpdateWithJoinSQL("folders", "SET folders.ParentInheritRights=p.ParentInheritRights", "LEFT JOIN folders AS p ON folders.ParentID=p.ID", "WHERE folders.ParentID > 0 AND folders.ParentInheritRights=1 AND p.ParentInheritRights > 1 AND folders.FolderType NOT IN (" & FolderTypes.FTYPE_ORGROOT & "," & FolderTypes.FTYPE_DRAFT & ")"))
        End While

        ' clean up 4 -> root references
        siGlobs.objWrap.DoUpdateQuery("UPDATE folders SET ParentInheritRights=0 WHERE ParentInheritRights=1")

        MarkScriptAsRun(scriptsrun, scriptkey)
        Return True
    End Function


    ' downloads directory-related standardaction rules require 3 folder bits be set in TempUserDisplayProfile
    Public Function Convert_AddFoldersToTempUserDisplayProfiles(ByRef ScriptsRun As String, ByVal SkipRun As Boolean) As Boolean
        If (SkipRun) Then
            MarkScriptAsRun(ScriptsRun, "convert_addfolderstotempuserdisplayprofiles")
            Return True
        End If

        If (Not ScriptHasNotBeenRun(ScriptsRun, "convert_addfolderstotempuserdisplayprofiles")) Then
            Return True
        End If

        Dim tempStr As String = "Running Convert_AddFoldersToTempUserDisplayProfiles..."
        ShowStatusMsg(tempStr)

        Using myReader As IRecordset = New SQLBasicBuilder(siGlobs.objWrap, "displayprofiles", True). _
            AddColumnToSelect("displayprofiles", "ID").AddColumnToSelect("displayprofiles", "Bits"). _
            AddLeftJoin("institutions", "displayprofiles.ID=institutions.TempUserDisplayProfile"). _
            AddOrToWhere("institutions.ID IS NOT NULL").AddOrToWhere(String.Format("displayprofiles.Name='{0}'", "Temp User")). _
            SelectQuery
            While Not myReader.EOF
                Dim profileID As String = myReader("ID").Value
                'collect all or'd bits for each pass in this variable
                Dim totalBits As Long = myReader("Bits").Value
                'Set the 4 = DownloadCode, 8 = DownloadCodeOther, 9 = DownloadAttach, 10 = DownloadOther, 11 = DownloadPost, and 14 = DownloadPackage, 36 = DownloadArchive, 12 = DownloadPackageSendLink
                'Allow for directory download, View directory details and WorkPopulation
                totalBits = SILUtility.BitsAdd(totalBits, {4, 8, 9, 10, 11, 14, 36, 12})
                'Set these bits to the table
                siGlobs.objWrap.DoUpdateQuery(String.Format("UPDATE displayprofiles SET Bits={0} WHERE ID={1}", totalBits, profileID))
                myReader.MoveNext()
            End While
        End Using

        MarkScriptAsRun(ScriptsRun, "convert_addfolderstotempuserdisplayprofiles")
        Return True
    End Function

    ''' <summary>
    ''' Populate 0 as InstID for all users that have records in userusedmfacodes table
    ''' </summary>
    Public Function Populate_UserUsedMfaCodesInstId(ByRef scriptsRun As String, ByVal skipRun As Boolean) As Boolean
        If (skipRun) Then
            MarkScriptAsRun(scriptsRun, "populate_userusedmfacodesinstid")
            Return True
        End If

        If (Not ScriptHasNotBeenRun(scriptsRun, "populate_userusedmfacodesinstid")) Then
            Return True
        End If

        Dim tempStr As String = String.Format("Running {0}...", "Populate_UserUsedMfaCodesInstId")
        ShowStatusMsg(tempStr)

        Dim updateSql As SqlExecutableQueryBuilder = New SqlUpdateBuilder(siGlobs.objWrap, SqlTable.TABLE_USER_USED_MFA_CODES). _
            AddRawColumnValue("InstID", "(SELECT users.InstID FROM users WHERE users.Username=userusedmfacodes.Username)"). _
            AllowNoWhereClauses(True)
        updateSql.Execute()

        MarkScriptAsRun(scriptsRun, "populate_userusedmfacodesinstid")
        Return True
    End Function

    ''' <summary>
    ''' If the EmailAddrForCriticalErrors value has been set at the time of script run, it is kept.
    ''' If not, set it to the EmailAddrForErrors value as a default to send critical messages to when they occur
    ''' </summary>
    Public Function Populate_CriticalEmailAddressRegistry(ByRef scriptsRun As String, ByVal skipRun As Boolean) As Boolean
        If (skipRun) Then
            MarkScriptAsRun(scriptsRun, "populate_criticalemailaddressregistry")
            Return True
        End If

        If (Not ScriptHasNotBeenRun(scriptsRun, "populate_criticalemailaddressregistry")) Then
            Return True
        End If

        Dim tempStr As String = String.Format("Running {0}...", "Populate_CriticalEmailAddressRegistry")
        ShowStatusMsg(tempStr)

        'If there is a value in the critical error email address registry, keep it
        Dim email As String = RegUtility.GetSILRegValueDef("EmailAddrForCriticalErrors", "")
        ' An existing critical-errors address is never overwritten.
        If (Not String.IsNullOrEmpty(email)) Then
            siGlobs.objDebug.Log(DebugLevels.DL_Informuser, ModName & "Registry entry EmailAddrForCriticalErrors already exists")

            'If the EmailAddrForCritialErrors has no value set, use the errors email address as default
        Else
            ' If EmailAddrForErrors is also unset, an empty string is stored. The key is still
            ' marked, so this default is not taken again later.
            email = RegUtility.GetSILRegValueDef("EmailAddrForErrors", "")
            RegUtility.SetSILRegValue("EmailAddrForCriticalErrors", email)
            siGlobs.objDebug.Log(DebugLevels.DL_Informuser, ModName & "Set EmailAddrForCriticalErrors registry entry to default " & email)
        End If

        MarkScriptAsRun(scriptsRun, "populate_criticalemailaddressregistry")
        Return True
    End Function
End Module
