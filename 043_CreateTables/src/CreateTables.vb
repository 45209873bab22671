' Creates or upgrades a database schema during installation, seeds reference rows and reports
' status to the console, log files and a progress file. InitArgs copies command-line arguments
' into module fields, and InitializeGlobals opens an exclusive connection through siGlobs.objWrap.
' DoCreateTables or DoUpdateTables then run a DatabaseInitializer against an XML schema definition
' file, and its events drive the status line and the progress percentage. AddFileTypes,
' AddOneFolder and AddOneMailbox insert fixed rows through the same wrapper. Results come back as
' integer exit states compared with IsWorseThan, and nearly every method logs through siGlobs, so
' siGlobs must hold a live instance before they run.
Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.DB
Imports ValvoVex.DMZ.Core
Imports SNICOMSECLib
Imports System.IO

Partial Module CreateTables

	Const DBTYPE_MSSQLSERVER As String = "MSSQL"

	''' <summary>
	''' Shared globals providing the database wrapper (objWrap), the logger (objDebug), the
	''' exit-state comparer (objUtility) and the folder engine used by every database and logging
	''' step here.
	''' </summary>
	Private siGlobs As SILGlobals
	''' <summary>
	''' Set from argument 1 by InitArgs; SignalSuccess, SignalError and SignalWarning build their
	''' file paths from it, so they need InitArgs to have run first.
	''' </summary>
	Private NonWebDir As String
	''' <summary>
	''' Set from argument 2 and used by InitializeGlobals to open the connection; it is also echoed
	''' in the error text when that open fails.
	''' </summary>
	Private ODBCDSN As String
	Private DBType As String
	Private SysAdminPW As String
	Private Inst0PW As String
	Private WebDir As String
	Private InitTables As String
	Private SysAdmin As String
	''' <summary>
	''' Base directory under which AddOneFolder creates one subdirectory per institution ID and
	''' folder ID.
	''' </summary>
	Private SiteFilesDir As String
	Private LogDir As String
	Private CertDir As String
	Private MySQLDir As String
	Private ModName As String
	Dim src As String
	Dim objSec As SNICOMSecAPI
    Private errcode As Integer

    ''' <summary>
    ''' Stays 0 unless arguments 10 or 11 parse as integers; DoUpdateTables passes only positive
    ''' values to the initializer, so 0 or a negative number keeps the initializer's own default.
    ''' </summary>
    Private mssqlMaxDirectUpdateChanges As Integer
    Private mssqlBatchDataCopyRecords As Integer

    ''' <summary>
    ''' An empty value turns progress reporting off; WriteProgress also clears it after a failed
    ''' write so that later calls stop trying.
    ''' </summary>
    Private progressFilename As String
    ''' <summary>
    ''' Remains 0 until the first database progress event fixes it, and WriteProgress reports 0
    ''' percent while it is 0.
    ''' </summary>
    Private progressTotal As Integer
    ''' <summary>
    ''' Count of steps outside the database work, added to the initializer's maximum when
    ''' progressTotal is first fixed.
    ''' </summary>
    Private progressTotalNonDb As Integer
    Private progressCurrent As Integer
    ''' <summary>
    ''' Schema definition name passed to both Populate and Update, so creation and upgrade read the
    ''' same definition.
    ''' </summary>
    Private Const DBSCHEMADEFINITIONFILENAME As String = "DatabaseSchema.xml"
	Private Const GENERIC_READ As Int32 = &H80000000
	Private Const GENERIC_WRITE As Int32 = &H40000000
	''' <summary>
	''' Serializes WriteProgress so that two callers never write the progress file at the same
	''' moment.
	''' </summary>
	Private ReadOnly progressWriterLock As New Object()


	''' <summary>
	''' Writes the message permanently to standard error, then also puts it on the overwriting
	''' status line on standard output.
	''' </summary>
	Public Sub ShowMsg(ByRef MyText As String)
		Console.Error.WriteLine(MyText)
		ShowStatusMsg(MyText)
	End Sub

	''' <summary>
	''' The trailing carriage return returns the cursor to the start of the line, so the next call
	''' overwrites this text. Padding to 72 columns lets a shorter message cover the tail of a
	''' longer earlier one, and callers pass " " to blank the line.
	''' </summary>
	Public Sub ShowStatusMsg(ByRef MyText As String)
		Dim fullLine As String = String.Format("{0}: {1}", Date.Now.ToString("HH:mm:ss.fff"), MyText.Replace(vbTab, " "))
		Console.Write(fullLine.PadRight(72, " "c) & vbCr)
	End Sub

	''' <summary>
	''' Appends the success text to the Success marker file under NonWebDir\InstallScripts, then
	''' logs it and echoes it to the console.
	''' </summary>
	Public Sub SignalSuccess()

        Dim SuccPathName As String = FileUtility.ConcatDirs(NonWebDir, "InstallScripts", "Success")
		Dim msg As String = ModName & "ran successfully."

		TechBase.AppendStringToFile(SuccPathName, msg)

		siGlobs.objDebug.Log(SILConst.LOGGING_HIGH, msg)

		ShowMsg(msg)

	End Sub

	''' <summary>
	''' Deleting the Success marker means a run that fails after an earlier success does not leave
	''' that success marker in place.
	''' </summary>
	Public Sub SignalError(ByRef ErrText As String)

        Dim SuccPathName As String = FileUtility.ConcatDirs(NonWebDir, "InstallScripts", "Success")
		Dim msg As String = ModName & "SignalError: " & ErrText

		ShowMsg(msg)

		If System.IO.File.Exists(SuccPathName) Then
			System.IO.File.Delete(SuccPathName)
		End If

		' The Errors file is appended to rather than overwritten, so each error adds its own
		' header line and text.
		TechBase.AppendStringToFile(FileUtility.ConcatDirs(NonWebDir, "InstallScripts", "Errors"), "Encountered errors creating database tables:" & Environment.NewLine & ErrText)

		siGlobs.objDebug.Log(SILConst.LOGGING_FATALERR, ModName & "** " & ErrText)

	End Sub

	''' <summary>
	''' Build the full path of the file used to write warning messages to. Cannot be used until after NonWebDir is initialized, so can't be done before initializing globals or added as a constructor.
	''' </summary>
	''' <returns>The concatenated path of the warning file</returns>
	Public Function MakeWarningFilename() As String
        Return ValvoVex.DMZ.Core.FileUtility.ConcatDirs(NonWebDir, "Scheduler", "zzzzwarn.txt")
	End Function

	''' <summary>
	''' Signals a warning while creating database tables or other configuration settings and populates the <see cref="MakeWarningFilename">warning file</see> with the warning message. If something is a clear error (rather than a warning worth displaying but not stopping the upgrade), a <see cref="SignalError">SignalError</see> should be used instead to exit the program.
	''' </summary>
	''' <param name="ErrText">The warning text to signal</param>
	Public Sub SignalWarning(ByVal ErrText As String)

		Dim WarnPathName As String = MakeWarningFilename()
		Dim msg As String = ModName & "SignalWarning: " & ErrText

		ShowMsg(msg)

		' Only the bare warning text goes into the warning file, while the console and log copies
		' carry the ModName prefix.
		TechBase.AppendStringToFile(WarnPathName, ErrText)

        siGlobs.objDebug.Log(SILConst.LOGGING_STANDARD, ModName & "Warning: " & ErrText)

	End Sub

	''' <summary>
	''' Counts one non-database step and rewrites the progress file at once.
	''' </summary>
	Public Sub IncrementProgress()
		progressCurrent += 1
		WriteProgress()
	End Sub

	''' <summary>
	''' Overwrites the whole file with a single "PROGRESS=n" line on each call, so a reader only
	''' ever sees the latest percentage.
	''' </summary>
	Public Sub WriteProgress()
		'Ensure the filename was supplied
		If Not String.IsNullOrEmpty(progressFilename) Then

			'Ensure that a single thread has exclusive access to the file as we write to it
			SyncLock progressWriterLock

				'Determine the integer percent of progress
				Dim percent As Integer
                ' progressCurrent and progressTotal are Integers, but "/" divides as Double and
                ' CInt rounds half to even, so 1 of 8 gives 12.5, which becomes 12. Until the
                ' first database progress event sets progressTotal, the percent stays 0.
                If progressTotal <> 0 Then
                    percent = CInt(progressCurrent / progressTotal * 100)
                End If

                'Write the progress percentage to the progress file
                Try
					System.IO.File.WriteAllText(progressFilename, String.Format("PROGRESS={0}", percent))
				Catch ex As Exception
					' The filename is cleared inside the lock after the warning, so every later
					' call leaves at the IsNullOrEmpty check, and the warning is issued once.
					SignalWarning("Error writing progress file; progress updates will cease from this point on. Error message: " & ex.Message())
					progressFilename = String.Empty
				End Try

			End SyncLock
		End If
	End Sub

	''' <summary>
	''' Handler for the initializer's progress events. The first event fixes the total, and later
	''' changes to e.Max are ignored. For example, 4 non-database steps plus e.Max 96 give a total
	''' of 100, so e.Progress 48 reports 48 percent.
	''' </summary>
	Public Sub LogDBProgress(sender As Object, e As ProgressChangeEventArgs)
		If progressTotal = 0 Then
			progressTotal = progressTotalNonDb + e.Max
		End If
		' Replaces the count instead of adding to it, so any earlier IncrementProgress steps are
		' overwritten by the initializer's own position.
		progressCurrent = e.Progress
		WriteProgress()
	End Sub

	''' <summary>
	''' GetCommandLineArgs includes the executable path at index 0, so the check for 9 elements
	''' requires 8 caller-supplied arguments. Indexes 9 to 11 are optional and are read only when
	''' the array is long enough.
	''' </summary>
	Public Function InitArgs(ByRef ErrStr As String) As String

		Dim Myargs As String()
		Dim exitState As Integer = SILConst.EXIT_SUCCESS

		'Get the command line arguments.
		Myargs = System.Environment.GetCommandLineArgs()

		' For example, a call with only 7 user arguments yields 8 elements, so the field
		' assignments below are skipped and the caller gets EXIT_ERROR with the count in ErrStr.
		If Myargs.Length < 9 Then
			ErrStr = "Internal Error: CreateTables called with " & Myargs.Length & " arguments."
			exitState = SILConst.EXIT_ERROR
			InitArgs = exitState
			Exit Function
		End If

		NonWebDir = Myargs(1)
		ODBCDSN = Myargs(2)
		DBType = Myargs(3)
		SysAdminPW = Myargs(4)
		Inst0PW = Myargs(5)
		WebDir = Myargs(6)
		InitTables = Myargs(7)
		SysAdmin = Myargs(8)
		'Args 0 and 1 are the path to the run directory
		'Arg 2 is the ODBC DSN
		'Arg 3 is the DB type
		'Arg 4 is the SysAdminPW
		'Arg 5 is Inst0PW
		'Arg 6 is path to the application directory
		'ARG 7 is the Init data file to use
		'Arg 8 is sysadmin
		'Arg 9 is the full pathname of the file to write progress updates to
		'Arg 10 is the value to override the system default value for MSSQL's MaxDirectUpdateChanges (optional)
		'Arg 11 is the value to override the system default value for MSSQL's BatchDataCopyRecords (optional)

		If Myargs.Length >= 10 Then
			progressFilename = Myargs(9)
		End If

        If Myargs.Length >= 11 Then
            ' On bad input Integer.TryParse stores 0 in the field, so a malformed override acts
            ' the same as an absent one.
            Integer.TryParse(Myargs(10), mssqlMaxDirectUpdateChanges)
        End If

        If Myargs.Length >= 12 Then
            Integer.TryParse(Myargs(11), mssqlBatchDataCopyRecords)
        End If

        InitArgs = exitState

	End Function

	''' <summary>
	''' Sets ModName, which prefixes every later message, echoes the configured database settings
	''' and opens the shared connection.
	''' </summary>
	Public Function InitializeGlobals(ByRef ErrStr As String) As String

		' Messages shown before this line have an empty prefix, because ModName is only set here.
		ModName = String.Format("{0}: ", "CreateTables")

		Dim DbSetDict As SILDictionary(Of String, String) = SystemSettings.DatabaseSettings()

		ShowMsg(String.Format("{0}Database Engine =     {1}", ModName, DbSetDict("Engine")))
		ShowMsg(String.Format("{0}Database Dialect =    {1}", ModName, DbSetDict("Dialect")))
		ShowMsg(String.Format("{0}Database Server =     {1}", ModName, DbSetDict("Server")))
		ShowMsg(String.Format("{0}Database Name =       {1}", ModName, DbSetDict("Database")))
		ShowMsg(String.Format("{0}Database User =       {1}", ModName, DbSetDict("User")))
		ShowMsg(String.Format("{0}Database Password =   {1}", ModName, TechBase.SafelyDescribePassword(DbSetDict("Password"))))
		ShowMsg(String.Format("{0}Database RetryCount = {1}", ModName, DbSetDict("RetryCount")))
		ShowMsg(String.Format("{0}Database RetryPause = {1}", ModName, DbSetDict("RetryPause")))
		ShowMsg(String.Format("{0}Database Connection String A = {1}", ModName, DbSetDict("OptionA")))
		ShowMsg(String.Format("{0}Database Connection String B = {1}", ModName, DbSetDict("OptionB")))
		ShowMsg(String.Format("{0}Database Connection String C = {1}", ModName, DbSetDict("OptionC")))
		ShowMsg(String.Format("{0}Database Connection String N = {1}", ModName, DbSetDict("OptionN")))

		Dim appExitStatus As Integer
		appExitStatus = SILConst.EXIT_SUCCESS

		'open the database connection so we can save it to Connection Files
		If Not siGlobs.objWrap.OpenConn(ODBCDSN, True) Then ' exclusively
			ErrStr = "I couldn't open a connection to '" & ODBCDSN & "'--is the ODBC DSN correct?"

			appExitStatus = SILConst.EXIT_ERROR

			siGlobs.objDebug.Log(SILConst.LOGGING_FATALERR, ModName & "** Error opening connection to database")

			InitializeGlobals = appExitStatus
			Exit Function
		End If

		InitializeGlobals = appExitStatus

	End Function

    ''' <summary>
    ''' Registers a fixed Application event log source only when it is not already present, so
    ''' repeated runs do nothing. A failed registration is returned as EXIT_ERROR with the message
    ''' in ErrStr instead of throwing.
    ''' </summary>
    Public Function CreateEventLogSource(ByRef ErrStr As String) As Integer

        Dim appExitStatus As Integer = SILConst.EXIT_SUCCESS

        If Not EventLog.SourceExists("ValvoVex DMZ Audit") Then

            Try

                EventLog.CreateEventSource("ValvoVex DMZ Audit", "Application")

            Catch ex As Exception

                ErrStr = "Unable to create Windows Application Event Log source 'ValvoVex DMZ Audit': " & ex.Message

				appExitStatus = SILConst.EXIT_ERROR

			End Try

        End If

        Return appExitStatus

    End Function

    ''' <summary>
    ''' Builds the initializer on the wrapper's underlying connection, attaches the three logging
    ''' handlers and populates the schema. Any exception becomes EXIT_ERROR with its message in
    ''' ErrStr and its stack trace in the log.
    ''' </summary>
    Public Function DoCreateTables(ByRef ErrStr As String) As Integer

        Dim msg As String = "Creating Database Tables"
		ShowMsg(msg)
		Dim _oDbInitiailizer As DatabaseInitializer = Nothing
		Try

			_oDbInitiailizer = New DatabaseInitializer(siGlobs.objWrap.Connection.TrueConnection)
			AddHandler _oDbInitiailizer.DbStatementEvent, AddressOf LogDBStatement
			AddHandler _oDbInitiailizer.DbStatementCompleteEvent, AddressOf LogDBCompletedStatement
			AddHandler _oDbInitiailizer.ProgressChangeEvent, AddressOf LogDBProgress
			_oDbInitiailizer.Populate(DBSCHEMADEFINITIONFILENAME)

		Catch ex As Exception

			ErrStr = "Error creating database tables: " & ex.Message
			siGlobs.objDebug.Log(SILConst.LOGGING_FATALERR, ModName & "** Error creating database tables: " & ex.Message & vbNewLine & ex.StackTrace)

            Return SILConst.EXIT_ERROR
        Finally
			If _oDbInitiailizer IsNot Nothing Then
				RemoveHandler _oDbInitiailizer.DbStatementEvent, AddressOf LogDBStatement
				RemoveHandler _oDbInitiailizer.DbStatementCompleteEvent, AddressOf LogDBCompletedStatement
				RemoveHandler _oDbInitiailizer.ProgressChangeEvent, AddressOf LogDBProgress
			End If
		End Try

        ' The status line is blanked only on the success path, because the Catch returns before
        ' this point.
        msg = " "
		ShowStatusMsg(msg)

        Return SILConst.EXIT_SUCCESS

    End Function

    ''' <summary>
    ''' Same flow as DoCreateTables, but calls Update on an existing schema and first passes any
    ''' positive override values to the initializer.
    ''' </summary>
    Public Function DoUpdateTables(ByRef ErrStr As String) As Integer

        'Upgrades old tables
        Dim msg As String = "Updating Database Tables"
		ShowMsg(msg)
		Dim _oDbInitiailizer As DatabaseInitializer = Nothing
		Try

			_oDbInitiailizer = New DatabaseInitializer(siGlobs.objWrap.Connection.TrueConnection)

			' overriding default system values with optional args
			'
			Dim opts As New Dictionary(Of String, Object)
			' For example, argument 10 of "5000" adds MaxDirectUpdateChanges = 5000, while "0" or
			' "abc" leave the key out, so SetWorkerOptions may receive an empty dictionary.
			If (mssqlMaxDirectUpdateChanges > 0) Then
				opts.Add("MaxDirectUpdateChanges", mssqlMaxDirectUpdateChanges)
			End If
			If (mssqlBatchDataCopyRecords > 0) Then
				opts.Add("BatchDataCopyRecords", mssqlBatchDataCopyRecords)
			End If
			_oDbInitiailizer.SetWorkerOptions(opts)

			AddHandler _oDbInitiailizer.DbStatementEvent, AddressOf LogDBStatement
			AddHandler _oDbInitiailizer.DbStatementCompleteEvent, AddressOf LogDBCompletedStatement
			AddHandler _oDbInitiailizer.ProgressChangeEvent, AddressOf LogDBProgress
            _oDbInitiailizer.Update(DBSCHEMADEFINITIONFILENAME)

        Catch ex As Exception

            ErrStr = "Error updating database tables: " & ex.Message
            siGlobs.objDebug.Log(SILConst.LOGGING_FATALERR, ModName & "** Error updating database tables: " & ex.Message & vbNewLine & ex.StackTrace)

            Return SILConst.EXIT_ERROR
        Finally
			If _oDbInitiailizer IsNot Nothing Then
				RemoveHandler _oDbInitiailizer.DbStatementEvent, AddressOf LogDBStatement
				RemoveHandler _oDbInitiailizer.DbStatementCompleteEvent, AddressOf LogDBCompletedStatement
				RemoveHandler _oDbInitiailizer.ProgressChangeEvent, AddressOf LogDBProgress
			End If
		End Try

        msg = " "
		ShowStatusMsg(msg)

        Return SILConst.EXIT_SUCCESS

    End Function
    Public Sub LogDBStatement(sender As Object, e As DbStatementEventArgs)
		' Only the statements that change the database (NONQUERY) are echoed, and only to the status line, not to the log.
		If e.Type = DbStatementEventArgs.StatementType.NONQUERY Then
			ShowStatusMsg(e.Statement)
		End If
	End Sub
	''' <summary>
	''' Paired with LogDBStatement, it replaces the statement text on the status line once a
	''' NONQUERY statement finishes.
	''' </summary>
	Public Sub LogDBCompletedStatement(sender As Object, e As DbStatementEventArgs)
		If e.Type = DbStatementEventArgs.StatementType.NONQUERY Then
			ShowStatusMsg("Completed successfully")
		End If
	End Sub
	''' <summary>
	''' Deletes every row of the named table with a single statement. TableName is concatenated into
	''' the SQL as is, so it must be a plain table identifier.
	''' </summary>
	Public Function EmptyATable(ByRef TableName As String, ByRef ErrStr As String) As String

        Dim exitState As Integer
        exitState = SILConst.EXIT_SUCCESS

        Dim strSQL As String = "DELETE FROM " & TableName & ";"

		If Not siGlobs.objWrap.DoUpdateQuery(strSQL, Nothing) Then ' empty the table
			exitState = SILConst.EXIT_ERROR
			' The error text comes from the VB Err object, not from the wrapper's return value.
			ErrStr = "Error emptying table " & TableName & ": " & Err.Description

			siGlobs.objDebug.Log(SILConst.LOGGING_FATALERR, ModName & "** Error emptying table " & TableName & ": '" & Err.Description & "'")
			siGlobs.objDebug.Log(SILConst.LOGGING_FATALERR, ModName & "The SQL was: " & strSQL)
		Else
			siGlobs.objDebug.Log(SILConst.LOGGING_DETAIL, "Emptied table " & TableName)
		End If

		EmptyATable = exitState

	End Function

	''' <summary>
	''' Inserts one row into filetypes with ID, Name, Description and Extension columns and returns
	''' the wrapper's exit state; on failure ErrStr names the file type.
	''' </summary>
	Public Function AddOneFileType(ByRef FTID As String, _
								   ByRef FTName As String, _
								   ByRef FTDesc As String, _
								   ByRef FTIcon As String, _
								   ByRef FTExt As String, _
								   ByRef ErrStr As String) As String

		Dim NewValues As New SILDictionary(Of String, String)(String.Empty)
		Dim exitState As Integer

		ShowStatusMsg("Adding File Type: " & FTDesc)

		NewValues.Add("ID", FTID)
		NewValues.Add("Name", FTName)
		NewValues.Add("Description", FTDesc)
		NewValues.Add("Extension", FTExt)

		exitState = siGlobs.objWrap.DoInsertQuery("filetypes", NewValues, Nothing, False)

		If siGlobs.objUtility.IsWorseThan(exitState, SILConst.EXIT_SUCCESS) Then ' insert into database 
			ErrStr = "Unable to add filetype " & FTName & ": " & Err.Description
		Else
			siGlobs.objDebug.Log(SILConst.LOGGING_DEBUGGING, ModName & "Added filetype " & FTName)
		End If

		NewValues = Nothing

		AddOneFileType = exitState

	End Function
	''' <summary>
	''' Empties filetypes and then inserts a fixed set of rows in order, so a rerun does not collide
	''' with existing IDs. Each insert is checked, and the first failure skips the rest.
	''' </summary>
	Public Function AddFileTypes(ByRef ErrStr As String) As String

		Dim exitState As Integer
		Dim TblName As String
		Dim FTID As String
		Dim FTName As String
		Dim FTDesc As String
		Dim FTIcon As String
		Dim FTExt As String

		TblName = "filetypes"
		' If the delete fails, nothing is inserted and the delete's exit state and ErrStr are
		' returned.
		exitState = EmptyATable(TblName, ErrStr)
		If siGlobs.objUtility.IsWorseThan(exitState, SILConst.EXIT_SUCCESS) Then
			AddFileTypes = exitState
			Exit Function
		End If

		'TEXT, ASCII Text, , txt
		FTID = 1
		FTName = "Text"
		FTDesc = "ASCII Text"
		FTIcon = ""
		FTExt = "txt"
		exitState = AddOneFileType(FTID, FTName, FTDesc, FTIcon, FTExt, ErrStr)
		If siGlobs.objUtility.IsWorseThan(exitState, SILConst.EXIT_SUCCESS) Then
			GoTo FileTypesDone
		End If

		'HTML, Web Page, , htm
		FTID = 2
		FTName = "HTML"
		FTDesc = "Web Page"
		FTIcon = ""
		FTExt = "htm"
		exitState = AddOneFileType(FTID, FTName, FTDesc, FTIcon, FTExt, ErrStr)
		If siGlobs.objUtility.IsWorseThan(exitState, SILConst.EXIT_SUCCESS) Then
			GoTo FileTypesDone
		End If

		'CSV, , Comma Separated Value Data, csv
		FTID = 3
		FTName = "CSV"
		FTDesc = ""
		FTIcon = "Comma Separated Value Data"
		FTExt = "csv"
		exitState = AddOneFileType(FTID, FTName, FTDesc, FTIcon, FTExt, ErrStr)
		If siGlobs.objUtility.IsWorseThan(exitState, SILConst.EXIT_SUCCESS) Then
			GoTo FileTypesDone
		End If

		'XML, , XML Data, xml
		FTID = 4
		FTName = "XML"
		FTDesc = ""
		FTIcon = "XML Data"
		FTExt = "xml"
		exitState = AddOneFileType(FTID, FTName, FTDesc, FTIcon, FTExt, ErrStr)
		If siGlobs.objUtility.IsWorseThan(exitState, SILConst.EXIT_SUCCESS) Then
			GoTo FileTypesDone
		End If

		'WebPost, Web Form Submission Data, , 
		FTID = 5
		FTName = "WebPost"
		FTDesc = "Web Form Submission Data"
		FTIcon = ""
		FTExt = ""
		exitState = AddOneFileType(FTID, FTName, FTDesc, FTIcon, FTExt, ErrStr)
		If siGlobs.objUtility.IsWorseThan(exitState, SILConst.EXIT_SUCCESS) Then
			GoTo FileTypesDone
		End If

		'AuditLog, Archived Log of Audited Events, , log
		FTID = 6
		FTName = "AuditLog"
		FTDesc = "Archived Log of Audited Events"
		FTIcon = ""
		FTExt = "log"
		exitState = AddOneFileType(FTID, FTName, FTDesc, FTIcon, FTExt, ErrStr)
		If siGlobs.objUtility.IsWorseThan(exitState, SILConst.EXIT_SUCCESS) Then
			GoTo FileTypesDone
		End If

		'Package, Ad Hoc Transfer Post, , 
		FTID = 7
		FTName = "Package"
		FTDesc = "Ad Hoc Transfer Post"
		FTIcon = ""
		FTExt = ""
		exitState = AddOneFileType(FTID, FTName, FTDesc, FTIcon, FTExt, ErrStr)
		If siGlobs.objUtility.IsWorseThan(exitState, SILConst.EXIT_SUCCESS) Then
			GoTo FileTypesDone
		End If

		'Upload31, General File Uploads in Institution Root
		FTID = 31
		FTName = "Upload31"
		FTDesc = "Uploads"
		FTIcon = ""
		FTExt = ""
		exitState = AddOneFileType(FTID, FTName, FTDesc, FTIcon, FTExt, ErrStr)
		If siGlobs.objUtility.IsWorseThan(exitState, SILConst.EXIT_SUCCESS) Then
			GoTo FileTypesDone
		End If

		'Unknown file named {FileName} posted to Unknown folder {FolderName} in institution {InstName}
		FTID = 32
		FTName = "Upload32"
		FTDesc = "Unknown"
		FTIcon = ""
		FTExt = ""
		exitState = AddOneFileType(FTID, FTName, FTDesc, FTIcon, FTExt, ErrStr)
		If siGlobs.objUtility.IsWorseThan(exitState, SILConst.EXIT_SUCCESS) Then
			GoTo FileTypesDone
		End If

' Reached either by falling through after the last insert or by GoTo on the first failure. In the
' failure case the rows inserted before it stay in the table.
FileTypesDone:
		If siGlobs.objUtility.IsWorseThan(exitState, SILConst.EXIT_SUCCESS) Then
			siGlobs.objDebug.Log(SILConst.LOGGING_DETAIL, ModName & "Failed adding file types")
		Else
			siGlobs.objDebug.Log(SILConst.LOGGING_DETAIL, ModName & "Added file types")
		End If

		ShowStatusMsg(" ")

		AddFileTypes = exitState

	End Function

    ''' <summary>
    ''' Inserts one folder row, then makes sure the folder's directory exists under
    ''' SiteFilesDir\InstitutionID\FolderID. The reminder type and time are each stored in both the
    ''' sender and recipient columns, and only when they are not empty.
    ''' </summary>
    Public Function AddOneFolder(ByRef FolderID As String, _
								 ByRef InstitutionID As String, _
								 ByRef FolderName As String, _
								 ByRef FolderDesc As String, _
								 ByRef SystemType As String, _
								 ByRef FolderType As String, _
								 ByRef FileType As String, _
								 ByRef CleanupType As String, _
								 ByRef CleanupTime As String, _
								 ByRef ReminderType As String, _
								 ByRef ReminderTime As String, _
								 ByRef Owner As String, _
								 ByRef ErrStr As String) As Integer

        Dim NewValues As New SILDictionary(Of String, String)(String.Empty)
		Dim exitState As Integer
		Dim SiteFilesPath As String

        NewValues.Add("ID", FolderID)
        NewValues.Add("InstID", InstitutionID)
        NewValues.Add("Name", FolderName)
        NewValues.Add("Description", FolderDesc)
        NewValues.Add("Owner", Owner)
        ' The stored path comes from the folder engine, using the folder name and type.
        NewValues.Add("FolderPath", siGlobs.objEngine.folderEngine.FolderMakeSimplePath(FolderName, FolderType, "0"))
        NewValues.Add("SystemType", SystemType)
        NewValues.Add("FolderType", FolderType)
        NewValues.Add("FileType", FileType)
        NewValues.Add("CleanType", CleanupType)
        NewValues.Add("CleanTime", CleanupTime)
        If ReminderType <> "" Then NewValues.Add("SenderReminderType", ReminderType)
        If ReminderTime <> "" Then NewValues.Add("SenderReminderTime", ReminderTime)
        If ReminderType <> "" Then NewValues.Add("RecipientReminderType", ReminderType)
        If ReminderTime <> "" Then NewValues.Add("RecipientReminderTime", ReminderTime)

		exitState = siGlobs.objWrap.DoInsertQuery("folders", NewValues, Nothing, False)

		If siGlobs.objUtility.IsWorseThan(exitState, SILConst.EXIT_SUCCESS) Then ' insert into database 
			ErrStr = "Unable to add folder " & FolderName & ": " & Err.Description
		Else
			siGlobs.objDebug.Log(SILConst.LOGGING_DETAIL, ModName & "Added folder " & FolderName)
		End If

		NewValues = Nothing

		' The directory step runs whatever the insert returned, so a failed insert can still
		' create the directory.
		SiteFilesPath = FileUtility.ConcatDirs(SiteFilesDir, InstitutionID, FolderID)

		If Not Directory.Exists(SiteFilesPath) Then
			Directory.CreateDirectory(SiteFilesPath)

			siGlobs.objDebug.Log(SILConst.LOGGING_DETAIL, ModName & "Created directory " & SiteFilesPath & " for folder " & FolderName)
		End If

		AddOneFolder = exitState

	End Function

	''' <summary>
	''' Inserts a folder row with fixed system, folder, file and cleanup values for a mailbox.
	''' Unlike AddOneFolder, it creates no directory.
	''' </summary>
	Public Function AddOneMailbox(ByRef FolderID As String, _
								  ByRef InstitutionID As String, _
								  ByRef FolderName As String, _
								  ByRef Owner As String, _
								  ByRef ErrStr As String) As Integer

		Dim NewValues As New SILDictionary(Of String, String)(String.Empty)
		Dim exitState As Integer

		NewValues.Add("ID", FolderID)
		NewValues.Add("InstID", InstitutionID)
		NewValues.Add("Name", FolderName)
		NewValues.Add("Owner", Owner)
        ' Folder type 25 is passed here and also stored in FolderType below, so the two must be
        ' changed together.
        NewValues.Add("FolderPath", siGlobs.objEngine.folderEngine.FolderMakeSimplePath(FolderName, 25, "0"))
		NewValues.Add("SystemType", 1)
		NewValues.Add("FolderType", 25)
		NewValues.Add("FileType", 7)
		NewValues.Add("CleanType", 0)
		NewValues.Add("CleanTime", 30)

		exitState = siGlobs.objWrap.DoInsertQuery("folders", NewValues, Nothing, False) ' insert into database 
		If siGlobs.objUtility.IsWorseThan(exitState, SILConst.EXIT_SUCCESS) Then
			ErrStr = "Unable to add mailbox " & FolderName & ": " & Err.Description
		Else
			siGlobs.objDebug.Log(SILConst.LOGGING_DETAIL, ModName & "Added mailbox " & FolderName)
		End If

		NewValues = Nothing

		AddOneMailbox = exitState

	End Function

End Module
