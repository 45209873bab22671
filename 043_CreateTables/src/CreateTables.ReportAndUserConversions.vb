Imports ValvoVex.DMZ.ClassLib.CoreDB.Shared
Imports System.Data.Common
Imports ValvoVex.DMZ.Core
Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.DMZ.Application.Contracts.Infrastructure.Data
Imports ValvoVex.DMZ.Engine

Partial Module CreateTables

#Region "Do Stuff"
    Public Function Convert_TempUserExpiration(ByRef scriptsrun As String, ByVal SkipRun As Boolean) As Boolean
        ' Is script being run, yes or no?
        Dim TheScriptName As String = "convert_tempuserexpiration"
        If SkipRun Then
            MarkScriptAsRun(scriptsrun, TheScriptName)
            Convert_TempUserExpiration = True
            Exit Function
        End If ' Is script being run, yes or no?

        Dim sSql As String
        Dim rstOne As ADORecordset = Nothing

        ' Has script already been run?
        If ScriptHasNotBeenRun(scriptsrun, TheScriptName) Then

            ' SHOW STATUS UPDATE
            ShowStatusMsg("Convert_TempUserExpiration...")
            ' SHOW STATUS UPDATE

            ' Move TempUserOpts bits to ExpirationPolicies, set ExpirationPolicy IDs
            sSql = "SELECT ID,TempUserOpts,TempUserCreationExpireTime,TempUserActivityExpireTime,TempUserExpireWarnTime FROM Institutions WHERE ID > 0 ORDER BY ID ASC;"
            siGlobs.objWrap.DoReadQuery(sSql, rstOne, True, True)
            If Not rstOne Is Nothing Then
                ' For tempuserexpiration, we just need to copy the options bits from
                ' Institutions.TempUserOpts to a new expirationpolicy for each
                ' institution and then set Institutions.TempUserExpirationPolicy =
                ' newkey.  We will also copy the Institutions.TempUserExpire/...Time fields
                ' to their destinations in the policy.
                Dim ExpireOptions As Long
                Dim orgID As String = "Default TempUser Expiration Policy"
                Dim ExpirationPolicyID As String = String.Empty
                ' Cycle through each orgproj
                While Not rstOne.EOF
                    ExpireOptions = CLng(rstOne.Field("TempUserOpts").Value) And 71
                    siGlobs.objUtility.MakeNewExpirationPolicyID(ExpirationPolicyID)
                    sSql = "INSERT INTO ExpirationPolicies SET " &
                        "ID='" & ExpirationPolicyID & "'," &
                        "InstID='" & rstOne.Field("ID").Value & "'," &
                        "Name='" & orgID & "'," &
                        "Description='" & orgID & "'," &
                        "Opts='" & CStr(ExpireOptions) & "'," &
                        "ExpireDate=" & siGlobs.objWrap.FormatDate(DateAdd(DateInterval.Year, 1, CDate(DateTime.Now.Date)), True) & "," &
                        "CreationExpireTime='" & rstOne.Field("TempUserCreationExpireTime").Value & "'," &
                        "ActivityExpireTime='" & rstOne.Field("TempUserActivityExpireTime").Value & "'," &
                        "SignonExpireNumber='1'," &
                        "ExpireWarnTime='" & rstOne.Field("TempUserExpireWarnTime").Value & "';"

                    If Not siGlobs.objWrap.DoUpdateQuery(sSql) Then
                        rstOne.CleanUp()
                        Return False
                    End If
                    sSql = "UPDATE Institutions SET TempUserExpirationPolicy='" & ExpirationPolicyID & "' WHERE ID='" & rstOne.Field("ID").Value & "';"
                    If Not siGlobs.objWrap.DoUpdateQuery(sSql) Then
                        rstOne.CleanUp()
                        Return False
                    End If

                    'Update Temp User permissin with new Expiration policy
                    sSql = "UPDATE Users SET ExpirationPolicy='" & ExpirationPolicyID & "' WHERE InstID='" & rstOne.Field("ID").Value & "' AND Permission='" & 6 & "';"
                    If Not siGlobs.objWrap.DoUpdateQuery(sSql) Then
                        rstOne.CleanUp()
                        Return False
                    End If

                    rstOne.MoveNext()
                End While
                rstOne.CleanUp()
            End If
            ' Done.  Flag script as complete.
            MarkScriptAsRun(scriptsrun, TheScriptName)
        End If ' Has script already been run?  Fall through to decide if successful or not

        Return True 'Success

    End Function

    Public Function Create_DefaultReports(ByRef scriptsrun As String, ByVal SkipRun As Boolean) As Boolean
        ' Is script being run, yes or no?
        Dim TheScriptName As String = "create_defaultreports"
        If SkipRun Then
            MarkScriptAsRun(scriptsrun, TheScriptName)
            Create_DefaultReports = True
            Exit Function
        End If ' Is script being run, yes or no?

        Dim sSql As String
        Dim rstOne As ADORecordset = Nothing

        ' Has script already been run?
        If ScriptHasNotBeenRun(scriptsrun, TheScriptName) Then

            ' SHOW STATUS UPDATE
            ShowStatusMsg("Create_DefaultReports...")
            ' SHOW STATUS UPDATE

            ' Get all orgproj records from the Institutions table and for each 
            ' call engine function InstAddDefaultReports to set up the 
            ' reports that we want every instance to have.
            sSql = "SELECT ID FROM Institutions;"
            siGlobs.objWrap.DoReadQuery(sSql, rstOne, True, True)
            If Not rstOne Is Nothing Then
                ' Cycle through each organization
                Try
                    While Not rstOne.EOF
                        siGlobs.objEngine.orgEngine.InstAddDefaultReports(CStr(rstOne.Field("ID").Value))
                        rstOne.MoveNext()
                    End While
                Finally
                    rstOne.CleanUp()
                End Try
            End If
            ' Done.  Flag script as complete.
            MarkScriptAsRun(scriptsrun, TheScriptName)
        End If ' Has script already been run?  Fall through to decide if successful or not

        Return True 'Success

    End Function

    Public Function Create_DefaultClassificationTypes(ByRef scriptsRun As String, ByVal skipRun As Boolean) As Boolean
        ' Is script being run, yes or no?
        Const scriptName = "create_defaultclassificationtypes"
        If skipRun Then
            MarkScriptAsRun(scriptsRun, scriptName)
            Return True
        End If ' Is script being run, yes or no?


        ' Has script already been run?
        If ScriptHasNotBeenRun(scriptsRun, scriptName) Then

            ' SHOW STATUS UPDATE
            ShowStatusMsg("Create_DefaultClassificationTypes...")
            ' SHOW STATUS UPDATE

            ' Get all orgproj records from the Institutions table and for each 
            ' call engine function InstAddDefaultClassificationTypes to set up the 
            ' Classification Types that we want every instance to have.
            Using rstOne As IRecordset = New SQLBasicBuilder(siGlobs.objWrap, SqlTable.Institutions).AddColumnToSelect("ID").SelectQuery()
                ' Cycle through each organization
                While Not rstOne.EOF
                    Dim instId As Integer = 0
                    If Integer.TryParse(CStr(rstOne.Field("ID").Value), instId) Then
                        siGlobs.objEngine.orgEngine.InstAddDefaultClassificationTypes(instId)
                    End If
                    rstOne.MoveNext()
                End While
            End Using

            ' Done.  Flag script as complete.
            MarkScriptAsRun(scriptsRun, scriptName)
        End If ' Has script already been run?  Fall through to decide if successful or not

        Return True 'Success

    End Function

    Public Function Populate_UserCreateStamps(ByRef scriptsrun As String, ByVal SkipRun As Boolean) As Boolean
        ' Is script being run, yes or no?
        Dim TheScriptName As String = "populate_usercreatestamps"
        If SkipRun Then
            MarkScriptAsRun(scriptsrun, TheScriptName)
            Populate_UserCreateStamps = True
            Exit Function
        End If ' Is script being run, yes or no?

        Dim sSql As String

        ' Has script already been run?
        If ScriptHasNotBeenRun(scriptsrun, TheScriptName) Then

            ' SHOW STATUS UPDATE
            ShowStatusMsg("Populate_UserCreateStamps...")
            ' SHOW STATUS UPDATE

            sSql = "UPDATE Users SET CreateStamp='1980-01-01 00:00:00' WHERE CAST(CreateStamp AS CHAR)='0000-00-00 00:00:00';"
            If Not siGlobs.objWrap.DoUpdateQuery(sSql) Then
                Return False 'Fail
            End If

            ' Done.  Flag script as complete.
            MarkScriptAsRun(scriptsrun, TheScriptName)
        End If ' Has script already been run?  Fall through to decide if successful or not

        Return True 'Success

    End Function

    Public Function Convert_NullDateStrings(ByRef scriptsrun As String, ByVal SkipRun As Boolean) As Boolean
        ' Is script being run, yes or no?
        Dim TheScriptName As String = "convert_nulldatestrings"
        If SkipRun Then
            MarkScriptAsRun(scriptsrun, TheScriptName)
            Convert_NullDateStrings = True
            Exit Function
        End If ' Is script being run, yes or no?

        Dim sSql As String
        Dim sNullDateString As String

        ' SHOW STATUS UPDATE
        ShowStatusMsg("Convert_NullDateStrings...")
        ' SHOW STATUS UPDATE

        sNullDateString = "0000-00-00 00:00:00"

        ' Replace zero date strings with NULL
        sSql = "UPDATE activesessions SET LastTouch=NULL WHERE CAST(LastTouch AS CHAR)='" & sNullDateString & "';"
        If Not siGlobs.objWrap.DoUpdateQuery(sSql) Then Return False
        sSql = "UPDATE certinfo SET Timestamp=NULL WHERE CAST(Timestamp AS CHAR)='" & sNullDateString & "';"
        If Not siGlobs.objWrap.DoUpdateQuery(sSql) Then Return False
        sSql = "UPDATE expirationpolicies SET ExpireDate=NULL WHERE CAST(ExpireDate AS CHAR)='" & sNullDateString & "';"
        If Not siGlobs.objWrap.DoUpdateQuery(sSql) Then Return False
        sSql = "UPDATE files SET UploadStamp=NULL WHERE CAST(UploadStamp AS CHAR)='" & sNullDateString & "';"
        If Not siGlobs.objWrap.DoUpdateQuery(sSql) Then Return False
        sSql = "UPDATE folders SET SenderReminderLastDoneStamp=NULL WHERE CAST(SenderReminderLastDoneStamp AS CHAR)='" & sNullDateString & "';"
        If Not siGlobs.objWrap.DoUpdateQuery(sSql) Then Return False
        sSql = "UPDATE folders SET RecipientReminderLastDoneStamp=NULL WHERE CAST(RecipientReminderLastDoneStamp AS CHAR)='" & sNullDateString & "';"
        If Not siGlobs.objWrap.DoUpdateQuery(sSql) Then Return False
        sSql = "UPDATE folders SET CreateStamp=NULL WHERE CAST(CreateStamp AS CHAR)='" & sNullDateString & "';"
        If Not siGlobs.objWrap.DoUpdateQuery(sSql) Then Return False
        sSql = "UPDATE folders SET LastChangeStamp=NULL WHERE CAST(LastChangeStamp AS CHAR)='" & sNullDateString & "';"
        If Not siGlobs.objWrap.DoUpdateQuery(sSql) Then Return False
        sSql = "UPDATE institutions SET MOTDStamp=NULL WHERE CAST(MOTDStamp AS CHAR)='" & sNullDateString & "';"
        If Not siGlobs.objWrap.DoUpdateQuery(sSql) Then Return False
        sSql = "UPDATE log SET LogTime=NULL WHERE CAST(LogTime AS CHAR)='" & sNullDateString & "';"
        If Not siGlobs.objWrap.DoUpdateQuery(sSql) Then Return False
        sSql = "UPDATE reports SET CreateStamp=NULL WHERE CAST(CreateStamp AS CHAR)='" & sNullDateString & "';"
        If Not siGlobs.objWrap.DoUpdateQuery(sSql) Then Return False
        sSql = "UPDATE reports SET LastChangeStamp=NULL WHERE CAST(LastChangeStamp AS CHAR)='" & sNullDateString & "';"
        If Not siGlobs.objWrap.DoUpdateQuery(sSql) Then Return False
        sSql = "UPDATE sysstats SET StatTime=NULL WHERE CAST(StatTime AS CHAR)='" & sNullDateString & "';"
        If Not siGlobs.objWrap.DoUpdateQuery(sSql) Then Return False
        sSql = "UPDATE users SET LastLoginStamp=NULL WHERE CAST(LastLoginStamp AS CHAR)='" & sNullDateString & "';"
        If Not siGlobs.objWrap.DoUpdateQuery(sSql) Then Return False
        sSql = "UPDATE users SET PasswordChangeStamp=NULL WHERE CAST(PasswordChangeStamp AS CHAR)='" & sNullDateString & "';"
        If Not siGlobs.objWrap.DoUpdateQuery(sSql) Then Return False
        sSql = "UPDATE users SET CreateStamp=NULL WHERE CAST(CreateStamp AS CHAR)='" & sNullDateString & "';"
        If Not siGlobs.objWrap.DoUpdateQuery(sSql) Then Return False
        sSql = "UPDATE users SET ExpireStamp=NULL WHERE CAST(ExpireStamp AS CHAR)='" & sNullDateString & "';"
        If Not siGlobs.objWrap.DoUpdateQuery(sSql) Then Return False
        sSql = "UPDATE users SET LastChangeStamp=NULL WHERE CAST(LastChangeStamp AS CHAR)='" & sNullDateString & "';"
        If Not siGlobs.objWrap.DoUpdateQuery(sSql) Then Return False

        ' Done.  Flag script as complete.
        If ScriptHasNotBeenRun(scriptsrun, TheScriptName) Then
            MarkScriptAsRun(scriptsrun, TheScriptName)
        End If

        Return True 'Success

    End Function

    Public Function Populate_FolderNotifStamps(ByRef scriptsrun As String, ByVal SkipRun As Boolean) As Boolean
        ' Is script being run, yes or no?
        Dim TheScriptName As String = "populate_foldernotifstamps"
        If SkipRun Then
            MarkScriptAsRun(scriptsrun, TheScriptName)
            Populate_FolderNotifStamps = True
            Exit Function
        End If ' Is script being run, yes or no?

        Dim sSql As String

        ' Has script already been run?
        If ScriptHasNotBeenRun(scriptsrun, TheScriptName) Then

            ' SHOW STATUS UPDATE
            ShowStatusMsg("Populate_FolderNotifStamps...")
            ' SHOW STATUS UPDATE

            ' Create the ReminderLastDoneStamp 
            ' records from existing sender reminders in the Folders table
            sSql = "INSERT INTO foldernotifstamps" & " " &
                "SELECT InstID," &
                "'" & CStr(NotificationClass.SenderReminder) & "' AS ReminderClass," &
                "SenderReminderType AS ReminderType," &
                "SenderReminderTime AS ReminderTime," &
                "MAX(SenderReminderLastDoneStamp) AS ReminderLastDoneStamp" & " " &
                "FROM Folders" & " " &
                "GROUP BY InstID," &
                "SenderReminderType," &
                "SenderReminderTime;"
            If Not siGlobs.objWrap.DoUpdateQuery(sSql) Then
                Return False 'Fail
            End If

            ' Create the ReminderLastDoneStamp 
            ' records from existing recipient reminders in the Folders table
            sSql = "INSERT INTO foldernotifstamps" & " " &
                "SELECT InstID," &
                "'" & CStr(NotificationClass.RecipientReminder) & "' AS ReminderClass," &
                "RecipientReminderType AS ReminderType," &
                "RecipientReminderTime AS ReminderTime," &
                "MAX(RecipientReminderLastDoneStamp) AS ReminderLastDoneStamp" & " " &
                "FROM Folders" & " " &
                "GROUP BY InstID," &
                "RecipientReminderType," &
                "RecipientReminderTime;"
            If Not siGlobs.objWrap.DoUpdateQuery(sSql) Then
                Return False 'Fail
            End If

            ' Done.  Flag script as complete.
            MarkScriptAsRun(scriptsrun, TheScriptName)
        End If ' Has script already been run?  Fall through to decide if successful or not

        Return True 'Success

    End Function

    Public Function Reset_LogHash(ByRef scriptsrun As String, ByVal SkipRun As Boolean) As Boolean
        ' Is script being run, yes or no?
        Dim TheScriptName As String = "reset_loghash"
        If SkipRun Then
            MarkScriptAsRun(scriptsrun, TheScriptName)
            Reset_LogHash = True
            Exit Function
        End If ' Is script being run, yes or no?

        ' Has script already been run?
        If ScriptHasNotBeenRun(scriptsrun, TheScriptName) Then

            ' SHOW STATUS UPDATE
            ShowStatusMsg("Reset_LogHash...")
            ' SHOW STATUS UPDATE

            If siGlobs.IsPrimaryOrOnlyDBNode() Then
                ' Reset the log hashes
                Dim oHB As New SNIHashBuilder(siGlobs)
                If Not oHB.ResetAll() Then
                    ShowMsg(oHB.GetLastErrorString())
                    Return False 'Fail
                End If
            Else
                ShowMsg("Not running Reset_LogHash on secondary database node")
            End If

            ' Done.  Flag script as complete.
            MarkScriptAsRun(scriptsrun, TheScriptName)
        End If ' Has script already been run?  Fall through to decide if successful or not

        Return True 'Success

    End Function

    Public Function Remove_BadSysAdminEmail(ByRef scriptsrun As String, ByVal SkipRun As Boolean) As Boolean
        ' Is script being run, yes or no?
        Dim TheScriptName As String = "remove_badsysadminemail"
        If SkipRun Then
            MarkScriptAsRun(scriptsrun, TheScriptName)
            Remove_BadSysAdminEmail = True
            Exit Function
        End If ' Is script being run, yes or no?

        Dim sSql As String
        Dim sUserEmail As String

        ' Has script already been run?
        If ScriptHasNotBeenRun(scriptsrun, TheScriptName) Then

            ' SHOW STATUS UPDATE
            ShowStatusMsg("Remove_BadSysAdminEmail...")
            ' SHOW STATUS UPDATE

            ' Get email addr that we need to use for System Admin account
            sUserEmail = RegUtility.GetSILRegValue("EmailAddrForErrors")

            If sUserEmail = "" Then
                sSql = "UPDATE users SET Email='',ReceivesNotification='0' WHERE Email='unknown@localhost' And Permission='" & CStr(40) & "';"
            Else
                sSql = "UPDATE users SET Email='" & EscapeSqlText(sUserEmail) & "' WHERE Email='unknown@localhost' And Permission='" & CStr(40) & "';"
            End If
            If Not siGlobs.objWrap.DoUpdateQuery(sSql) Then
                Return False 'Fail
            End If

            ' Done.  Flag script as complete.
            MarkScriptAsRun(scriptsrun, TheScriptName)
        End If ' Has script already been run?  Fall through to decide if successful or not

        Return True 'Success

    End Function

    Public Function Add_FindSectionDisplayProfileOption(ByRef scriptsrun As String, ByVal SkipRun As Boolean) As Boolean
        ' Is script being run, yes or no?
        Dim TheScriptName As String = "add_findsectiondisplayprofileoption"
        If SkipRun Then
            MarkScriptAsRun(scriptsrun, TheScriptName)
            Add_FindSectionDisplayProfileOption = True
            Exit Function
        End If ' Is script being run, yes or no?

        Dim sSql As String

        ' Has script already been run?
        If ScriptHasNotBeenRun(scriptsrun, TheScriptName) Then

            ' SHOW STATUS UPDATE
            ShowStatusMsg("Add_FindSectionDisplayProfileOption...")
            ' SHOW STATUS UPDATE

            ' Add new option to all existing display profiles
            sSql = "UPDATE displayprofiles SET Bits=(Bits + " & CStr(33554432.0) & ");"
            If Not siGlobs.objWrap.DoUpdateQuery(sSql) Then
                Return False 'Fail
            End If

            ' Done.  Flag script as complete.
            MarkScriptAsRun(scriptsrun, TheScriptName)
        End If ' Has script already been run?  Fall through to decide if successful or not

        Return True 'Success

    End Function

    Public Function Populate_LastContentActivityStamp(ByRef scriptsrun As String, ByVal SkipRun As Boolean) As Boolean
        ' Is script being run, yes or no?
        Dim TheScriptName As String = "populate_lastcontentactivitystamp"
        If SkipRun Then
            MarkScriptAsRun(scriptsrun, TheScriptName)
            Populate_LastContentActivityStamp = True
            Exit Function
        End If ' Is script being run, yes or no?

        Dim sSql As String

        ' Has script already been run?
        If ScriptHasNotBeenRun(scriptsrun, TheScriptName) Then

            ' SHOW STATUS UPDATE
            ShowStatusMsg("Populate_LastContentActivityStamp...")
            ' SHOW STATUS UPDATE

            sSql = "UPDATE folders SET LastContentActivityStamp=" & siGlobs.objWrap.NiceNow(False) & ";"
            If Not siGlobs.objWrap.DoUpdateQuery(sSql) Then
                Return False 'Fail
            End If

            ' Done.  Flag script as complete.
            MarkScriptAsRun(scriptsrun, TheScriptName)
        End If ' Has script already been run?  Fall through to decide if successful or not

        Return True 'Success

    End Function

    Public Function Populate_GroupAdminDisplayProfiles(ByRef scriptsrun As String, ByVal SkipRun As Boolean) As Boolean
        ' Is script being run, yes or no?
        Dim TheScriptName As String = "populate_groupadmindisplayprofiles"
        If SkipRun Then
            MarkScriptAsRun(scriptsrun, TheScriptName)
            Populate_GroupAdminDisplayProfiles = True
            Exit Function
        End If ' Is script being run, yes or no?

        Dim sSql As String

        ' Has script already been run?
        If ScriptHasNotBeenRun(scriptsrun, TheScriptName) Then

            ' SHOW STATUS UPDATE
            ShowStatusMsg("Populate_GroupAdminDisplayProfiles...")
            ' SHOW STATUS UPDATE

            sSql = "UPDATE " & siGlobs.objWrap.EscapeName("groups") & " SET GroupAdminDisplayProfile=DisplayProfile;"
            If Not siGlobs.objWrap.DoUpdateQuery(sSql) Then
                Return False 'Fail
            End If

            ' Done.  Flag script as complete.
            MarkScriptAsRun(scriptsrun, TheScriptName)
        End If ' Has script already been run?  Fall through to decide if successful or not

        Return True 'Success

    End Function

    Public Function Populate_LoginName(ByRef scriptsrun As String, ByVal SkipRun As Boolean) As Boolean
        ' Is script being run, yes or no?
        Dim TheScriptName As String = "populate_loginname"
        If SkipRun Then
            MarkScriptAsRun(scriptsrun, TheScriptName)
            Populate_LoginName = True
            Exit Function
        End If ' Is script being run, yes or no?

        Dim sSql As String

        ' Has script already been run?
        If ScriptHasNotBeenRun(scriptsrun, TheScriptName) Then

            ' SHOW STATUS UPDATE
            ShowStatusMsg("Populate_LoginName...")
            ' SHOW STATUS UPDATE

            sSql = "UPDATE users SET LoginName=Username;"
            If Not siGlobs.objWrap.DoUpdateQuery(sSql) Then
                Return False 'Fail
            End If
            sSql = "UPDATE activesessions SET LoginName=Username;"
            If Not siGlobs.objWrap.DoUpdateQuery(sSql) Then
                Return False 'Fail
            End If

            ' Done.  Flag script as complete.
            MarkScriptAsRun(scriptsrun, TheScriptName)
        End If ' Has script already been run?  Fall through to decide if successful or not

        Return True 'Success

    End Function

    Public Function Convert_CustomNotify(ByRef scriptsrun As String, ByVal SkipRun As Boolean) As Boolean
        ' Is script being run, yes or no?
        Dim TheScriptName As String = "convert_customnotify"
        If SkipRun Then
            MarkScriptAsRun(scriptsrun, TheScriptName)
            Convert_CustomNotify = True
            Exit Function
        End If ' Is script being run, yes or no?

        Dim sSql As String
        Dim rstOne As ADORecordset = Nothing
        Dim sbjct As String = String.Empty
        Dim body As String = String.Empty
        ' Has script already been run?
        If ScriptHasNotBeenRun(scriptsrun, TheScriptName) Then

            ' SHOW STATUS UPDATE
            ShowStatusMsg("Convert_CustomNotify...")
            ' SHOW STATUS UPDATE

            sSql = "SELECT ID,Subject,Body FROM customnotify;"
            siGlobs.objWrap.DoReadQuery(sSql, rstOne, True, True)
            If Not rstOne Is Nothing Then
                ' About to re-write this entry
                While Not rstOne.EOF
                    sbjct = CStr(rstOne.Field("Subject").Value)
                    body = CStr(rstOne.Field("Body").Value)
                    If ((sbjct.ToLower().IndexOf("username]") > 0) Or (body.ToLower().IndexOf("username]") > 0)) Then

                        sSql = "UPDATE customnotify SET Subject=" & LoginNameTagExpression("Subject") & ",Body=" & LoginNameTagExpression("Body") & " WHERE ID='" & rstOne.Field("ID").Value & "';"
                        If Not siGlobs.objWrap.DoUpdateQuery(sSql) Then
                            rstOne.CleanUp()
                            Return False
                        End If
                    End If

                    rstOne.MoveNext()
                End While
                rstOne.CleanUp()
            End If

            ' Done.  Flag script as complete.
            MarkScriptAsRun(scriptsrun, TheScriptName)
        End If ' Has script already been run?  Fall through to decide if successful or not

        Return True 'Success
    End Function

    ' Builds the SQL expression that renames the Username tags of a column to their LoginName tags
    Private Function LoginNameTagExpression(ByVal column As String) As String
        Return "REPLACE(REPLACE(REPLACE(REPLACE(" & column & ",'/Username]','/LoginName]'),'MyUsername]','MyLoginName]'),'Username]','UserLoginName]'),'UserName]','UserLoginName]')"
    End Function

    ' Populates the users.HomeFolder field, based on the folders.ID field for a
    ' folder with the same Owner as the user's Username
    Public Function Populate_UserHomeFolders(ByRef scriptsrun As String, ByVal SkipRun As Boolean) As Boolean
        ' Is script being run, yes or no?
        Dim TheScriptName As String = "populate_userhomefolders"
        If SkipRun Then
            MarkScriptAsRun(scriptsrun, TheScriptName)
            Populate_UserHomeFolders = True
            Exit Function
        End If ' Is script being run, yes or no?

        Dim sSql As String
        Dim rstOne As ADORecordset = Nothing

        ' Has script already been run?
        If ScriptHasNotBeenRun(scriptsrun, TheScriptName) Then

            ' SHOW STATUS UPDATE
            ShowStatusMsg("Populate_UserHomeFolders...")
            ' SHOW STATUS UPDATE

            sSql = "SELECT users.Username,folders.ID" & " " &
                "FROM users" & " " &
                "LEFT JOIN folders ON users.Username=folders.Owner AND folders.FolderType=" & CStr(DbFolderType.HomeFolder) & " AND folders.ParentID=0" & " " &
                "WHERE folders.ID IS NOT NULL"
            siGlobs.objWrap.DoReadQuery(sSql, rstOne, True, True)
            If Not rstOne Is Nothing Then
                While Not rstOne.EOF
                    sSql = "UPDATE users SET HomeFolder=" & rstOne.Field("ID").Value & " WHERE Username='" & rstOne.Field("Username").Value & "'"
                    If Not siGlobs.objWrap.DoUpdateQuery(sSql) Then
                        rstOne.CleanUp()
                        Return False 'Fail
                    End If

                    rstOne.MoveNext()
                End While
                rstOne.CleanUp()
            End If

            ' Since the homefolder owners are set by username, change them to
            ' a blank username, so they never need to get renamed when a user is renamed
            sSql = "UPDATE folders SET Owner='' WHERE FolderType=" & CStr(DbFolderType.HomeFolder)
            If Not siGlobs.objWrap.DoUpdateQuery(sSql) Then
                Return False 'Fail
            End If

            ' Done.  Flag script as complete.
            MarkScriptAsRun(scriptsrun, TheScriptName)
        End If ' Has script already been run?  Fall through to decide if successful or not

        Return True 'Success
    End Function

    Public Function Populate_NotificationStyle(ByRef scriptsrun As String, ByVal SkipRun As Boolean) As Boolean
        ' Is script being run, yes or no?
        Dim TheScriptName As String = "populate_notificationstyle"
        If SkipRun Then
            MarkScriptAsRun(scriptsrun, TheScriptName)
            Populate_NotificationStyle = True
            Exit Function
        End If ' Is script being run, yes or no?

        Dim sSql As String

        'Has script already been run?
        If ScriptHasNotBeenRun(scriptsrun, TheScriptName) Then
            sSql = "UPDATE folders SET NotificationStyle=" & CStr(1) & " WHERE FolderType=" & CStr(DbFolderType.SysReports) & " OR (FolderType=" & CStr(DbFolderType.HomeFolder) & " AND ParentID=0)"
            If Not siGlobs.objWrap.DoUpdateQuery(sSql) Then
                Return False 'Fail
            End If

            'Done, Flag script as completed
            MarkScriptAsRun(scriptsrun, TheScriptName)
        End If

        'Fall through to decide if successful or not
        Return True
    End Function


#End Region

End Module
