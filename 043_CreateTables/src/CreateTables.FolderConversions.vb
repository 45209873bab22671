#Region "Imports"
Imports SNICOMSECLib
Imports siLockCRYPTLib
Imports SNIENCRYPTIONLib
Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.DMZ.Core
Imports ValvoVex.DMZ.Application.Contracts
Imports ValvoVex.DB
#End Region

Partial Module CreateTables

#Region "Make Root Folder Entries"
    ''' <summary>
    ''' Adds the Distribution, Home, Archive and WebPosts folders to every institution. Each folder
    ''' takes its unique-filename and overwrite settings from that institution's defaults. If an
    ''' insert fails, the folders already inserted stay in place and the step is left unmarked, so
    ''' it runs in full next time.
    ''' </summary>
    Public Function Make_RootFolderEntries(ByRef scriptsrun As String, ByVal SkipRun As Boolean) As Boolean
        Dim scriptName As String = "make_rootfolderentries"

        ' if skipping (db created from scratch) just mark 
        If SkipRun Then
            ' A database created from scratch needs none of these changes, so the step is only
            ' recorded as done.
            MarkScriptAsRun(scriptsrun, scriptName)
            Return True
        End If

        ' bail if not needed
        If Not ScriptHasNotBeenRun(scriptsrun, scriptName) Then Return True

        ' say hi
        ShowStatusMsg("Running Make_RootFolder_Entries...")

        ' make sure we're running the query on all institutions
        Dim sSubQuery As String = "SELECT ID,UniqueFilenamesDefault,FileOverwriteDefault FROM Institutions"
        Dim sSQLCmd As String
        Dim adoSubRS As ValvoVex.DMZ.Core.ADORecordset = Nothing

        ' execute the subquery
        If siGlobs.objWrap.DoReadQuery(sSubQuery, adoSubRS, True, True) = False Then
            Return False ' bail on error
        End If

        ' process each institution
        While Not adoSubRS.EOF

            ' install the Distribution folder
            sSQLCmd = "INSERT INTO Folders SET ID='" & siGlobs.objEngine.folderEngine.FolderNewID() & "',InstID='" & adoSubRS("ID").Value & "'," & _
            "Name='Distribution'," & _
            "SystemType='" & 0 & "'," & _
            "FolderType='" & 104 & "'," & _
            "EnforceUniqueFilenames='" & adoSubRS("UniqueFilenamesDefault").Value & "'," & _
            "FolderPath='Distribution'," & _
            "CreateStamp=" & siGlobs.objWrap.NiceNow(False) & "," & _
            "AllowFileOverwrite='" & adoSubRS("FileOverwriteDefault").Value & "';"

            ' execute it
            If siGlobs.objWrap.DoUpdateQuery(sSQLCmd, Nothing) = False Then
                ' Release the recordset before leaving early; the step stays unmarked so it is
                ' retried.
                adoSubRS.CleanUp()
                Return False ' signal failure
            End If

            ' install the Home folder
            sSQLCmd = "INSERT INTO Folders SET ID='" & siGlobs.objEngine.folderEngine.FolderNewID() & "',InstID='" & adoSubRS("ID").Value & "'," & _
            "Name='Home'," & _
            "SystemType='" & 0 & "'," & _
            "FolderType='" & 107 & "'," & _
            "EnforceUniqueFilenames='" & adoSubRS("UniqueFilenamesDefault").Value & "'," & _
            "FolderPath='Home'," & _
            "CreateStamp=" & siGlobs.objWrap.NiceNow(False) & "," & _
            "AllowFileOverwrite='" & adoSubRS("FileOverwriteDefault").Value & "';"

            ' execute it
            If siGlobs.objWrap.DoUpdateQuery(sSQLCmd, Nothing) = False Then
                adoSubRS.CleanUp()
                Return False ' signal failure   
            End If

            ' install the Archive folder
            sSQLCmd = "INSERT INTO Folders SET ID='" & siGlobs.objEngine.folderEngine.FolderNewID() & "',InstID='" & adoSubRS("ID").Value & "'," & _
            "Name='Archive'," & _
            "SystemType='" & 0 & "'," & _
            "FolderType='" & 110 & "'," & _
            "EnforceUniqueFilenames='" & adoSubRS("UniqueFilenamesDefault").Value & "'," & _
            "FolderPath='Archive'," & _
            "CreateStamp=" & siGlobs.objWrap.NiceNow(False) & "," & _
            "AllowFileOverwrite='" & adoSubRS("FileOverwriteDefault").Value & "';"

            ' execute it
            If siGlobs.objWrap.DoUpdateQuery(sSQLCmd, Nothing) = False Then
                adoSubRS.CleanUp()
                Return False ' signal failure
            End If

            ' install the WebPosts folder
            sSQLCmd = "INSERT INTO Folders SET ID='" & siGlobs.objEngine.folderEngine.FolderNewID() & "',InstID='" & adoSubRS("ID").Value & "'," & _
            "Name='WebPosts'," & _
            "SystemType='" & 0 & "'," & _
            "FolderType='" & 119 & "'," & _
            "EnforceUniqueFilenames='" & adoSubRS("UniqueFilenamesDefault").Value & "'," & _
            "FolderPath='WebPosts'," & _
            "CreateStamp=" & siGlobs.objWrap.NiceNow(False) & "," & _
            "AllowFileOverwrite='" & adoSubRS("FileOverwriteDefault").Value & "';"

            ' execute it
            If siGlobs.objWrap.DoUpdateQuery(sSQLCmd, Nothing) = False Then
                adoSubRS.CleanUp()
                Return False ' signal failure   
            End If

            ' move on
            adoSubRS.MoveNext()
        End While


        ' mark as done
        MarkScriptAsRun(scriptsrun, scriptName)

        ' success
        Return True
    End Function
#End Region
#Region "Convert Admin Subscriptions"
    Public Function Convert_AdminSubs(ByRef scriptsrun As String, ByVal SkipRun As Boolean) As Boolean
        Dim scriptName As String = "conv_adminsubs"

        ' if skipping (db created from scratch) just mark 
        If SkipRun Then
            MarkScriptAsRun(scriptsrun, scriptName)
            Return True
        End If

        ' bail if not needed
        If Not ScriptHasNotBeenRun(scriptsrun, scriptName) Then Return True

        ' say hi
        ShowStatusMsg("Running Convert_AdminSubs...")

        Dim sql As String
        ' Adds 4 to every membership that has bit 33554432 set. This is an addition, not a bitwise
        ' OR, so it depends on running once: a second run would add another 4. For example,
        ' 33554432 becomes 33554436.
        sql = "UPDATE FolderUser SET Relationship=Relationship+" & CStr(4.0) & " WHERE (Relationship & " & CStr(33554432.0) & ")>0"
        If siGlobs.objWrap.DoUpdateQuery(sql, Nothing) = False Then Return False ' signal failure

        ' mark as done
        MarkScriptAsRun(scriptsrun, scriptName)

        ' success
        Return True

    End Function
#End Region

#Region "Convert HomeFolderRelationship"
    ''' <summary>
    ''' Builds each institution's HomeFolderRelationship from its three Allow flags, starting from
    ''' base value 5242881.
    ''' </summary>
    Public Function Convert_HomeFolderRelationship(ByRef scriptsrun As String, ByVal SkipRun As Boolean) As Boolean
        Dim scriptName As String = "conv_homefolderrelationship"

        ' if skipping (db created from scratch) just mark 
        If SkipRun Then
            MarkScriptAsRun(scriptsrun, scriptName)
            Return True
        End If

        ' bail if not needed
        If Not ScriptHasNotBeenRun(scriptsrun, scriptName) Then Return True

        ' set up some vars
        Dim sql As String
        Dim adoRS As ValvoVex.DMZ.Core.ADORecordset = Nothing
        Dim iHFR As Integer = 5242881

        ' say hi
        ShowStatusMsg("Running Convert_HomeFolderRelationship...")

        ' make sure we're running the query on all institutions
        sql = "SELECT ID,AllowHomeUpload,AllowHomeXMaintenance,ReadWriteEqualsDelete FROM Institutions;"
        If siGlobs.objWrap.DoReadQuery(sql, adoRS, True, True) = False Then
            Return False ' bail on error
        End If

        ' process each Institution
        While Not adoRS.EOF

            ' start with native bits
            iHFR = 5242881

            ' check for upload capability
            If adoRS("AllowHomeUpload").Value = "1" Then
                ' The Double constants are added to an Integer. All flags set gives 5242881 +
                ' 2097152 + 33554432 + 8388608 = 49283073, which is still within Integer range.
                iHFR += 2097152.0
            End If

            ' check for delete capability
            If adoRS("AllowHomeXMaintenance").Value = "1" Then
                iHFR += 33554432.0
            End If

            ' check for delete capability
            If (adoRS("AllowHomeUpload").Value = "1" And _
                adoRS("ReadWriteEqualsDelete").Value = "1") Then
                ' The delete bit is granted only when upload is also allowed. For example, upload
                ' plus ReadWriteEqualsDelete without XMaintenance gives 5242881 + 2097152 +
                ' 8388608 = 15728641.
                iHFR += 8388608.0
            End If

            ' patch the record
            sql = "UPDATE Institutions SET HomeFolderRelationship='" & iHFR & "' WHERE ID='" & adoRS("ID").Value & "';"

            ' execute it
            If siGlobs.objWrap.DoUpdateQuery(sql, Nothing) = False Then
                adoRS.CleanUp()
                Return False
            End If

            ' move on
            adoRS.MoveNext()
        End While

        ' mark as done
        MarkScriptAsRun(scriptsrun, scriptName)

        ' success
        Return True
    End Function
#End Region


#Region "Populate_TempUserExpireNotice"
    Public Function Populate_TempUserExpireNotice(ByRef scriptsrun As String, ByVal SkipRun As Boolean) As Boolean
        Dim scriptName As String = "pop_tempuserexpirenotice"

        ' if skipping (db created from scratch) just mark 
        If SkipRun Then
            MarkScriptAsRun(scriptsrun, scriptName)
            Return True
        End If

        ' bail if not needed
        If Not ScriptHasNotBeenRun(scriptsrun, scriptName) Then Return True

        ' say hi
        ShowStatusMsg("Populate_TempUserExpireNotice...")

        ' set it for all entities
        Dim dwFlag As Double = 64 '2^6
        Dim sql As String
        ' Adds 64 to every institution's TempUserOpts. Like the other additive steps, this relies
        ' on the bit not being set already and on the step running only once.
        sql = "UPDATE Institutions SET TempUserOpts=TempUserOpts+" & CStr(dwFlag)
        If siGlobs.objWrap.DoUpdateQuery(sql, Nothing) = False Then Return False ' signal failure

        ' mark as done
        MarkScriptAsRun(scriptsrun, scriptName)

        ' success
        Return True

    End Function
#End Region
#Region "Remove InheritedPermissions"
    Public Function Remove_InheritedPermissions(ByRef scriptsrun As String, ByVal SkipRun As Boolean) As Boolean
        Dim scriptName As String = "rem_inheritedperms"

        ' if skipping (db created from scratch) just mark 
        If SkipRun Then
            MarkScriptAsRun(scriptsrun, scriptName)
            Return True
        End If

        ' bail if not needed
        If Not ScriptHasNotBeenRun(scriptsrun, scriptName) Then Return True

        ' say hi
        ShowStatusMsg("Remove_InheritedPermissions...")

        ' fetch user bad user memberships
        Dim sql As String = "SELECT FolderUser.ID FROM FolderUser LEFT JOIN Folders ON FolderUser.FolderID=Folders.ID WHERE Folders.ParentID > 0 AND Folders.ParentInheritRights='1';"
        ' The WHERE clause tests Folders columns, so FolderUser rows whose folder no longer exists
        ' are not selected. Only direct memberships on subfolders that inherit rights from their
        ' parent are collected.
        Dim sDeleteList As String = siGlobs.objWrap.GetDelimitedString(sql, ",", "")

        ' wack 'em
        If sDeleteList <> "" Then
            sql = "DELETE FROM FolderUser WHERE ID IN (" & sDeleteList & ");"
            If siGlobs.objWrap.DoUpdateQuery(sql, Nothing) = False Then Return False ' signal failure
        End If

        ' mark as done
        MarkScriptAsRun(scriptsrun, scriptName)

        ' success
        Return True

    End Function
#End Region

#Region "Update_TempUserPasswords"
    ''' <summary>
    ''' Re-encrypts every non-empty temporary password from the shared multi key to the key of the
    ''' user's own institution.
    ''' </summary>
    Public Function Update_TempUserPasswords(ByRef scriptsrun As String, ByVal SkipRun As Boolean) As Boolean
        Dim scriptName As String = "update_tempuserpasswords"

        ' if skipping (db created from scratch) just mark 
        If SkipRun Then
            MarkScriptAsRun(scriptsrun, scriptName)
            Return True
        End If

        ' bail if not needed
        If Not ScriptHasNotBeenRun(scriptsrun, scriptName) Then Return True

        ' say hi
        ShowStatusMsg("Update_TempUserPasswords...")

        ' set it for all entities
        Dim sql As String = "SELECT Username, InstID, TempPassword FROM users WHERE TempPassword <> '';"
        Dim adoRS As ValvoVex.DMZ.Core.ADORecordset = Nothing
        If siGlobs.objWrap.DoReadQuery(sql, adoRS, True, True) = False Then
            Return False ' bail on error
        End If

        Dim currStoredTempword As String
        Dim decryptedTempPassword As String
        Dim encryptedTempPassword As String
        Dim instid As String
        Dim username As String
        Dim mKey As String
        Dim multiKey As String

        Dim NumUpdatedTempUsers As Integer = 0
        While Not adoRS.EOF
            currStoredTempword = adoRS("TempPassword").Value
            instid = adoRS("InstID").Value
            username = adoRS("Username").Value
            multiKey = "$1i"

            'Pull out currently encrypted Pw, decrypt it, and re-encrypt with current inst key.  Then stick it in users table.
            decryptedTempPassword = siGlobs.objSNIEncryption.DecryptString(currStoredTempword.Substring(2), multiKey)

            Dim objGetK As New ValvoVex.DMZ.Core.CGetK
            ' The per-institution part of the key is read from the registry under that
            ' institution's entry.
            mKey = "$" + objGetK.DoD("u5RcVwB0hSLnaRdL14UmfCpj") + ValvoVex.DMZ.Core.RegUtility.GetSILRegValue("Institutions\" & instid, "Key")

            ' Re-encrypted values carry the "#%" prefix.
            encryptedTempPassword = "#%" + siGlobs.objSNIEncryption.EncryptString(decryptedTempPassword, mKey)

            ' Single quotes in the username are doubled so the WHERE clause stays well-formed.
            sql = "UPDATE users SET TempPassword='" & encryptedTempPassword & "' WHERE username='" & username.Replace("'", "''") & "' AND InstID=" & instid & ";"
            If siGlobs.objWrap.DoUpdateQuery(sql, Nothing) = False Then
                adoRS.CleanUp()
                Return False ' signal failure
            End If

            ' Counts every row processed.
            NumUpdatedTempUsers += 1
            adoRS.MoveNext()
        End While

        ShowStatusMsg("Updated " & NumUpdatedTempUsers & " temporary users")

        ' mark as done
        MarkScriptAsRun(scriptsrun, scriptName)

        ' success
        Return True

    End Function
#End Region
#Region "Convert Web Post Folder Paths"
    Public Function Convert_WebPostFolderPaths(ByRef scriptsrun As String, ByVal SkipRun As Boolean) As Boolean
        Dim scriptName As String = "conv_webpostfolderpaths"

        ' if skipping (db created from scratch) just mark 
        If SkipRun Then
            MarkScriptAsRun(scriptsrun, scriptName)
            Return True
        End If

        ' bail if not needed
        If Not ScriptHasNotBeenRun(scriptsrun, scriptName) Then Return True

        ' say hi
        ShowStatusMsg("Convert_WebPostFolderPaths...")

        ' set them at top level
        Dim sql As String

        ' Only the leading "WebPost/" is renamed. Prefixing "#" anchors REPLACE to the start, so
        ' 'WebPost/a/WebPost/b' becomes 'WebPosts/a/WebPost/b'. Paths without that prefix are
        ' written back unchanged.
        sql = "UPDATE Folders SET FolderPath=IF(LEFT(FolderPath,8)='WebPost/',REPLACE(CONCAT('#',FolderPath),'#WebPost/','WebPosts/'),FolderPath) WHERE FolderType='" & CStr(19) & "';"
        If siGlobs.objWrap.DoUpdateQuery(sql, Nothing) = False Then Return False ' signal failure

        ' mark as done
        MarkScriptAsRun(scriptsrun, scriptName)

        ' success
        Return True

    End Function
#End Region
#Region "Add Display Profile Language Selection Bit"
    Public Function Add_DPLangSelection(ByRef scriptsrun As String, ByVal SkipRun As Boolean) As Boolean
        Dim scriptName As String = "add_dplangselection"

        ' if skipping (db created from scratch) just mark 
        If SkipRun Then
            MarkScriptAsRun(scriptsrun, scriptName)
            Return True
        End If

        ' bail if not needed
        If Not ScriptHasNotBeenRun(scriptsrun, scriptName) Then Return True

        ' say hi
        ShowStatusMsg("Add_DPLangSelection...")

        ' patch 'em
        Dim sql As String
        ' Adds 8388608 to every display profile, which assumes the bit is clear. A second run
        ' would corrupt Bits.
        sql = "UPDATE DisplayProfiles SET Bits=(Bits + " & CStr(8388608.0) & ");"
        If siGlobs.objWrap.DoUpdateQuery(sql, Nothing) = False Then Return False ' signal failure

        ' mark as done
        MarkScriptAsRun(scriptsrun, scriptName)

        ' success
        Return True

    End Function
#End Region
#Region "Convert Log Ampersands"
    Public Function Convert_LogAmpersands(ByRef scriptsrun As String, ByVal SkipRun As Boolean) As Boolean
        Dim scriptName As String = "convert_logampersands"

        ' if skipping (db created from scratch) just mark 
        If SkipRun Then
            MarkScriptAsRun(scriptsrun, scriptName)
            Return True
        End If

        ' bail if not needed
        If Not ScriptHasNotBeenRun(scriptsrun, scriptName) Then Return True

        ' say hi
        ShowStatusMsg("Convert_LogAmpersands...")

        ' fix 'em
        Dim sql As String
        ' Escapes raw ampersands in file_sent log entries. Any name that already contains an
        ' entity is skipped entirely so it is not escaped twice. As a result, a name that mixes a
        ' raw "&" with an existing "&amp;" stays unchanged. For example, "a&b" becomes "a&amp;b".
        sql = "UPDATE Log SET FileName=REPLACE(FileName,'&','&amp;') WHERE Action LIKE 'file_sent%' AND FileName LIKE '%&%' AND FileName NOT LIKE '%&amp;%' AND FileName NOT LIKE '%&gt;%' AND FileName NOT LIKE '%&lt;%' AND FileName NOT LIKE '%&quot;%' AND FileName NOT LIKE '%&apos;%' AND FileName NOT LIKE '%&#039;%';"
        If siGlobs.objWrap.DoUpdateQuery(sql, Nothing) = False Then Return False ' signal failure

        ' mark as done
        MarkScriptAsRun(scriptsrun, scriptName)

        ' success
        Return True

    End Function
#End Region


End Module
