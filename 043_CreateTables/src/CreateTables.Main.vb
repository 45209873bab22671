Imports ValvoVex.DB.Base
Imports ValvoVex.DB.SIL
Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.DMZ.Core
Imports ValvoVex.DMZ.Application.Contracts
Imports SNICOMSECLib

Partial Module CreateTables

    Public Sub CreateTablesMain()
        Dim ErrStr As String = String.Empty
        Dim errcode As Integer

        ' get the arguments from the command line...
        errcode = InitArgs(ErrStr)
        If errcode <> 40 Then
            SignalError(ErrStr)
            ShowMsg(ErrStr)
            Return
        End If


        If InitializeGlobals(ErrStr) <> 40 Then
            SignalError(ErrStr)
            Return
        End If
        MySQLDir = RegUtility.GetSILRegValue("MySQLDir")

        siGlobs.objDebug.Log(50, ModName + " starting.  DSN=" + ODBCDSN)

        siGlobs.TheDSN = ODBCDSN

        'Create the Base Directory
        errcode = CreateBaseDirectory(ErrStr)
        If SignalErrorIfBad(errcode, ErrStr) Then Return

        ' We know that CreateTables is only called when the database is created, because 
        ' CreateTables checks for the existence of the sil_setup table before running
        ' if this function has been called, we don't need to check if the tables have been 
        ' created - we know that is the case.

        ' the only remaining question then is: have we run all of the tables creating code
        ' yet or do we only need to add/update tables to the database?  This is controlled
        ' by the [no]inittables command line parameter.


        If InitTables = "noinittables" Then
            'we only want to update the tables
            Dim msg As String = "Only updating tables."
            ShowMsg(msg)
            siGlobs.objDebug.Log(50, String.Concat(ModName, msg))

            progressTotalNonDb = 8

            errcode = DoUpdateTables(ErrStr) : If SignalErrorIfBad(errcode, ErrStr) Then Return
            errcode = AddFileTypes(ErrStr) : If SignalErrorIfBad(errcode, ErrStr) Then Return

            IncrementProgress()

            errcode = AddHostPermits(ErrStr) : If SignalErrorIfBad(errcode, ErrStr) Then Return

            IncrementProgress()

            errcode = UpdatePasswordChangeStamp(ErrStr) : If SignalErrorIfBad(errcode, ErrStr) Then Return

            IncrementProgress()

            errcode = UpdateSchemes(ErrStr) : If SignalErrorIfBad(errcode, ErrStr) Then Return

            IncrementProgress()

            errcode = CreateMessagingFolders(ErrStr) : If SignalErrorIfBad(errcode, ErrStr) Then Return

            IncrementProgress()

            errcode = SetLogsDirPermissions(ErrStr)
            If siGlobs.objUtility.IsWorseThan(errcode, 40) Then
                SignalWarning(ErrStr)
            End If

            IncrementProgress()

            ' ValvoVex DMZ 13.0
            errcode = DoConversions(ErrStr) : If SignalErrorIfBad(errcode, ErrStr) Then Return

            IncrementProgress()

            ' ValvoVex Online Reports 1.2
            errcode = ClearExistingSessions(ErrStr) : If SignalErrorIfBad(errcode, ErrStr) Then Return

            IncrementProgress()

        ElseIf InitTables = "inittables" Then
            ' we want to create the tables
            Dim msg As String = "Doing full database initialization."
            ShowMsg(msg)
            siGlobs.objDebug.Log(50, String.Concat(ModName, msg))

            ' When we are creating tables, we need to set the NonWebBaseDir in the
            ' registry now, since we will be writing to that.  We can't delay setting
            ' it until later (like the screen design step).
            RegUtility.SetSILRegValue("NonWebBaseDir", NonWebDir)

            progressTotalNonDb = 10

            'Create the rest of the database
            errcode = DoCreateTables(ErrStr) : If SignalErrorIfBad(errcode, ErrStr) Then Return

            errcode = AddHostPermits(ErrStr) : If SignalErrorIfBad(errcode, ErrStr) Then Return

            IncrementProgress()

            errcode = UpdatePasswordChangeStamp(ErrStr) : If SignalErrorIfBad(errcode, ErrStr) Then Return

            IncrementProgress()

            errcode = AddFileTypes(ErrStr) : If SignalErrorIfBad(errcode, ErrStr) Then Return

            IncrementProgress()

            Try
                siGlobs.objUser.ActAsAutomation()
            Catch ex As Exception
                errcode = 10
                ErrStr = "I couldn't setup Automation Rights -- has the database been updated?"
            End Try
            If SignalErrorIfBad(errcode, ErrStr) Then Return

            errcode = AddInst0(Inst0PW, ErrStr) : If SignalErrorIfBad(errcode, ErrStr) Then Return

            IncrementProgress()

            ' the globals are cached, because they do not change after init'ing... except
            ' in this case (CreateTables only) when we add the hash on shared reg. values.
            siGlobs.GetSharedRegistryValues()

            Dim shb As New SNIHashBuilder(siGlobs)
            If Not shb.ResetAll() Then
                SignalErrorIfBad(10, shb.GetLastErrorString)
                Exit Sub 'if it's bad, just kill the program
            End If

            IncrementProgress()

            errcode = CreateSchemes(ErrStr) : If SignalErrorIfBad(errcode, ErrStr) Then Return

            IncrementProgress()


            errcode = AddSysAdminUser(SysAdmin, SysAdminPW, ErrStr) : If SignalErrorIfBad(errcode, ErrStr) Then Return ' something went wrong creating the system administrator, fall out.

            IncrementProgress()

            errcode = AddConversionScriptNames(ErrStr) : If SignalErrorIfBad(errcode, ErrStr) Then Return

            IncrementProgress()

            errcode = SetDebugLogSettings(ErrStr) : If SignalErrorIfBad(errcode, ErrStr) Then Return

            IncrementProgress()

            errcode = SetPermissions(ErrStr) : If SignalErrorIfBad(errcode, ErrStr) Then Return

            IncrementProgress()

        Else
            Dim msg As String = "Required parameter '[no]inittables' was not found."
            ShowMsg(msg)
            SignalError(msg)
            Return
        End If

        errcode = CreateEventLogSource(ErrStr)
        If SignalErrorIfBad(errcode, ErrStr) Then
            Return
        End If

        SignalSuccess()
    End Sub

    Public Function ClearExistingSessions(ByRef ErrStr As String) As Integer
        ClearExistingSessions = 40
        Dim SQLStmt As String = String.Empty

        SQLStmt = "UPDATE activesessions SET Remove=1"

        If Not siGlobs.objWrap.DoUpdateQuery(SQLStmt) Then
            ClearExistingSessions = 10
            ErrStr = "Error updating ActiveSessions table"
        End If

        Dim Msg As String = " "
        ShowStatusMsg(Msg)
    End Function

    Public Function DoConversions(ByRef ErrStr As String) As String
        DoConversions = 40
        Dim wrapReturnString, curScriptsRun As String

        Dim Msg As String = "DoConversions running..."
        ShowMsg(Msg)

        Const SysSettingsScriptsRunField As String = "ConversionScriptsRun"

        ' are we perhaps missing the SystemSettings record? if so, stick in a fake blank record
        ' just to make our upcoming read not fail.  Note that this should only happen on databases
        ' that were updated to v12.1, change from email notifications, adhoc addresses, and audit
        ' log, and will only happen one time.

        If siGlobs.objWrap.GetValue("SELECT COUNT(*) AS MyCount FROM SystemSettings", "MyCount") = "0" Then
            wrapReturnString = "INSERT INTO SystemSettings () VALUES ()"
            siGlobs.objWrap.DoUpdateQuery(wrapReturnString)

            curScriptsRun = ""
        Else
            curScriptsRun = siGlobs.objWrap.GetValue("SELECT " + SysSettingsScriptsRunField + " FROM SystemSettings WHERE " + SysSettingsScriptsRunField + " IS NOT NULL", SysSettingsScriptsRunField)
        End If
        Dim originalScriptsRun As String = curScriptsRun


        Try
            DoConversions = RunConversionScripts(ErrStr, curScriptsRun)

        Catch ex As Exception
            DoConversions = 10
            ErrStr = "Caught exception while running conversion functions: " & ex.Message _
                & vbNewLine & ex.StackTrace
        End Try

        'Save updated ConversionScriptsRun string
        If curScriptsRun <> originalScriptsRun Then
            If Not siGlobs.objWrap.DoUpdateQuery("UPDATE SystemSettings SET " + SysSettingsScriptsRunField + "='" + curScriptsRun + "';") Then
                DoConversions = 10
                ErrStr = "Error updating SystemSettings table"
            End If
        End If

        Msg = " "
        ShowStatusMsg(Msg)
        Return DoConversions
    End Function

    ''' <summary> Run Database Conversion scripts </summary>
    ''' <param name="scriptsRunString">Reference to string that contains csv list of already run scripts.
    '''     On return, will contain any newly run scripts.</param>
    Public Function RunConversionScripts(ByRef ErrStr As String, ByRef scriptsRunString As String, Optional SkipRuns As Boolean = False) As Integer
        ' The point of this function is to create a consistent mechanism of running conversion scripts,
        ' rather than seeing large if-blocks using siGlobs.objWrap.DbVer.

        Dim ScriptNames As New List(Of ConversionDelegate)

        ScriptNames.Add(New ConversionDelegate(AddressOf Populate_NewInstID))
        ScriptNames.Add(New ConversionDelegate(AddressOf Populate_FolderPath))
        ScriptNames.Add(New ConversionDelegate(AddressOf Populate_Attachments))
        ScriptNames.Add(New ConversionDelegate(AddressOf Populate_Viewed))
        ScriptNames.Add(New ConversionDelegate(AddressOf Populate_Filename))
        ScriptNames.Add(New ConversionDelegate(AddressOf Populate_Logfields))
        ScriptNames.Add(New ConversionDelegate(AddressOf Convert_EmailNotes))
        ScriptNames.Add(New ConversionDelegate(AddressOf Convert_Owners))
        ScriptNames.Add(New ConversionDelegate(AddressOf Convert_Quotas))
        ScriptNames.Add(New ConversionDelegate(AddressOf Convert_Archive))
        ScriptNames.Add(New ConversionDelegate(AddressOf Make_RootFolderEntries))
        ScriptNames.Add(New ConversionDelegate(AddressOf Convert_AdminSubs))
        ScriptNames.Add(New ConversionDelegate(AddressOf Convert_HomeFolderRelationship))
        ScriptNames.Add(New ConversionDelegate(AddressOf Populate_TempUserExpireNotice))
        ScriptNames.Add(New ConversionDelegate(AddressOf Remove_InheritedPermissions))
        ScriptNames.Add(New ConversionDelegate(AddressOf Update_TempUserPasswords))

        ' ValvoVex Online Reports 1.4...
        ScriptNames.Add(New ConversionDelegate(AddressOf Convert_WebPostFolderPaths))
        ScriptNames.Add(New ConversionDelegate(AddressOf Add_DPLangSelection))
        ScriptNames.Add(New ConversionDelegate(AddressOf Convert_LogAmpersands))
        ScriptNames.Add(New ConversionDelegate(AddressOf Convert_ExternalAuth))
        ScriptNames.Add(New ConversionDelegate(AddressOf Convert_UserActionLogEntries))
        ScriptNames.Add(New ConversionDelegate(AddressOf Convert_UserSSHKeys))
        ScriptNames.Add(New ConversionDelegate(AddressOf Make_MessagingTemplatesDraftsMailboxes))

        ' DMZ 11...
        ScriptNames.Add(New ConversionDelegate(AddressOf Populate_FolderStamps))
        ScriptNames.Add(New ConversionDelegate(AddressOf Populate_FolderCreateStampsFromFS))
        ScriptNames.Add(New ConversionDelegate(AddressOf Convert_TempUserExpiration))
        ScriptNames.Add(New ConversionDelegate(AddressOf Convert_SetMIOnlyPassChangeStampInEAOrg))
        ScriptNames.Add(New ConversionDelegate(AddressOf Create_DefaultReports))
        ScriptNames.Add(New ConversionDelegate(AddressOf Populate_UserCreateStamps))
        ScriptNames.Add(New ConversionDelegate(AddressOf Convert_NullDateStrings))
        ScriptNames.Add(New ConversionDelegate(AddressOf Populate_FolderNotifStamps))
        ScriptNames.Add(New ConversionDelegate(AddressOf Reset_LogHash))
        ScriptNames.Add(New ConversionDelegate(AddressOf Remove_BadSysAdminEmail))
        ScriptNames.Add(New ConversionDelegate(AddressOf Add_FindSectionDisplayProfileOption))
        ScriptNames.Add(New ConversionDelegate(AddressOf Populate_LastContentActivityStamp))

        'DMZ 12...
        ScriptNames.Add(New ConversionDelegate(AddressOf Populate_GroupAdminDisplayProfiles))
        ScriptNames.Add(New ConversionDelegate(AddressOf Populate_LoginName))
        ScriptNames.Add(New ConversionDelegate(AddressOf Convert_CustomNotify))
        ScriptNames.Add(New ConversionDelegate(AddressOf Populate_UserHomeFolders))
        ScriptNames.Add(New ConversionDelegate(AddressOf Populate_NotificationStyle))
        ScriptNames.Add(New ConversionDelegate(AddressOf Convert_DistributionIsRoot))
        ScriptNames.Add(New ConversionDelegate(AddressOf Populate_DefaultHomeFolderPath))
        ScriptNames.Add(New ConversionDelegate(AddressOf Populate_LDAPUserHomeFolder))

        'simplified virtual file system database population scripts...
        ScriptNames.Add(New ConversionDelegate(AddressOf Populate_LogVirtualFolderFields))

        ScriptNames.Add(New ConversionDelegate(AddressOf Convert_WebPostUniqueFiles))
        ScriptNames.Add(New ConversionDelegate(AddressOf Convert_MsgArchiveFolders))

        ScriptNames.Add(New ConversionDelegate(AddressOf Populate_AHTSettings))
        ScriptNames.Add(New ConversionDelegate(AddressOf Add_NewAdHocDisplayProfileOptions))
        ScriptNames.Add(New ConversionDelegate(AddressOf Populate_HeaderImages))
        ScriptNames.Add(New ConversionDelegate(AddressOf Convert_SecureMessagingToAdHoc))
        ScriptNames.Add(New ConversionDelegate(AddressOf Populate_MobileLogoImages))
        ScriptNames.Add(New ConversionDelegate(AddressOf Convert_TrustedHostsToOrgSpecific))
        ScriptNames.Add(New ConversionDelegate(AddressOf Convert_UserPassHistory))
        ScriptNames.Add(New ConversionDelegate(AddressOf Populate_VirusChecked))
        ScriptNames.Add(New ConversionDelegate(AddressOf Convert_CertData))
        ScriptNames.Add(New ConversionDelegate(AddressOf Populate_FedIdPCerts))
        ScriptNames.Add(New ConversionDelegate(AddressOf Populate_LogLH))
        ScriptNames.Add(New ConversionDelegate(AddressOf Convert_PasswordPolicy))
        ScriptNames.Add(New ConversionDelegate(AddressOf Convert_ParentInheritRights))
        ScriptNames.Add(New ConversionDelegate(AddressOf Convert_AddFoldersToTempUserDisplayProfiles))
        ScriptNames.Add(New ConversionDelegate(AddressOf Create_DefaultClassificationTypes))
        ScriptNames.Add(New ConversionDelegate(AddressOf Populate_UserUsedMfaCodesInstId))
        ScriptNames.Add(New ConversionDelegate(AddressOf Populate_CriticalEmailAddressRegistry))

        ScriptNames.Add(New ConversionDelegate(AddressOf Convert_FolderZeroFilesToPending))


        For Each ConvFuncDelegate As ConversionDelegate In ScriptNames

            ' Log script and DllVersion before proceeding with the script run
            siGlobs.objDebug.Log(60, "RunConversionScripts: Running conversion function " + ConvFuncDelegate.Method.Name)

            If Not ConvFuncDelegate.Invoke(scriptsRunString, SkipRuns) Then
                ErrStr = "Error running " + ConvFuncDelegate.Method.Name
                Return 10
            End If
        Next

        Return 40
    End Function

    <STAThread()>
    Public Sub Main()
        SILUtility.SetConsoleToUTF8()

        siGlobs = New SILGlobals("CreateTables")
        siGlobs.InitGlobals(Nothing)

        'Log the Start of CreateTables
        Dim ErrStr As String = "CreateTables starting at " & Now

        ShowMsg(ErrStr)


        'Reference to the security component
        objSec = New SNICOMSecAPIClass


        If Err.Number = 0 Then
            Try
                CreateTablesMain()

            Catch ex As Exception
                ErrStr = "Caught exception: " & ex.Message & vbNewLine
                ErrStr &= ex.StackTrace
                If ex.InnerException IsNot Nothing Then
                    ErrStr &= vbNewLine & "Inner exception exists: " & ex.InnerException.Message & vbNewLine
                    ErrStr &= ex.InnerException.StackTrace
                End If
                SignalError(ErrStr)

            End Try
        End If


        ' Do error checking if not already dealt with
        'This happens if: Ctrl+Break was pressed
        If errcode <> 10 And Err.Number <> 0 Then
            ErrStr = "Unknown error: " + Err.Description
            SignalError(ErrStr)
        End If

        'Callback the completed message
        ErrStr = vbLf
        ShowStatusMsg(ErrStr)

        siGlobs.CleanupVariables()
        siGlobs.UnmountShareIfNecessary()
    End Sub

    Private Function ScriptHasNotBeenRun(ScriptsRun As String, ScriptName As String) As Boolean
        Return ScriptsRun.Contains(ScriptName) = False
    End Function

    Private Sub MarkScriptAsRun(ByRef ScriptsRun As String, ScriptName As String)
        ScriptsRun += ScriptName + ","
    End Sub

    Public Function Populate_NewInstID(ByRef scriptsrun As String, SkipRun As Boolean) As Boolean

        Dim ConversionName As String = "pop_newinstid"

        If SkipRun Then
            MarkScriptAsRun(scriptsrun, ConversionName)
            Return True
        End If

        Dim SQLStmt As String
        Dim RS As ADORecordset = Nothing
        If ScriptHasNotBeenRun(scriptsrun, ConversionName) Then

            Dim Msg As String = "Running Populate_NewInstID..."
            ShowStatusMsg(Msg)

            ' ---	NewFiles	---
            SQLStmt = "SELECT NewFiles.Username,Users.InstID FROM NewFiles,Users " & _
                "WHERE Users.Username=NewFiles.Username GROUP BY NewFiles.Username"
            If Not siGlobs.objWrap.DoReadQuery(SQLStmt, RS, True, True) Then Return False
            Do Until RS.EOF
                SQLStmt = "UPDATE NewFiles SET InstID='" & RS("InstID").Value & "' WHERE Username='" & EscapeSqlText(RS("Username").Value) & "'"
                If Not siGlobs.objWrap.DoUpdateQuery(SQLStmt) Then
                    RS.CleanUp()
                    Return False
                End If
                RS.MoveNext()
            Loop

            ' ---	UserHostPermits	---
            SQLStmt = "SELECT UserHostPermits.Username,Users.InstID FROM UserHostPermits,Users " & _
                "WHERE Users.Username=UserHostPermits.Username GROUP BY UserHostPermits.Username"
            If Not siGlobs.objWrap.DoReadQuery(SQLStmt, RS, True, True) Then Return False
            Do Until RS.EOF
                SQLStmt = "UPDATE UserHostPermits SET InstID='" & RS("InstID").Value & "' WHERE Username='" & RS("Username").Value & "'"
                If Not siGlobs.objWrap.DoUpdateQuery(SQLStmt) Then
                    RS.CleanUp()
                    Return False
                End If
                RS.MoveNext()
            Loop

            ' ---	FolderUser	---
            ' only for users
            SQLStmt = "SELECT FolderUser.Username,Users.InstID FROM FolderUser,Users " & _
                "WHERE Users.Username=FolderUser.Username AND FolderUser.Username != '' GROUP BY FolderUser.Username"
            If Not siGlobs.objWrap.DoReadQuery(SQLStmt, RS, True, True) Then Return False
            Do Until RS.EOF
                SQLStmt = "UPDATE FolderUser SET InstID='" & RS("InstID").Value & "' WHERE Username='" & RS("Username").Value & "'"
                If Not siGlobs.objWrap.DoUpdateQuery(SQLStmt) Then
                    RS.CleanUp()
                    Return False
                End If
                RS.MoveNext()
            Loop
            ' only for groups
            SQLStmt = "SELECT FolderUser.GroupID,Groups.InstID FROM FolderUser,Groups " & _
                "WHERE Groups.ID=FolderUser.GroupID AND FolderUser.GroupID != 0 GROUP BY FolderUser.GroupID"
            If Not siGlobs.objWrap.DoReadQuery(SQLStmt, RS, True, True) Then Return False
            Do Until RS.EOF
                SQLStmt = "UPDATE FolderUser SET InstID='" & RS("InstID").Value & "' WHERE GroupID='" & RS("GroupID").Value & "'"
                If Not siGlobs.objWrap.DoUpdateQuery(SQLStmt) Then
                    RS.CleanUp()
                    Return False
                End If
                RS.MoveNext()
            Loop

            MarkScriptAsRun(scriptsrun, ConversionName)
        End If

        Return True
    End Function



    Public Function Populate_FolderPath(ByRef scriptsrun As String, SkipRun As Boolean) As Boolean

        Dim ConversionName As String = "pop_folderpath"

        If SkipRun Then
            MarkScriptAsRun(scriptsrun, ConversionName)

            Return True
        End If

        Dim SQLStmt, FolderPath, ParentID As String
        Dim Folder As SILDictionary(Of String, String)
        Dim RS As ADORecordset = Nothing
        If ScriptHasNotBeenRun(scriptsrun, ConversionName) Then

            Dim Msg As String = "Running Populate_FolderPath..."
            ShowStatusMsg(Msg)

            'create lookup table for getting the prefix of a root folder's path -- really too bad we don't do this in other FolderType stuff in another table or something...
            Dim FolderTypeToFolderPreficies As New SILDictionary(Of String, String)(String.Empty)
            FolderTypeToFolderPreficies.Add("4", "Distribution")
            FolderTypeToFolderPreficies.Add("7", "Home")
            FolderTypeToFolderPreficies.Add("10", "Log")
            FolderTypeToFolderPreficies.Add("19", "WebPosts")
            FolderTypeToFolderPreficies.Add("22", "Messages")
            FolderTypeToFolderPreficies.Add("25", "Mailboxes")

            'do root folders
            SQLStmt = "SELECT Name,ID,FolderType FROM Folders WHERE ParentID=0"
            If Not siGlobs.objWrap.DoReadQuery(SQLStmt, RS, True, True) Then Return False
            Do Until RS.EOF

                Dim FolderType As String = RS("FolderType").Value

                If FolderTypeToFolderPreficies.ContainsKey(FolderType) Then
                    FolderPath = FolderTypeToFolderPreficies.Item(FolderType) & "/" & RS("Name").Value

                    SQLStmt = "UPDATE Folders SET FolderPath='" & EscapeSqlText(FolderPath) & "' WHERE ID='" & RS("ID").Value & "'"
                    If Not siGlobs.objWrap.DoUpdateQuery(SQLStmt) Then
                        RS.CleanUp()
                        Return False
                    End If
                End If 'don't do it for orphaned folders which dont show in tree anyway

                RS.MoveNext()
            Loop

            'do rest of folders, walking up the parent tree until root is reached
            SQLStmt = "SELECT Name,ID,ParentID,FolderType FROM Folders WHERE ParentID!=0"
            If Not siGlobs.objWrap.DoReadQuery(SQLStmt, RS, True, True) Then Return False
            Do Until RS.EOF
                FolderPath = RS("Name").Value
                ParentID = RS("ParentID").Value
                Do While ParentID > 0
                    SQLStmt = "SELECT Name,ParentID FROM Folders WHERE ID='" & ParentID & "'"
                    Folder = siGlobs.objWrap.DoReadQueryRow(SQLStmt, True)
                    If Folder Is Nothing Then
                        ParentID = -1 'error, orphaned folder
                    Else
                        FolderPath = Folder("Name") & "/" & FolderPath
                        ParentID = Folder("ParentID")
                    End If
                Loop
                If ParentID = 0 Then 'only update if we reached a root level folder.  If not we encountered an error or this is an orphaned folder
                    'add prefix
                    FolderPath = FolderTypeToFolderPreficies.Item(RS("FolderType").Value) & "/" & FolderPath
                    SQLStmt = "UPDATE Folders SET FolderPath='" & EscapeSqlText(FolderPath) & "' WHERE ID='" & RS("ID").Value & "'"
                    If Not siGlobs.objWrap.DoUpdateQuery(SQLStmt) Then
                        RS.CleanUp()
                        Return False
                    End If
                End If
                RS.MoveNext()
            Loop

            MarkScriptAsRun(scriptsrun, ConversionName)
        End If

        Return True
    End Function

    Public Function Populate_Attachments(ByRef scriptsrun As String, SkipRun As Boolean) As Boolean

        Dim ConversionName As String = "pop_attachments"

        If SkipRun Then
            MarkScriptAsRun(scriptsrun, ConversionName)
            Return True
        End If

        Dim SQLStmt, attachmentList As String
        Dim RS As ADORecordset = Nothing
        If ScriptHasNotBeenRun(scriptsrun, ConversionName) Then

            Dim Msg As String = "Running Populate_Attachments..."
            ShowStatusMsg(Msg)

            'do just for main file and ignore the existing attachments
            SQLStmt = "SELECT ID FROM Files WHERE CurrentFileTypeID=7"
            If Not siGlobs.objWrap.DoReadQuery(SQLStmt, RS, True, True) Then Return False
            Do Until RS.EOF

                attachmentList = ""
                SQLStmt = "SELECT ID FROM Files WHERE ParentID='" & RS("ID").Value & "'"
                attachmentList = siGlobs.objWrap.GetDelimitedString(SQLStmt, ",", "")
                If attachmentList <> "" Then
                    SQLStmt = "UPDATE Files SET Attachments='" & attachmentList & "' WHERE ID='" & RS("ID").Value & "'"
                    If Not siGlobs.objWrap.DoUpdateQuery(SQLStmt) Then
                        RS.CleanUp()
                        Return False
                    End If
                End If
                RS.MoveNext()
            Loop

            MarkScriptAsRun(scriptsrun, ConversionName)
        End If

        Return True
    End Function

End Module
