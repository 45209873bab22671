' Runs as a console job that looks for orphaned or mismatched rows in the database and for
' disagreements between the database and the file store. It changes nothing itself; instead it
' produces repair scripts and a report. Main sets up the logger, the file-system abstraction and
' the database globals, removes old repair files, then calls the checks in a fixed sequence and
' folds their return levels together with WorseOf, where 40 means nothing was found and 20 marks a
' found inconsistency. Every finding goes through NewError, which logs the message and appends it,
' along with an optional SQL statement and an optional file command, to three shared
' StringBuilders. When the combined level ends at 20, those builders become ConsistencyCheck.SQL
' and ConsistencyCheck.CRS and the error text is emailed; a run with no findings appends to
' ConsistencyCheck.ok instead.
Imports ValvoVex.DMZ.Core
Imports ValvoVex.DMZ.Crosscutting.Contracts
Imports ValvoVex.DMZ.Crosscutting.Contracts.Settings
Imports ValvoVex.DMZ.Application.Contracts.FileSystem
Imports ValvoVex.DMZ.Application.Contracts.Infrastructure.Data
Imports ValvoVex.DMZ.ClassLib
Imports System.Text
Imports System.IO
Imports System.Net.Mail
Imports ValvoVex.DMZ.Core.FileSystem.Azure
Imports ValvoVex.DMZ.Core.FileSystem.Local

''' <summary>
''' All state lives in module-level fields shared by every check. Main must create the three
''' StringBuilders, siGlobs and FileSystem before any check runs, because NewError and the queries
''' use them directly.
''' </summary>
Module ConsistencyCheck

    ''' <summary>
    ''' Prefixes every log line and each check's FUNCNAME, so that messages read like
    ''' "ConsistencyCheck.ListUsers: ...", and the summary lines in Main start the same way.
    ''' </summary>
    Private Const ModName As String = "ConsistencyCheck"
    Private Const MAX_EMAIL_MSG_SIZE As Integer = 5242880 ' Maximum email message size; if exceeded, will suppress errors in email and instruct user to refer to the log.

    ''' <summary>
    ''' Assigned only by InitLogger. ShowMsg, SignalError and both file-system factories in InitArgs
    ''' use it, so InitLogger has to run before anything that logs.
    ''' </summary>
    Private _logger As IApplicationLogger

    ''' <summary>
    ''' Holds the database wrapper (objWrap) and the utility object (objUtility) used by every check
    ''' for reads and for WorseOf. It is created and initialised in Main, after the logger exists.
    ''' </summary>
    Private siGlobs As SILGlobals

    ''' <summary>
    ''' Fallback sender used by GetRegistrysettings when the registry value for the automation
    ''' sender comes back empty.
    ''' </summary>
    Private Const FROMADDRESS As String = "noreply@mailhost.example"
    ''' <summary>
    ''' Sender address for the error email. It is filled by GetRegistrysettings and turned into a
    ''' MailAddress only in Main's error branch.
    ''' </summary>
    Private RegFromAddress As String

    ''' <summary>
    ''' Base directory that ListFiles joins with the institution, folder and file IDs to test with
    ''' System.IO whether a file is present before adding a delete command. GetRegistrysettings sets
    ''' it.
    ''' </summary>
    Private RootDir As String

    ''' <summary>
    ''' Scratch message reused across checks and in Main. Its value at the moment SignalSuccess is
    ''' called is what ends up in ConsistencyCheck.ok.
    ''' </summary>
    Private MyMsg As String
    ''' <summary>
    ''' Count of findings, kept as a string. NewError adds one per call and Main prints it in the
    ''' "found N errors" line.
    ''' </summary>
    Private TotalErrors As String
    ''' <summary>
    ''' Recipient of the error email, read from the registry value EmailAddrForErrors only when
    ''' errors were found.
    ''' </summary>
    Private EmailAddress As String
    ''' <summary>
    ''' Combined level for the whole run. It starts at 40, each check's result is folded in, and it
    ''' is then reused to hold the SendEmail result.
    ''' </summary>
    Private errcode As Integer
    ''' <summary>
    ''' Scratch for the repair SQL of the current finding. Each check assigns it just before calling
    ''' NewError, so its value between calls has no meaning.
    ''' </summary>
    Private MyErrorSQL As String
    ''' <summary>
    ''' Scratch for the file command of the current finding. ListFiles clears it at the start of
    ''' each row so a command built for an earlier file is not attached to a later one.
    ''' </summary>
    Private MyErrorBAT As String
    ''' <summary>
    ''' One line per finding, in the order the checks ran. This text becomes the body of the error
    ''' email, unless it is longer than MAX_EMAIL_MSG_SIZE characters.
    ''' </summary>
    Private ErrorsText As StringBuilder
    ''' <summary>
    ''' Repair SQL collected from the findings, one statement or statement group per line.
    ''' WriteRepairFiles appends it to ConsistencyCheck.SQL.
    ''' </summary>
    Private ErrorsSQL As StringBuilder
    ''' <summary>
    ''' File commands (del, mkdir, rmdir, move) collected from the findings. WriteRepairFiles
    ''' appends them to ConsistencyCheck.CRS.
    ''' </summary>
    Private ErrorsBAT As StringBuilder

    ''' <summary>
    ''' File-store abstraction chosen by InitArgs, either local or blob-backed. The two
    ''' ListFilesystem checks and CheckFilesOnFilesystem list and probe paths through it.
    ''' </summary>
    Private FileSystem As IFileSystem

    ''' <summary>
    ''' Grace period in minutes. ListFiles excludes rows whose UploadStamp is newer than this, and
    ''' FileIsNew excludes disk files created or modified within it, so that uploads still in
    ''' progress are not reported.
    ''' </summary>
    Private Const FILE_NEWTIME As Integer = 60

    Private ignoreDict As New SILDictionary(Of String, String)(String.Empty)

    ''' <summary>
    ''' Set by InitArgs from the blob-storage settings. It chooses the file-system factory, and
    ''' GetRegistrysettings reads it to switch RootDir, so InitArgs must run first.
    ''' </summary>
    Private IsAzureBlob As Object = False

    ''' <summary>
    ''' Thin wrapper so every check logs through the same logger. The default level is Info.
    ''' </summary>
    Sub ShowMsg(message As String, Optional logLevel As LogLev = LogLev.Info)
        _logger.LogMessage(logLevel, message)
    End Sub

    ''' <summary>
    ''' Central reporting point for all checks. The message is always logged at Warning and added to
    ''' ErrorsText, while an empty sqlCommand or windowsCommand adds nothing to its file. The checks
    ''' rely on this to report several problems on one row but emit its repair statement once.
    ''' Example: a row with three findings where only the first passes SQL yields three text lines,
    ''' one SQL line and TotalErrors up by three.
    ''' </summary>
    Public Sub NewError(errorMessage As String, sqlCommand As String, Optional windowsCommand As String = "")
        ShowMsg(errorMessage, LogLev.Warning)
        ErrorsText.Append(errorMessage & vbCrLf)
        If sqlCommand <> "" Then
            ErrorsSQL.Append(sqlCommand & vbCrLf)
        End If
        If windowsCommand <> "" Then
            ErrorsBAT.Append(windowsCommand & vbCrLf)
        End If
        ' TotalErrors is stored as a string, so it goes through a Double and back, e.g. "4"
        ' becomes 4.0, then 5, then "5".
        TotalErrors = CStr(CDbl(TotalErrors) + 1)
    End Sub

    ''' <summary>
    ''' Finds institutions whose SchemeID matches no scheme and proposes pointing them at the
    ''' default scheme. It returns 40 when nothing is found, 20 when at least one row is reported,
    ''' and 20 when the query itself fails.
    ''' </summary>
    Public Function ListInstitutions() As Integer
        Const FUNCNAME As String = ModName & ".ListInstitutions"
        Dim MyRecordset As ADORecordset = Nothing
        Dim errorcode As Integer
        Dim CheckCode As String
        Dim MyQuery As String
        Dim InstID As String
        Dim InstName As String
        Dim SchemeID As String

        errorcode = 40
        ShowMsg(FUNCNAME, LogLev.Info)

        ' The LEFT JOIN leaves the schemes columns NULL when no scheme has the institution's
        ' SchemeID. The WHERE therefore returns only institutions whose scheme is missing or whose
        ' scheme Name is NULL, and valid institutions are never read.
        MyQuery = "SELECT institutions.ID,institutions.Name,institutions.SchemeID,schemes.Name AS SchemeName FROM institutions LEFT JOIN schemes ON institutions.SchemeID=schemes.ID WHERE schemes.Name IS NULL"

        ' On a failed read the check stops at once. The query text is recorded as a finding with
        ' no repair SQL, and 20 is returned, so Main folds it in at the same level as a found
        ' inconsistency.
        If Not siGlobs.objWrap.DoReadQuery(MyQuery, MyRecordset, True, True) Then
            NewError($"{FUNCNAME}: ReadQuery Error: {MyQuery}", "")
            Return 20
        End If

        Dim NumRecords As Integer = 0
        While MyRecordset.EOF = False
            Dim SchemeName As Object

            InstID = MyRecordset.Fields("ID").Value
            InstName = MyRecordset.Fields("Name").Value
            SchemeID = MyRecordset.Fields("SchemeID").Value
            SchemeName = MyRecordset.Fields("SchemeName").Value
            ' MakeNonNull turns the joined scheme name into a string. An empty result is treated
            ' as "no matching scheme", so every row the filtered query returns normally ends up in
            ' the error branch.
            CheckCode = SILDBWrap.MakeNonNull(SchemeName)
            If CheckCode = "" Then
                Dim MyErrorText As String
                MyErrorText = $"{FUNCNAME}: {InstID} SchemeID ({SchemeID}) is invalid."
                ' The default scheme's Id is looked up again for each reported row. Example:
                ' institution 7 with missing SchemeID 3 and default scheme 1 produces "UPDATE
                ' Institutions SET SchemeID=1 WHERE ID=7;".
                MyErrorSQL = $"UPDATE Institutions SET SchemeID={SILOrganization.GetDefaultScheme.Id} WHERE ID={InstID};"
                NewError(MyErrorText, MyErrorSQL)
                ' Starting from 40, one finding brings the level to 20; later findings fold in the
                ' same value and leave it unchanged.
                errorcode = siGlobs.objUtility.WorseOf(errorcode, 20)
            End If

            MyRecordset.MoveNext()
            ' The count covers only the rows returned by the filtered query, i.e. suspects, not
            ' the whole table. This holds for the "records checked" line of every database check
            ' in this module.
            NumRecords = NumRecords + 1
        End While
        ShowMsg($"{FUNCNAME}: {NumRecords} records checked.", LogLev.Info)
        MyRecordset = Nothing
        ListInstitutions = errorcode
    End Function

    ''' <summary>
    ''' Reports host permits whose InstID has no institutions row and proposes deleting them, with
    ''' the same 40/20 return convention as the other checks.
    ''' </summary>
    Public Function ListHostPermits() As Integer
        Const FUNCNAME As String = ModName & ".ListHostPermits"
        Dim MyRecordset As ADORecordset = Nothing
        Dim errorcode As Integer
        Dim CheckCode As String
        Dim MyQuery As String
        Dim ID As String
        Dim InstID As String
        Dim Host As String
        Dim Comment As String
        Dim NumRecords As Long = 0

        errorcode = 40
        ShowMsg(FUNCNAME, LogLev.Info)
        ' Permits whose InstID is 10 are excluded by the query. Any other permit is returned only
        ' if the LEFT JOIN finds no institution with its InstID.
        MyQuery = "SELECT hostpermits.ID,hostpermits.InstID,hostpermits.Host,hostpermits.Comment,institutions.ID AS InstInstID FROM hostpermits LEFT JOIN institutions ON hostpermits.InstID=institutions.ID WHERE hostpermits.InstID != 10 AND institutions.ID IS NULL"

        If Not siGlobs.objWrap.DoReadQuery(MyQuery, MyRecordset, True, True) Then
            NewError($"{FUNCNAME}: ReadQuery Error: {MyQuery}", "")
            Return 20
        End If

        While MyRecordset.EOF = False
            Dim InstInstID As Object

            ID = MyRecordset.Fields("ID").Value
            InstID = MyRecordset.Fields("InstID").Value
            Host = MyRecordset.Fields("Host").Value
            Comment = MyRecordset.Fields("Comment").Value
            InstInstID = MyRecordset.Fields("InstInstID").Value
            CheckCode = SILDBWrap.MakeNonNull(InstInstID)
            If CheckCode = "" Then
                Dim MyErrorText As String
                MyErrorText = $"{FUNCNAME}: {ID} ({Host}/{Comment}) InstID ({InstID}) is invalid."
                ' The ID is concatenated without quotes. Example: permit 55 produces "DELETE FROM
                ' HostPermits WHERE ID=55;".
                MyErrorSQL = "DELETE FROM HostPermits WHERE ID=" & ID & ";"
                NewError(MyErrorText, MyErrorSQL)
                errorcode = siGlobs.objUtility.WorseOf(errorcode, 20)
            End If

            MyRecordset.MoveNext()
            NumRecords = NumRecords + 1
        End While
        ShowMsg($"{FUNCNAME}: {NumRecords} records checked.", LogLev.Info)
        MyRecordset = Nothing
        ListHostPermits = errorcode
    End Function

    ''' <summary>
    ''' Checks certificate rows for a missing institution, and, for certificates with an owner, a
    ''' missing, deleted or differently-placed owner. It proposes one DELETE per certificate.
    ''' </summary>
    Public Function ListCerts() As Integer
        Const FUNCNAME As String = ModName & ".ListCerts"
        Dim MyRecordset As ADORecordset = Nothing
        Dim errorcode As Integer
        Dim MyQuery As String
        Dim ID, Username, InstID, CertType, DataType, CertData, TimeStamp As String
        Dim InstInstID, UserInstID, UserDeleted As String

        errorcode = 40
        ShowMsg(FUNCNAME, LogLev.Info)
        ' Returns certificates whose institution is missing, plus CertType '1' certificates whose
        ' Username has no Users row or whose user has Deleted='1'. The owner-institution
        ' comparison below therefore runs only on rows one of these conditions already selected.
        MyQuery = "SELECT CertInfo.ID,CertInfo.Username,CertInfo.InstID,CertInfo.CertType,CertInfo.DataType,CertInfo.CertData,CertInfo.Timestamp,Institutions.ID AS InstInstID,Users.InstID AS UserInstID,Users.Deleted AS UserDeleted FROM CertInfo LEFT JOIN Institutions ON CertInfo.InstID=Institutions.ID LEFT JOIN Users ON CertInfo.Username=Users.Username WHERE (Institutions.ID IS NULL OR " &
            "(CertType='1' AND Users.InstID IS NULL) OR " &
            "(CertType='1' AND Users.Deleted='1'));"

        If Not siGlobs.objWrap.DoReadQuery(MyQuery, MyRecordset, False, True) Then
            NewError($"{FUNCNAME}: ReadQuery Error: {MyQuery}", "")
            Return 20
        End If

        ' The counter is a string. The "+= 1" below is done numerically and stored back as text,
        ' so "0" becomes "1", then "2".
        Dim NumRecords As String = CStr(0)
        While MyRecordset.EOF = False
            ' Skip becomes True once a finding for this row has carried the DELETE. Later findings
            ' for the same certificate pass an empty SQL string, so ConsistencyCheck.SQL gets at
            ' most one DELETE per certificate.
            Dim Skip As Boolean = False

            ID = SILDBWrap.MakeNonNull(MyRecordset.Fields("ID").Value)
            Username = SILDBWrap.MakeNonNull(MyRecordset.Fields("Username").Value)
            InstID = SILDBWrap.MakeNonNull(MyRecordset.Fields("InstID").Value)
            CertType = SILDBWrap.MakeNonNull(MyRecordset.Fields("CertType").Value)
            DataType = SILDBWrap.MakeNonNull(MyRecordset.Fields("DataType").Value)
            CertData = SILDBWrap.MakeNonNull(MyRecordset.Fields("CertData").Value)
            TimeStamp = SILDBWrap.MakeNonNull(MyRecordset.Fields("Timestamp").Value)
            InstInstID = SILDBWrap.MakeNonNull(MyRecordset.Fields("InstInstID").Value)
            UserInstID = SILDBWrap.MakeNonNull(MyRecordset.Fields("UserInstID").Value)
            UserDeleted = SILDBWrap.MakeNonNull(MyRecordset.Fields("UserDeleted").Value)

            ' An empty joined Institutions.ID means the certificate's InstID points at no
            ' institution. This is the first check, so it always carries the DELETE when it fires.
            If InstInstID = "" Then
                Dim MyErrorText As String
                MyErrorText = $"{FUNCNAME}: {ID} (CertType={CertType} ; DataType={DataType} ; Data='{CertData}') InstID ({InstID}) is invalid."
                MyErrorSQL = "DELETE FROM CertInfo WHERE ID='" & ID & "';"
                NewError(MyErrorText, MyErrorSQL)
                errorcode = siGlobs.objUtility.WorseOf(errorcode, 20)
                Skip = True
            End If

            ' Owner checks run only for certificates that name a user. A certificate with an empty
            ' Username can only be reported for its institution.
            If Username <> "" Then
                Dim MyErrorText As String
                ' An owner counts as invalid when no Users row matched (UserInstID is empty) or
                ' the matched user is flagged Deleted='1'.
                If UserInstID = "" Or UserDeleted = "1" Then
                    MyErrorText = $"{FUNCNAME}: {ID} (CertType={CertType} ; DataType={DataType} ; Data='{CertData}') Owner ({Username}) is invalid."
                    If Skip Then
                        NewError(MyErrorText, "")
                    Else
                        NewError(MyErrorText, "DELETE FROM CertInfo WHERE ID='" & ID & "';")
                        Skip = True
                    End If
                    errorcode = siGlobs.objUtility.WorseOf(errorcode, 20)
                End If
                ' Compares the certificate's InstID with its owner's InstID, but only when no
                ' earlier finding already slated the row for deletion. Example: cert InstID "3",
                ' owner InstID "5" → reported with a DELETE.
                If Not Skip AndAlso InstID <> UserInstID Then
                    MyErrorText = $"{FUNCNAME}: {ID} (CertType={CertType} ; DataType={DataType} ; Data='{CertData}') " &
                            $"{Username} InstID {UserInstID} doesn't match Cert {ID} InstID {InstID}"
                    MyErrorSQL = "DELETE FROM CertInfo WHERE ID='" & ID & "';"
                    If Skip Then
                        NewError(MyErrorText, "")
                    Else
                        NewError(MyErrorText, MyErrorSQL)
                        Skip = True
                    End If
                    errorcode = siGlobs.objUtility.WorseOf(errorcode, 20)
                End If
            End If

            MyRecordset.MoveNext()
            NumRecords += 1
        End While

        ShowMsg($"{FUNCNAME} {NumRecords} records checked.", LogLev.Info)
        MyRecordset = Nothing
        ListCerts = errorcode
    End Function

    ''' <summary>
    ''' Checks folders for a missing institution or owner, parent or link-target problems,
    ''' folder-type compatibility with the parent, and consistency of the ParentInheritRights
    ''' pointer. It proposes DELETE or UPDATE statements, at most one per folder from the structural
    ''' checks.
    ''' </summary>
    Public Function ListFolders() As Integer
        Const FUNCNAME As String = ModName & ".ListFolders"
        Dim MyRecordset As ADORecordset = Nothing
        Dim errorcode As Integer
        Dim MyQuery As String
        Dim ID, InstID, Name, Owner, FolderType, ParentID, LinkID, ParentInheritRights As String
        Dim InstInstID, UserInstID, ParentInstID, ParentParentInheritRights, TargetInstID, InheritInstID As String
        Dim ParentFolderType, TargetFolderType As String

        errorcode = 40
        ShowMsg(FUNCNAME, LogLev.Info)
        ' Pulls each folder with its institution, owner, parent, link target and inherit-rights
        ' target through self-joins. A row is returned if any rule might fail, including every
        ' folder whose owner resolves but whose type is not 25, so that the owner-institution
        ' comparison can run. The last two conditions select rows where the inherit pointer
        ' disagrees with the parent's pointer, or with the parent's ID when the parent does not
        ' inherit.
        MyQuery = "SELECT Folders.ID,Folders.InstID,Folders.Name,Folders.Owner,Folders.FolderType,Folders.ParentID,Folders.LinkID,Folders.ParentInheritRights,Institutions.ID AS InstInstID,Users.InstID AS UserInstID,ParentFolders.InstID AS ParentInstID,ParentFolders.FolderType AS ParentFolderType,ParentFolders.ParentInheritRights AS ParentParentInheritRights,TargetFolders.InstID AS TargetInstID,TargetFolders.FolderType AS TargetFolderType,InheritFolders.InstID AS InheritInstID FROM Folders " &
            "LEFT JOIN Institutions ON Folders.InstID=Institutions.ID LEFT JOIN Users ON Folders.Owner=Users.Username LEFT JOIN Folders AS ParentFolders ON Folders.ParentID=ParentFolders.ID LEFT JOIN Folders AS TargetFolders ON Folders.LinkID=TargetFolders.ID LEFT JOIN Folders AS InheritFolders ON Folders.ParentInheritRights =InheritFolders.ID WHERE (Institutions.ID IS NULL OR (Users.InstID IS NULL AND Folders.FolderType=25) OR (NOT Users.InstID IS NULL AND NOT Folders.FolderType=25) OR (ParentFolders.InstID IS NULL AND Folders.ParentID > 0) OR (TargetFolders.InstID IS NULL AND Folders.FolderType=1) OR (InheritFolders.InstID IS NULL AND Folders.ParentInheritRights > 0) OR (Folders.ParentInheritRights != '0' AND ParentFolders.ParentInheritRights = '0' AND Folders.ParentInheritRights != Folders.ParentID) OR " &
               "(Folders.ParentInheritRights != '0' AND ParentFolders.ParentInheritRights != '0' AND Folders.ParentInheritRights != ParentFolders.ParentInheritRights));"

        If Not siGlobs.objWrap.DoReadQuery(MyQuery, MyRecordset, False, True) Then
            NewError($"{FUNCNAME}: ReadQuery Error: {MyQuery}", "")
            Return 20
        End If

        ' Maps a folder ID to the ParentInheritRights value this run's SQL will assign to it. When
        ' a child's row comes later in the same recordset than its parent's, the child is compared
        ' against the parent's planned value rather than the stale database value.
        Dim ReplaceParentInheritRights As New Dictionary(Of String, String)
        Dim NumRecords As String = CStr(0)
        While MyRecordset.EOF = False
            ' Skip marks that a DELETE or owner UPDATE for this folder has already been emitted.
            ' Later structural findings then log text only. The inherit-rights UPDATE is still
            ' emitted when Skip is False, and it does not set Skip itself.
            Dim Skip As Boolean = False

            ID = SILDBWrap.MakeNonNull(MyRecordset.Fields("ID").Value)
            InstID = SILDBWrap.MakeNonNull(MyRecordset.Fields("InstID").Value)
            Name = SILDBWrap.MakeNonNull(MyRecordset.Fields("Name").Value)
            Owner = SILDBWrap.MakeNonNull(MyRecordset.Fields("Owner").Value)
            FolderType = SILDBWrap.MakeNonNull(MyRecordset.Fields("FolderType").Value)
            ParentID = SILDBWrap.MakeNonNull(MyRecordset.Fields("ParentID").Value)
            LinkID = SILDBWrap.MakeNonNull(MyRecordset.Fields("LinkID").Value)
            ParentInheritRights = SILDBWrap.MakeNonNull(MyRecordset.Fields("ParentInheritRights").Value)
            InstInstID = SILDBWrap.MakeNonNull(MyRecordset.Fields("InstInstID").Value)
            UserInstID = SILDBWrap.MakeNonNull(MyRecordset.Fields("UserInstID").Value)
            ParentInstID = SILDBWrap.MakeNonNull(MyRecordset.Fields("ParentInstID").Value)
            ParentFolderType = SILDBWrap.MakeNonNull(MyRecordset.Fields("ParentFolderType").Value)
            ParentParentInheritRights = SILDBWrap.MakeNonNull(MyRecordset.Fields("ParentParentInheritRights").Value)
            TargetInstID = SILDBWrap.MakeNonNull(MyRecordset.Fields("TargetInstID").Value)
            TargetFolderType = SILDBWrap.MakeNonNull(MyRecordset.Fields("TargetFolderType").Value)
            InheritInstID = SILDBWrap.MakeNonNull(MyRecordset.Fields("InheritInstID").Value)

            ' A folder in a nonexistent institution is deleted outright. As the first check, it
            ' always carries the SQL.
            If InstInstID = "" Then
                Dim MyErrorText As String
                MyErrorText = $"{FUNCNAME}: {ID} ({Name}) InstID ({InstID}) is invalid."
                MyErrorSQL = "DELETE FROM Folders WHERE ID=" & ID & ";"
                NewError(MyErrorText, MyErrorSQL)
                errorcode = siGlobs.objUtility.WorseOf(errorcode, 20)
                Skip = True
            End If

            If Owner <> "" Then
                Dim MyErrorText As String
                ' An owner name that matches no Users row.
                If UserInstID = "" Then
                    MyErrorText = $"{FUNCNAME}: {ID} ({Name}) Owner ({Owner}) is invalid."
                    ' Type 25 folders are deleted when their owner is missing. Any other type just
                    ' has Owner cleared. Example: folder 40 of type 3 → "UPDATE Folders SET
                    ' Owner='' WHERE ID=40;".
                    If CDbl(FolderType) = 25 Then
                        MyErrorSQL = "DELETE FROM Folders WHERE ID=" & ID & ";"
                    Else
                        MyErrorSQL = "UPDATE Folders SET Owner='' WHERE ID=" & ID & ";"
                    End If
                    If Skip Then
                        NewError(MyErrorText, "")
                    Else
                        NewError(MyErrorText, MyErrorSQL)
                        Skip = True
                    End If
                    errorcode = siGlobs.objUtility.WorseOf(errorcode, 20)
                End If
                ' The owner must belong to the folder's institution. This runs only if nothing
                ' earlier claimed the row, and a mismatch deletes the folder.
                If Not Skip AndAlso InstID <> UserInstID Then
                    MyErrorText = $"{FUNCNAME}: {ID} ({Name}) " &
                        $"{Owner} InstID {UserInstID} doesn't match Folder {ID} InstID {InstID}."
                    MyErrorSQL = "DELETE FROM Folders WHERE ID=" & ID & ";"
                    If Skip Then
                        NewError(MyErrorText, "")
                    Else
                        NewError(MyErrorText, MyErrorSQL)
                        Skip = True
                    End If
                    errorcode = siGlobs.objUtility.WorseOf(errorcode, 20)
                End If
            End If

            ' A ParentID of 0 means a top-level folder, so none of the parent checks apply.
            If CDbl(ParentID) <> 0 Then
                Dim MyErrorText As String
                ' ParentInstID is empty when the parent folder row does not exist, and the folder
                ' is then proposed for deletion.
                If ParentInstID = "" Then
                    MyErrorText = $"{FUNCNAME}: {ID} ParentID {ParentID} is invalid."
                    MyErrorSQL = "DELETE FROM Folders WHERE ID=" & ID & ";"
                    If Skip Then
                        NewError(MyErrorText, "")
                    Else
                        NewError(MyErrorText, MyErrorSQL)
                        Skip = True
                    End If
                    errorcode = siGlobs.objUtility.WorseOf(errorcode, 20)
                End If
                ' A child must sit in the same institution as its parent. When the parent is
                ' missing, the earlier branch has already set Skip, so this one stays silent.
                If Not Skip AndAlso ParentInstID <> InstID Then
                    MyErrorText = $"{FUNCNAME}: {ID} InstID {InstID} doesn't match Parent InstID {ParentInstID}."
                    MyErrorSQL = "DELETE FROM Folders WHERE ID=" & ID & ";"
                    If Skip Then
                        NewError(MyErrorText, "")
                    Else
                        NewError(MyErrorText, MyErrorSQL)
                        Skip = True
                    End If
                    errorcode = siGlobs.objUtility.WorseOf(errorcode, 20)
                End If
                ' A child whose type differs from its parent's is accepted only for these
                ' parent→child pairs: 4→1, 99→4/110/119/128/1, 110→10, 119→19 and 128→28. Any
                ' other differing pair is reported, e.g. parent 110 with child 19. Same-type
                ' children always pass.
                If ParentFolderType <> FolderType Then
                    If Not ((ParentFolderType = "4") And (FolderType = "1")) Then
                        If Not ((ParentFolderType = "99") And ListUtility.InList(FolderType, "4", "110", "119", "128", "1")) Then
                            If Not ((ParentFolderType = "110") And (FolderType = "10")) Then
                                If Not ((ParentFolderType = "119") And (FolderType = "19")) Then
                                    If Not ((ParentFolderType = "128") And (FolderType = "28")) Then
                                        MyErrorText = $"{FUNCNAME}: {ID} Invalid FolderType {FolderType} for Parent FolderType {ParentFolderType}."
                                        MyErrorSQL = "DELETE FROM Folders WHERE ID=" & ID & ";"
                                        If Skip Then
                                            NewError(MyErrorText, "")
                                        Else
                                            NewError(MyErrorText, MyErrorSQL)
                                            Skip = True
                                        End If
                                        errorcode = siGlobs.objUtility.WorseOf(errorcode, 20)
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            ' Type 1 folders refer to another folder through LinkID. The target must exist, be in
            ' the same institution, and not be of type 1, 25 or 22.
            If CDbl(FolderType) = 1 Then
                Dim MyErrorText As String
                If TargetInstID = "" Then
                    MyErrorText = $"{FUNCNAME}: {ID} TargetID {LinkID} is invalid."
                    MyErrorSQL = "DELETE FROM folders WHERE ID=" & ID & ";"
                    If Skip Then
                        NewError(MyErrorText, "")
                    Else
                        NewError(MyErrorText, MyErrorSQL)
                        Skip = True
                    End If
                    errorcode = siGlobs.objUtility.WorseOf(errorcode, 20)
                ElseIf TargetInstID <> InstID Then
                    MyErrorText = $"{FUNCNAME}: {ID} InstID {InstID} doesn't match Target InstID {TargetInstID}."
                    MyErrorSQL = "DELETE FROM folders WHERE ID=" & ID & ";"
                    If Skip Then
                        NewError(MyErrorText, "")
                    Else
                        NewError(MyErrorText, MyErrorSQL)
                        Skip = True
                    End If
                    errorcode = siGlobs.objUtility.WorseOf(errorcode, 20)
                End If
                ' This runs even after a missing-target finding. In that case TargetFolderType is
                ' empty, so it is not in the list and nothing extra is reported.
                If ListUtility.InList(TargetFolderType, "1", "25", "22") Then
                    MyErrorText = $"{FUNCNAME}: {ID} Invalid Target FolderType {TargetFolderType}."
                    MyErrorSQL = "DELETE FROM folders WHERE ID=" & ID & ";"
                    If Skip Then
                        NewError(MyErrorText, "")
                    Else
                        NewError(MyErrorText, MyErrorSQL)
                        Skip = True
                    End If
                    errorcode = siGlobs.objUtility.WorseOf(errorcode, 20)
                End If
            End If

            ' A nonzero ParentInheritRights is a folder ID whose rights this folder inherits. Zero
            ' means the folder has its own rights.
            If CDbl(ParentInheritRights) <> 0 Then
                Dim MyErrorText As String
                ' The pointed-to folder must exist and be in the same institution. Otherwise the
                ' pointer is replaced by a value derived from the parent instead of the folder
                ' being deleted.
                If InheritInstID = "" OrElse InheritInstID <> InstID Then
                    MyErrorText = $"{FUNCNAME}: {ID} ParentInheritRights {ParentInheritRights} is invalid."
                    If Skip Then
                        NewError(MyErrorText, "")
                    Else
                        ' The replacement is the parent's own pointer when the parent inherits,
                        ' otherwise the parent's ID. Example: folder 50, parent 12 whose pointer
                        ' is "0" → NewPIR "12"; if the parent's pointer were "7" → NewPIR "7".
                        Dim NewPIR As String = CStr(IIf(ParentParentInheritRights = "" OrElse CDbl(ParentParentInheritRights) = 0, ParentID, ParentParentInheritRights))
                        ' Recording the planned value lets children of this folder, if they come
                        ' later in the recordset, be compared against it at the substitution
                        ' below.
                        ReplaceParentInheritRights.Add(ID, NewPIR)
                        MyErrorSQL = String.Format("UPDATE Folders SET ParentInheritRights='{0}' WHERE ID='{1}';", NewPIR, ID)
                        NewError(MyErrorText, MyErrorSQL)
                    End If
                    errorcode = siGlobs.objUtility.WorseOf(errorcode, 20)
                    ' Resets only the local copy. No later check in this iteration reads it.
                    ParentInheritRights = CStr(0)
                Else
                    ' If the parent's pointer is already scheduled to change in this run, that
                    ' planned value replaces the database value read through the join.
                    If ReplaceParentInheritRights.ContainsKey(ParentID) Then
                        ParentParentInheritRights = ReplaceParentInheritRights(ParentID)
                    End If
                    ' When the parent does not inherit, the child must point directly at the
                    ' parent. Example: folder 50, parent 12, pointer "9" → "UPDATE Folders SET
                    ' ParentInheritRights='12' WHERE ID='50';".
                    If ParentParentInheritRights = "0" Then
                        If ParentInheritRights <> ParentID Then
                            MyErrorText = $"{FUNCNAME}: {ID} ({Name}) ParentInheritRights {ParentInheritRights} is not ParentID {ParentID}."
                            If Skip Then
                                NewError(MyErrorText, "")
                            Else
                                ReplaceParentInheritRights.Add(ID, ParentID)
                                MyErrorSQL = String.Format("UPDATE Folders SET ParentInheritRights='{0}' WHERE ID='{1}';", ParentID, ID)
                                NewError(MyErrorText, MyErrorSQL)
                            End If
                            errorcode = siGlobs.objUtility.WorseOf(errorcode, 20)
                        End If
                    Else
                        ' When the parent inherits, the child must share the parent's pointer, so
                        ' the whole chain points at the same top folder. Example: parent pointer
                        ' 8, child pointer 12 → the child is set to 8.
                        If ParentInheritRights <> ParentParentInheritRights Then
                            MyErrorText = $"{FUNCNAME}: {ID} ({Name}) ParentInheritRights {ParentInheritRights} is not ParentParentinheritRights {ParentParentInheritRights}."
                            If Skip Then
                                NewError(MyErrorText, "")
                            Else
                                ReplaceParentInheritRights.Add(ID, ParentParentInheritRights)
                                MyErrorSQL = String.Format("UPDATE Folders SET ParentInheritRights='{0}' WHERE ID='{1}';", ParentParentInheritRights, ID)
                                NewError(MyErrorText, MyErrorSQL)
                            End If
                            errorcode = siGlobs.objUtility.WorseOf(errorcode, 20)
                        End If
                    End If
                End If
            End If

            MyRecordset.MoveNext()
            NumRecords += 1
        End While

        ShowMsg($"{FUNCNAME}: {NumRecords} records checked.", LogLev.Info)
        MyRecordset = Nothing
        ListFolders = errorcode
    End Function

    ''' <summary>
    ''' Reports users whose InstID matches no institution and proposes deleting them by Username.
    ''' </summary>
    Public Function ListUsers() As Integer
        Const FUNCNAME As String = ModName & ".ListUsers"
        Dim MyRecordset As ADORecordset = Nothing
        Dim errorcode As Integer
        Dim MyQuery As String
        Dim Username, Realname, InstID As String
        Dim InstInstID As String
        Dim NumRecords As Long = 0

        errorcode = 40
        ShowMsg(FUNCNAME, LogLev.Info)
        MyQuery = "SELECT Users.Username,Users.Realname,Users.InstID,Institutions.ID AS InstInstID FROM Users LEFT JOIN Institutions ON Users.InstID=Institutions.ID WHERE (Institutions.ID IS NULL);"

        If Not siGlobs.objWrap.DoReadQuery(MyQuery, MyRecordset, False, True) Then
            NewError($"{FUNCNAME}: ReadQuery Error: {MyQuery}", "")
            Return 20
        End If

        While MyRecordset.EOF = False
            Username = SILDBWrap.MakeNonNull(MyRecordset.Fields("Username").Value)
            Realname = SILDBWrap.MakeNonNull(MyRecordset.Fields("Realname").Value)
            InstID = SILDBWrap.MakeNonNull(MyRecordset.Fields("InstID").Value)
            InstInstID = SILDBWrap.MakeNonNull(MyRecordset.Fields("InstInstID").Value)

            If InstInstID = "" Then
                Dim MyErrorText As String
                MyErrorText = $"{FUNCNAME}: {Realname} ({Username}) InstID ({InstID}) is invalid."
                ' Single quotes in the username are doubled for the SQL literal. Example: a'b
                ' becomes 'a''b'.
                MyErrorSQL = "DELETE FROM Users WHERE Username='" & Username.Replace("'", "''") & "';"
                NewError(MyErrorText, MyErrorSQL)
                errorcode = siGlobs.objUtility.WorseOf(errorcode, 20)
            End If

            MyRecordset.MoveNext()
            NumRecords = NumRecords + 1
        End While
        ShowMsg($"{FUNCNAME}: {NumRecords} records checked.", LogLev.Info)
        MyRecordset = Nothing
        ListUsers = errorcode
    End Function

    ''' <summary>
    ''' Reports groups whose InstID matches no institution and proposes deleting them by ID.
    ''' </summary>
    Public Function ListGroups() As Integer
        Const FUNCNAME As String = ModName & ".ListGroups"
        Dim MyRecordset As ADORecordset = Nothing
        Dim errorcode As Integer
        Dim CheckCode As String
        Dim MyQuery As String
        Dim ID, InstID, Name As String
        Dim InstInstID As Object
        Dim NumRecords As Long = 0

        errorcode = 40
        ShowMsg(FUNCNAME, LogLev.Info)
        ' The table name is passed through objWrap.EscapeName in the FROM and DELETE clauses,
        ' while the column prefixes stay bare.
        MyQuery = "SELECT groups.ID,groups.InstID,groups.Name,institutions.ID AS InstInstID FROM " _
            & siGlobs.objWrap.EscapeName("groups") _
            & " LEFT JOIN institutions ON groups.InstID=institutions.ID" _
            & " WHERE institutions.ID IS NULL"

        If Not siGlobs.objWrap.DoReadQuery(MyQuery, MyRecordset, True, True) Then
            NewError(FUNCNAME & ": ReadQuery Error: " & MyQuery, "")
            Return 20
        End If

        While MyRecordset.EOF = False
            ID = MyRecordset.Fields("ID").Value
            InstID = MyRecordset.Fields("InstID").Value
            Name = MyRecordset.Fields("Name").Value
            InstInstID = MyRecordset.Fields("InstInstID").Value
            CheckCode = SILDBWrap.MakeNonNull(InstInstID)
            If CheckCode = "" Then
                Dim MyErrorText As String
                MyErrorText = $"{FUNCNAME}: {ID} ({Name}) InstID ({InstID}) is invalid."
                MyErrorSQL = "DELETE FROM " & siGlobs.objWrap.EscapeName("groups") _
                    & " WHERE ID=" & ID & ";"
                NewError(MyErrorText, MyErrorSQL)
                errorcode = siGlobs.objUtility.WorseOf(errorcode, 20)
            End If

            MyRecordset.MoveNext()
            NumRecords = NumRecords + 1
        End While
        ShowMsg($"{FUNCNAME}: {NumRecords} records checked.", LogLev.Info)
        MyRecordset = Nothing
        ListGroups = errorcode
    End Function

    ''' <summary>
    ''' Checks group memberships for a missing institution, user or group, and for all three
    ''' belonging to the same institution.
    ''' </summary>
    Public Function ListGroupUser() As Integer
        Const FUNCNAME As String = ModName & ".ListGroupUser"
        Dim MyRecordset As ADORecordset = Nothing
        Dim errorcode As Integer
        Dim MyQuery As String
        Dim ID, InstID, GroupID, Username As String
        Dim InstInstID, UserInstID, GroupInstID As String
        Dim NumRecords As Long = 0

        errorcode = 40
        ShowMsg(FUNCNAME, LogLev.Info)
        ' The Users join also requires the same InstID as the membership. A membership naming a
        ' user who exists only in another institution therefore comes back with an empty
        ' UserInstID and is reported as an invalid username.
        MyQuery = "SELECT Groupuser.ID,Groupuser.InstID,Groupuser.GroupID,Groupuser.Username," &
            "Institutions.ID AS InstInstID,Users.InstID AS UserInstID,Groups.InstID AS GroupInstID FROM Groupuser " &
            "LEFT JOIN Institutions ON Groupuser.InstID=Institutions.ID LEFT JOIN " & siGlobs.objWrap.EscapeName("groups") &
            " ON Groupuser.GroupID=Groups.ID LEFT JOIN Users ON Groupuser.Username=Users.Username AND " &
            "Groupuser.InstID=Users.InstID WHERE (Institutions.ID IS NULL OR Groups.InstID IS NULL OR Users.InstID IS NULL);"

        If Not siGlobs.objWrap.DoReadQuery(MyQuery, MyRecordset, False, True) Then
            NewError(FUNCNAME & ": ReadQuery Error: " & MyQuery, "")
            Return 20
        End If

        While MyRecordset.EOF = False
            Dim Skip As Boolean = False

            ID = SILDBWrap.MakeNonNull(MyRecordset.Fields("ID").Value)
            InstID = SILDBWrap.MakeNonNull(MyRecordset.Fields("InstID").Value)
            GroupID = SILDBWrap.MakeNonNull(MyRecordset.Fields("GroupID").Value)
            Username = SILDBWrap.MakeNonNull(MyRecordset.Fields("Username").Value)
            InstInstID = SILDBWrap.MakeNonNull(MyRecordset.Fields("InstInstID").Value)
            UserInstID = SILDBWrap.MakeNonNull(MyRecordset.Fields("UserInstID").Value)
            GroupInstID = SILDBWrap.MakeNonNull(MyRecordset.Fields("GroupInstID").Value)

            If InstInstID = "" Then
                Dim MyErrorText As String
                MyErrorText = $"{FUNCNAME}: {ID} ({GroupID}/{Username}) InstID {InstID} is invalid."
                MyErrorSQL = "DELETE FROM GroupUser WHERE ID=" & ID & ";"
                NewError(MyErrorText, MyErrorSQL)
                errorcode = siGlobs.objUtility.WorseOf(errorcode, 20)
                Skip = True
            End If

            If UserInstID = "" Then
                Dim MyErrorText As String
                MyErrorText = $"{FUNCNAME}: {ID} Username ({Username}) is invalid."
                MyErrorSQL = "DELETE FROM GroupUser WHERE ID=" & ID & ";"
                If Skip Then
                    NewError(MyErrorText, "")
                Else
                    NewError(MyErrorText, MyErrorSQL)
                    Skip = True
                End If
                errorcode = siGlobs.objUtility.WorseOf(errorcode, 20)
            End If

            If GroupInstID = "" Then
                Dim MyErrorText As String
                MyErrorText = $"{FUNCNAME}: {ID} Group ({GroupID}) is invalid."
                MyErrorSQL = "DELETE FROM GroupUser WHERE ID=" & ID & ";"
                If Skip Then
                    NewError(MyErrorText, "")
                Else
                    NewError(MyErrorText, MyErrorSQL)
                    Skip = True
                End If
                errorcode = siGlobs.objUtility.WorseOf(errorcode, 20)
            End If

            ' Requires InstID = GroupInstID = UserInstID, compared pairwise. Example: membership
            ' in 3, group in 3, user empty → reported, though only as text when an earlier check
            ' already carried the DELETE.
            If InstID <> GroupInstID Or GroupInstID <> UserInstID Then
                Dim MyErrorText As String
                MyErrorText = $"{FUNCNAME}: {ID} InstID ({InstID}) doesn't match " &
                    $"User {Username} InstID ({UserInstID}) " &
                    $"or Group ({GroupID}) InstID ({GroupInstID})."
                MyErrorSQL = "DELETE FROM GroupUser WHERE ID=" & ID & ";"
                If Skip Then
                    NewError(MyErrorText, "")
                Else
                    NewError(MyErrorText, MyErrorSQL)
                    Skip = True
                End If
                errorcode = siGlobs.objUtility.WorseOf(errorcode, 20)
            End If

            MyRecordset.MoveNext()
            NumRecords = NumRecords + 1
        End While
        ShowMsg($"{FUNCNAME}: {NumRecords} records checked.", LogLev.Info)
        MyRecordset = Nothing
        ListGroupUser = errorcode
    End Function

    ''' <summary>
    ''' Reports user host permits whose Username matches no Users row and proposes deleting them by
    ''' ID.
    ''' </summary>
    Public Function ListUserHostPermits() As Integer
        Const FUNCNAME As String = ModName & ".ListUserHostPermits"
        Dim MyRecordset As ADORecordset = Nothing
        Dim errorcode As Integer
        Dim CheckCode As String
        Dim MyQuery As String
        Dim ID As String
        Dim Username As String
        Dim Host As String
        Dim Comment As String
        Dim NumRecords As String = CStr(0)

        errorcode = 40
        ShowMsg(FUNCNAME, LogLev.Info)
        MyQuery = "SELECT uhp.ID,uhp.Username,uhp.Host,uhp.Comment,users.InstID AS UserInstID FROM userhostpermits AS uhp LEFT JOIN users ON uhp.Username=users.Username WHERE users.InstID IS NULL;"

        If Not siGlobs.objWrap.DoReadQuery(MyQuery, MyRecordset, False, True) Then
            NewError(FUNCNAME & ": ReadQuery Error: " & MyQuery, "")
            Return 20
        End If

        While MyRecordset.EOF = False
            Dim UserInstID As Object

            ID = SILDBWrap.MakeNonNull(MyRecordset.Fields("ID").Value)
            Username = SILDBWrap.MakeNonNull(MyRecordset.Fields("Username").Value)
            Host = SILDBWrap.MakeNonNull(MyRecordset.Fields("Host").Value)
            Comment = SILDBWrap.MakeNonNull(MyRecordset.Fields("Comment").Value)
            UserInstID = MyRecordset.Fields("UserInstID").Value
            CheckCode = SILDBWrap.MakeNonNull(UserInstID)
            If CheckCode = "" Then
                Dim MyErrorText As String
                MyErrorText = $"{FUNCNAME}: {ID} ({Host}/{Comment}) Username ({Username}) is invalid."
                MyErrorSQL = "DELETE FROM userhostpermits WHERE ID=" & ID & ";"
                NewError(MyErrorText, MyErrorSQL)
                errorcode = siGlobs.objUtility.WorseOf(errorcode, 20)
            End If

            MyRecordset.MoveNext()
            ' The string counter goes through a Double on every row, e.g. "9" becomes "10".
            NumRecords = CStr(CDbl(NumRecords) + 1)
        End While

        ShowMsg(FUNCNAME & ": " & NumRecords & " records checked.", LogLev.Info)
        MyRecordset = Nothing
        ListUserHostPermits = errorcode
    End Function

    ''' <summary>
    ''' Checks file rows older than FILE_NEWTIME minutes for missing institution or folder, invalid
    ''' type IDs, uploader institution mismatch, and the message and attachment placement rules.
    ''' Deletions come with del commands when the file is present on disk.
    ''' </summary>
    Public Function ListFiles() As Integer
        Const FUNCNAME As String = ModName & ".ListFiles"
        Dim MyRecordset As ADORecordset = Nothing
        Dim errorcode As Integer
        Dim MyQuery As String
        Dim FileID, IsValid, ParentID, ParentInstID, InstID, ParentFileType As String
        Dim FileType, Uploader, FolderID, InstInstID, FolderType As String
        Dim InvalidUser, FolderInstID, CurrFileType As String
        Dim NumRecords As Long = 0

        errorcode = 40
        ShowMsg(FUNCNAME, LogLev.Info)

        'Not filtering by SchemeID here because we are checking bad files out and don't want to mess with correct files
        MyQuery = "SELECT Files.ID AS FileID,Files.InstID AS InstID,Files.UploadUsername AS UploadUsername,Files.FolderID AS FolderID,Files.OriginalFileTypeID AS OrigFileType,Files.CurrentFileTypeID AS CurrFileType" _
              & ",Files.ParentID AS ParentID,Files.Thumbnail AS Thumbnail,Institutions.ID AS InstInstID,Users.InstID AS UserInstID,Folders.InstID AS FolderInstID,Folders.FolderType AS FolderType,Files2.InstID AS ParentInstID,Files2.CurrentFileTypeID AS ParentFileType" _
              & " FROM Files LEFT JOIN Institutions on Files.InstID=Institutions.ID" _
              & " LEFT JOIN Users on Files.UploadUsername=Users.Username" _
              & " LEFT JOIN Folders on Files.FolderID=Folders.ID" _
              & " LEFT JOIN Files AS Files2 ON Files.ParentID=Files2.ID" _
              & " WHERE (Institutions.ID IS NULL OR" _
              & " Users.InstID IS NULL OR" _
              & " Folders.InstID IS NULL OR" _
              & " (Files2.InstID IS NULL AND Files.ParentID > 0) OR" _
              & " Files.OriginalFileTypeID NOT IN ('3','4','5','6','7','8','9','10','31') OR" _
              & " Files.CurrentFileTypeID NOT IN ('3','4','5','6','7','8','9','10','31')) AND" _
              & " Files.UploadStamp<=TIMESTAMPADD(MINUTE,-" & CStr(FILE_NEWTIME) & ",CURRENT_TIMESTAMP );"

        ' The query above returns files that have a missing institution, uploader, folder or
        ' parent, or a type ID outside the allowed list. It also requires an UploadStamp at least
        ' FILE_NEWTIME minutes old. Example: a file uploaded at 10:30 is ignored by a run at 11:00
        ' and checked from 11:30 on.
        If Not siGlobs.objWrap.DoReadQuery(MyQuery, MyRecordset, False, True) Then
            NewError($"{FUNCNAME}: ReadQuery Error: {MyQuery}", "")
            Return 20
        End If

        While MyRecordset.EOF = False
            ' Once any finding proposes removing this file, later findings on the same row log
            ' text only, so the row gets a single delete group.
            Dim FileDeleted As Boolean = False
            MyErrorBAT = ""

            FileID = SILDBWrap.MakeNonNull(MyRecordset.Fields("FileID").Value)
            InstID = SILDBWrap.MakeNonNull(MyRecordset.Fields("InstID").Value)
            Uploader = SILDBWrap.MakeNonNull(MyRecordset.Fields("UploadUsername").Value)
            FolderID = SILDBWrap.MakeNonNull(MyRecordset.Fields("FolderID").Value)
            FileType = SILDBWrap.MakeNonNull(MyRecordset.Fields("OrigFileType").Value)
            CurrFileType = SILDBWrap.MakeNonNull(MyRecordset.Fields("CurrFileType").Value)
            ParentID = SILDBWrap.MakeNonNull(MyRecordset.Fields("ParentID").Value)
            IsValid = SILDBWrap.MakeNonNull(MyRecordset.Fields("Thumbnail").Value)
            InstInstID = SILDBWrap.MakeNonNull(MyRecordset.Fields("InstInstID").Value)
            InvalidUser = SILDBWrap.MakeNonNull(MyRecordset.Fields("UserInstID").Value)
            FolderInstID = SILDBWrap.MakeNonNull(MyRecordset.Fields("FolderInstID").Value)
            FolderType = SILDBWrap.MakeNonNull(MyRecordset.Fields("FolderType").Value)
            ParentInstID = SILDBWrap.MakeNonNull(MyRecordset.Fields("ParentInstID").Value)
            ParentFileType = SILDBWrap.MakeNonNull(MyRecordset.Fields("ParentFileType").Value)

            ' Retrieve the file path without doing any validation on the file name and folder ID
            Dim FilePath As String = FileUtility.ConcatDirs(RootDir, InstID, FolderID, FileID)

            If InstInstID = "" Then
                MyMsg = $"{FUNCNAME}: {FileID} InstID ({InstID}) is invalid."
                ' Removing a file row also removes its NewFiles and FolderFile rows, written as
                ' three statements joined by line breaks within one ErrorsSQL entry.
                MyErrorSQL = "DELETE FROM Files WHERE ID='" & FileID & "';" &
                    vbCrLf & "DELETE FROM NewFiles WHERE FileID='" & FileID & "';" &
                    vbCrLf & "DELETE FROM FolderFile WHERE FileID='" & FileID & "';"
                If File.Exists(FilePath) Then
                    MyErrorBAT = GetDeleteStatement(New DataFilePath(InstID, FolderID, FileID))
                End If
                NewError(MyMsg, MyErrorSQL, MyErrorBAT)
                FileDeleted = True
                errorcode = siGlobs.objUtility.WorseOf(errorcode, 20)
            End If

            ' Both type IDs must be in the same allowed list. Out-of-list values are reset to 31
            ' instead of the file being deleted, unless the row is already slated for deletion.
            If Not ListUtility.InList(CStr(FileType), "3", "4", "5", "6", "7", "8", "9", "10", "31") Then
                MyMsg = $"{FUNCNAME}: {FileID} OrigTypeID ({FileType}) is invalid."
                If FileDeleted Then
                    NewError(MyMsg, "")
                Else
                    MyErrorSQL = "UPDATE Files SET OriginalFileTypeID='31' WHERE ID=" & FileID & ";"
                    NewError(MyMsg, MyErrorSQL)
                End If
                errorcode = siGlobs.objUtility.WorseOf(errorcode, 20)
            End If

            If Not ListUtility.InList(CStr(CurrFileType), "3", "4", "5", "6", "7", "8", "9", "10", "31") Then
                MyMsg = $"{FUNCNAME}: {FileID} CurrTypeID ({CurrFileType}) is invalid."
                If FileDeleted Then
                    NewError(MyMsg, "")
                Else
                    MyErrorSQL = "UPDATE Files SET CurrentFileTypeID='31' WHERE ID=" & FileID & ";"
                    NewError(MyMsg, MyErrorSQL)
                End If
                errorcode = siGlobs.objUtility.WorseOf(errorcode, 20)
            End If

            ' A FolderID of 0 means the file is not in a folder, so the folder checks are skipped.
            If CDbl(FolderID) <> 0 Then
                If FolderInstID = "" Then
                    MyMsg = $"{FUNCNAME}: {FileID} FolderID ({FolderID}) is invalid."
                    If FileDeleted Then
                        NewError(MyMsg, "")
                    Else
                        MyErrorSQL = "DELETE FROM Files WHERE ID='" & FileID & "';" &
                            vbCrLf & "DELETE FROM NewFiles WHERE FileID='" & FileID & "';" &
                            vbCrLf & "DELETE FROM FolderFile WHERE FileID='" & FileID & "';"
                        If File.Exists(FilePath) Then
                            MyErrorBAT = GetDeleteStatement(New DataFilePath(InstID, FolderID, FileID))
                        End If
                        NewError(MyMsg, MyErrorSQL, MyErrorBAT)
                        FileDeleted = True
                    End If
                    errorcode = siGlobs.objUtility.WorseOf(errorcode, 20)
                End If
                ' A folder in another institution gets the file deleted. The inner FileDeleted
                ' test is reached only when the guard already found it False.
                If Not FileDeleted AndAlso FolderInstID <> InstID Then
                    MyMsg = $"{FUNCNAME}: {FileID} InstID {InstID} doesn't match folder InstID {FolderInstID}."
                    If FileDeleted Then
                        NewError(MyMsg, "")
                    Else
                        MyErrorSQL = "DELETE FROM Files WHERE ID='" & FileID & "';" &
                            vbCrLf & "DELETE FROM NewFiles WHERE FileID='" & FileID & "';" &
                            vbCrLf & "DELETE FROM FolderFile WHERE FileID='" & FileID & "';"
                        If File.Exists(FilePath) Then
                            MyErrorBAT = GetDeleteStatement(New DataFilePath(InstID, FolderID, FileID))
                        End If
                        NewError(MyMsg, MyErrorSQL, MyErrorBAT)
                        FileDeleted = True
                    End If
                    errorcode = siGlobs.objUtility.WorseOf(errorcode, 20)
                End If
            End If

            ' Files uploaded as Anonymous, Automation or Bundler are exempt, and so are uploaders
            ' with InstID "0" and uploaders with no Users row (empty InvalidUser). Any other
            ' uploader in a different institution is rewritten to Anonymous rather than the file
            ' being deleted.
            If Uploader <> "Anonymous" _
                    And Uploader <> "Automation" _
                    And Uploader <> "Bundler" _
                    AndAlso InvalidUser <> "" AndAlso InvalidUser <> InstID _
                    And InvalidUser <> "0" Then
                MyMsg = $"{FUNCNAME}: {FileID} InstID {InstID} doesn't match UploadUser {Uploader} InstID {InvalidUser}."
                If FileDeleted Then
                    NewError(MyMsg, "")
                Else
                    MyErrorSQL = "UPDATE Files SET UploadUserName='Anonymous' WHERE ID='" & FileID & "';"
                    NewError(MyMsg, MyErrorSQL)
                End If
                errorcode = siGlobs.objUtility.WorseOf(errorcode, 20)
            End If

            ' Type 7 files, and files with both a parent and a folder, must live in a type 22
            ' folder, which the message calls GLOBAL_MESSAGE. Otherwise the file is deleted.
            If CDbl(CurrFileType) = 7 OrElse (ParentID <> "0" AndAlso FolderID <> "0") Then
                If FolderType <> "22" Then
                    MyMsg = $"{FUNCNAME}: {FileID} ({FolderID}) should be in a GLOBAL_MESSAGE folder."
                    If FileDeleted Then
                        NewError(MyMsg, "")
                    Else
                        MyErrorSQL = "DELETE FROM Files WHERE ID='" & FileID & "';" &
                            vbCrLf & "DELETE FROM NewFiles WHERE FileID='" & FileID & "';" &
                            vbCrLf & "DELETE FROM FolderFile WHERE FileID='" & FileID & "';"
                        If File.Exists(FilePath) Then
                            MyErrorBAT = GetDeleteStatement(New DataFilePath(InstID, FolderID, FileID))
                        End If
                        NewError(MyMsg, MyErrorSQL, MyErrorBAT)
                        FileDeleted = True
                    End If
                    errorcode = siGlobs.objUtility.WorseOf(errorcode, 20)
                End If
            End If

            ' For files with both a parent and a folder, the parent must exist, be in the same
            ' institution, and be of type 7. All three checks run, so a missing parent also
            ' triggers the mismatch and type messages, which are text only by then.
            If ParentID <> "0" AndAlso FolderID <> "0" Then
                If ParentInstID = "" Then
                    MyMsg = $"{FUNCNAME}: {FileID} ParentID ({ParentID}) is invalid."
                    If FileDeleted Then
                        NewError(MyMsg, "")
                    Else
                        MyErrorSQL = "DELETE FROM Files WHERE ID='" & FileID & "';" &
                                        vbCrLf & "DELETE FROM NewFiles WHERE FileID='" & FileID & "';" &
                                        vbCrLf & "DELETE FROM FolderFile WHERE FileID='" & FileID & "';"
                        If File.Exists(FilePath) Then
                            MyErrorBAT = GetDeleteStatement(New DataFilePath(InstID, FolderID, FileID))
                        End If
                        NewError(MyMsg, MyErrorSQL, MyErrorBAT)
                        FileDeleted = True
                    End If
                    errorcode = siGlobs.objUtility.WorseOf(errorcode, 20)
                End If
                If ParentInstID <> InstID Then
                    MyMsg = $"{FUNCNAME}: {FileID} InstID ({InstID}) doesn't match Parent InstID ({ParentInstID})."
                    If FileDeleted Then
                        NewError(MyMsg, "")
                    Else
                        MyErrorSQL = "DELETE FROM Files WHERE ID='" & FileID & "';" &
                            vbCrLf & "DELETE FROM NewFiles WHERE FileID='" & FileID & "';" &
                            vbCrLf & "DELETE FROM FolderFile WHERE FileID='" & FileID & "';"
                        If File.Exists(FilePath) Then
                            MyErrorBAT = GetDeleteStatement(New DataFilePath(InstID, FolderID, FileID))
                        End If
                        NewError(MyMsg, MyErrorSQL, MyErrorBAT)
                        FileDeleted = True
                    End If
                    errorcode = siGlobs.objUtility.WorseOf(errorcode, 20)
                End If
                If ParentFileType <> "7" Then
                    MyMsg = $"{FUNCNAME}: {FileID} parent ({ParentID}) should be a MESSAGE."
                    If FileDeleted Then
                        NewError(MyMsg, "")
                    Else
                        MyErrorSQL = "DELETE FROM Files WHERE ID='" & FileID & "';" &
                            vbCrLf & "DELETE FROM NewFiles WHERE FileID='" & FileID & "';" &
                            vbCrLf & "DELETE FROM FolderFile WHERE FileID='" & FileID & "';"
                        If File.Exists(FilePath) Then
                            MyErrorBAT = GetDeleteStatement(New DataFilePath(InstID, FolderID, FileID))
                        End If
                        NewError(MyMsg, MyErrorSQL, MyErrorBAT)
                        FileDeleted = True
                    End If
                    errorcode = siGlobs.objUtility.WorseOf(errorcode, 20)
                End If
            End If

            NumRecords += 1
            MyRecordset.MoveNext()
        End While
        ShowMsg($"{FUNCNAME}: {NumRecords} records checked.", LogLev.Info)
        MyRecordset = Nothing
        ListFiles = errorcode
    End Function

    ''' <summary>
    ''' Checks NewFiles entries for a missing file, folder, user or institution, disagreeing
    ''' institutions, or a file flagged deleted. Each entry is removed by FileID.
    ''' </summary>
    Public Function ListNewFiles() As Integer
        Const FUNCNAME As String = ModName & ".ListNewFiles"
        Dim MyRecordset As ADORecordset = Nothing
        Dim errorcode As Integer
        Dim MyQuery As String
        Dim FileID, FolderID, Username, InstID, InstInstID, UserInstID, FolderInstID, FileInstID, FileDeleted As String
        Dim NumRecords As Long = 0

        errorcode = 40
        ShowMsg(FUNCNAME, LogLev.Info)
        ' Files.Deleted = 1 is part of the WHERE, so entries for deleted files are returned even
        ' when every join resolves.
        MyQuery = "SELECT Newfiles.FileID,Newfiles.FolderID,Newfiles.Username,Newfiles.InstID,Institutions.ID AS InstInstID,Users.InstID AS UserInstID,Folders.InstID AS FolderInstID,Files.InstID AS FileInstID,Files.Deleted AS FileDeleted FROM Newfiles LEFT JOIN Institutions ON Newfiles.InstID=Institutions.ID LEFT JOIN Users ON Newfiles.Username=Users.Username LEFT JOIN Folders ON Newfiles.FolderID=Folders.ID LEFT JOIN Files ON Newfiles.FileID=Files.ID WHERE (Institutions.ID IS NULL OR Users.InstID IS NULL OR Folders.InstID IS NULL OR Files.InstID IS NULL OR Files.Deleted = 1);"

        If Not siGlobs.objWrap.DoReadQuery(MyQuery, MyRecordset, False, True) Then
            NewError(FUNCNAME & ": ReadQuery Error: " & MyQuery, "")
            Return 20
        End If

        While MyRecordset.EOF = False
            Dim Skip As Boolean = False

            FileID = SILDBWrap.MakeNonNull(MyRecordset.Fields("FileID").Value)
            FolderID = SILDBWrap.MakeNonNull(MyRecordset.Fields("FolderID").Value)
            Username = SILDBWrap.MakeNonNull(MyRecordset.Fields("Username").Value)
            InstID = SILDBWrap.MakeNonNull(MyRecordset.Fields("InstID").Value)
            InstInstID = SILDBWrap.MakeNonNull(MyRecordset.Fields("InstInstID").Value)
            UserInstID = SILDBWrap.MakeNonNull(MyRecordset.Fields("UserInstID").Value)
            FolderInstID = SILDBWrap.MakeNonNull(MyRecordset.Fields("FolderInstID").Value)
            FileInstID = SILDBWrap.MakeNonNull(MyRecordset.Fields("FileInstID").Value)
            FileDeleted = SILDBWrap.MakeNonNull(MyRecordset.Fields("FileDeleted").Value)

            If FileInstID = "" Then
                Dim MyErrorText As String
                MyErrorText = $"{FUNCNAME}: FileID ({FileID}) is invalid."
                MyErrorSQL = "DELETE FROM NewFiles WHERE FileID='" & FileID & "';"
                NewError(MyErrorText, MyErrorSQL)
                Skip = True
                errorcode = siGlobs.objUtility.WorseOf(errorcode, 20)
            End If

            If FolderInstID = "" Then
                Dim MyErrorText As String
                MyErrorText = $"{FUNCNAME}: {FileID} FolderID ({FolderID}) is invalid."
                MyErrorSQL = "DELETE FROM NewFiles WHERE FileID='" & FileID & "';"
                If Skip Then
                    NewError(MyErrorText, "")
                Else
                    NewError(MyErrorText, MyErrorSQL)
                    Skip = True
                End If
                errorcode = siGlobs.objUtility.WorseOf(errorcode, 20)
            End If

            If UserInstID = "" Then
                Dim MyErrorText As String
                MyErrorText = $"{FUNCNAME}: {FileID} UserName ({Username}) is invalid."
                MyErrorSQL = "DELETE FROM NewFiles WHERE FileID='" & FileID & "';"
                If Skip Then
                    NewError(MyErrorText, "")
                Else
                    NewError(MyErrorText, MyErrorSQL)
                    Skip = True
                End If
                errorcode = siGlobs.objUtility.WorseOf(errorcode, 20)
            End If

            If InstInstID = "" Then
                Dim MyErrorText As String
                MyErrorText = $"{FUNCNAME}: {FileID} InstID ({InstID}) is invalid."
                MyErrorSQL = "DELETE FROM NewFiles WHERE FileID='" & FileID & "';"
                If Skip Then
                    NewError(MyErrorText, "")
                Else
                    NewError(MyErrorText, MyErrorSQL)
                    Skip = True
                End If
                errorcode = siGlobs.objUtility.WorseOf(errorcode, 20)
            End If

            ' All four institution IDs must be equal, compared pairwise. Any missing join yields
            ' an empty value, so this check also fires on rows an earlier check reported, then as
            ' text only.
            If InstID <> FileInstID Or FileInstID <> FolderInstID Or FolderInstID <> UserInstID Then
                Dim MyErrorText As String
                MyErrorText = $"{FUNCNAME}: InstID {InstID} doesn't match User {Username} InstID ({UserInstID}) or Folder {FolderID} InstID ({FolderInstID}) or File {FileID} InstID ({FileInstID})."
                MyErrorSQL = "DELETE FROM NewFiles WHERE FileID='" & FileID & "';"
                If Skip Then
                    NewError(MyErrorText, "")
                Else
                    NewError(MyErrorText, MyErrorSQL)
                    Skip = True
                End If
                errorcode = siGlobs.objUtility.WorseOf(errorcode, 20)
            End If

            If FileDeleted = "1" Then
                Dim MyErrorText As String
                MyErrorText = $"{FUNCNAME}: {FileID} Deleted=1."
                MyErrorSQL = "DELETE FROM NewFiles WHERE FileID='" & FileID & "';"
                If Skip Then
                    NewError(MyErrorText, "")
                Else
                    NewError(MyErrorText, MyErrorSQL)
                    Skip = True
                End If
                errorcode = siGlobs.objUtility.WorseOf(errorcode, 20)
            End If

            MyRecordset.MoveNext()
            NumRecords = NumRecords + 1
        End While
        ShowMsg($"{FUNCNAME}: {NumRecords} records checked.", LogLev.Info)
        MyRecordset = Nothing
        ListNewFiles = errorcode
    End Function

    ''' <summary>
    ''' Checks FolderFile rows for a missing institution, file, folder or owner, and for disagreeing
    ''' institution IDs.
    ''' </summary>
    Public Function ListFolderFile() As Integer
        Const FUNCNAME As String = ModName & ".ListFolderFile"
        Dim MyRecordset As ADORecordset = Nothing
        Dim errorcode As Integer
        Dim MyQuery As String
        Dim ID, FileID, FolderID, InstID, Owner As String
        Dim InstInstID, FileInstID, FolderInstID, UserInstID As String
        Dim NumRecords As Long = 0

        errorcode = 40
        ShowMsg(FUNCNAME, LogLev.Info)
        MyQuery = "SELECT Folderfile.ID,Folderfile.FileID,Folderfile.FolderID,Folderfile.InstID,Folderfile.Owner,Institutions.ID AS InstInstID,Users.InstID AS UserInstID,Folders.InstID AS FolderInstID, Files.InstID AS FileInstID FROM Folderfile LEFT JOIN Institutions ON Folderfile.InstID=Institutions.ID LEFT JOIN Users ON Folderfile.Owner=Users.Username LEFT JOIN Folders ON Folderfile.FolderID=Folders.ID LEFT JOIN Files ON Folderfile.FileID=Files.ID WHERE (Institutions.ID IS NULL OR Users.InstID IS NULL OR Folders.InstID IS NULL OR Files.InstID IS NULL);"

        If Not siGlobs.objWrap.DoReadQuery(MyQuery, MyRecordset, False, True) Then
            NewError(FUNCNAME & ": ReadQuery Error: " & MyQuery, "")
            Return 20
        End If

        While MyRecordset.EOF = False
            Dim skip As Boolean = False

            ID = SILDBWrap.MakeNonNull(MyRecordset.Fields("ID").Value)
            FileID = SILDBWrap.MakeNonNull(MyRecordset.Fields("FileID").Value)
            FolderID = SILDBWrap.MakeNonNull(MyRecordset.Fields("FolderID").Value)
            InstID = SILDBWrap.MakeNonNull(MyRecordset.Fields("InstID").Value)
            Owner = SILDBWrap.MakeNonNull(MyRecordset.Fields("Owner").Value)
            InstInstID = SILDBWrap.MakeNonNull(MyRecordset.Fields("InstInstID").Value)
            FileInstID = SILDBWrap.MakeNonNull(MyRecordset.Fields("FileInstID").Value)
            FolderInstID = SILDBWrap.MakeNonNull(MyRecordset.Fields("FolderInstID").Value)
            UserInstID = SILDBWrap.MakeNonNull(MyRecordset.Fields("UserInstID").Value)

            Dim MyErrorText As String
            If InstInstID = "" Then
                MyErrorText = $"{FUNCNAME}: {FileID} InstID ({InstID}) is invalid."
                ' This DELETE and the mismatch one below key on FileID, so they remove every
                ' FolderFile row for that file. The file, folder and owner checks delete only this
                ' row's ID.
                MyErrorSQL = "DELETE FROM FolderFile WHERE FileID=" & FileID & ";"
                NewError(MyErrorText, MyErrorSQL)
                skip = True
                errorcode = siGlobs.objUtility.WorseOf(errorcode, 20)
            End If

            If FileInstID = "" Then
                MyErrorText = $"{FUNCNAME} FileID ({FileID}) is invalid."
                MyErrorSQL = "DELETE FROM FolderFile WHERE ID=" & ID & ";"
                If skip Then
                    NewError(MyErrorText, "")
                Else
                    NewError(MyErrorText, MyErrorSQL)
                    skip = True
                End If
                errorcode = siGlobs.objUtility.WorseOf(errorcode, 20)
            End If

            If FolderInstID = "" Then
                MyErrorText = $"{FUNCNAME}: {FileID} FolderID ({FolderID}) is invalid."
                MyErrorSQL = "DELETE FROM FolderFile WHERE ID=" & ID & ";"
                If skip Then
                    NewError(MyErrorText, "")
                Else
                    NewError(MyErrorText, MyErrorSQL)
                    skip = True
                End If
                errorcode = siGlobs.objUtility.WorseOf(errorcode, 20)
            End If

            If UserInstID = "" Then
                MyErrorText = $"{FUNCNAME}: {FileID} Owner ({Owner}) is invalid."
                MyErrorSQL = "DELETE FROM FolderFile WHERE ID=" & ID & ";"
                If skip Then
                    NewError(MyErrorText, "")
                Else
                    NewError(MyErrorText, MyErrorSQL)
                    skip = True
                End If
                errorcode = siGlobs.objUtility.WorseOf(errorcode, 20)
            End If

            ' The row, file, folder and owner must all share one institution, compared pairwise.
            If InstID <> FileInstID Or FileInstID <> FolderInstID Or FolderInstID <> UserInstID Then
                MyErrorText = $"{FUNCNAME}:  InstID {InstID} doesn't match " &
                    $"Owner {Owner} InstID ({UserInstID}) or " &
                    $"Folder {FolderID} InstID ({FolderInstID}) or " &
                    $"File {FileID} InstID ({FileInstID})."
                MyErrorSQL = "DELETE FROM FolderFile WHERE FileID=" & FileID & ";"
                If skip Then
                    NewError(MyErrorText, "")
                Else
                    NewError(MyErrorText, MyErrorSQL)
                    skip = True
                End If
                errorcode = siGlobs.objUtility.WorseOf(errorcode, 20)
            End If

            MyRecordset.MoveNext()
            NumRecords = NumRecords + 1
        End While
        ShowMsg(String.Format("{0}: {1} records checked.", FUNCNAME, NumRecords), LogLev.Info)
        MyRecordset = Nothing
        ListFolderFile = errorcode
    End Function

    ''' <summary>
    ''' Checks folder permission rows for a missing institution, folder or grantee, disagreeing
    ''' institution IDs, and explicit entries on folders that inherit rights.
    ''' </summary>
    Public Function ListFolderUsers() As Integer
        Const FUNCNAME As String = ModName & ".ListFolderUsers"
        Dim MyRecordset As ADORecordset = Nothing
        Dim errorcode As Integer
        Dim MyQuery As String
        Dim ID, FolderID, InstID, Username, GroupID, InstInstID, UserInstID, GroupInstID, FolderInstID, ParentID As String
        Dim FolderParentInheritRights As String
        Dim NumRecords As Long = 0

        errorcode = 40
        ShowMsg(FUNCNAME, LogLev.Info)
        ' The group, user and folder joins all add the InstID condition, so a grantee or folder
        ' from another institution shows up as missing. Rows are also returned for any folder with
        ' ParentInheritRights > 0.
        MyQuery = "SELECT Folderuser.ID,Folderuser.FolderID,Folderuser.InstID,Folderuser.Username,Folderuser.GroupID,Institutions.ID AS InstInstID," _
            & "Users.InstID AS UserInstID,Groups.InstID AS GroupInstID,Folders.InstID AS FolderInstID,Folders.ParentInheritRights AS FolderParentInheritRights,Folders.ParentID FROM Folderuser LEFT JOIN Institutions ON Folderuser.InstID=Institutions.ID" _
            & " LEFT JOIN " & siGlobs.objWrap.EscapeName("groups") _
            & " ON Folderuser.GroupID=Groups.ID AND Folderuser.InstID=Groups.InstID" _
            & " LEFT JOIN Users ON Folderuser.Username=Users.Username AND Folderuser.InstID=Users.InstID" _
            & " LEFT JOIN Folders ON Folderuser.FolderID=Folders.ID AND Folderuser.InstID=Folders.InstID" _
            & " WHERE (Institutions.ID IS NULL OR" _
            & " (Groups.InstID IS NULL AND Users.InstID IS NULL) OR" _
            & " Folders.InstID IS NULL OR" _
            & " Folders.ParentInheritRights > 0);"

        If Not siGlobs.objWrap.DoReadQuery(MyQuery, MyRecordset, False, True) Then
            NewError(FUNCNAME & ": ReadQuery Error: " & MyQuery, "")
            Return 20
        End If

        While MyRecordset.EOF = False
            Dim Skip As Boolean = False

            ID = SILDBWrap.MakeNonNull(MyRecordset.Fields("ID").Value)
            FolderID = SILDBWrap.MakeNonNull(MyRecordset.Fields("FolderID").Value)
            InstID = SILDBWrap.MakeNonNull(MyRecordset.Fields("InstID").Value)
            Username = SILDBWrap.MakeNonNull(MyRecordset.Fields("Username").Value)
            GroupID = SILDBWrap.MakeNonNull(MyRecordset.Fields("GroupID").Value)
            InstInstID = SILDBWrap.MakeNonNull(MyRecordset.Fields("InstInstID").Value)
            GroupInstID = SILDBWrap.MakeNonNull(MyRecordset.Fields("GroupInstID").Value)
            UserInstID = SILDBWrap.MakeNonNull(MyRecordset.Fields("UserInstID").Value)
            FolderInstID = SILDBWrap.MakeNonNull(MyRecordset.Fields("FolderInstID").Value)
            FolderParentInheritRights = SILDBWrap.MakeNonNull(MyRecordset.Fields("FolderParentInheritRights").Value)
            ParentID = SILDBWrap.MakeNonNull(MyRecordset.Fields("ParentID").Value)

            Dim MyErrorText As String
            If InstInstID = "" Then
                MyErrorText = $"{FUNCNAME}: {ID} InstID ({InstID}) is invalid."
                MyErrorSQL = "DELETE FROM FolderUser WHERE ID=" & ID & ";"
                NewError(MyErrorText, MyErrorSQL)
                Skip = True
                errorcode = siGlobs.objUtility.WorseOf(errorcode, 20)
            End If

            If FolderInstID = "" Then
                MyErrorText = $"{FUNCNAME}: {ID} FolderID ({FolderID}) is invalid."
                MyErrorSQL = "DELETE FROM FolderUser WHERE ID=" & ID & ";"
                If Skip Then
                    NewError(MyErrorText, "")
                Else
                    NewError(MyErrorText, MyErrorSQL)
                    Skip = True
                End If
                errorcode = siGlobs.objUtility.WorseOf(errorcode, 20)
            End If

            ' An entry may name a user or a group. It is invalid only when neither resolves in the
            ' row's institution.
            If UserInstID = "" And GroupInstID = "" Then
                MyErrorText = $"{FUNCNAME}: {ID} Username ({Username}) or GroupID ({GroupID}) is invalid."
                MyErrorSQL = "DELETE FROM FolderUser WHERE ID=" & ID & ";"
                If Skip Then
                    NewError(MyErrorText, "")
                Else
                    NewError(MyErrorText, MyErrorSQL)
                    Skip = True
                End If
                errorcode = siGlobs.objUtility.WorseOf(errorcode, 20)
            End If

            ' The folder must match the row's institution, and at least one of the user or group
            ' must as well.
            If InstID <> FolderInstID Or (InstID <> UserInstID And InstID <> GroupInstID) Then
                MyErrorText = $"{FUNCNAME}: {ID} InstID {InstID} doesn't match " &
                              $"Username {Username} InstID ({UserInstID}) or " &
                              $"Group {GroupID} InstID ({GroupInstID}) or " &
                              $"Folder {FolderID} InstID ({FolderInstID})."
                MyErrorSQL = "DELETE FROM FolderUser WHERE ID=" & ID & ";"
                If Skip Then
                    NewError(MyErrorText, "")
                Else
                    NewError(MyErrorText, MyErrorSQL)
                    Skip = True
                End If
                errorcode = siGlobs.objUtility.WorseOf(errorcode, 20)
            End If

            ' An inheriting folder that has a parent should carry no explicit permission rows of
            ' its own, so each such row is proposed for deletion.
            If FolderParentInheritRights <> "0" And ParentID <> "0" Then
                MyErrorText = $"{FUNCNAME}: {ID} ParentInheritRights enabled for Folder {FolderID}."
                MyErrorSQL = "DELETE FROM FolderUser WHERE ID=" & ID & ";"
                If Skip Then
                    NewError(MyErrorText, "")
                Else
                    NewError(MyErrorText, MyErrorSQL)
                    Skip = True
                End If
                errorcode = siGlobs.objUtility.WorseOf(errorcode, 20)
            End If

            MyRecordset.MoveNext()
            NumRecords = NumRecords + 1
        End While
        ShowMsg($"{FUNCNAME}: {NumRecords} records checked.", LogLev.Info)
        MyRecordset = Nothing
        ListFolderUsers = errorcode
    End Function

    ''' <summary>
    ''' Checks UserUser rows for a missing institution, a side where neither the user nor the group
    ''' resolves, and institution agreement across all four references.
    ''' </summary>
    Public Function ListUserUser() As Integer
        Const FUNCNAME As String = ModName & ".ListUserUser"
        Dim MyRecordset As ADORecordset = Nothing
        Dim errorcode As Integer
        Dim MyQuery As String
        Dim ErrorMessage As String
        Dim ID, InstID, Username, GroupID, OtherUsername, OtherGroupID, InstInstID, UserInstID, GroupInstID, OtherUserInstID, OtherGroupInstID As String
        Dim NumRecords As Long = 0

        errorcode = 40
        ShowMsg(FUNCNAME, LogLev.Info)
        MyQuery = "SELECT UserUser.ID,UserUser.InstID,UserUser.Username,UserUser.GroupID,UserUser.OtherUsername,UserUser.OtherGroupID,Institutions.ID AS InstInstID," _
            & "Users.InstID AS UserInstID,Users2.InstID AS OtherUserInstID,Groups.InstID AS GroupInstID,Groups2.InstID AS OtherGroupInstID" _
            & " FROM UserUser" _
            & " LEFT JOIN Institutions ON UserUser.InstID=Institutions.ID" _
            & " LEFT JOIN Users ON UserUser.Username=Users.Username" _
            & " LEFT JOIN Users AS Users2 ON UserUser.OtherUsername=Users2.Username" _
            & " LEFT JOIN " & siGlobs.objWrap.EscapeName("groups") _
            & " ON UserUser.GroupID=Groups.ID" _
            & " LEFT JOIN " & siGlobs.objWrap.EscapeName("groups") _
            & " AS Groups2 ON UserUser.OtherGroupID=Groups2.ID WHERE (Institutions.ID IS NULL OR" _
            & " (Users.InstID IS NULL AND Groups.InstID IS NULL) OR" _
            & " (Users2.InstID IS NULL AND Groups2.InstID IS NULL));"

        If Not siGlobs.objWrap.DoReadQuery(MyQuery, MyRecordset, False, True) Then
            NewError(FUNCNAME & ": ReadQuery Error: " & MyQuery, "")
            Return 20
        End If

        While MyRecordset.EOF = False
            Dim Skip As Boolean = False

            ID = SILDBWrap.MakeNonNull(MyRecordset.Fields("ID").Value)
            InstID = SILDBWrap.MakeNonNull(MyRecordset.Fields("InstID").Value)
            Username = SILDBWrap.MakeNonNull(MyRecordset.Fields("Username").Value)
            GroupID = SILDBWrap.MakeNonNull(MyRecordset.Fields("GroupID").Value)
            OtherUsername = SILDBWrap.MakeNonNull(MyRecordset.Fields("OtherUsername").Value)
            OtherGroupID = SILDBWrap.MakeNonNull(MyRecordset.Fields("OtherGroupID").Value)
            InstInstID = SILDBWrap.MakeNonNull(MyRecordset.Fields("InstInstID").Value)
            UserInstID = SILDBWrap.MakeNonNull(MyRecordset.Fields("UserInstID").Value)
            GroupInstID = SILDBWrap.MakeNonNull(MyRecordset.Fields("GroupInstID").Value)
            OtherUserInstID = SILDBWrap.MakeNonNull(MyRecordset.Fields("OtherUserInstID").Value)
            OtherGroupInstID = SILDBWrap.MakeNonNull(MyRecordset.Fields("OtherGroupInstID").Value)

            If InstInstID = "" Then
                ErrorMessage = $"{FUNCNAME}: {ID} InstID ({InstID}) is invalid."
                MyErrorSQL = "DELETE FROM UserUser WHERE ID=" & ID & ";"
                NewError(ErrorMessage, MyErrorSQL)
                errorcode = siGlobs.objUtility.WorseOf(errorcode, 20)
                Skip = True
            End If

            ' Each side of the relation may be a user or a group. A side is invalid only when both
            ' of its lookups are empty.
            If UserInstID = "" And GroupInstID = "" Then
                ErrorMessage = $"{FUNCNAME}: {ID} UserName ({Username}) Or GroupID ({GroupID}) is invalid."
                MyErrorSQL = "DELETE FROM UserUser WHERE ID=" & ID & ";"
                If Skip Then
                    NewError(ErrorMessage, "")
                Else
                    NewError(ErrorMessage, MyErrorSQL)
                    Skip = True
                End If
                errorcode = siGlobs.objUtility.WorseOf(errorcode, 20)
            End If

            If OtherUserInstID = "" And OtherGroupInstID = "" Then
                ErrorMessage = $"{FUNCNAME}: {ID} OtherUserName ({OtherUsername}) Or OtherGroupID ({OtherGroupID}) is invalid."
                MyErrorSQL = "DELETE FROM UserUser WHERE ID=" & ID & ";"
                If Skip Then
                    NewError(ErrorMessage, "")
                Else
                    NewError(ErrorMessage, MyErrorSQL)
                    Skip = True
                End If
                errorcode = siGlobs.objUtility.WorseOf(errorcode, 20)
            End If

            ' Adjacent pairs are compared, so the row's InstID and all four lookups must be equal
            ' for this check to stay quiet. A row whose side names a user but no group has an
            ' empty GroupInstID and is reported here.
            If InstID <> UserInstID Or UserInstID <> GroupInstID Or GroupInstID <> OtherUserInstID Or OtherUserInstID <> OtherGroupInstID Then
                ErrorMessage = $"{FUNCNAME}: {ID} InstID ({InstID}) doesn't match User {Username} InstID ({UserInstID}) " &
                               $"Or Group {GroupID} InstID ({GroupInstID}) " &
                               $"Or OtherUser {OtherUsername} InstID ({OtherUserInstID}) " &
                               $"Or OtherGroup {OtherGroupID} InstID ({OtherGroupInstID})."
                MyErrorSQL = "DELETE FROM UserUser WHERE ID=" & ID & ";"
                If Skip Then
                    NewError(ErrorMessage, "")
                Else
                    NewError(ErrorMessage, MyErrorSQL)
                    Skip = True
                End If
                errorcode = siGlobs.objUtility.WorseOf(errorcode, 20)
            End If

            MyRecordset.MoveNext()
            NumRecords = NumRecords + 1
        End While
        ShowMsg(String.Format("{0}: {1} records checked.", FUNCNAME, NumRecords), LogLev.Info)
        MyRecordset = Nothing
        ListUserUser = errorcode
    End Function

    ''' <summary>
    ''' Compares the directory tree under each organisation folder in the file store with that
    ''' organisation's folder rows. It proposes rmdir for unknown empty directories and for
    ''' organisations that have no institution row, and mkdir for folder rows with no directory.
    ''' </summary>
    Public Function ListFilesystemDirectories() As Integer
        Const ErrorNameBase As String = ModName & ".ListFilesystemDirectories"

        Dim errorlevel As Integer = 40
        ShowMsg(ErrorNameBase, LogLev.Info)

        Dim totalFiles As Integer

        ' totalFiles counts organisation directories, compared folder directories and leftover
        ' folder rows together, so the summary is not a count of files.
        For Each org As OrgFolder In FileSystem.ListDirectories(FolderPath.Root).OfType(Of OrgFolder)
            totalFiles += 1

            ' Cache the folder IDs which are expected to exist
            Dim dbFolderIDs = ListFoldersInOrg(org.OrgId).ToDictionary(Function(f) f.FolderId.ToString, Function(f) f)

            ' dbFolderIDs is keyed by folder ID as text. Each directory that matches removes its
            ' entry, so the entries left after this loop are folder rows with no directory of the
            ' same name.
            For Each folder As DataFolderPath In FileSystem.ListDirectories(org).OfType(Of DataFolderPath)
                ' A directory named "0" is neither counted nor compared.
                If folder.Name = "0" Then
                    Continue For
                End If

                totalFiles += 1

                If dbFolderIDs.ContainsKey(folder.Name) Then
                    dbFolderIDs.Remove(folder.Name)
                    Continue For
                End If

                ' An unknown directory that still has files is reported without any command, so
                ' nothing inside it is removed by the repair script.
                If FileSystem.ListFiles(folder).Any Then
                    MyMsg = String.Format("{0}: FOLDER ({1}) does not exist in DB, but contains files; will not be deleted this iteration", ErrorNameBase, folder)
                    NewError(MyMsg, String.Empty, String.Empty)
                    errorlevel = siGlobs.objUtility.WorseOf(errorlevel, 20)
                    Continue For
                End If

                MyMsg = String.Format("{0}: FOLDER ({1}) does not exist in DB", ErrorNameBase, folder)

                MyErrorBAT = GetDeleteDirectoryStatement(folder)

                NewError(MyMsg, String.Empty, MyErrorBAT)
                errorlevel = siGlobs.objUtility.WorseOf(errorlevel, 20)
            Next

            ' These are folder rows from ListFoldersInOrg that no listed directory matched. Each
            ' is probed directly before mkdir is proposed.
            For Each folder In dbFolderIDs.Values
                totalFiles += 1

                If FileSystem.Exists(folder) Then
                    Continue For
                End If

                MyMsg = String.Format("{0}: FOLDER ({1}) does not exist in filesystem", ErrorNameBase, folder)

                MyErrorBAT = GetMakeDirectoryStatement(folder)

                NewError(MyMsg, String.Empty, MyErrorBAT)
                errorlevel = siGlobs.objUtility.WorseOf(errorlevel, 20)
            Next

            ' Runs after the folder checks, so for an organisation with no institution row its
            ' subfolders are reported first, since its folder list comes back empty, and the whole
            ' organisation directory is then proposed for rmdir.
            Dim orgExists As Boolean = New SQLBasicBuilder(siGlobs.objWrap, "institutions", True).AddLiteralToSelect("1").AddAndToWhere($"ID={org.OrgId}").SelectExists()

            If Not orgExists Then
                MyMsg = String.Format("{0}: ORG {1} does not exist in DB", ErrorNameBase, org.OrgId)

                MyErrorBAT = GetDeleteDirectoryStatement(org)

                NewError(MyMsg, String.Empty, MyErrorBAT)
                errorlevel = siGlobs.objUtility.WorseOf(errorlevel, 20)
            End If
        Next

        ShowMsg(String.Format("{0}: {1} records checked", ErrorNameBase, totalFiles), LogLev.Info)
        Return errorlevel
    End Function

    ''' <summary>
    ''' Compares each organisation's file rows with the files in the store. It handles thumbnails
    ''' named "&lt;id&gt;t", proposes moves for files in the wrong folder and deletes for unknown
    ''' files, then passes the database files not seen on disk to CheckFilesOnFilesystem.
    ''' </summary>
    Public Function ListFilesystemFiles() As Integer
        Const ErrorNameBase As String = ModName & ".ListFilesystemFiles"

        Dim errorlevel As Integer = 40
        ShowMsg(ErrorNameBase, LogLev.Info)

        Dim totalFiles As Integer
        For Each org As OrgFolder In FileSystem.ListDirectories(FolderPath.Root).OfType(Of OrgFolder)
            ' Both dictionaries are keyed by the DataFilePath's FileName, which ListFilesInOrg
            ' builds from the file row ID. The thumbnail dictionary holds only rows with Thumbnail
            ' = 1, and entries are removed as their thumbnails are accounted for.
            Dim filesFromDatabase = New Dictionary(Of String, DataFilePath)
            Dim thumbnailFilesFromDatabase = New Dictionary(Of String, DataFilePath)
            For Each dbFile In ListFilesInOrg(org.OrgId)
                filesFromDatabase.Add(dbFile.Key.FileName, dbFile.Key)
                If dbFile.Value Then
                    thumbnailFilesFromDatabase.Add(dbFile.Key.FileName, dbFile.Key)
                End If
            Next

            ' Names of move destinations. A file or thumbnail that the repair script will move is
            ' not reported again as missing from its recorded location.
            Dim filesToIgnore As New List(Of String)

            ' Only paths the abstraction recognises as DataFilePath take part. New files are
            ' filtered later, because this full list is also used to clear filesFromDatabase.
            Dim filesFromFileSystem As List(Of FilePathWithTimeStamp) =
                FileSystem.ListFilesWithTimeStamp(org, FileTimestampType.CreatedOrModified).Where(Function(f) TypeOf f.Path Is DataFilePath).ToList()

            ' Files created or modified within FILE_NEWTIME minutes are neither counted nor
            ' judged.
            For Each fileFromFilesystem In filesFromFileSystem.Where(Function(f) Not FileIsNew(f))
                totalFiles += 1
                ' Names ending in "t" are treated as thumbnails and the parent's name is the name
                ' without that last character. Example: "A1B2t" → parent "A1B2".
                If fileFromFilesystem.Path.FileName.EndsWith("t") Then   'is a thumbnail
                    ' It is probably a thumbnail file. We want to verify that the parent file exists in the database and is on the same folder.
                    Dim thumbnailParentFileName As String = fileFromFilesystem.Path.FileName.Substring(0, fileFromFilesystem.Path.FileName.Length - 1)
                    Dim thumbnailParentFile As DataFilePath = If(filesFromDatabase.ContainsKey(thumbnailParentFileName), filesFromDatabase(thumbnailParentFileName), Nothing)
                    If thumbnailParentFile Is Nothing Then
                        MyMsg = String.Format("{0}: THUMBNAIL file ({1}) parent does not exist in DB", ErrorNameBase, fileFromFilesystem.Path)
                        MyErrorBAT = GetDeleteStatement(fileFromFilesystem.Path)
                        NewError(MyMsg, String.Empty, MyErrorBAT)
                        errorlevel = siGlobs.objUtility.WorseOf(errorlevel, 20)
                        thumbnailFilesFromDatabase.Remove(thumbnailParentFileName)
                        Continue For
                    ElseIf Not thumbnailFilesFromDatabase.ContainsKey(thumbnailParentFileName) Then
                        MyMsg = String.Format("{0}: THUMBNAIL file ({1}) parent should not have a thumbnail file", ErrorNameBase, fileFromFilesystem.Path)
                        MyErrorBAT = GetDeleteStatement(fileFromFilesystem.Path)
                        NewError(MyMsg, String.Empty, MyErrorBAT)
                        errorlevel = siGlobs.objUtility.WorseOf(errorlevel, 20)
                        Continue For
                    End If

                    ' Nothing (unknown) counts as "same folder" here, so a move is proposed only
                    ' when both folder IDs are known and differ.
                    Dim inSameFolder As Boolean? = FilesInSameFolder(fileFromFilesystem.Path, thumbnailParentFile)

                    If inSameFolder.HasValue AndAlso Not inSameFolder.Value Then
                        'thumbnailParent and thumbnail are not in the same folder. We can try to fix that by moving the thumbnail to the parent's folder. We should then
                        'mark the thumbnailParentFile as having dealt with its thumbnail, so that if the parent was missing its thumbnail, it would not be flagged as a missing file.
                        MyMsg = String.Format("{0}: THUMBNAIL file ({1}) should be in folder {2}", ErrorNameBase, fileFromFilesystem.Path, thumbnailParentFile.Folder)
                        ' The thumbnail keeps its own name and moves into the parent's recorded
                        ' folder.
                        Dim destination = New DataFilePath(thumbnailParentFile.Folder, fileFromFilesystem.Path.FileName)
                        MyErrorBAT = GetMoveStatement(fileFromFilesystem.Path, destination)
                        NewError(MyMsg, String.Empty, MyErrorBAT)
                        errorlevel = siGlobs.objUtility.WorseOf(errorlevel, 20)
                        filesToIgnore.Add(destination.FileName)

                        ' If we alert the problem, it doesn't matter if the parent has a thumbnail. We add the task of fixing the problem to the command line move command above.
                        Continue For
                    End If

                    ' The parent's thumbnail is present where expected, so it is dropped from the
                    ' set CheckFilesOnFilesystem reports as missing.
                    thumbnailFilesFromDatabase.Remove(thumbnailParentFileName)
                Else
                    ' The file is not a thumbnail.
                    Dim file As DataFilePath = If(filesFromDatabase.ContainsKey(fileFromFilesystem.Path.FileName), filesFromDatabase(fileFromFilesystem.Path.FileName), Nothing)

                    If file Is Nothing Then
                        MyMsg = String.Format("{0}: FILE ({1}) does not exist in DB", ErrorNameBase, fileFromFilesystem.Path)

                        MyErrorBAT = GetDeleteStatement(fileFromFilesystem.Path)

                        NewError(MyMsg, String.Empty, MyErrorBAT)
                        errorlevel = siGlobs.objUtility.WorseOf(errorlevel, 20)
                        filesFromDatabase.Remove(fileFromFilesystem.Path.FileName)

                        Continue For
                    End If

                    ' The disk copy is in a different folder from the one the row records. A move
                    ' keeping the same name is proposed.
                    Dim inSameFolder As Boolean? = FilesInSameFolder(fileFromFilesystem.Path, file)

                    If inSameFolder.HasValue AndAlso Not inSameFolder.Value Then
                        MyMsg = String.Format("{0}: FILE ({1}) should be in folder {2}", ErrorNameBase, fileFromFilesystem.Path, file.Folder)
                        Dim destination = New DataFilePath(file.Folder, fileFromFilesystem.Path.FileName)
                        MyErrorBAT = GetMoveStatement(fileFromFilesystem.Path, destination)
                        NewError(MyMsg, String.Empty, MyErrorBAT)
                        errorlevel = siGlobs.objUtility.WorseOf(errorlevel, 20)
                        filesToIgnore.Add(destination.FileName)
                    End If
                End If
            Next

            ' Every listed disk name is removed, including new files that were skipped above, so
            ' what remains in filesFromDatabase are rows with no disk file of that name anywhere
            ' in the organisation.
            For Each file In filesFromFileSystem
                filesFromDatabase.Remove(file.Path.FileName)
            Next
            'all remaining entries in filesFromDatabase are ones that weren't found on disk

            errorlevel = siGlobs.objUtility.WorseOf(errorlevel, CheckFilesOnFilesystem(filesFromDatabase, thumbnailFilesFromDatabase, filesToIgnore))
        Next

        ShowMsg(String.Format("{0}: {1} records checked", ErrorNameBase, totalFiles), LogLev.Info)
        Return errorlevel
    End Function

    ''' <summary>
    ''' Files without a timestamp are never treated as new. Example: modified 25 minutes ago → 25
    ''' &lt; 60, so the file is skipped this run.
    ''' </summary>
    Private Function FileIsNew(file As FilePathWithTimeStamp) As Boolean
        Return file.Timestamp.HasValue AndAlso DateTime.UtcNow.Subtract(file.Timestamp.Value.DateTime).TotalMinutes < FILE_NEWTIME
    End Function

    ''' <summary>
    ''' Returns a DataFolderPath for each folder row of the organisation whose type is 99, 4, 10,
    ''' 19, 28 or 22, ordered by ID. Folders of other types are not expected as directories by
    ''' ListFilesystemDirectories.
    ''' </summary>
    Private Function ListFoldersInOrg(orgId As Integer) As IEnumerable(Of DataFolderPath)
        Dim folderPaths As IEnumerable(Of DataFolderPath)
        Dim folders As String = SILUtility.MakeQuotedDelimString(",", "",
                                                                 "99",
                                                                 "4",
                                                                 "10",
                                                                 "19",
                                                                 "28",
                                                                 "22")
        Using recs As IRecordset = New SQLBasicBuilder(siGlobs.objWrap, "folders", True) _
                                       .AddColumnToSelect("ID") _
                                       .AddAndToWhere($"InstID={orgId}") _
                                       .AddAndToWhere($"FolderType IN ({folders})") _
                                       .AddColumnToOrderBy("ID", SQLBasicBuilder.OrderDirection.Ascending) _
                                       .SelectQuery()

            ' Each ID from GetList is parsed with Integer.Parse before being wrapped with the
            ' organisation ID.
            folderPaths = siGlobs.objWrap.GetList(recs, False) _
                     .Select(New Func(Of String, Integer)(AddressOf Integer.Parse)) _
                     .Select(Function(folderId As Integer) New DataFolderPath(orgId, folderId))
        End Using

        Return folderPaths
    End Function

    ''' <summary>
    ''' Maps each file row of the organisation to its expected DataFilePath, with True when the
    ''' row's Thumbnail column equals "1". The rows are ordered by folder, then ID.
    ''' </summary>
    Private Function ListFilesInOrg(orgId As Integer) As Dictionary(Of DataFilePath, Boolean)
        Dim query As SQLBasicBuilder = New SQLBasicBuilder(siGlobs.objWrap, "files", True) _
                                       .AddColumnToSelect("ID") _
                                       .AddColumnToSelect("FolderID") _
                                       .AddColumnToSelect("Thumbnail") _
                                       .AddAndToWhere($"InstID={orgId}") _
                                       .AddColumnToOrderBy("FolderID", SQLBasicBuilder.OrderDirection.Ascending) _
                                       .AddColumnToOrderBy("ID", SQLBasicBuilder.OrderDirection.Ascending)
        Dim files As New Dictionary(Of DataFilePath, Boolean)
        Using recs As IRecordset = query.SelectQuery()
            Do Until recs.EOF
                files.Add(New DataFilePath(orgId, CInt(recs.Fields("FolderID").Value), CStr(recs.Fields("ID").Value)), recs.Fields("Thumbnail").Value = "1")
                recs.MoveNext()
            Loop
        End Using
        Return files
    End Function

    ''' <summary>
    ''' Returns True or False only when both paths are DataFilePath and both folders report
    ''' IsFolderIdRecovered. Otherwise it returns Nothing, meaning "cannot tell".
    ''' </summary>
    Private Function FilesInSameFolder(fileA As FilePath, fileB As FilePath) As Boolean?
        Dim dataFileA As DataFilePath = TryCast(fileA, DataFilePath)
        Dim dataFileB As DataFilePath = TryCast(fileB, DataFilePath)

        If dataFileA Is Nothing Or dataFileB Is Nothing Then
            Return Nothing
        End If

        If Not (dataFileA.Folder.IsFolderIdRecovered And dataFileB.Folder.IsFolderIdRecovered) Then
            Return Nothing
        End If

        Return dataFileA.Folder.FolderId = dataFileB.Folder.FolderId
    End Function

    ''' <summary>
    ''' Receives the database files no disk listing matched and the thumbnails not yet accounted
    ''' for. It rechecks each one at its recorded path and proposes row deletions or clearing the
    ''' Thumbnail flag.
    ''' </summary>
    Private Function CheckFilesOnFilesystem(filesFromDatabase As Dictionary(Of String, DataFilePath), thumbnailFilesFromDatabase As Dictionary(Of String, DataFilePath), filesToIgnore As List(Of String)) As Integer
        Const ErrorNameBase As String = ModName & ".CheckFilesOnFilesystem"

        Dim errorlevel As Integer = 40
        Dim msg As String
        Dim errorSql As String

        ' With nothing left to check, it returns 40 without logging a summary.
        If filesFromDatabase.Count <= 0 And thumbnailFilesFromDatabase.Count <= 0 Then
            Return errorlevel
        End If

        For Each fileFromDatabase In filesFromDatabase.Values
            ' A direct probe at the recorded path can still find a file the organisation listing
            ' did not match, and such a file is accepted.
            If FileSystem.Exists(fileFromDatabase) Then
                Continue For
            End If

            If filesToIgnore.Contains(fileFromDatabase.FileName) Then
                Continue For
            End If

            msg = String.Format("{0}: Could not locate file ({1}) in filesystem - Checking database again", ErrorNameBase, fileFromDatabase)
            ShowMsg(msg, LogLev.Info)

            ' The row is looked up again because it may have been removed since the listing. Only
            ' rows that still exist are reported.
            Dim fileExists As Boolean = New SQLBasicBuilder(siGlobs.objWrap, "files", True) _
                .AddLiteralToSelect("1") _
                .AddAndToWhere(String.Format("ID='{0}'", fileFromDatabase.FileName)) _
                .SelectExists()

            If fileExists Then
                msg = String.Format("{0}: FILE ({1}) does not exist in filesystem", ErrorNameBase, fileFromDatabase)

                ' The cleanup covers the file row and its NewFiles, FolderFile and FileTokens
                ' rows, with table names taken from the SqlTable enum.
                errorSql = $"DELETE FROM {SqlTable.Files.GetTableNameAttribute()} WHERE ID='{fileFromDatabase.FileName}';" & vbCrLf &
                        $"DELETE FROM {SqlTable.NewFiles.GetTableNameAttribute()} WHERE FileID='{fileFromDatabase.FileName}';" & vbCrLf &
                        $"DELETE FROM {SqlTable.FolderFile.GetTableNameAttribute()} WHERE FileID='{fileFromDatabase.FileName}';" & vbCrLf &
                        $"DELETE FROM {SqlTable.FileTokens.GetTableNameAttribute()} WHERE FileID='{fileFromDatabase.FileName}';"

                NewError(msg, errorSql, String.Empty)
                errorlevel = siGlobs.objUtility.WorseOf(errorlevel, 20)

                ' Since the row itself is going away, its missing thumbnail is not reported
                ' separately.
                thumbnailFilesFromDatabase.Remove(fileFromDatabase.FileName)
            Else
                msg = String.Format("{0}: Could not locate file ({1}) in database, probably deleted", ErrorNameBase, fileFromDatabase)
                ShowMsg(msg, LogLev.Info)
            End If
        Next

        For Each thumbnailFileFromDatabase In thumbnailFilesFromDatabase.Values
            ' The expected thumbnail sits beside the file in its recorded folder, named after the
            ' file ID plus "t".
            Dim thumbnailFileInPath As DataFilePath = New DataFilePath(thumbnailFileFromDatabase.Folder, thumbnailFileFromDatabase.FileName & "t")

            If FileSystem.Exists(thumbnailFileInPath) Then
                Continue For
            End If

            If filesToIgnore.Contains(thumbnailFileInPath.FileName) Then
                Continue For
            End If

            msg = String.Format("{0}: THUMBNAIL file ({1}) does not exist in filesystem", ErrorNameBase, thumbnailFileInPath)

            ' A missing thumbnail clears the flag on the file row rather than deleting anything.
            errorSql = $"UPDATE files SET Thumbnail=0 WHERE ID='{thumbnailFileFromDatabase.FileName}';"

            NewError(msg, errorSql, String.Empty)
            errorlevel = siGlobs.objUtility.WorseOf(errorlevel, 20)
        Next

        ' This count is taken after the thumbnail removals above, so it may be lower than the
        ' number of entries received.
        ShowMsg(String.Format("{0}: {1} files checked.", ErrorNameBase, filesFromDatabase.Count + thumbnailFilesFromDatabase.Count), LogLev.Info)

        Return errorlevel
    End Function

    ''' <summary>
    ''' Reports expiration policies whose InstID matches no institution and proposes deleting them
    ''' by quoted ID.
    ''' </summary>
    Public Function ListExpirationPolicies() As Integer
        Const FUNCNAME As String = ModName & ".ListExpirationPolicies"
        Dim MyRecordset As ADORecordset = Nothing
        Dim errorcode As Integer
        Dim CheckCode As String
        Dim MyQuery As String
        Dim ID, Name, InstID As String
        Dim InstInstID As Object
        Dim NumRecords As String = CStr(0)

        errorcode = 40
        ShowMsg(FUNCNAME, LogLev.Info)
        MyQuery = "SELECT expirationpolicies.ID,expirationpolicies.Name,expirationpolicies.InstID,institutions.ID AS InstInstID FROM expirationpolicies LEFT JOIN institutions ON expirationpolicies.InstID=institutions.ID WHERE institutions.ID IS NULL;"

        If Not siGlobs.objWrap.DoReadQuery(MyQuery, MyRecordset, False, True) Then
            NewError(FUNCNAME & ": ReadQuery Error: " & MyQuery, "")
            Return 20
        End If

        While MyRecordset.EOF = False
            ID = SILDBWrap.MakeNonNull(MyRecordset.Fields("ID").Value)
            Name = SILDBWrap.MakeNonNull(MyRecordset.Fields("Name").Value)
            InstID = SILDBWrap.MakeNonNull(MyRecordset.Fields("InstID").Value)
            InstInstID = MyRecordset.Fields("InstInstID").Value
            CheckCode = SILDBWrap.MakeNonNull(InstInstID)
            If CheckCode = "" Then
                Dim MyErrorText As String
                MyErrorText = $"{FUNCNAME}: {ID} ({Name}) InstID ({InstID}) is invalid."
                MyErrorSQL = "DELETE FROM expirationpolicies WHERE ID='" & ID & "';"
                NewError(MyErrorText, MyErrorSQL)
                errorcode = siGlobs.objUtility.WorseOf(errorcode, 20)
            End If

            MyRecordset.MoveNext()
            NumRecords = CStr(CDbl(NumRecords) + 1)
        End While
        ShowMsg(FUNCNAME & ": " & NumRecords & " records checked.", LogLev.Info)
        MyRecordset = Nothing
        ListExpirationPolicies = errorcode
    End Function

    ''' <summary>
    ''' Reports reports whose InstID matches no institution. The title, category and type are
    ''' included in the message to help identify each one.
    ''' </summary>
    Public Function ListReports() As Integer
        Const FUNCNAME As String = ModName & ".ListReports"
        Dim MyRecordset As ADORecordset = Nothing
        Dim errorcode As Integer
        Dim CheckCode As String
        Dim MyQuery As String
        Dim ID, Name, Category, InstID, ReportType As String
        Dim InstInstID As Object
        Dim NumRecords As String = CStr(0)

        errorcode = 40
        ShowMsg(FUNCNAME, LogLev.Info)
        MyQuery = "SELECT reports.ID,reports.InstID,reports.ReportTitle,reports.ReportCategory,reports.ReportType,institutions.ID AS InstInstID FROM reports LEFT JOIN institutions ON reports.InstID=institutions.ID WHERE institutions.ID IS NULL;"

        If Not siGlobs.objWrap.DoReadQuery(MyQuery, MyRecordset, False, True) Then
            NewError(FUNCNAME & ": ReadQuery Error: " & MyQuery, "")
            Return 20
        End If

        While MyRecordset.EOF = False
            ID = SILDBWrap.MakeNonNull(MyRecordset.Fields("ID").Value)
            Name = SILDBWrap.MakeNonNull(MyRecordset.Fields("ReportTitle").Value)
            Category = SILDBWrap.MakeNonNull(MyRecordset.Fields("ReportCategory").Value)
            ReportType = SILDBWrap.MakeNonNull(MyRecordset.Fields("ReportType").Value)
            InstID = SILDBWrap.MakeNonNull(MyRecordset.Fields("InstID").Value)
            InstInstID = MyRecordset.Fields("InstInstID").Value
            CheckCode = SILDBWrap.MakeNonNull(InstInstID)
            If CheckCode = "" Then
                Dim MyErrorText As String
                MyErrorText = $"{FUNCNAME}: {ID} (Title='{Name}'; Category={Category}; Type={ReportType}) InstID ({InstID}) is invalid."
                MyErrorSQL = "DELETE FROM reports WHERE ID='" & ID & "';"
                NewError(MyErrorText, MyErrorSQL)
                errorcode = siGlobs.objUtility.WorseOf(errorcode, 20)
            End If

            MyRecordset.MoveNext()
            NumRecords = CStr(CDbl(NumRecords) + 1)
        End While
        ShowMsg(FUNCNAME & ": " & NumRecords & " records checked.", LogLev.Info)
        MyRecordset = Nothing
        ListReports = errorcode
    End Function

    ''' <summary>
    ''' Checks file public-link tokens for a missing file, creator or organisation, disagreeing
    ''' institution IDs, or a deleted file. Each bad token gets one DELETE, however many problems it
    ''' has.
    ''' </summary>
    Public Function ListFilePublicLinks() As Integer
        Const FUNCNAME = ModName & ".ListFilePublicLinks"

        Dim errorlevel As Integer = 40
        ShowMsg(FUNCNAME, LogLev.Info)

        ' The OR conditions select tokens whose organisation, creator or file does not resolve, or
        ' whose file is flagged deleted. The token's own columns and the joined institution IDs
        ' are aliased for the loop below.
        Dim builder = New SQLBasicBuilder(siGlobs.objWrap, SqlTable.FileTokens).
            AddColumnsToSelect(SqlTable.FileTokens, {"ID", "Creator", "FileId", "OrgId"}).
            AddLeftJoin(SqlTable.Institutions, $"{SqlTable.Institutions.GetTableNameAttribute()}.ID = {SqlTable.FileTokens.GetTableNameAttribute()}.OrgId").
            AddAliasColumnToSelect(SqlTable.Institutions, "ID", "InstInstID").
            AddLeftJoin(SqlTable.Users, $"{SqlTable.Users.GetTableNameAttribute()}.Username = {SqlTable.FileTokens.GetTableNameAttribute()}.Creator").
            AddAliasColumnToSelect(SqlTable.Users, "InstID", "UserInstID").
            AddLeftJoin(SqlTable.Files, $"{SqlTable.Files.GetTableNameAttribute()}.ID = {SqlTable.FileTokens.GetTableNameAttribute()}.FileId").
            AddAliasColumnToSelect(SqlTable.Files, "InstID", "FileInstID").
            AddAliasColumnToSelect(SqlTable.Files, "Deleted", "FileDeleted").
            AddOrToWhere($"{SqlTable.Institutions.GetTableNameAttribute()}.ID IS NULL").
            AddOrToWhere($"{SqlTable.Users.GetTableNameAttribute()}.InstID IS NULL").
            AddOrToWhere($"{SqlTable.Files.GetTableNameAttribute()}.InstID IS NULL").
            AddOrToWhere($"{SqlTable.Files.GetTableNameAttribute()}.Deleted = 1")

        Dim numRecords As Long = 0
        Using recordset = builder.SelectQuery()

            Dim errors As New List(Of String)
            Dim cleanupSql As String
            Dim errPrefix As String
            Dim tokenId, creator, fileToken_FileId, fileToken_OrgId As String
            Dim file_InstId, user_InstId, fileDeleted As String

            Do Until recordset.EOF
                errors.Clear()
                tokenId = SILDBWrap.MakeNonNull(recordset.Fields("ID").Value)
                creator = SILDBWrap.MakeNonNull(recordset.Fields("Creator").Value)
                fileToken_FileId = SILDBWrap.MakeNonNull(recordset.Fields("FileId").Value)
                fileToken_OrgId = SILDBWrap.MakeNonNull(recordset.Fields("OrgId").Value)
                Dim inst_ID = SILDBWrap.MakeNonNull(recordset.Fields("InstInstID").Value)
                user_InstId = SILDBWrap.MakeNonNull(recordset.Fields("UserInstID").Value)
                file_InstId = SILDBWrap.MakeNonNull(recordset.Fields("FileInstID").Value)
                fileDeleted = SILDBWrap.MakeNonNull(recordset.Fields("FileDeleted").Value)

                errPrefix = $"{FUNCNAME}: Public link ({tokenId})"
                If String.IsNullOrEmpty(file_InstId) Then errors.Add($"{errPrefix} FileID ({fileToken_FileId}) is invalid.")
                If String.IsNullOrEmpty(user_InstId) Then errors.Add($"{errPrefix} UserName ({creator}) is invalid.")
                If String.IsNullOrEmpty(inst_ID) Then errors.Add($"{errPrefix} OrgId ({fileToken_OrgId}) is invalid.")

                ' Also fires whenever the file or creator lookup is empty, since "" differs from
                ' the token's OrgId. Example: token org "5" with a missing file produces both
                ' "FileID invalid" and the mismatch message.
                If fileToken_OrgId <> file_InstId OrElse fileToken_OrgId <> user_InstId Then
                    errors.Add($"{errPrefix} OrgId {fileToken_OrgId} doesn't match User {creator} InstID ({user_InstId}) or File {fileToken_FileId} InstID ({file_InstId}).")
                End If
                If fileDeleted = "1" Then
                    errors.Add($"{errPrefix} File ({fileToken_FileId}) Deleted=1.")
                End If

                ' All of a token's messages are reported together. Only the first carries the
                ' DELETE, because cleanupSql is cleared after the first NewError call.
                If errors.Count > 0 Then
                    cleanupSql = $"DELETE FROM {SqlTable.FileTokens.GetTableNameAttribute()} WHERE ID='{tokenId}';"
                    For Each item In errors
                        NewError(item, cleanupSql)
                        cleanupSql = String.Empty
                    Next
                    errorlevel = siGlobs.objUtility.WorseOf(errorlevel, 20)
                End If

                recordset.MoveNext()
                numRecords += 1
            Loop
        End Using

        ShowMsg($"{FUNCNAME}: {numRecords} records checked.", LogLev.Info)
        Return errorlevel
    End Function

    ''' <summary>
    ''' Builds a console logger writing to standard output and standard error. It must run before
    ''' InitArgs and before siGlobs is initialised, because both take _logger.
    ''' </summary>
    Public Sub InitLogger(configProvider As IConfigurationProvider)
        'initialize the console logger
        SILUtility.SetConsoleToUTF8()
        Dim settings = configProvider.GetConfiguration(Of DebugLogSettings)
        Dim cl = New SimpleLogger(
            Console.Out,
            Console.Error,
            New DefaultDateTimeProvider())

        ' The level is the configured DebugLevel when it is above LogLev.Info in the enum's
        ' ordering, and Info otherwise.
        cl.Level = If(settings.DebugLevel > LogLev.Info, settings.DebugLevel, LogLev.Info)

        cl.SetStandardPrefixes()
        _logger = cl
    End Sub

    ''' <summary>
    ''' Picks the blob-backed or local file system from the blob settings' IsEnabled flag and stores
    ''' the flag for GetRegistrysettings.
    ''' </summary>
    Public Sub InitArgs(configProvider As IConfigurationProvider)
        IsAzureBlob = configProvider.GetConfiguration(Of AzureBlobSettings)().IsEnabled
        FileSystem = If(IsAzureBlob,
                        New AzureFileSystemFactory(_logger, configProvider).Create(),
                        New LocalFileSystemFactory(_logger, configProvider).Create())
    End Sub

    Sub GetRegistrysettings()
        ' With On Error Resume Next, a failing line is skipped and the next one runs, so a failed
        ' read leaves that setting at whatever value it already had.
        On Error Resume Next

        ' Get info from registry settings.
        RegFromAddress = RegUtility.GetSILRegValueDef("EmailAddrAutomation")
        If RegFromAddress = "" Then
            RegFromAddress = FROMADDRESS
        End If

        ' The files base directory from system settings. It falls back to a relative path when
        ' empty, and is replaced by "Files/" when blob storage is enabled.
        RootDir = SystemSettings.FilesBaseDir
        If RootDir.Length = 0 Then
            RootDir = "ValvoVexDMZ" & Path.DirectorySeparatorChar & "files"
        End If
        If IsAzureBlob Then
            RootDir = "Files/"
        End If

        ' Copies the XSL root from system settings into the utility object before any check runs.
        siGlobs.objUtility.XSLPath = SystemSettings.XSLPathRoot
    End Sub

    ''' <summary>
    ''' Appends rather than overwrites, so ConsistencyCheck.ok collects one line per successful run
    ''' in the working directory.
    ''' </summary>
    Public Sub SignalSuccess(message As String)
        TechBase.AppendStringToFile("ConsistencyCheck.ok", message)
    End Sub

    ''' <summary>
    ''' Logs the same message at Warning and then at Error.
    ''' </summary>
    Public Sub SignalError(message As String)
        _logger.Warning(message)
        _logger.[Error](message)
    End Sub

    ''' <summary>
    ''' The repair files are written by appending, so they must be deleted before the checks run, or
    ''' the script would mix this run's statements with a previous run's.
    ''' </summary>
    Public Sub ClearRepairFiles()
        Dim filePath As String = "ConsistencyCheck.SQL"

        If File.Exists(filePath) Then
            File.Delete(filePath)
        End If

        filePath = "ConsistencyCheck.CRS"

        If File.Exists(filePath) Then
            File.Delete(filePath)
        End If
    End Sub

    ''' <summary>
    ''' Writes each file only when it has content. An empty builder leaves no file behind, because
    ''' ClearRepairFiles already removed the old one.
    ''' </summary>
    Public Sub WriteRepairFiles()
        If ErrorsSQL.Length > 0 Then
            TechBase.AppendStringToFile("ConsistencyCheck.SQL", ErrorsSQL.ToString())
        End If

        If ErrorsBAT.Length > 0 Then
            TechBase.AppendStringToFile("ConsistencyCheck.CRS", ErrorsBAT.ToString())
        End If
    End Sub

    ''' <summary>
    ''' Joins the path parts with "|" instead of a directory separator. Example: parts 12, 345 and
    ''' abc become "12|345|abc", and every CRS command uses this form.
    ''' </summary>
    Public Function PathToString(dataPath As IFileSystemPath) As String
        Return String.Join("|", dataPath.Parts)
    End Function

    ''' <summary>
    ''' Produces a del line quoting the joined path.
    ''' </summary>
    Public Function GetDeleteStatement(dataPath As IFileSystemPath) As String
        Return $"del ""{PathToString(dataPath)}"""
    End Function

    ''' <summary>
    ''' Produces an mkdir line for a folder row whose directory is missing.
    ''' </summary>
    Public Function GetMakeDirectoryStatement(dataPath As IFileSystemPath) As String
        Return $"mkdir ""{PathToString(dataPath)}"""
    End Function

    ''' <summary>
    ''' Produces an rmdir line for an unknown folder or organisation directory.
    ''' </summary>
    Private Function GetDeleteDirectoryStatement(dataFolderPath As IFileSystemPath) As String
        Return $"rmdir ""{PathToString(dataFolderPath)}"""
    End Function

    ''' <summary>
    ''' Produces a move line with the quoted source and destination, used when a file or thumbnail
    ''' sits in the wrong folder.
    ''' </summary>
    Private Function GetMoveStatement(source As IFileSystemPath, destination As IFileSystemPath) As String
        Return $"move ""{PathToString(source)}"" ""{PathToString(destination)}"""
    End Function

    ''' <summary>
    ''' The order matters. The logger comes first, then the file system, then the builders and
    ''' database globals, then the settings that depend on the blob flag, and the repair files are
    ''' cleared before any check can add to them.
    ''' </summary>
    Public Sub Main()

        Dim configProvider As New DefaultConfigurationProvider()
        InitLogger(configProvider)
        InitArgs(configProvider)

        Dim RegHostName As String = System.Net.Dns.GetHostName

        ErrorsText = New StringBuilder
        ErrorsSQL = New StringBuilder
        ErrorsBAT = New StringBuilder

        siGlobs = New SILGlobals
        siGlobs.InitGlobals(_logger)
        ' If the database connection failed, the run ends right after the next check, without
        ' writing repair files or sending mail.
        siGlobs.InitVariables(False)

        TotalErrors = CStr(0)

        If siGlobs.DBConnected = False Then
            MyMsg = String.Format("{0}: Failed to Open Database.", ModName)
            SignalError(MyMsg)
            Return
        End If

        MyMsg = String.Format("{0} starting. Transfer version {1}", ModName, "13.0.3.41")
        ShowMsg(MyMsg, LogLev.Info)

        ' Get registry settings
        GetRegistrysettings()

        ' Delete ConsistencyCheck.SQL and ConsistencyCheck.CRS if they exist.
        ClearRepairFiles()

        ' Each check is run in this fixed order and its level folded in. A check that reports
        ' nothing returns 40 and leaves the level unchanged.
        errcode = 40
        errcode = siGlobs.objUtility.WorseOf(errcode, ListInstitutions())
        errcode = siGlobs.objUtility.WorseOf(errcode, ListHostPermits())
        errcode = siGlobs.objUtility.WorseOf(errcode, ListFolders())
        errcode = siGlobs.objUtility.WorseOf(errcode, ListUsers())
        errcode = siGlobs.objUtility.WorseOf(errcode, ListGroups())
        errcode = siGlobs.objUtility.WorseOf(errcode, ListGroupUser())
        errcode = siGlobs.objUtility.WorseOf(errcode, ListUserHostPermits())
        errcode = siGlobs.objUtility.WorseOf(errcode, ListFiles())
        errcode = siGlobs.objUtility.WorseOf(errcode, ListNewFiles())
        errcode = siGlobs.objUtility.WorseOf(errcode, ListFolderFile())
        errcode = siGlobs.objUtility.WorseOf(errcode, ListFolderUsers())
        errcode = siGlobs.objUtility.WorseOf(errcode, ListUserUser())
        errcode = siGlobs.objUtility.WorseOf(errcode, ListFilesystemDirectories())
        errcode = siGlobs.objUtility.WorseOf(errcode, ListFilesystemFiles())
        errcode = siGlobs.objUtility.WorseOf(errcode, ListCerts())
        errcode = siGlobs.objUtility.WorseOf(errcode, ListExpirationPolicies())
        errcode = siGlobs.objUtility.WorseOf(errcode, ListReports())
        errcode = siGlobs.objUtility.WorseOf(errcode, ListFilePublicLinks())

        ' Still 40 means no check reported anything. The success line goes both to the log and to
        ' ConsistencyCheck.ok.
        If errcode = 40 Then
            MyMsg = String.Format("{0}: Complete - No errors.", ModName)
            ShowMsg(MyMsg, LogLev.Info)
            SignalSuccess(MyMsg)
        Else
            ' A level worse than 20 is reported as a failure, and no repair files or email are
            ' produced. A level of exactly 20 falls through to the reporting branch.
            If siGlobs.objUtility.IsWorseThan(errcode, 20) Then
                MyMsg = String.Format("{0}: Failed.", ModName)
                SignalError(MyMsg)
            Else
                MyMsg = $"{ModName}: found {TotalErrors} errors."
                ShowMsg(MyMsg, LogLev.Info)

                ' Write ConsistencyCheck.SQL if needed.
                ' Write ConsistencyCheck.CRS if needed.
                WriteRepairFiles()

                EmailAddress = RegUtility.GetSILRegValueDef("EmailAddrForErrors")
                ' The host name obtained at startup appears twice, so the reader knows on which
                ' server to run the fix-up.
                Dim MsgBod As String = "The following consistency errors were detected on host '" &
                                       RegHostName &
                                       "'. To correct these errors, please run the DBFixup program from Start | Programs | ValvoVex Transfer, on the ValvoVex Transfer server '" &
                                       RegHostName & "'."
                ' On a resiliency node outside a web farm, the mail adds a note limiting the fix
                ' to the primary node.
                If SILUtility.StrToBool(siGlobs.ResiliencyNode) And Not siGlobs.InWebfarm Then
                    MsgBod &= vbCrLf & vbCrLf & "This should be done on the primary resiliency node only."
                End If

                ' The limit is counted in characters: 5242880 is 5 × 1024 × 1024. Above it, the
                ' mail points to the log instead of including the text.
                If ErrorsText.Length > MAX_EMAIL_MSG_SIZE Then
                    MsgBod += vbCrLf & vbCrLf & vbCrLf & "Error text is too large to include in this message. Please check the ConsistencyCheck log on the above host for a complete list of consistency errors."
                Else
                    MsgBod += vbCrLf & vbCrLf & vbCrLf & ErrorsText.ToString
                End If

                ' Send an email to EmailAddress with MsgBod as the body.
                Dim EmailErrorText As String = Nothing
                ' errcode is reused for the mail result. 40 is treated as sent, and EmailErrorText
                ' receives the failure reason otherwise.
                errcode = siGlobs.objUtility.SendEmail("",
                                                       EmailAddress,
                                                       New MailAddress(RegFromAddress),
                                                       "Consistency Errors",
                                                       MsgBod,
                                                       "",
                                                       False,
                                                       "",
                                                       "",
                                                       "",
                                                       "",
                                                       EmailErrorText,
                                                       "",
                                                       Nothing,
                                                       Nothing,
                                                       "")
                ShowMsg("Sending email: " & MsgBod, LogLev.Info)
                If errcode <> 40 Then
                    MyMsg = String.Format("{0}: Unable to send Email: {1}", ModName, EmailErrorText)
                    SignalError(MyMsg)
                Else
                    ' After a successful send, MyMsg still holds the "found N errors" line, which
                    ' is appended to ConsistencyCheck.ok.
                    SignalSuccess(MyMsg)
                End If

            End If
        End If

        MyMsg = ModName & ": finished"
        ShowMsg(MyMsg, LogLev.Info)

        ' Clean up objects.
        siGlobs.CleanupVariables()
        ' Runs on every path that reached the checks, whether the run was clean, failed or
        ' reported errors.
        siGlobs.UnmountShareIfNecessary()

    End Sub

End Module
