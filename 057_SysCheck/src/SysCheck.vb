' Runs a set of server health checks, mails alerts about what it finds, and logs an overall pass
' or fail. Main loads settings from the registry and configuration, then calls each Check
' function; each returns a status code where 40 means fine. The codes are folded together with
' WorseOf, and Main reports failure unless the folded code is still 40. Several checks compare
' their current outcome with a word saved in a small status file by the previous run ("Succeed",
' "Failed", or "No File" when none exists), so a lasting fault usually gives one alert and one
' recovery notice instead of one mail per run. Module-level fields such as MyMsg, Hostname and the
' mail addresses are shared by every check, so settings must be loaded before any check runs.
Option Explicit On

Imports System.IO
Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Mail
Imports AutoMapper
Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.DMZ.Core
Imports ValvoVex.DMZ.Application.Contracts.KeyManagement
Imports ValvoVex.DMZ.Crosscutting.Contracts
Imports ValvoVex.DMZ.Crosscutting.Contracts.Settings
Imports ValvoVex.DMZ.KeyManagementServiceClient
Imports ValvoVex.DMZ.Application.Contracts.Infrastructure.Data

Module SysCheck

    ''' <summary>
    ''' Shared context created in Main; its utility, debug, engine and database members are used by
    ''' every check, so it must exist before GetRegistrysettings writes the XSL path into it.
    ''' </summary>
    Dim siGlobs As SILGlobals
    Dim ModName As String
    ''' <summary>
    ''' Scratch message reused by every routine. CheckWebServer leaves its failure text here, and
    ''' CheckDMZWebServer reads it back right after each call to tell whether the first and second
    ''' errors match.
    ''' </summary>
    Dim MyMsg As String
    ''' <summary>
    ''' Running overall result; it starts at 40 in Main and each check's code is merged into it.
    ''' </summary>
    Dim errcode As Integer
    Dim RegEmailFrom As String
    Dim RegEmailTo As String
    ''' <summary>
    ''' Receives the drive space, web server and disable-encryption alerts; it falls back to
    ''' RegEmailTo when the critical address is unset or empty.
    ''' </summary>
    Dim RegEmailCriticalTo As String
    Dim Hostname As String
    Dim machineURL As String
    ''' <summary>
    ''' Value read for institution 0 that CheckDisableEncryption passes to DisEnc.CheckDisEncValue
    ''' together with the raw setting.
    ''' </summary>
    Dim org0PassphraseHash As String
    Dim rawDisableEncryptionValue As String
    Dim NonWebDir As String
    ''' <summary>
    ''' Second command-line argument; when it is non-empty, Main skips the first group of checks.
    ''' </summary>
    Dim Action As String
    ''' <summary>
    ''' Default threshold in megabytes; GetRegistrysettings overwrites it, and if that read or its
    ''' conversion raises an error under On Error Resume Next, 1024 stays.
    ''' </summary>
    Dim MinDiskSpaceMB As Double = 1024
    Dim DisableEncryptionStatusFilename As String
    ''' <summary>
    ''' Set once by InitLogger; ShowMsg and SignalError both use it, so InitLogger has to run before
    ''' any message is shown.
    ''' </summary>
    Private _logger As ILogger


    ''' <summary>
    ''' Formats a moment as zero-padded year-month-day and 24-hour time, so log lines sort by time
    ''' when sorted as text.
    ''' </summary>
    Public Function MakeStandardTimeDate(ByVal value As Date) As String
        Return value.ToString("yyyy-MM-dd HH:mm:ss")
    End Function


    ''' <summary>
    ''' Order matters here. The mapping profile is registered before anything creates a key
    ''' management client. The logger is built before SILGlobals because InitGlobals receives it.
    ''' The registry is read after siGlobs exists because the read writes the XSL path into it.
    ''' </summary>
    Sub Main()
        Mapper.Initialize(Sub(cfg) cfg.AddProfile(Of KeyManagementServiceClientMappingConfiguration)())
        ' 40 is the code every check returns when nothing is wrong; Main tests against it at the
        ' end.
        errcode = 40
        ModName = "SysCheck"
        ' The same relative name is used to read and write this status file, so the
        ' disable-encryption check sees its own last state.
        DisableEncryptionStatusFilename = ModName & "_DisEnc.sts"

        InitLogger()

        siGlobs = New SILGlobals
        siGlobs.InitGlobals(_logger)
        siGlobs.InitVariables(False)

        InitArgs()

        'Get parms from the registry
        GetRegistrysettings()

        MyMsg = ModName & " starting. Transfer version 13.0.3.41"
        ShowMsg(MyMsg)

        ' Captured before the checks run because the alert bodies name this host.
        Hostname = Dns.GetHostName

        ' With any second command-line argument present, only the web server, content scan and
        ' disable-encryption checks run.
        If Action = "" Then
            'Perform Sys-related checks.  Action is set to perform webserver check only (which doesn't require DMZ APP, DB, networking, etc items to be checked).
            errcode = siGlobs.objUtility.WorseOf(errcode, CheckDebugLevels())
            errcode = siGlobs.objUtility.WorseOf(errcode, CheckLocalDrives())
            errcode = siGlobs.objUtility.WorseOf(errcode, CheckSSLServerCerts())
            errcode = siGlobs.objUtility.WorseOf(errcode, CheckPausedKeyRotations())
            errcode = siGlobs.objUtility.WorseOf(errcode, CheckKeyRotationReminders())
        End If
        ' These four checks run on every invocation regardless of Action, and the antivirus and
        ' DLP scans are checked separately.
        errcode = siGlobs.objUtility.WorseOf(errcode, CheckDMZWebServer())
        errcode = siGlobs.objUtility.WorseOf(errcode, CheckContentScan(False))
        errcode = siGlobs.objUtility.WorseOf(errcode, CheckContentScan(True))
        errcode = siGlobs.objUtility.WorseOf(errcode, CheckDisableEncryption())

        ' Any merged code other than 40 counts as failure; only a full pass appends to the .ok
        ' file.
        If errcode <> 40 Then
            MyMsg = ModName & ": Failed."
            SignalError(MyMsg)
        Else
            MyMsg = ModName & ": Complete."
            ShowMsg(MyMsg)
            SignalSuccess(MyMsg)
        End If

        ' Cleanup runs on both outcomes, after the result has been logged.
        siGlobs.CleanupVariables()
        siGlobs.UnmountShareIfNecessary()

    End Sub

    ''' <summary>
    ''' Element 0 is the executable path, so the optional arguments start at index 1. Missing
    ''' arguments leave NonWebDir and Action as Nothing, and Main's comparison of Action with an
    ''' empty string treats Nothing as empty.
    ''' </summary>
    Public Sub InitArgs()
        'Grab command line args
        Dim args() As String = System.Environment.GetCommandLineArgs()
        'test for 2 as the first item is always the path to the running exe itself
        If args.Length > 1 Then
            NonWebDir = args(1)
        End If

        If args.Length > 2 Then
            Action = args(2)
        End If
    End Sub

    ''' <summary>
    ''' Reads the alert addresses, disk threshold, machine URL and disable-encryption inputs into
    ''' module fields. Because of On Error Resume Next, a failing read skips only that assignment
    ''' and leaves the field at its earlier value instead of stopping the run.
    ''' </summary>
    Public Sub GetRegistrysettings()
        'Get parms from the registry
        On Error Resume Next  'For now

        RegEmailFrom = RegUtility.GetSILRegValue("EmailAddrAutomation")
        RegEmailTo = RegUtility.GetSILRegValue("EmailAddrForErrors")
        RegEmailCriticalTo = RegUtility.GetSILRegValueDef("EmailAddrForCriticalErrors", RegEmailTo)  'Use non-critical as default
        ' Applies the fallback again for an empty result, so critical alerts get the ordinary
        ' address when no critical one is stored.
        If String.IsNullOrEmpty(RegEmailCriticalTo) Then RegEmailCriticalTo = RegEmailTo
        siGlobs.objUtility.XSLPath = SystemSettings.XSLPathRoot

        ' The registry string is converted to Double on assignment; a non-numeric value raises an
        ' error that is skipped, which keeps the 1024 default.
        MinDiskSpaceMB = RegUtility.GetSILRegValue("SysCheckMinDiskSpaceMB")
        ' CheckDMZWebServer uses this both as a full URL and, cut after its host, as the base for
        ' the second endpoint.
        machineURL = RegUtility.GetSILRegValue("URLMachine")

        org0PassphraseHash = RegUtility.GetSILRegValueDef("Institutions\\0", "Key", Nothing)
        'db stores encrypted hash for default org's passphrase in globals.passphrase register. The only time for this to be empty is if
        'this is a clean installation. For such case the value is null and in this case the disable encryption is automatically set to false.
        rawDisableEncryptionValue = RegUtility.GetSILRegValue("DisableEncryption")
    End Sub

    ''' <summary>
    ''' Every log line gets a timestamp prefix; callers pass a level only when they need something
    ''' other than Info.
    ''' </summary>
    Public Sub ShowMsg(ByVal message As String, Optional ByVal logLevel As LogLev = LogLev.Info)
        _logger.LogMessage(logLevel, MakeStandardTimeDate(Now) & ": " & message)
    End Sub

    ''' <summary>
    ''' Appends rather than overwrites, so the .ok file gains text on each successful run.
    ''' </summary>
    Public Sub SignalSuccess(ByVal GoodMsg As String)
        'Attempts to flag a successful completion by writing to a file (doesn't work in web mode)
        TechBase.AppendStringToFile(ModName & ".ok", GoodMsg)
    End Sub

    Public Sub SignalError(ByVal ErrText As String)
        'Logs the error text as a warning and as an error
        Dim logMessage As String = MakeStandardTimeDate(Now) & ": " & ErrText
        _logger.Warning(logMessage)
        _logger.[Error](logMessage)
    End Sub

    ''' <summary>
    ''' Each caller compares the whole returned content with "Succeed", "Failed" or "No File", so a
    ''' file holding anything beyond the bare word matches none of them.
    ''' </summary>
    Public Function ReadStatusFile(Filename As String) As String
        ' Returns the last status or No File
        If File.Exists(Filename) = False Then
            Return "No File"
        Else
            Return TechBase.ReadEntireFile(Filename)
        End If
    End Function


    ''' <summary>
    ''' Reads the web server status file in full; its result drives the state comparisons at the end
    ''' of CheckDMZWebServer.
    ''' </summary>
    Public Function ReadWebStatus() As String
        Dim ThisStream As FileStream
        Dim TReader As StreamReader
        Dim ThisReadString As String
        Dim Filename As String = ModName & ".sts"

        If File.Exists(Filename) = True Then
            ThisStream = New FileStream(Filename, FileMode.Open, FileAccess.Read)
            TReader = New StreamReader(ThisStream)
            ThisReadString = TReader.ReadToEnd()
            TReader.Close()
            ThisStream.Close()
        Else
            ThisReadString = "No File"
        End If
        Return ThisReadString
    End Function

    ''' <summary>
    ''' Replaces the whole previous status with the given word.
    ''' </summary>
    Public Sub WriteWebStatus(ByRef StsMsg As String)
        TechBase.WriteStringToFile(ModName & ".sts", StsMsg)
    End Sub

    ''' <summary>
    ''' Antivirus and DLP keep separate status files, so each scanner's alert history is tracked on
    ''' its own.
    ''' </summary>
    Public Function ReadAVStatus(ByVal bIsDLP As Boolean) As String
        Dim Filename As String = ModName & IIf(bIsDLP, "_DLP.sts", "_AV.sts")
        If File.Exists(Filename) Then
            Dim ms As New FileStream(Filename, FileMode.Open, FileAccess.Read)
            Dim sr As New StreamReader(ms)
            Dim ret As String = sr.ReadToEnd()
            sr.Close()
            ms.Close()
            Return ret
        Else
            Return "No File"
        End If
    End Function

    ''' <summary>
    ''' Must pick the same suffix as ReadAVStatus, or a check would never see its own last state.
    ''' </summary>
    Public Sub WriteAVStatus(ByVal bIsDLP As Boolean, ByRef StsMsg As String)
        TechBase.WriteStringToFile(ModName & IIf(bIsDLP, "_DLP.sts", "_AV.sts"), StsMsg)
    End Sub

    ''' <summary>
    ''' The disable-encryption check uses the shared helper with the file name set in Main.
    ''' </summary>
    Public Function ReadDisEncStatus() As String
        Return ReadStatusFile(DisableEncryptionStatusFilename)
    End Function

    Public Sub WriteDisEncStatus(ByVal StsMsg As String)
        TechBase.WriteStringToFile(DisableEncryptionStatusFilename, StsMsg)
    End Sub

    ''' <summary>
    ''' Tests only when the current day of the month is 1; on any other day it returns 40 without
    ''' reading the levels. It alerts when the general or SSH level reaches 50, or the FTP level
    ''' reaches 5. For example, levels of 10, 5 and 0 trigger a mail because FTP meets its limit.
    ''' </summary>
    Public Function CheckDebugLevels() As Integer
        'Check to see if all debug levels are 0 or 1 - if not, send email notification
        If Date.Now.Day = 1 Then 'Don't check these every day
            MyMsg = ModName & ".CheckDebugLevels: checking debug levels: Transfer=" & siGlobs.objDebug.GetDebug & "; FTP=" & siGlobs.objDebug.GetFTPDebug & "; SSH=" & siGlobs.objDebug.GetSSHDebug
            ShowMsg(MyMsg)
            If siGlobs.objDebug.GetDebug >= 50 OrElse siGlobs.objDebug.GetFTPDebug >= 5 OrElse siGlobs.objDebug.GetSSHDebug >= 50 Then
                MyMsg = ModName & ".CheckDebugLevels: Levels are too high."
                ShowMsg(MyMsg)

                ' Only the host name goes into the XML that the stylesheet turns into the message;
                ' the merged text is passed as both body variants.
                Dim email As String = "<X><hostname>" & Hostname & "</hostname></X>"
                Dim message As String = siGlobs.objUtility.XMerge(email, "syscheckdebuglevelsmsg.xsl")
                Dim msgSubject As String = "ValvoVex Transfer Debug Level Alert"
                Dim ErrMsg As String = String.Empty
                Dim sendResult As Integer = siGlobs.objUtility.SendEmail("", RegEmailTo, New MailAddress(RegEmailFrom), msgSubject, message, message, False, "", "", "", "", ErrMsg, "", Nothing, Nothing, "")
                ' A SendEmail result of 30 falls out of the Select and the method ends with 40, so
                ' a major mail failure does not fail this check; any code other than 30 or 40 is
                ' merged with 20.
                Select Case sendResult
                    Case 30 'Major problem - don't log here, but log later
                    Case 40
                        MyMsg = ModName & ": Sent Debug Level Email to:" & RegEmailTo
                        ShowMsg(MyMsg)
                        Return 40
                    Case Else 'minor problem, log here
                        MyMsg = ModName & ".CheckDebugLevels: SendEmail returned error: " & ErrMsg
                        SignalError(MyMsg)
                        Return siGlobs.objUtility.WorseOf(sendResult, 20)
                End Select
            End If
        End If
        Return 40
    End Function

    ''' <summary>
    ''' Queries WMI for each drive letter, keeps only local disks, and collects every disk whose
    ''' free space is under the threshold into a single alert mail.
    ''' </summary>
    Public Function CheckLocalDrives() As Integer
        'Get list of logical drives
        Dim sDrives() As String
        sDrives = Directory.GetLogicalDrives()
        Dim sDrvspace As Double
        Dim strDriveMessages As New Text.StringBuilder
        Dim objWMIService As System.Management.ManagementObject
        Dim strFullDrive As String

        'Loop for each drive - check for reported free space
        ' Also note AzureBlob doesn't track disk space, so we can't make check here. If we later learn ways of determining AzureBlob
        ' usage, we should add that process here.
        MyMsg = ModName & ".CheckLocalDrives: checking freespace on local drives"

        ' Blob storage gives no free-space figure here, so when it is enabled the log only notes
        ' that data stored there is not covered.
        Dim config As ValvoVex.DMZ.Crosscutting.Contracts.IConfigurationProvider = New DefaultConfigurationProvider()
        Dim azureBlobSettings = config.GetConfiguration(Of AzureBlobSettings)()

        If azureBlobSettings.IsEnabled Then
            MyMsg &= ". This tool does not verify space usage for data stored on Azure Blobs."
        End If
        ShowMsg(MyMsg)

        For Each strFullDrive In sDrives
            ' Left(..., 2) turns a root such as C:\ into the C: form that Win32_LogicalDisk uses
            ' as its DeviceID.
            objWMIService = New System.Management.ManagementObject("Win32_LogicalDisk.DeviceID=""" & Left(strFullDrive, 2) & """")
            objWMIService.Get()

            ' Drive type 3 is a local disk; removable, network and optical drives are skipped, so
            ' a full mapped share raises no alert.
            If Convert.ToInt32(objWMIService.Item("DriveType")) = 3 Then 'Enum suggests this is for local drives
                sDrvspace = Convert.ToDouble(objWMIService.Item("FreeSpace"))
                MyMsg = ModName & ".CheckLocalDrives: " & strFullDrive & " has " & sDrvspace & " bytes remaining"
                ShowMsg(MyMsg)
                ' The threshold is converted to bytes. With the default of 1024 MB, any local
                ' drive with fewer than 1,073,741,824 free bytes is reported.
                If sDrvspace < (MinDiskSpaceMB * 1024 * 1024) Then 'Convert to bytes
                    Dim sFreeSpaceAsString As String
                    ' Picks a readable unit: 524,288,000 bytes gives 500 MB, 2,048 bytes gives 2
                    ' kB, and 1,024 bytes or less stays in bytes because the tests are strictly
                    ' greater than.
                    If sDrvspace > 1024 * 1024 Then
                        sFreeSpaceAsString = Math.Round(sDrvspace / (1024 * 1024)) & " MB"
                    ElseIf sDrvspace > 1024 Then
                        sFreeSpaceAsString = Math.Round(sDrvspace / 1024) & " kB"
                    Else
                        sFreeSpaceAsString = sDrvspace & " B"
                    End If
                    strDriveMessages.Append("<drive><id>" & Left(strFullDrive, 2) & "</id><freespace>" & sFreeSpaceAsString & "</freespace></drive>")
                    MyMsg = ModName & ".CheckLocalDrives: " & strFullDrive & " freespace: " & sFreeSpaceAsString & " is less than minimum: " & MinDiskSpaceMB & " MB."
                    ShowMsg(MyMsg)
                End If
            End If
        Next
        ' One mail lists all low drives together and goes to the critical address; nothing is sent
        ' when every drive is above the threshold. No status file is kept, so the alert repeats on
        ' each run while space stays low.
        If strDriveMessages.Length > 0 Then
            Dim strEmail As String = "<X><hostname>" & Hostname & "</hostname><minimumfreespaceMB>" & MinDiskSpaceMB & "</minimumfreespaceMB>" & strDriveMessages.ToString & "</X>"
            Dim strMessage As String = siGlobs.objUtility.XMerge(strEmail, "syscheckdrivespacemsg.xsl")
            Dim strMsgSubject As String = "ValvoVex Transfer Drive Space Alert"
            Dim strErrMsg As String = String.Empty
            Dim sendResult As Integer = siGlobs.objUtility.SendEmail("", RegEmailCriticalTo, New MailAddress(RegEmailFrom), strMsgSubject, strMessage, strMessage, False, "", "", "", "", strErrMsg, "", Nothing, Nothing, "")
            ' As in the other checks, 30 falls through to the final Return 40.
            Select Case sendResult
                Case 30 'Major problem - don't log here, but log later
                Case 40
                    MyMsg = ModName & ": Sent Drive Space Alert Email to:" & RegEmailCriticalTo
                    ShowMsg(MyMsg)
                    Return 40
                Case Else 'minor problem, log here
                    MyMsg = ModName & ".CheckLocalDrives: SendEmail returned error: " & strErrMsg
                    SignalError(MyMsg)
                    Return siGlobs.objUtility.WorseOf(sendResult, 20)
            End Select
        End If
        Return 40
    End Function

    ''' <summary>
    ''' Returns 40 without checking anything, so it never changes the overall result.
    ''' </summary>
    Public Function CheckSSLServerCerts() As Integer

        Return 40
    End Function

    ''' <summary>
    ''' Fetches a URL and passes only if searchstring appears in the first 256 characters of the
    ''' UTF-8 response body; text beyond that is never read. It returns 10 on a mismatch or on any
    ''' exception, and leaves the reason in MyMsg (the received text or the exception message) for
    ''' CheckDMZWebServer to compare.
    ''' </summary>
    Public Function CheckWebServer(ByVal myURL As String, ByVal searchstring As String) As Integer
        Dim webReq As WebRequest
        Dim webResp As WebResponse
        Dim dataStream As Stream
        Dim enc As System.Text.Encoding
        Dim sReader As StreamReader
        Dim sRead As String

        Try
            MyMsg = ModName & ".CheckWebServer: checking web server for: " & myURL
            ShowMsg(MyMsg)
            webReq = WebRequest.Create(myURL)
            webResp = webReq.GetResponse()
            dataStream = webResp.GetResponseStream()
            enc = System.Text.Encoding.GetEncoding("utf-8")

            ' Pipe the stream to a higher level stream reader with the required encoding format. 
            sReader = New StreamReader(dataStream, enc)
            ' A VB array bound of 256 gives 257 slots, but Read is capped at 256 characters, and a
            ' single Read may return fewer than the body holds.
            Dim inputRead(256) As Char
            Dim numChars As Integer = sReader.Read(inputRead, 0, 256)
            sRead = New String(inputRead, 0, numChars)

            sReader.Close()
            webResp.Close()

            ' A match anywhere in the read prefix counts as success.
            If (-1 = sRead.IndexOf(searchstring)) Then
                MyMsg = "Received: " & sRead
                ShowMsg(ModName & ".CheckWebServer: Did not get expected data. " & MyMsg)
                Return 10
            Else
                Return 40
            End If

        Catch e As Exception
            ' An HTTP error status also surfaces as an exception from GetResponse, so protocol
            ' failures and network failures both end as 10.
            MyMsg = e.Message
            ShowMsg(ModName & ".CheckWebServer: Caught exception querying Transfer ': " & MyMsg, LogLev.[Error])
            _logger.Exception(LogLev.[Error], ModName & ".CheckWebServer", e)
            Return 10
        End Try

    End Function

    ''' <summary>
    ''' Checks two endpoints on this host. If either fails, it waits a minute, may run a configured
    ''' repair command, and checks both again, recording second-round errors as XML blocks. At the
    ''' end it compares the outcome with the saved web status to decide whether to mail. Apart from
    ''' the final mail failing with a code other than 30 or 40 (which gives 20), the paths shown
    ''' return 40, so web outages are reported by mail rather than through the result code.
    ''' </summary>
    Public Function CheckDMZWebServer() As Integer

        ' Keeps scheme and host from machineURL. The slash search starts at index 9, past the
        ' double slash after http: or https:, so the cut falls at the first slash after the host
        ' name.
        Dim transferURL As String = machineURL.Substring(0, machineURL.IndexOf("/", 9)) & "/moveitisapi/moveitisapi.dll"
        Dim sbWebErrs As New Text.StringBuilder
        Dim strHumanPingError As String = String.Empty
        Dim strISAPIError As String = String.Empty
        ' Read before any check, so the decision at the end compares against the previous run and
        ' not against a status written during this one.
        Dim webStatusLast As String = ReadWebStatus()
        Dim RetVal As Integer
        Dim isapiRetVal As Integer
        Dim RepairReturn As Integer = 0
        Dim RepairProcess As String = Nothing
        ' Timestamps taken just before each request go into the error XML, so the mail shows when
        ' each attempt happened.
        Dim sThisTime As String = SILUtility.MakeStandardTimeDate(Now)
        ' First round: the wakeup transaction must answer with "Woke up OK"; on failure, the
        ' message CheckWebServer left in MyMsg is kept for comparison with the recheck.
        RetVal = CheckWebServer(machineURL & "?transaction=wakeup", "Woke up OK")
        If RetVal <> 40 Then
            strHumanPingError = MyMsg
        End If

        Dim sISAPIFirst As String = SILUtility.MakeStandardTimeDate(Now)
        ' The second endpoint is pinged for "ping successful"; its recheck below uses a different
        ' action and a different search text.
        isapiRetVal = CheckWebServer(transferURL & "?action=ping", "ping successful")
        If isapiRetVal <> 40 Then
            strISAPIError = MyMsg
        End If

        ' The recovery path runs only when the merged first-round result is not 40.
        If siGlobs.objUtility.WorseOf(isapiRetVal, RetVal) <> 40 Then
            'Somewhere, we have a problem
            If RegUtility.GetSILRegIntValue("RunScheduledTasks", 1) <> 1 Then
                'Scheduled tasks are disabled now - stop before email gets sent
                MyMsg = ModName & "CheckDMZWebServer: Scheduled tasks disabled - Shutting down now"
                ShowMsg(MyMsg)
                Return 40
            End If

            'Wait a minute as backoff for the service to come up before sending email
            System.Threading.Thread.Sleep(60000)
            ' Read again after the one-minute wait because scheduled tasks may have been switched
            ' off meanwhile; either test returns 40 without repairing, rechecking or mailing.
            If RegUtility.GetSILRegIntValue("RunScheduledTasks", 1) <> 1 Then
                'Scheduled tasks are disabled now - stop before email gets sent
                MyMsg = ModName & "CheckDMZWebServer: Scheduled tasks disabled - Shutting down now"
                ShowMsg(MyMsg)
                Return 40
            End If

            'Might want to try and restart web services and see if that fixes the problem
            If Not (isapiRetVal = 40) Or Not (RetVal = 40) Then
                ' RepairReturn stays 0 when no command is configured, and then no repair text is
                ' added. A result of 40 or 30 appends one sentence to sbWebErrs, which leads to
                ' the mail decision below even if both rechecks pass.
                RepairReturn = RunProcessFromRegistry("OnSysCheckWebServerFail", RepairProcess)
                If RepairReturn <> 0 Then
                    If RepairReturn = 40 Then   'Process successful
                        MyMsg = ModName & ".CheckDMZWebServer: Registry recovery entry was executed"
                        ShowMsg(MyMsg)
                        sbWebErrs.Append("A problem was detected and was resolved by running the configured error handler.")
                    Else 'Process failed
                        MyMsg = ModName & ".CheckDMZWebServer: Registry recovery entry failed to run successfully"
                        ShowMsg(MyMsg)
                        sbWebErrs.Append("A problem was detected; the configured error handler was run, but did not resolve the error.")
                    End If
                End If
            End If

            'Now recheck Web server
            Dim sHumanPingSecond As String = SILUtility.MakeStandardTimeDate(Now)
            ' Recheck of the first endpoint. If it still fails, the new MyMsg is compared with the
            ' first-round message: equal text gives one block with sameerror 1 and both
            ' timestamps; different text gives the old error (if there was one) and the new error
            ' as separate blocks with sameerror 0.
            RetVal = CheckWebServer(machineURL & "?transaction=wakeup", "Woke up OK")
            If RetVal <> 40 Then 'Problem with main server or main webserver.
                If MyMsg = strHumanPingError Then
                    sbWebErrs.Append("<weberror><transaction>" & machineURL & "</transaction><errmsg>" &
                                     SILUtility.XHTMLClean(strHumanPingError, True) & "</errmsg><sameerror>1</sameerror>" & "<timestamp>" & sThisTime & "</timestamp><timestamp2>" & sHumanPingSecond & "</timestamp2></weberror>")
                Else
                    If strHumanPingError <> String.Empty Then
                        sbWebErrs.Append("<weberror><transaction>" & machineURL & "</transaction><errmsg>" &
                                        SILUtility.XHTMLClean(strHumanPingError, True) & "</errmsg><sameerror>0</sameerror>" &
                                        "<timestamp>" & sThisTime & "</timestamp></weberror>")
                    End If
                    sbWebErrs.Append("<weberror><transaction>" & machineURL & "</transaction><errmsg>" &
                                    SILUtility.XHTMLClean(MyMsg, True) & "</errmsg><sameerror>0</sameerror>" &
                                    "<timestamp>" & sHumanPingSecond & "</timestamp></weberror>")
                End If
            End If

            'Now recheck ISAPI
            Dim sISAPISecond As String = SILUtility.MakeStandardTimeDate(Now)
            ' The recheck uses action vers and expects "ISAPI Version", so an endpoint that
            ' answers ping but not vers still fails here.
            isapiRetVal = CheckWebServer(transferURL & "?action=vers", "ISAPI Version")
            If isapiRetVal <> 40 Then
                If MyMsg = strISAPIError Then
                    sbWebErrs.Append("<weberror><transaction>" & transferURL & "</transaction><errmsg>" &
                                     SILUtility.XHTMLClean(strISAPIError, True) & "</errmsg><sameerror>1</sameerror><timestamp>" &
                                     sISAPIFirst & "</timestamp><timestamp2>" & sISAPISecond & "</timestamp2></weberror>")
                Else
                    If strISAPIError <> String.Empty Then
                        sbWebErrs.Append("<weberror><transaction>" & transferURL & "</transaction><errmsg>" &
                                        SILUtility.XHTMLClean(strISAPIError, True) & "</errmsg><sameerror>0</sameerror><timestamp>" &
                                        sISAPIFirst & "</timestamp></weberror>")
                    End If
                    sbWebErrs.Append("<weberror><transaction>" & transferURL & "</transaction><errmsg>" &
                                    SILUtility.XHTMLClean(MyMsg, True) & "</errmsg><sameerror>0</sameerror><timestamp>" &
                                    sISAPISecond & "</timestamp></weberror>")
                End If
            End If
        End If


        ' With a repair attempted, the new status is Succeed only if the repair returned 40 and
        ' both rechecks passed. With errors but no repair, mail goes out only when the last status
        ' was Succeed or some other unexpected text. With no errors, a move to Succeed from
        ' Failed, or from any text other than Succeed and No File, sends a recovery mail.
        Dim strMessage As String = ""
        If sbWebErrs.Length > 0 Then
            'Might want to send an email about server down
            If RepairReturn <> 0 Then
                'We tried to run a recovery process
                Dim webStatusNew As String
                ' Example: the repair returns 40 and both rechecks return 40, so the status
                ' becomes Succeed and the command under OnSysCheckWebServerResolve runs. That
                ' command's result is only logged and does not change the return code.
                If RepairReturn = 40 And RetVal = 40 And isapiRetVal = 40 Then
                    MyMsg = "Succeed - A problem was detected and addressed by execution a registry entry"
                    webStatusNew = "Succeed"
                    Dim RepairReturn2 As Integer
                    Dim RepairProcess2 As String = Nothing
                    Dim resolveMsg As String
                    RepairReturn2 = RunProcessFromRegistry("OnSysCheckWebServerResolve", RepairProcess2)
                    If RepairReturn2 <> 0 Then
                        If RepairReturn2 = 40 Then   'Process successful
                            resolveMsg = ModName & ".CheckDMZWebServer: A second registry recovery entry was executed"
                        Else 'Process failed
                            resolveMsg = ModName & ".CheckDMZWebServer: A second registry recovery entry failed (" & RepairProcess2 & ")"
                        End If
                        ShowMsg(resolveMsg)
                    End If
                Else
                    MyMsg = "Failed - A problem was detected and an attempt was made to execute a registry entry"
                    webStatusNew = "Failed"
                End If

                WriteWebStatus(webStatusNew)
                'Now decide what emails to send regarding failure of the first, or succeed of the first and failure of the second
                If webStatusLast <> webStatusNew Or webStatusNew = "Succeed" Then
                    strMessage = siGlobs.objUtility.XMerge("<X><hostname>" & Hostname & "</hostname><timestamp>" & DateTime.Now & "</timestamp>" _
                                                           & "<status>" & webStatusNew.ToString & "</status>" _
                                                           & "<errormsg>" & MyMsg.ToString & "</errormsg>" _
                                                           & "<process>" & RepairProcess.ToString & "</process>" _
                                                           & sbWebErrs.ToString & "</X>", "syscheckfornodefailures.xsl")
                Else
                    MyMsg = ModName & "CheckDMZWebServer: Last status: " & webStatusLast & " - No email sent"
                    ShowMsg(MyMsg)
                    Return 40
                End If
            Else  'No repairs were done
                ' Without a repair, a first-ever run or an already-failed state stays silent, so a
                ' lasting outage mails only on the run where it first appears after a Succeed.
                If webStatusLast = "No File" Or webStatusLast = "Failed" Then
                    MyMsg = ModName & "CheckDMZWebServer: Last status: " & webStatusLast & " - No email sent"
                    ShowMsg(MyMsg)
                    Return 40
                End If
                'Note - we didn't try to run a repair, but we have a problem.  This is a new problem type!  Log it in the status file and in the email as if it was the first error.
                If webStatusLast = "Succeed" Then WriteWebStatus("Failed")  'This is the first time this error path was experienced, so let's move ahead
                ' When the last status was some other text, the file is left unchanged and the
                ' mail is still built.
                strMessage = siGlobs.objUtility.XMerge("<X><hostname>" & Hostname & "</hostname>" & sbWebErrs.ToString & "</X>", "syscheckwebservermsg.xsl")
            End If
        Else
            ' No errors at all: there is nothing to report while the state is already Succeed.
            If webStatusLast = "Succeed" Then
                'System is still okay
                Return 40
            Else
                'We recovered from a failure before or there is no file yet
                WriteWebStatus("Succeed")
                ' The first run writes Succeed without mailing, so the recovery message is sent
                ' only after a recorded failure.
                If webStatusLast = "No File" Then
                    MyMsg = ModName & "CheckDMZWebServer: Last status: " & webStatusLast & " - No email sent"
                    ShowMsg(MyMsg)
                    Return 40
                End If
                'Build success message
                strMessage = siGlobs.objUtility.XMerge("<X><hostname>" & Hostname & "</hostname><timestamp>" & sThisTime & "</timestamp></X>", "syscheckwebserverbettermsg.xsl")
            End If
        End If
        'If we get to this point here, then something bad happened with the web server, or it just recovered from something bad.
        If strMessage.Length > 0 Then
            Dim strMsgSubject As String = "ValvoVex Transfer Web Server Alert"
            Dim strErrMsg As String = String.Empty
            ' A SendEmail result of 30 returns 40 here; any other failure returns 20, whatever
            ' code SendEmail gave.
            Select Case siGlobs.objUtility.SendEmail("", RegEmailCriticalTo, New MailAddress(RegEmailFrom), strMsgSubject, strMessage, strMessage, False, "", "", "", "", strErrMsg, "", Nothing, Nothing, "")
                Case 30 'Major problem - don't log here, but log later
                    Return 40
                Case 40
                    MyMsg = ModName & ": Sent Webserver Alert Email to: " & RegEmailCriticalTo
                    ShowMsg(MyMsg)
                    Return 40
                Case Else 'minor problem, log here
                    MyMsg = ModName & ".CheckDMZWebServer: SendEmail returned error: " & strErrMsg
                    SignalError(MyMsg)
                    Return 20
            End Select
        End If
    End Function

    ''' <summary>
    ''' Runs the antivirus or DLP self test and mails only on state changes stored in that scanner's
    ''' own status file. It returns 40 unless the alert mail fails with a code other than 30 or 40,
    ''' which gives 20. A disabled scanner only logs and returns 40 without touching its status
    ''' file.
    ''' </summary>
    Public Function CheckContentScan(ByVal bIsDLP As Boolean) As Integer
        Dim returnValue As Integer = 40
        Dim strMessage As String = ""
        Dim servername As String = IIf(bIsDLP, "DLP", "Antivirus")
        Dim logPrefix As String = ModName & ".CheckContentScan(" & servername & "): "

        Dim sThisTime As String = SILUtility.MakeStandardTimeDate(Now)

        Dim scanSettings As CScanSettings = SILGlobals.GetCScanSettings(siGlobs.objEngine.sysEngine, False, bIsDLP)

        Dim strAVLast As String = ReadAVStatus(bIsDLP)

        If scanSettings.Enabled Then
            ' The test result chooses the branch; on failure, the engine's ErrorDescription is
            ' copied into the alert.
            If siGlobs.objEngine.sysEngine.SysTestCScan(CStr(scanSettings.ID), bIsDLP, True) Then
                ShowMsg(logPrefix & "is working")

                ' Example: a last status of Succeed with a passing test returns at once; Failed
                ' with a passing test writes Succeed and sends the recovery mail; No File writes
                ' Succeed silently.
                If strAVLast = "Succeed" Then Return 40 'Everthing's still good
                WriteAVStatus(bIsDLP, "Succeed") 'We recovered from a failure
                If strAVLast = "No File" Then
                    ShowMsg(logPrefix & "Last status: " & strAVLast & " - No email sent")
                    Return 40
                End If

                'Compose a successful message here
                strMessage = siGlobs.objUtility.XMerge(SILUtility.MakeTag("X",
                    SILUtility.MakeTag("hostname", Hostname),
                    SILUtility.MakeTag("timestamp", sThisTime),
                    SILUtility.MakeTag("CSName", scanSettings.CSName)), "syscheckavserverbettermsg.xsl")
            Else
                ShowMsg(logPrefix & "failed", LogLev.Debug)
                ' A failure with no file yet, or an already-failed state, stays quiet. The No File
                ' case also writes nothing, so failures on a new install do not mail until a
                ' success has been recorded.
                If strAVLast = "No File" Or strAVLast = "Failed" Then
                    ShowMsg(logPrefix & "Last status: " & strAVLast & " - No email sent")
                    Return 40
                End If
                ' Only a change from Succeed is written; any other unexpected text stays in the
                ' file while the alert is still sent.
                If strAVLast = "Succeed" Then 'We failed for the first time
                    WriteAVStatus(bIsDLP, "Failed")
                End If

                strMessage = siGlobs.objUtility.XMerge(SILUtility.MakeTag("X",
                    SILUtility.MakeTag("hostname", Hostname),
                    SILUtility.MakeTag("ServerURL", scanSettings.ServerURL),
                    SILUtility.MakeTag("timestamp", sThisTime),
                    SILUtility.MakeTag("CSName", scanSettings.CSName),
                    SILUtility.MakeTag("ErrorDescription", siGlobs.objEngine.ErrorDescription)), "syscheckavservermsg.xsl")
            End If
        Else
            ShowMsg(logPrefix & "Not scanning--" & servername & " is disabled")
        End If

        If strMessage.Length > 0 Then
            Dim strMsgSubject As String = "ValvoVex Transfer " & servername & " Server Alert"
            Dim strErrMsg As String = String.Empty
            ' Content scan alerts go to the ordinary error address, not the critical one.
            Select Case siGlobs.objUtility.SendEmail("", RegEmailTo, New MailAddress(RegEmailFrom), strMsgSubject, strMessage, strMessage, False, "", "", "", "", strErrMsg, "", Nothing, Nothing, "")
                Case 30 'Major problem - don't log here, but log later
                Case 40
                    ShowMsg(logPrefix & "Sent Alert Email to: " & RegEmailTo)
                    returnValue = 40
                Case Else 'minor problem, log here
                    SignalError(logPrefix & "SendEmail returned error: " & strErrMsg)
                    returnValue = 20
            End Select
        End If

        Return returnValue

    End Function

    ''' <summary>
    ''' Validates the DisableEncryption setting against the stored hash for institution 0 and mails
    ''' when the state changes. An empty or missing setting counts as valid without calling DisEnc.
    ''' </summary>
    Public Function CheckDisableEncryption() As Integer
        Dim returnValue As Integer = 40
        Dim strMessage As String = ""
        Dim logPrefix As String = ModName & ".CheckDisableEncryption(): "

        Dim strStatusLastTime As String = ReadDisEncStatus()

        Dim isValueValid = True

        If Not String.IsNullOrEmpty(rawDisableEncryptionValue) Then
            isValueValid = DisEnc.CheckDisEncValue(org0PassphraseHash, rawDisableEncryptionValue)
        End If

        If isValueValid Then
            ShowMsg(logPrefix & "has a valid value")

            ' A valid value is silent while the last status is Succeed; otherwise Succeed is
            ' written, and a recovery mail follows unless there was no file before.
            If strStatusLastTime = "Succeed" Then Return 40 'Everthing’s still good
            WriteDisEncStatus("Succeed") 'We recovered from a failure

            If strStatusLastTime = "No File" Then
                ShowMsg(logPrefix & "Last status: " & strStatusLastTime & " - No email sent")
                Return 40
            End If

            'Compose a successful message here
            Dim sThisTime As String = DateAndTime.Now
            strMessage = siGlobs.objUtility.XMerge(SILUtility.MakeTag("X",
                                                           SILUtility.MakeTag("hostname", Hostname),
                                                           SILUtility.MakeTag("timestamp", sThisTime)),
                                                   "syscheckdisencbetter.xsl")
        Else
            ShowMsg(logPrefix & "failed")

            ' Failed is written on every failing run. Unlike the scan and web checks, a missing
            ' file still leads to a mail, so the first failure on a new install is reported; only
            ' a repeat failure is silent.
            WriteDisEncStatus("Failed")
            If strStatusLastTime = "Failed" Then
                ShowMsg(logPrefix & "Last status: " & strStatusLastTime & " - No email sent")
                Return 40
            End If

            strMessage = siGlobs.objUtility.XMerge(SILUtility.MakeTag("X",
                                                           SILUtility.MakeTag("hostname", Hostname)),
                                                   "syscheckdisencproblem.xsl")
        End If

        If strMessage.Length > 0 Then
            ShowMsg(logPrefix & "About to send email")
            Dim strMsgSubject As String = "ValvoVex Transfer DisableEncryption Alert"
            Dim strErrMsg As String = String.Empty
            ' The alert goes to the critical address; a 30 result falls through and leaves
            ' returnValue at 40.
            Select Case siGlobs.objUtility.SendEmail("", RegEmailCriticalTo, New MailAddress(RegEmailFrom), strMsgSubject, strMessage, strMessage, False, "", "", "", "", strErrMsg, "", Nothing, Nothing, "")
                Case 30 'Major problem - don't log here, but log later
                Case 40
                    ShowMsg(logPrefix & "Sent Alert Email to: " & RegEmailTo)
                    returnValue = 40
                Case Else 'minor problem, log here
                    SignalError(logPrefix & "SendEmail returned error: " & strErrMsg)
                    returnValue = 20
            End Select
        End If

        Return returnValue

    End Function

    ''' <summary>
    ''' Asks the key management service for each institution's rotation state and lists every paused
    ''' one in one mail, with its name and a link to its key management tab. It returns 30 before
    ''' contacting anything when there is no database connection.
    ''' </summary>
    Public Function CheckPausedKeyRotations() As Integer
        Dim returnValue As Integer = 40
        Dim strMessage As String = ""
        Dim sbOrgs As New Text.StringBuilder
        Dim sbOrgLink As New Text.StringBuilder
        Dim humanBaseUrl As String = RegUtility.GetSILRegValue("URLHuman") & "/human.aspx?&amp;arg06="
        Dim keyRotationTabBase As String = "&amp;arg12=instkeymanagement"
        Dim instName As String
        Dim logPrefix As String = ModName & ".CheckPausedKeyRotations(): "

        ShowMsg(logPrefix & "Checking for paused rotations")
        If Not siGlobs.DBConnected Then
            SignalError(logPrefix & "No database connection.  Failing this check.")
            Return 30
        End If

        ' Built once and reused for every institution; a single request object has its OrgId
        ' changed for each row.
        Dim keymanClient = New ValvoVex.DMZ.KeyManagementServiceClient.KeyManagementServiceClient(siGlobs.objDebug, New DefaultConfigurationProvider())

        Dim request As New GetKeyRotationStatusRequest()
        Dim rs As ADORecordset

        ' The recordset of institution IDs is walked to EOF, with one service call per row.
        rs = siGlobs.objEngine.orgEngine.InstListIDs()
        Dim instId
        Do Until rs.EOF
            instId = rs("ID").Value
            request.OrgId = instId
            Dim response = keymanClient.GetStatus(request)

            If response.State = KeyRotationState.Paused Then
                sbOrgs.Append("<org>")
                instName = siGlobs.objEngine.orgEngine.InstGetField(instId, "Name")
                Dim instNameTag As String = SILUtility.MakeTag("orgName", instName)
                sbOrgs.Append(instNameTag)

                ' Each link is the human base URL, then the institution ID, then the tab argument;
                ' sbOrgLink is cleared after each paused org so links do not run together.
                sbOrgLink.Append(humanBaseUrl & instId & keyRotationTabBase)
                Dim orgLink As String = SILUtility.MakeTag("orgLink", sbOrgLink)
                sbOrgs.Append(orgLink)
                sbOrgs.Append("</org>")
                sbOrgLink.Clear()
            End If
            rs.MoveNext()
        Loop

        ' No mail goes out when nothing is paused. No status file is kept, so paused rotations are
        ' reported again on every run.
        If Not String.IsNullOrEmpty(sbOrgs.ToString()) Then
            Dim timestamp As String = CStr(DateAndTime.Now)
            Dim strEmail As String = SILUtility.MakeTag("X", SILUtility.MakeTag("orgs", sbOrgs), SILUtility.MakeTag("timestamp", timestamp))
            strMessage = siGlobs.objUtility.XMerge(strEmail, "syscheckpausedrotation.xsl")

            If strMessage.Length > 0 Then
                Dim strMsgSubject As String = "ValvoVex Transfer Paused Key Rotation Alert"
                Dim strErrMsg As String = String.Empty
                Select Case siGlobs.objUtility.SendEmail("", RegEmailTo, New MailAddress(RegEmailFrom), strMsgSubject, strMessage, strMessage, False, "", "", "", "", strErrMsg, "", Nothing, Nothing, "")
                    Case 30 'Major problem - don't log here, but log later
                    Case 40
                        ShowMsg(logPrefix & "Sent Alert Email to: " & RegEmailTo)
                        returnValue = 40
                    Case Else 'minor problem, log here
                        SignalError(logPrefix & "SendEmail returned error: " & strErrMsg)
                        returnValue = 20
                End Select
            End If
        End If

        Return returnValue

    End Function

    ''' <summary>
    ''' The full registry text becomes the ProcessStartInfo file name, with no separate arguments.
    ''' </summary>
    Public Function RunProcessFromRegistry(ByVal regKey As String, ByRef processFilename As String) As Integer
        'Checks for a recovery process set up in the registry. If present, the process is run. It is possible for the registry
        'keys to not be present or set to "scrubbed-filename.dat" in the JET installer, in which case nothing is run.

        'Returns 0 (nothing run), 30 (the process failed or timed out), or 40 (the process ran)

        Dim sCmdLine As String
        Dim logPrefix As String = ModName & ".RunProcessFromRegistry(): "
        Dim returnValue As Integer = 40

        Dim DefaultMaxWaitMillis As Integer
        ' Timeout in milliseconds; 120000 (two minutes) when the registry has no value.
        DefaultMaxWaitMillis = RegUtility.GetSILRegIntValue("OnSysCheckWebServerRepairTimeout", 120000)

        'Look for the process in the registry
        sCmdLine = RegUtility.GetSILRegValueDef(regKey, String.Empty)

        If (String.IsNullOrEmpty(sCmdLine)) Then
            Return 0
        End If

        processFilename = siGlobs.objUtility.GetBaseFilename(sCmdLine)

        ' A value whose base file name equals this fixed name counts as not configured, and the
        ' caller sees "Undefined" as the process name.
        If (processFilename = "scrubbed-filename.dat") Then
            processFilename = "Undefined"
            Return 0
        End If

        'sCmdLine is not empty or scrubbed - run it
        Try
            'Start a new process and run it with "Window Style = Hidden"
            Dim startInfo As ProcessStartInfo
            Dim RepairProcess As Process
            startInfo = New ProcessStartInfo(sCmdLine)
            startInfo.WindowStyle = ProcessWindowStyle.Hidden
            RepairProcess = New Process()
            RepairProcess.StartInfo = startInfo
            RepairProcess.Start()

            ' Wait for the process to complete.
            If (Not RepairProcess.WaitForExit(DefaultMaxWaitMillis)) Then
                ' The exit code is never examined, so a process that finishes in time gives 40
                ' even if it reported an error; only a timeout or an exception gives 30.
                ShowMsg(logPrefix & "Error trying to run process: " & processFilename, LogLev.Info)
                Try
                    ShowMsg(logPrefix & "Killing PID " & RepairProcess.Id & " and its children", LogLev.Info)
                    ' Descendants are killed before the repair process itself, while their parent
                    ' link to it can still be found. The kill result is then replaced by 30
                    ' because a timeout counts as failure.
                    returnValue = killChildrenProcesses(CUInt(RepairProcess.Id))
                    RepairProcess.Kill()
                    returnValue = 30
                Catch ex As Exception
                    ShowMsg(logPrefix & "Error trying to run: " & processFilename & " error message: " & ex.Message, LogLev.Info)
                    returnValue = 30
                End Try
            End If
        Catch e As Exception
            ShowMsg(logPrefix & "Error trying to run: " & processFilename & " error message: " & e.Message, LogLev.Info)
            returnValue = 30
        End Try

        Return returnValue

    End Function

    ''' <summary>
    ''' Finds direct children through WMI by ParentProcessId and recurses into each one before
    ''' killing it, so the deepest processes go first. The current process is skipped so the checker
    ''' cannot kill itself. The first exception ends the loop and returns 30, leaving later children
    ''' untouched.
    ''' </summary>
    Public Function killChildrenProcesses(ByVal parentProcessId As UInteger) As Integer
        'Checks if the parent process has children; if it does, kills them
        Dim returnValue As Integer = 40
        Dim logPrefix As String = ModName & ".killChildrenProcesses(): "
        Dim currentProcess As Process
        Dim currentName As String = "undefined"
        Dim searcherChildrenProcesses = New System.Management.ManagementObjectSearcher("SELECT * FROM Win32_Process WHERE ParentProcessId=" & parentProcessId)
        Dim collectionChildrenProcesses As System.Management.ManagementObjectCollection = searcherChildrenProcesses.Get()
        ' A process with no children returns 40 without logging.
        If (collectionChildrenProcesses.Count > 0) Then
            ShowMsg(logPrefix & "Killing " & collectionChildrenProcesses.Count & " processes started by process with Id " & parentProcessId, LogLev.Info)
            Try
                For Each item As System.Management.ManagementObject In collectionChildrenProcesses
                    Dim childProcessId As Integer = Convert.ToInt32(item("ProcessId"))
                    If Not (childProcessId = Process.GetCurrentProcess().Id) Then
                        killChildrenProcesses(CUInt(childProcessId))
                        currentProcess = Process.GetProcessById(childProcessId)
                        currentName = currentProcess.ProcessName
                        ShowMsg(logPrefix & "Killing child process with name " & currentProcess.ProcessName & " with ID " & childProcessId, LogLev.Info)
                        currentProcess.Kill()
                    End If
                Next item
            Catch ex As Exception
                ShowMsg(logPrefix & "Error trying to kill child process with name " & currentName & "error message: " & ex.Message, LogLev.Info)
                returnValue = 30
            End Try
        End If
        Return returnValue
    End Function

    ''' <summary>
    ''' Lists institutions whose KeyRotationReminder date is today or earlier and mails them as one
    ''' reminder. The query excludes ID 0 and rows with no reminder, and the Using block disposes
    ''' the recordset before the mail is built.
    ''' </summary>
    Public Function CheckKeyRotationReminders() As Integer
        Dim returnValue As Integer = 40
        Dim strMessage As String = ""
        Dim sbOrgs As New Text.StringBuilder
        Dim sbOrgLink As New Text.StringBuilder
        Dim humanBaseUrl As String = RegUtility.GetSILRegValue("URLHuman") & "/human.aspx?&amp;arg06="
        Dim keyRotationTabBase As String = "&amp;arg12=instkeymanagement"
        Dim instName As String
        Dim logPrefix As String = ModName & ".CheckKeyRotationReminders(): "

        Const Caption As String = "Upcoming key rotation reminder"

        Const whereColumnName As String = "KeyRotationReminder"
        Dim KeyRotationReminderDate As Date
        Dim instId As Integer
        Dim rs As IRecordset
        Dim today As System.DateTime = Date.Today

        ShowMsg(logPrefix & "Checking for rotation reminders")
        If Not siGlobs.DBConnected Then
            SignalError(logPrefix & "No database connection.  Failing this check.")
            Return 30
        End If

        rs = New ValvoVex.DMZ.ClassLib.SQLBasicBuilder(siGlobs.objWrap, SqlTable.Institutions).AddColumnsToSelect(New String() {"ID"}).AddColumnsToSelect(New String() {"Name"}).AddColumnsToSelect(New String() {whereColumnName}).AddAndColumnNotEqualsToWhere(Of String)("ID", "0", False).AddAndToWhere("KeyRotationReminder IS NOT NULL").SelectQuery()
        Using rs

            Do Until rs.EOF
                KeyRotationReminderDate = rs(whereColumnName).Value
                ' Only the date parts are compared, so a reminder set for later today already
                ' counts, while one set for tomorrow waits.
                If KeyRotationReminderDate.Date <= today.Date Then

                    instId = rs("ID").Value
                    instName = rs("Name").Value
                    sbOrgs.Append("<org>")

                    Dim instNameTag As String = SILUtility.MakeTag("orgName", instName)
                    sbOrgs.Append(instNameTag)

                    sbOrgLink.Append(humanBaseUrl & instId & keyRotationTabBase)

                    Dim orgLink As String = SILUtility.MakeTag("orgLink", sbOrgLink)
                    sbOrgs.Append(orgLink)
                    sbOrgs.Append("</org>")
                    sbOrgLink.Clear()
                End If

                rs.MoveNext()
            Loop

        End Using

        ' Reminders are not marked as sent here, so an overdue one appears in each run's mail
        ' until its stored date changes.
        If Not String.IsNullOrEmpty(sbOrgs.ToString()) Then
            Dim timestamp As String = CStr(DateAndTime.Now)
            Dim strEmail As String = SILUtility.MakeTag("X", SILUtility.MakeTag("orgs", sbOrgs), SILUtility.MakeTag("timestamp", timestamp))
            strMessage = siGlobs.objUtility.XMerge(strEmail, "syscheckreminderrotation.xsl")

            If strMessage.Length > 0 Then
                Dim strMsgSubject As String = "ValvoVex Transfer " & Caption
                Dim strErrMsg As String = String.Empty
                Select Case siGlobs.objUtility.SendEmail("", RegEmailTo, New MailAddress(RegEmailFrom), strMsgSubject, strMessage, strMessage, False, "", "", "", "", strErrMsg, "", Nothing, Nothing, "")
                    Case 30 'Major problem - don't log here, but log later
                    Case 40
                        ShowMsg(String.Format("{0}Sent Alert Email to: {1}", logPrefix, RegEmailTo))
                        returnValue = 40
                    Case Else 'minor problem, log here
                        SignalError(logPrefix & "SendEmail returned error: " & strErrMsg)
                        returnValue = 20
                End Select
            End If
        End If

        Return returnValue

    End Function

    ''' <summary>
    ''' Sets the console to UTF-8, then builds a logger that writes to standard output and standard
    ''' error. Its level comes from DebugLevel only when that is above the Info value; otherwise it
    ''' is fixed at 30.
    ''' </summary>
    Public Sub InitLogger()

        SILUtility.SetConsoleToUTF8()

        Dim config As ValvoVex.DMZ.Crosscutting.Contracts.IConfigurationProvider = New DefaultConfigurationProvider()
        Dim debugLogSettings = config.GetConfiguration(Of DebugLogSettings)()

        Dim logger As New SimpleLogger(Console.Out, Console.Error, Nothing) With {.Level = If(debugLogSettings.DebugLevel > CInt(LogLev.Info), CInt(debugLogSettings.DebugLevel), 30)}
        logger.SetStandardPrefixes()

        _logger = logger

    End Sub

End Module
