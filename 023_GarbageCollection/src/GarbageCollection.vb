' Clears out expired data in one run: stale "new" markers, aged files in folders with clean type
' 2, partial uploads older than a day, empty subfolders, holding-tank certificate rows and old
' message posts. It then recalculates folder byte totals and removes day-old checkpoint, MDN and
' package temp files. Main sets up the logger, the file system and siGlobs in that order, then
' builds each selection with SQLBasicBuilder and hands it to a worker. Each worker counts matches,
' handles at most DELETE_LIMIT per pass, sleeps and recounts. Workers share the module fields, and
' Main folds their result levels with WorseOf into one pass or fail outcome.
Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.DMZ.Core
Imports ValvoVex.DMZ.Crosscutting.Contracts
Imports ValvoVex.DMZ.Crosscutting.Contracts.Settings
Imports ValvoVex.DMZ.Application.Contracts.FileSystem
Imports ValvoVex.DMZ.Application.Contracts.Infrastructure.Data

Module GarbageCollection

    ''' <summary>
    ''' Set by InitLogger and used by ShowMsg and SignalError, so InitLogger has to run before
    ''' anything that logs.
    ''' </summary>
    Private _logger As IApplicationLogger
    ''' <summary>
    ''' Created in Main. It supplies the database wrapper, the file and folder engines, the user
    ''' identity switcher and the utility helpers that every database worker calls.
    ''' </summary>
    Private siGlobs As SILGlobals
    '  Registry Settings
    Private RootDir As String
    Private RegsiLockURL As String
    ''' <summary>
    ''' Filled from SystemSettings.XSLPathRoot. DeleteFileEntriesInQuery re-applies it to the
    ''' utility after each identity switch.
    ''' </summary>
    Private RegTemplatePath As String
    Const ModName = "GarbageCollection"
    ''' <summary>
    ''' Holds a LogLev value as a String. Main starts it at Info and folds each step's result into
    ''' it with WorseOf, converting it with Convert.ToInt32 each time.
    ''' </summary>
    Private errcode As String
    ''' <summary>
    ''' Scratch buffer for the message about to be logged; each use overwrites it.
    ''' </summary>
    Private MyMsg As String
    ''' <summary>
    ''' The email counters are set to 0 in Main and are read only by the summary branch at the end
    ''' of Main.
    ''' </summary>
    Private TotalEmails As String
    Private ProblemEmails As String
    Private SkippedEmails As String
    ''' <summary>
    ''' Files actually removed by DeleteFileEntriesInQuery, summed across all its batches, and
    ''' reported in the final summary.
    ''' </summary>
    Private TotalDeleted As Integer
    ''' <summary>
    ''' Sum of batch sizes handled by DeleteNewFileEntriesInQuery, over both the file pass and the
    ''' message pass.
    ''' </summary>
    Private TotalDeletedNew As Integer
    ''' <summary>
    ''' Batch sizes added by DeleteHoldingTank; the summary reports them as session-related entries.
    ''' </summary>
    Private TotalDeletedPerm As Integer
    ''' <summary>
    ''' Batch sizes added by DeleteOldMsgPostsEntries.
    ''' </summary>
    Private TotalDeletedMsgPostsRecords As Integer
    ''' <summary>
    ''' Storage backend chosen by InitArgs, either Azure blob or local. DeletePartialFiles and
    ''' DeleteCheckpointFiles delete through it.
    ''' </summary>
    Private FileSystem As IFileSystem
    ''' <summary>
    ''' When True, Main skips the MDN and PkgTemp cleanup, which works directly on local disk paths.
    ''' </summary>
    Private IsAzureBlob As Boolean

    ''' <summary>
    ''' Rows handled per pass in every batch loop. It is also the Thread.Sleep argument in
    ''' milliseconds, so full batches are one second apart.
    ''' </summary>
    Private Const DELETE_LIMIT = 1000

    Public Sub ShowMsg(message As String, Optional logLevel As LogLev = LogLev.Warning)
        _logger.LogMessage(logLevel, message)
    End Sub

    ' ------------------------------------------------------------------------------------------
    '               Main delete loop
    ' ------------------------------------------------------------------------------------------
    Public Function DeleteFileEntriesInQuery(cleanfiles As SQLBasicBuilder) As String
        ' Counts the matching files, then repeatedly selects candidates and deletes each one
        ' through fileEngine.FileDelete while acting as the row's institution. It recounts only
        ' after a full batch. The result is Info, or Error if the count failed or any delete
        ' failed.
        Dim CountDelete As Long
        Dim ProgressBarTotal As String
        Dim CleanPath As String
        Dim FolderPath As String
        Dim FileName As String
        ' Holds the InstID currently being acted as; -1 means none. Rows with a real InstID
        ' therefore trigger ActAsAutomation on first sight.
        Dim WentBad As Integer = -1
        CountDelete = 0
        ' Starts at Info and becomes Error on any failed delete. It is not reset between batches.
        Dim ThisErrcode As Integer = LogLev.Info

        ' Get total records to delete
        Try
            ' The numeric count is stored in a String; the comparisons below convert it back. If
            ' the count throws, Error is returned before anything is deleted.
            ProgressBarTotal = cleanfiles.CountQuery("")
        Catch ex As Exception
            ShowMsg($"{ModName}.{NameOf(DeleteFileEntriesInQuery)}: Could Not Check Database", LogLev.Error)
            ' The LogLev value is converted to this function's String return type; Main turns it
            ' back with Convert.ToInt32.
            Return LogLev.Error
        End Try
        MyMsg = $"{ModName}.{NameOf(DeleteFileEntriesInQuery)}: {ProgressBarTotal} Files to be deleted."
        ShowMsg(MyMsg)

        ' Example: 2500 matches are capped to 1000 for the first pass; after the sleep a recount
        ' of 1500 is capped again. A later recount of 500 gives a pass that is not full, so the
        ' loop ends after it.
        While ProgressBarTotal > 0

            ' If total to delete is more than delete-limit, just do the delete limit at a time
            If ProgressBarTotal > DELETE_LIMIT Then ProgressBarTotal = DELETE_LIMIT

            ' Iterate the files on disk and each replica
            CountDelete = 0
            ' The same query runs again on each pass instead of paging, so each pass advances only
            ' to the extent that rows removed in earlier passes stop matching.
            Using cleanfilerecs As IRecordset = cleanfiles.SelectQuery() ' ### SELECT files in the subs to cleanup
                If cleanfilerecs IsNot Nothing Then
                    ' Begin loop of files to delete
                    If Not cleanfilerecs.EOF Then

                        While Not cleanfilerecs.EOF
                            ' A null InstID becomes -1. That equals the starting value of WentBad,
                            ' so such rows before any real InstID run without an identity switch.
                            Dim currInstID As Integer = SILDBWrap.MakeNonNull(cleanfilerecs("InstID").Value, -1)
                            ' If InstID changed, change ActAsAutomation
                            If currInstID <> WentBad Then
                                WentBad = currInstID
                                ' The query orders rows by InstID, so this switch happens once per
                                ' institution rather than once per file.
                                siGlobs.objUser.ActAsAutomation(currInstID)
                                ' Set the correct XSL Path
                                siGlobs.objUtility.XSLPath = RegTemplatePath
                            End If

                            ' Get and format the file path
                            CleanPath = SILDBWrap.MakeNonNull(cleanfilerecs("ID").Value, "")
                            ' A null folder path or name becomes an empty string. FileName is used
                            ' only in log text; the delete itself uses the ID.
                            FolderPath = SILDBWrap.MakeNonNull(cleanfilerecs("FolderPath").Value, "")
                            FileName = FolderPath & "/" & SILDBWrap.MakeNonNull(cleanfilerecs("Name").Value, "")
                            ' Only numeric IDs reach FileDelete. Others are logged at Error level
                            ' and skipped, but ThisErrcode stays unchanged.
                            If IsNumeric(CleanPath) Then
                                ' Get file age
                                Dim FileAge = New String(4) {}
                                ' Five parts joined by String.Concat into a log tag of the form
                                ' CleanType-CleanTime-UploadStamp; for example, clean type 2 with
                                ' 30 days gives "2-30-" followed by the stamp.
                                FileAge(0) = SILDBWrap.MakeNonNull(cleanfilerecs("CleanType").Value, "")
                                FileAge(1) = "-"
                                FileAge(2) = SILDBWrap.MakeNonNull(cleanfilerecs("CleanTime").Value, "")
                                FileAge(3) = "-"
                                FileAge(4) = SILDBWrap.MakeNonNull(cleanfilerecs("UploadStamp").Value, "")

                                ' Now we have a safe, valid format; delete the file
                                If siGlobs.objEngine.fileEngine.FileDelete(CleanPath, True, True) Then
                                    ' CountDelete counts only confirmed deletes, so a failed file
                                    ' keeps its row and matches again on the next pass.
                                    MyMsg = $"{ModName}.{NameOf(DeleteFileEntriesInQuery)}: Deleted '{FileName}' ('{CleanPath}') OK   ##{String.Concat(FileAge)}"
                                    ShowMsg(MyMsg, LogLev.Info)
                                    ' Increment count of files actually deleted
                                    CountDelete += 1
                                Else ' Problem deleting file
                                    ' The failure is logged with the same tag, so the folder's
                                    ' clean settings and the upload time are visible in the log.
                                    MyMsg = $"{ModName}.{NameOf(DeleteFileEntriesInQuery)}: FAILED TO DELETE '{FileName}' ('{CleanPath}')  ##{String.Concat(FileAge)}"
                                    ShowMsg(MyMsg, LogLev.Error)
                                    ' WorseOf keeps the more severe level, so once Error is
                                    ' reached later successes cannot lower it.
                                    ThisErrcode = siGlobs.objUtility.WorseOf(ThisErrcode, LogLev.Error)
                                End If
                            Else
                                MyMsg = $"{ModName}.{NameOf(DeleteFileEntriesInQuery)}: WARNING: ENCOUNTERED NON-NUMERIC ID '{CleanPath}' DURING QUERY"
                                ShowMsg(MyMsg, LogLev.Error)
                            End If

                            ' Move on to the next file ID
                            cleanfilerecs.MoveNext()
                        End While
                        ' Restore ActAsAutomation
                        WentBad = -1
                        ' After every non-empty batch, the identity returns to anonymous so later
                        ' steps do not run as the last institution. WentBad is reset as well, so
                        ' the next batch switches again on its first row.
                        siGlobs.objUser.ActAsAnonymous()
                    Else
                        ' An empty recordset here adds nothing to TotalDeleted and leaves
                        ' ThisErrcode unchanged.
                        MyMsg = $"{ModName}.{NameOf(DeleteFileEntriesInQuery)}: Found NO old file entries."
                        ShowMsg(MyMsg, LogLev.Info)
                    End If
                Else
                    ' A Nothing recordset is logged at Error level but does not change
                    ' ThisErrcode.
                    MyMsg = $"{ModName}.{NameOf(DeleteFileEntriesInQuery)}: WARNING: QUERY RETURNED NULL RECORDSET"
                    ShowMsg(MyMsg, LogLev.Error)
                End If
            End Using

            ' Set to what we actually deleted rather than just what we found
            TotalDeleted += CountDelete

            ' Check if the query returned the full delete limit of candidates
            If ThisErrcode <> LogLev.Info Then
                ' Uses the capped count; for example, a cap of 1000 with 990 deleted reports 10 of
                ' 1000. ThisErrcode is not reset per batch, so after one failure every later batch
                ' logs through this branch.
                MyMsg = $"{ModName}.{NameOf(DeleteFileEntriesInQuery)}: {ProgressBarTotal - CountDelete} of {ProgressBarTotal} files could not be not deleted."
                ShowMsg(MyMsg, LogLev.Error)
            Else
                MyMsg = $"{ModName}.{NameOf(DeleteFileEntriesInQuery)}: Deleted {CountDelete} files OK."
                ' Reached only while no delete has failed in this call.
                ShowMsg(MyMsg)
            End If

            ' If we deleted a full block of candidates, check if we need to do another batch
            If ProgressBarTotal = DELETE_LIMIT Then
                ' Sleep to let other call centers select for update
                System.Threading.Thread.Sleep(DELETE_LIMIT)
                ' Now get the total number left to delete
                Try
                    ' Only a full batch causes a recount. A partial batch means the candidates ran
                    ' out, so the Else branch ends the loop.
                    ProgressBarTotal = cleanfiles.CountQuery("")
                Catch exTot As Exception
                    ShowMsg($"{ModName}.{NameOf(DeleteFileEntriesInQuery)}: Could Not Check Database", LogLev.Error)
                    ' A failed recount returns Error at once; files deleted in earlier batches
                    ' stay counted in TotalDeleted.
                    Return LogLev.Error
                End Try
            Else
                ' Forces the While condition false after a batch smaller than DELETE_LIMIT.
                ProgressBarTotal = 0
            End If

        End While

        ' Info or Error, returned as a String.
        DeleteFileEntriesInQuery = ThisErrcode

    End Function

    ' ------------------------------------------------------------------------------------------
    '               de-registration of deleted file on newfiles table
    ' ------------------------------------------------------------------------------------------
    Public Function DeleteNewFileEntriesInQuery(deadnewfiles As SQLBasicBuilder, Label As String) As String
        ' Counts the expired newfiles rows, then for each batch joins the selected IDs into one
        ' list and removes them with a single DELETE ... IN statement. It repeats while full
        ' batches are found. Label changes only the log text.
        Dim Total As Integer
        Dim Sql As String
        Dim idList As String

        ' Get total records to delete
        Try
            ' If the count throws, Error is returned before any delete.
            Total = deadnewfiles.CountQuery("")
        Catch ex As Exception
            ShowMsg($"{ModName}.{NameOf(DeleteNewFileEntriesInQuery)}: Could Not Check Database", LogLev.Error)
            Return LogLev.Error
        End Try
        ' Plain concatenation here, so this line lacks the module and method prefix the other
        ' messages carry.
        MyMsg = Total & " New " & Label & " entries to be deleted."
        ShowMsg(MyMsg)

        ' Delete the files in disk and entires in the database
        Do While Total > 0

            ' If total is more than delete-limit, just do the delete limit at a time
            If Total > DELETE_LIMIT Then Total = DELETE_LIMIT

            ' Do the delete
            Using newfilerecs As IRecordset = deadnewfiles.SelectQuery()
                ' Joins the recordset's IDs with commas and an empty quote string, giving an
                ' unquoted list such as 12,15,40 for the numeric ID column.
                idList = siGlobs.objWrap.GetDelimitedString(newfilerecs, ",", "")
            End Using
            ' An empty list ends the loop even if the count said otherwise, so no DELETE with an
            ' empty IN () is sent.
            If idList.Length > 0 Then
                ' ### DELETE archived files
                Sql = "DELETE FROM newfiles WHERE ID IN (" & idList & ");"
                ' Only newfiles rows are removed here; the files they point to stay in place.
                If siGlobs.objWrap.DoUpdateQuery(Sql, Nothing) Then
                    ShowMsg($"{ModName}.{NameOf(DeleteNewFileEntriesInQuery)}: Deleted {Total} entries from new files table.")
                Else
                    ShowMsg($"{ModName}.{NameOf(DeleteNewFileEntriesInQuery)}: NewFiles could not be not deleted.", LogLev.Error)
                End If
                ' Adds the capped batch size whatever DoUpdateQuery returned.
                TotalDeletedNew += Total
            Else
                Total = 0
            End If

            ' Example: a Total of 1000 means a full batch, so the code sleeps one second and
            ' recounts; a Total of 340 is set to 0 and the loop stops.
            If Total = DELETE_LIMIT Then
                ' Sleep to let other call centers select for update
                System.Threading.Thread.Sleep(DELETE_LIMIT)
                ' Now get the total number left to delete
                Try
                    Total = deadnewfiles.CountQuery("")
                Catch exTot As Exception
                    ShowMsg($"{ModName}.{NameOf(DeleteNewFileEntriesInQuery)}: Could Not Check Database", LogLev.Error)
                    Return LogLev.Error
                End Try
            Else
                Total = 0
            End If

        Loop

        ' Once the first count succeeds, the result is Info; a failed DELETE is only logged.
        Return LogLev.Info

    End Function

    ' ------------------------------------------------------------------------------------------
    '      This deletes rows in the Files table that have been marked as 'partial' files
    ' ------------------------------------------------------------------------------------------
    Public Function DeletePartialFiles(ByVal NiceNow As String) As Integer
        ' Finds Files rows with Deleted 1 or 2 uploaded more than 24 hours before NiceNow and
        ' deletes each file from storage. Its Files and NewFiles rows are removed only when that
        ' storage delete succeeds. The result is Error if any storage delete failed.
        Dim Sql As String
        Dim TotalFound As Integer = 0
        ' This local shadows the module-level TotalDeleted, so partial-file deletions do not
        ' appear in Main's final summary.
        Dim TotalDeleted As Integer = 0
        ' Default result; the first failed file sets it to Error and nothing resets it.
        DeletePartialFiles = LogLev.Info

        ' Total up the files to be deleted
        Sql = "SELECT ID,InstID,FolderID FROM Files WHERE (Deleted=1 OR " &
              "Deleted=2)" &
              " AND UploadStamp < TIMESTAMPADD(HOUR,-24," & NiceNow & ");"
        ' NiceNow is concatenated into the SQL as it is. Main passes the string returned by
        ' objWrap.NiceNow.
        Dim rsPartials As ADORecordset = Nothing
        siGlobs.objWrap.DoReadQuery(Sql, rsPartials, True, True)
        ' If the read fails and rsPartials stays Nothing, the function returns Info without
        ' logging anything.
        If rsPartials IsNot Nothing Then

            ' RecordCount is used only for the log line; the loop itself runs until EOF.
            TotalFound = rsPartials.RecordCount
            MyMsg = $"{ModName}.{NameOf(DeletePartialFiles)}: Found {TotalFound} partial files to delete"
            ShowMsg(MyMsg)

            ' Delete the files in disk and entires in the database
            Dim ErrorText = String.Empty
            ' ErrorCode and ErrorText live outside the loop and are set only on failure, so each
            ' failure message shows that file's values.
            Dim ErrorCode As Integer
            While Not rsPartials.EOF

                ' Track whether or not we encounter problems with this iteration
                Dim ThisErrcode As Integer = LogLev.Info

                ' Get info on this file for deletion
                Dim InstID As String = SILDBWrap.MakeNonNull(rsPartials("InstID").Value, "")
                ' The IDs are read as strings; InstID and FolderID must be numeric text, because
                ' CInt converts them below.
                Dim FileID As String = SILDBWrap.MakeNonNull(rsPartials("ID").Value, "")
                Dim FolderID As String = SILDBWrap.MakeNonNull(rsPartials("FolderID").Value, "")

                ' Delete the file
                Dim FileObj = New DataFilePath(CInt(InstID), CInt(FolderID), FileID)
                ' Storage is deleted first, so a failed file keeps its database rows and matches
                ' again on the next run.
                Dim result = FileSystem.Delete(FileObj)
                If Not result.IsSuccessful Then
                    ThisErrcode = LogLev.Error
                    ErrorCode = result.Error.ErrorCode
                    ErrorText = result.Error.Description
                End If

                ' Check for errors
                If siGlobs.objUtility.IsWorseThan(ThisErrcode, LogLev.Info) Then
                    MyMsg = $"{ModName}.{NameOf(DeletePartialFiles)}: Unable to delete file {FileObj}: {ErrorCode} {ErrorText}"
                    ShowMsg(MyMsg, LogLev.Error)
                    DeletePartialFiles = LogLev.Error
                Else
                    ' Delete file entries in Files table in DB
                    Sql = "DELETE FROM Files WHERE ID='" & FileID & "';"
                    ' The results of both row deletes are not checked; the file is counted once
                    ' storage removal succeeded.
                    siGlobs.objWrap.DoUpdateQuery(Sql, Nothing)

                    ' Delete file entries in NewFiles table in DB
                    Sql = "DELETE FROM NewFiles WHERE FileID='" & FileID & "';"
                    siGlobs.objWrap.DoUpdateQuery(Sql, Nothing)
                    TotalDeleted += 1
                End If

                ' Move on to next file
                rsPartials.MoveNext()

            End While

            ' Log number deleted
            If TotalDeleted > 0 Then
                ' Nothing is logged when no file was deleted, including when none were found.
                MyMsg = $"{ModName}.{NameOf(DeletePartialFiles)}: Deleted {TotalDeleted} partial files"
                ShowMsg(MyMsg)
            End If
        End If
    End Function

    ' ------------------------------------------------------------------------------------------
    '      This deletes empty subfolders with cleantype=2 in database
    ' ------------------------------------------------------------------------------------------
    Public Function DeleteEmptySubfolders() As Integer
        ' Builds a query for folders of type 4 or 19 that hold no files and no subfolders. Each
        ' must sit under a parent with CleanType 2 and a positive SubfolderCleanTime, and must
        ' have been created and last active more than that many days ago. It then runs the
        ' iteration.
        Dim NiceNowStr As String

        DeleteEmptySubfolders = LogLev.Info
        ' A single timestamp is taken for both age conditions below.
        NiceNowStr = siGlobs.objWrap.NiceNow(False)
        ShowMsg($"{ModName}.{NameOf(DeleteEmptySubfolders)}: Checking for empty subfolders...")
        ' Each left join combined with an IS NULL test below acts as an anti-join: a folder
        ' matches only when no file row and no child folder row joins to it.
        Dim EmptySubs As New SQLBasicBuilder(siGlobs.objWrap, "Folders", True)
        EmptySubs.AddLeftJoin("Files", "Folders.ID=Files.FolderID")
        ' The Subfolders alias joins children, which go through Subfolders.ParentID; the
        ' Parentfolders alias on the next line joins the folder's own parent.
        EmptySubs.AddLeftJoin("Folders", "Subfolders", "Folders.ID=Subfolders.ParentID")
        EmptySubs.AddLeftJoin("Folders", "Parentfolders", "Folders.ParentID=Parentfolders.ID")
        EmptySubs.AddAndToWhere("Folders.FolderType IN (" & SILUtility.MakeQuotedDelimString(",", "", "4", "19") & ")")
        EmptySubs.AddAndToWhere("Files.ID IS NULL")
        EmptySubs.AddAndToWhere("Subfolders.ID IS NULL")
        ' The clean settings come from the parent folder, not from the empty folder itself.
        EmptySubs.AddAndToWhere("Parentfolders.CleanType=2")        ' Cleantype Folder-Files-Days = 2
        EmptySubs.AddAndToWhere("Parentfolders.SubfolderCleanTime > 0")
        ' Excludes a folder named Home whose parent is the root folder type 99.
        EmptySubs.AddAndToWhere("NOT (Folders.Name='Home' AND Parentfolders.FolderType=99)")
        ' Example: with SubfolderCleanTime 30, both the creation time and the last content
        ' activity must fall before the point 30 days back from NiceNow.
        EmptySubs.AddAndToWhere("Folders.CreateStamp <  TIMESTAMPADD(DAY,-Parentfolders.SubfolderCleanTime," & NiceNowStr & ")")
        EmptySubs.AddAndToWhere("Folders.LastContentActivityStamp < TIMESTAMPADD(DAY,-Parentfolders.SubfolderCleanTime," & NiceNowStr & ")")
        ' Ordering by InstID groups the rows, so the iteration switches identity and flushes
        ' permission lists once per institution.
        EmptySubs.AddColumnToOrderBy("Folders", "InstID", SQLBasicBuilder.OrderDirection.Ascending)
        EmptySubs.AddColumnToOrderBy("Folders", "ID", SQLBasicBuilder.OrderDirection.Ascending)
        ' DISTINCT gives one row per folder ID, together with its InstID.
        EmptySubs.AddLiteralToSelect("DISTINCT(Folders.ID)")
        EmptySubs.AddColumnToSelect("Folders", "InstID")
        ' WorseOf with the Info default simply passes the iteration's result through.
        DeleteEmptySubfolders = siGlobs.objUtility.WorseOf(DeleteEmptySubfolders, DeleteEmptySubfoldersIteration(EmptySubs))
    End Function

    ''' <summary>
    ''' Repeats rounds of count, select and delete until the count reaches zero or stays the same
    ''' for 100 rounds in a row. Deleting a folder can leave its parent with no subfolders, so a
    ''' later round can pick up newly emptied parents. The result is Error if any folder delete
    ''' failed.
    ''' </summary>
    Public Function DeleteEmptySubfoldersIteration(emptysubs As SQLBasicBuilder) As Integer
        Dim Count As Integer
        Dim CountDelete As Integer
        Dim ProgressBarTotal As Integer
        ' Holds the InstID being acted as, in String form; an empty string means none yet.
        Dim WentBad = ""
        Dim ThisErrcode As Integer = LogLev.Info
        ' Detects rounds that make no progress. Example: counts of 5, 5, 5 give NoChangeCount
        ' values of 0, 1, 2; after 101 rounds with the same count it reaches 100 and the loop
        ' stops.
        Dim LastChangeCount As Integer = -1
        Dim NoChangeCount As Integer = 0

        Count = 1
        CountDelete = 1
        ' FolderDelete adds to these lists, and they are flushed for each institution through
        ' FolderClearFolderPermsByFolders.
        Dim ClearPermsByFolder As New List(Of String)
        Dim ClearPermsByTarget As New List(Of String)
        Do
            ' This count is not inside a Try, so an exception here propagates to Main.
            ProgressBarTotal = emptysubs.CountQuery("")
            CountDelete = 0

            If ProgressBarTotal = LastChangeCount Then
                NoChangeCount += 1
            Else
                NoChangeCount = 0
            End If
            LastChangeCount = ProgressBarTotal
            MyMsg = $"{ModName}.{NameOf(DeleteEmptySubfoldersIteration)}: Empty subfolder checking round {Count}: found {ProgressBarTotal} subfolder(s) to delete"
            ShowMsg(MyMsg)

            If ProgressBarTotal > 0 Then             ' Look for folders with this cleantype
                Using emptysubrecs = emptysubs.SelectQuery()
                    While Not emptysubrecs.EOF

                        ' CStr turns the InstID into text for comparison with WentBad; CInt turns
                        ' it back for ActAsAutomation.
                        If CStr(emptysubrecs("InstID").Value) <> WentBad Then
                            WentBad = CStr(emptysubrecs("InstID").Value)
                            siGlobs.objUser.ActAsAutomation(CInt(WentBad))
                        End If

                        ' Delete permissions/rename this folder
                        If siGlobs.objEngine.folderEngine.FolderDelete(emptysubrecs("ID").Value, True, ClearPermsByFolder, ClearPermsByTarget, False) Then
                            MyMsg = $"{ModName}.{NameOf(DeleteEmptySubfoldersIteration)}: Deleted folder {emptysubrecs("InstID").Value}/{emptysubrecs("ID").Value} OK"
                            ShowMsg(MyMsg)
                            CountDelete += 1
                        Else
                            MyMsg = $"{ModName}.{NameOf(DeleteEmptySubfoldersIteration)}: Error deleting folder {emptysubrecs("InstID").Value}/{emptysubrecs("ID").Value}: {siGlobs.objEngine.ErrorCode} - {siGlobs.objEngine.ErrorDescription}"
                            SignalError(MyMsg)
                            ' Failures raise the result but do not stop the round or the loop.
                            ThisErrcode = siGlobs.objUtility.WorseOf(ThisErrcode, LogLev.Error)
                        End If

                        ' Move on to the next folder
                        emptysubrecs.MoveNext()

                        ' When Institution changes, clear permissions on folders we've just deleted
                        If emptysubrecs.EOF OrElse CStr(emptysubrecs("InstID").Value) <> WentBad Then
                            siGlobs.objEngine.folderEngine.FolderClearFolderPermsByFolders(WentBad, ClearPermsByFolder, ClearPermsByTarget, 2, "", "", "")
                            ' Clearing the lists keeps entries from one institution out of the
                            ' next flush.
                            ClearPermsByFolder.Clear()
                            ClearPermsByTarget.Clear()
                        End If

                    End While

                End Using

                ' Reports progress for this round only; CountDelete is reset at the start of each
                ' round.
                MyMsg = $"{ModName}.{NameOf(DeleteEmptySubfoldersIteration)}: Deleted {CountDelete} of {ProgressBarTotal} folders"
                ShowMsg(MyMsg)

            End If
            ' The round number appears only in the log message.
            Count = Count + 1
            ' Loop if we've deleted folders and we haven't looped 100 or more times at the same count
        Loop While ProgressBarTotal > 0 And NoChangeCount < 100
        ' A positive count after the loop means it ended through the no-change limit.
        If ProgressBarTotal > 0 Then
            ShowMsg($"{ModName}.{NameOf(DeleteEmptySubfoldersIteration)}: Exited loop while count > 0, probable infinite loop detected", LogLev.Error)
        End If
        Return ThisErrcode

    End Function

    ' ------------------------------------------------------------------------------------------
    '                         Delete holding tank from database
    ' ------------------------------------------------------------------------------------------
    Public Function DeleteHoldingTank(deadtank As SQLBasicBuilder) As String
        ' Follows the same batch pattern as DeleteNewFileEntriesInQuery but against CertInfo.
        ' Total is declared as a String, so each numeric comparison converts it.
        Dim Total As String
        Dim Sql As String
        Dim certList As String


        ' Get total records to delete
        Try
            ' If the count throws, Error is returned before any delete.
            Total = deadtank.CountQuery("")
        Catch ex As Exception
            ShowMsg($"{ModName}.{NameOf(DeleteHoldingTank)}: Could Not Check Database", LogLev.Error)
            Return LogLev.Error
        End Try
        MyMsg = $"{ModName}.{NameOf(DeleteHoldingTank)}: {Total} Holding Tank Certificates to be deleted."
        ShowMsg(MyMsg)

        ' Delete the files in disk and entires in the database
        Do While Total > 0

            ' If total is more than delete-limit, just do the delete limit at a time
            If Total > DELETE_LIMIT Then Total = DELETE_LIMIT

            ' Do the delete
            Using certfilerecs As IRecordset = deadtank.SelectQuery()
                ' The single-quote argument wraps each ID, giving a list such as 'a','b' for the
                ' IN clause.
                certList = siGlobs.objWrap.GetDelimitedString(certfilerecs, ",", "'")
            End Using
            If certList <> "" Then
                Sql = "DELETE FROM CertInfo WHERE ID IN (" & certList & ");" ' ### DELETE certs
                ' The "Deleted" message is logged only when DoUpdateQuery returns -1; any other
                ' return value logs the failure message.
                If siGlobs.objWrap.DoUpdateQuery(Sql, Nothing) <> -1 Then
                    ShowMsg($"{ModName}.{NameOf(DeleteHoldingTank)}: CertInfo could not be not deleted.", LogLev.Error)
                Else
                    ShowMsg($"{ModName}.{NameOf(DeleteHoldingTank)}: Deleted {Total} entries")
                End If
                ' The String Total is converted to Integer here; the capped size is added whatever
                ' the update returned.
                TotalDeletedPerm += Total
            Else
                Total = 0
            End If

            ' Only a full batch leads to the sleep and a recount.
            If Total = DELETE_LIMIT Then
                ' Sleep to let other call centers select for update
                System.Threading.Thread.Sleep(DELETE_LIMIT)
                ' Now get the total number left to delete
                Try
                    Total = deadtank.CountQuery("")
                Catch exTot As Exception
                    ShowMsg($"{ModName}.{NameOf(DeleteHoldingTank)}: Could Not Check Database", LogLev.Error)
                    Return LogLev.Error
                End Try
            Else
                Total = 0
            End If

        Loop

        ' Info whenever both counts succeeded.
        Return LogLev.Info

    End Function

    ' ------------------------------------------------------------------------------------------
    '                         Delete old msgposts entries from database
    ' ------------------------------------------------------------------------------------------
    Public Function DeleteOldMsgPostsEntries(deadmsgposts As SQLBasicBuilder) As Integer
        ' Removes expired msgposts rows in batches, using the same count, select, delete and
        ' recount pattern. If the first count throws, Total stays 0, so the loop is skipped and
        ' the function still returns Info.
        Dim Total As Integer
        Dim Sql As String
        Dim postList As String

        ' Get total records to delete
        Try
            ' Unlike the recount below, a failure here does not return early.
            Total = deadmsgposts.CountQuery("")
        Catch ex As Exception
            ShowMsg($"{ModName}.{NameOf(DeleteOldMsgPostsEntries)}: Could not check database", LogLev.Error)
        End Try
        MyMsg = $"{ModName}.{NameOf(DeleteOldMsgPostsEntries)}: {Total} msgposts entries to be deleted."
        ShowMsg(MyMsg)

        ' Delete the files in disk and entires in the database
        Do While Total > 0

            ' If total is more than delete-limit, just do the delete limit at a time
            If Total > DELETE_LIMIT Then Total = DELETE_LIMIT

            ' Do the delete
            Using postsrecs As IRecordset = deadmsgposts.SelectQuery()
                ' IDs are joined as single-quoted values, separated by commas.
                postList = siGlobs.objWrap.GetDelimitedString(postsrecs, ",", "'")
            End Using
            If postList <> String.Empty Then
                Sql = "DELETE FROM msgposts WHERE ID IN (" & postList & ");" ' ### DELETE posts
                ' Treats a return value of -1 from DoUpdateQuery as success, as DeleteHoldingTank
                ' does.
                If siGlobs.objWrap.DoUpdateQuery(Sql, Nothing) <> -1 Then
                    ShowMsg($"{ModName}.{NameOf(DeleteOldMsgPostsEntries)}: msgposts entries could not be deleted.", LogLev.Error)
                Else
                    ShowMsg($"{ModName}.{NameOf(DeleteOldMsgPostsEntries)}: Deleted {Total} entries")
                End If
                ' Adds the capped batch size to the module total whatever the update returned.
                TotalDeletedMsgPostsRecords += Total
            Else
                Total = 0
            End If

            ' Example: a batch of exactly 1000 sleeps one second and recounts; any smaller batch
            ' ends the loop.
            If Total = DELETE_LIMIT Then
                ' Sleep to let other call centers select for update
                System.Threading.Thread.Sleep(DELETE_LIMIT)
                ' Now get the total number left to delete
                Try
                    Total = deadmsgposts.CountQuery("")
                Catch ex As Exception
                    ShowMsg($"{ModName}.{NameOf(DeleteOldMsgPostsEntries)}: Could not check database", LogLev.Error)
                    Return LogLev.Error
                End Try
            Else
                Total = 0
            End If

        Loop

        ' Assigning to the function name sets the return value; the result is Info unless a
        ' recount failed.
        DeleteOldMsgPostsEntries = LogLev.Info

    End Function

    ' ------------------------------------------------------------------------------------------
    '                         Delete checkpoint files from disk
    ' ------------------------------------------------------------------------------------------
    Public Sub DeleteCheckpointFiles()
        ' Lists the files in the checkpoint folder with their creation timestamps and deletes any
        ' that are at least one whole day old. Errors are logged only, because this is a Sub.
        Dim checkpointFolder As New CheckpointsFolder()
        Dim errcode = 0
        Dim sErrorCode = String.Empty
        ' The listing is outside the Try, so an exception thrown while listing goes up to Main.
        Dim checkpointList = FileSystem.ListFilesWithTimeStamp(checkpointFolder, FileTimestampType.CreatedAt).ToList()
        Try
            For Each checkpoint In checkpointList
                Dim dtCheckpointDate As DateTime = checkpoint.Timestamp.Value.DateTime
                Dim dtNow As DateTime = DateTime.UtcNow
                ' The age is measured against UTC now, using the DateTime part of the stored
                ' timestamp.
                Dim tsTotalAge As TimeSpan = dtNow.Subtract(dtCheckpointDate)
                ' delete if file if belonged to a previous day
                If tsTotalAge.Days >= 1 Then
                    Dim ThisErrcode As Integer = LogLev.Info
                    Dim oResult = FileSystem.Delete(checkpoint.Path)
                    ' The file system reports failure through its result object instead of
                    ' throwing, so its code and description are copied for the log line.
                    If Not oResult.IsSuccessful Then
                        ThisErrcode = LogLev.Error
                        errcode = oResult.Error.ErrorCode
                        sErrorCode = oResult.Error.Description
                    End If
                    If LogLev.Info <> ThisErrcode Then
                        ShowMsg($"{ModName}.{NameOf(DeleteCheckpointFiles)}: Error deleting checkpoint file {checkpoint.Path}: {errcode}: {sErrorCode}", LogLev.Error)
                    End If
                End If
            Next
        Catch ex As Exception
            ' One Try surrounds the whole loop, so an exception on one checkpoint skips every file
            ' after it.
            ShowMsg($"{ModName}.{NameOf(DeleteCheckpointFiles)}: Exception trying to delete checkpoint file: {ex}", LogLev.Error)
        End Try
        ' report error if directory could not be found
        If checkpointList.Count = 0 Then
            ' An empty list is reported as a missing directory, which is also the message when the
            ' folder exists but is empty.
            ShowMsg($"{ModName}.{NameOf(DeleteCheckpointFiles)}: Couldn't locate Checkpoints directory '{checkpointFolder}'", LogLev.Error)
        End If
    End Sub

    ' ------------------------------------------------------------------------------------------
    '             Delete old AS2MDN files from files/AS2MDN every 24 hours
    ' ------------------------------------------------------------------------------------------
    Public Sub DeleteMDNFilesFromDisk()

        ' Deletes files in FilesBaseDir/AS2MDN whose last write was at least one whole day before
        ' local now, using DeleteFileSecure. A missing directory is logged only at Debug level.
        Dim TimeOfDay As DateTime = DateTime.Now
        Dim filePath As String
        Dim FilesDir As String = FileUtility.ConcatDirs(SystemSettings.FilesBaseDir, "AS2MDN")
        Dim errcode = 0
        Dim sErrorCode = String.Empty
        If IO.Directory.Exists(FilesDir) Then
            For Each filePath In IO.Directory.GetFiles(FilesDir)

                Dim dtFileWriteDate As DateTime = IO.File.GetLastWriteTime(filePath)
                ' Both times are local: DateTime.Now and GetLastWriteTime.
                Dim tsTotalAge As TimeSpan = TimeOfDay.Subtract(dtFileWriteDate)

                ' delete if file if belonged to a previous day
                If tsTotalAge.Days >= 1 Then
                    ' Each file has its own Try, so one failed delete does not stop the rest.
                    Try
                        ' Any result other than Info is logged with the error code and description
                        ' DeleteFileSecure received.
                        If siGlobs.objUtility.DeleteFileSecure(filePath, errcode, sErrorCode) <> LogLev.Info Then
                            ShowMsg($"{ModName}.{NameOf(DeleteMDNFilesFromDisk)}: Error deleting MDN file {filePath}: {errcode}: {sErrorCode}", LogLev.Error)
                        End If
                    Catch ex As Exception
                        ShowMsg($"{ModName}.{NameOf(DeleteMDNFilesFromDisk)}: Error deleting MDN file {filePath}: {ex}", LogLev.Error)
                    End Try
                End If
            Next

        Else
            ShowMsg($"{ModName}.{NameOf(DeleteMDNFilesFromDisk)}: The directory {FilesDir} doesn't exist", LogLev.Debug)
        End If ' DIR EXISTS

    End Sub ' DeleteMDNFilesFromDisk()

    ' ------------------------------------------------------------------------------------------
    '             Delete old temp pckage crypt files from files/PkgTemp every 24 hours
    ' ------------------------------------------------------------------------------------------
    Public Sub DeletePkgTempFilesFromDisk()

        ' Works the same way as DeleteMDNFilesFromDisk but on FilesBaseDir/PkgTemp, deleting files
        ' last written at least one whole day ago.
        Dim TimeOfDay As DateTime = DateTime.Now
        Dim filePath As String
        Dim FilesDir As String = FileUtility.ConcatDirs(SystemSettings.FilesBaseDir, "PkgTemp")
        Dim errcode = 0
        Dim sErrorCode = String.Empty
        If IO.Directory.Exists(FilesDir) Then
            For Each filePath In IO.Directory.GetFiles(FilesDir)

                Dim dtFileWriteDate As DateTime = IO.File.GetLastWriteTime(filePath)
                Dim tsTotalAge As TimeSpan = TimeOfDay.Subtract(dtFileWriteDate)

                ' delete if file if belonged to a previous day
                If tsTotalAge.Days >= 1 Then
                    Try
                        ' Any result other than Info is logged; the loop carries on to the next
                        ' file.
                        If siGlobs.objUtility.DeleteFileSecure(filePath, errcode, sErrorCode) <> LogLev.Info Then
                            ShowMsg($"{ModName}.{NameOf(DeletePkgTempFilesFromDisk)}: Error deleting temp file {filePath}: {errcode}: {sErrorCode}", LogLev.Error)
                        End If
                    Catch ex As Exception
                        ShowMsg($"{ModName}.{NameOf(DeletePkgTempFilesFromDisk)}: Error deleting temp file {filePath}: {ex}", LogLev.Error)
                    End Try
                End If
            Next

        Else
            ShowMsg($"{ModName}.{NameOf(DeletePkgTempFilesFromDisk)}: The directory {FilesDir} doesn't exist", LogLev.Debug)
        End If ' DIR EXISTS

    End Sub ' DeletePkgTempFilesFromDisk()

    ' ------------------------------------------------------------------------------------------
    '               Recalculate TotalBytesWithSubs for all enabled folders, one Inst at a time
    ' ------------------------------------------------------------------------------------------
    Public Function RecalculateTotalBytesWithSubs() As Integer
        ' Walks every institution together with its root folder (type 99). It recalculates
        ' TotalBytesWithSubs when any type 4 or 99 folder has a quota that applies to subfolders.
        ' Then, if any such folder holds a value other than -1, it marks folders without a
        ' sub-quota as -2 and lets DisableTotalBytesWithSubsRecur turn those into -1. The result
        ' is Error if any step failed.
        Dim Sql As String
        Dim InstID As String
        Dim RootID As String
        Dim rsInst As ADORecordset = Nothing
        Dim StartStamp As DateTime
        Dim ElapsedTime As TimeSpan
        RecalculateTotalBytesWithSubs = LogLev.Info

        ' Get a list of all institutions, one at a time
        Sql = "SELECT institutions.ID,folders.ID AS RootID FROM institutions" &
              " LEFT JOIN folders ON institutions.ID=folders.InstID AND folders.FolderType='99'"
        ' The LEFT JOIN keeps institutions that have no root folder; their RootID then comes back
        ' null.
        If siGlobs.objWrap.DoReadQuery(Sql, rsInst, True, True) Then
            While Not rsInst.EOF
                InstID = rsInst("ID").Value
                RootID = rsInst("RootID").Value

                ' If this Inst has had folders only enabled recently and root dir has no TBWS
                Sql = "SELECT 1 FROM folders WHERE InstID='" & InstID & "' AND FolderType IN (4,99)" &
                      " AND Quota > 0 AND QuotaAppliesToSubs=1 LIMIT 1"
                ' The query only tests for existence, so LIMIT 1 stops at the first match.
                If siGlobs.objWrap.Exists(Sql, False) Then
                    ShowMsg($"{ModName}.{NameOf(RecalculateTotalBytesWithSubs)}: Recalculating TotalBytesWithSubs for InstID {InstID}")
                    StartStamp = DateTime.Now
                    ' The recursive recalculation starts from the root folder ID.
                    If siGlobs.objEngine.folderEngine.FolderTotalBytesWithSubsCalculateRecur(RootID, InstID, True) Then
                        ElapsedTime = DateTime.Now.Subtract(StartStamp)
                        ' The elapsed time is formatted with two decimals (N2).
                        ShowMsg($"{ModName}.{NameOf(RecalculateTotalBytesWithSubs)}: Finished recalculating TotalBytesWithSubs for InstID {InstID} after {ElapsedTime.TotalSeconds:N2} seconds")
                    Else
                        RecalculateTotalBytesWithSubs = LogLev.Error
                        ShowMsg($"{ModName}.{NameOf(RecalculateTotalBytesWithSubs)}: Failed to re-calculate TotalBytesWithSubs for InstID {InstID}")
                    End If
                Else
                    ' Institutions without a sub-applied quota skip the recalculation but still go
                    ' through the disable check below.
                    ShowMsg($"{ModName}.{NameOf(RecalculateTotalBytesWithSubs)}: No need to recalculate TotalBytesWithSubs for InstID {InstID}")
                End If

                ' Remove TotalBytesWithSubs for folders only as a one-time fix (bug 26937)
                ' We use 'not -1' instead of '-2' because we may be in the middle of the TotalBytesWithSubs process
                Sql = "SELECT 1 FROM folders WHERE InstID='" & InstID & "' AND FolderType IN (4,99)" & " AND TotalBytesWithSubs<>'-1' LIMIT 1"
                ' Runs on every institution on every run, and finds work only while some type 4 or
                ' 99 folder is not yet -1.
                If siGlobs.objWrap.Exists(Sql, False) Then
                    ' -2 marks a folder as pending; the recursive call then sets it to -1 where
                    ' its parent already holds -1.
                    Sql = "UPDATE folders SET TotalBytesWithSubs='-2'" &
                          " WHERE InstID='" & InstID & "' AND FolderType IN (4,99) AND (Quota=0 OR QuotaAppliesToSubs=0)"
                    StartStamp = DateTime.Now
                    If siGlobs.objWrap.DoUpdateQuery(Sql, Nothing) Then
                        ElapsedTime = DateTime.Now.Subtract(StartStamp)
                        ShowMsg($"{ModName}.{NameOf(RecalculateTotalBytesWithSubs)}: Finished disabling TotalBytesWithSubs for ""folders only"" in InstID {InstID} after {ElapsedTime.TotalSeconds:N2} seconds")
                    Else
                        RecalculateTotalBytesWithSubs = LogLev.Error
                        ShowMsg($"{ModName}.{NameOf(RecalculateTotalBytesWithSubs)}: Failed to disable TotalBytesWithSubs for ""folders only"" in InstID {InstID}")
                    End If
                    StartStamp = DateTime.Now
                    ' The recursion runs even if the UPDATE above failed; both outcomes feed the
                    ' result separately.
                    If DisableTotalBytesWithSubsRecur(RootID, InstID) Then
                        ElapsedTime = DateTime.Now.Subtract(StartStamp)
                        ShowMsg($"{ModName}.{NameOf(RecalculateTotalBytesWithSubs)}: Finished disabling TotalBytesWithSubs for ""folders and parents"" in InstID {InstID} after {ElapsedTime.TotalSeconds:N2} seconds")
                    Else
                        RecalculateTotalBytesWithSubs = LogLev.Error
                        ShowMsg($"{ModName}.{NameOf(RecalculateTotalBytesWithSubs)}: Failed to disable TotalBytesWithSubs for ""folders and parents"" in InstID {InstID}")
                    End If
                Else
                    ShowMsg($"{ModName}.{NameOf(RecalculateTotalBytesWithSubs)}: No need to disable TotalBytesWithSubs for InstID {InstID}")
                End If

                ' Prepare for next iteration
                rsInst.MoveNext()
            End While
            ' CleanUp is called only when the read succeeded, once all rows have been walked.
            rsInst.CleanUp()
        End If
    End Function

    ' Recursively disable task if this folder belongs to a parent with disabled TotalBytesWithSubs value
    Public Function DisableTotalBytesWithSubsRecur(ByVal FolderID As String, ByVal InstID As String) As Boolean
        ' Sets this folder to -1 when it is the root (type 99) or its parent holds -1; otherwise
        ' it keeps its own value, and it acts only on folders currently at -2. It then recurses
        ' into type 4 children, but only when this folder now holds -1. Example: root -2 becomes
        ' -1, so a child at -2 becomes -1 and its children follow. It returns False on any failed
        ' query or child.
        Dim Sql As String
        DisableTotalBytesWithSubsRecur = True
        Dim rs As ADORecordset = Nothing
        ' Only disable when child is in-progress as a one-time fix (bug 26937, deadlock fix from bug 27466)
        Sql = "UPDATE folders SET TotalBytesWithSubs=" &
              "(SELECT TempTotalBytes FROM" &
              " (SELECT CASE WHEN folders.FolderType='99' OR parent.TotalBytesWithSubs='-1' THEN -1 ELSE folders.TotalBytesWithSubs END AS TempTotalBytes" &
              " FROM folders LEFT JOIN folders AS parent ON folders.ParentID=parent.ID WHERE folders.ID='" & FolderID & "') AS tmp)" &
              " WHERE ID='" & FolderID & "' AND TotalBytesWithSubs='-2'"
        ' The child query runs whether or not the UPDATE matched a row; the
        ' parent.TotalBytesWithSubs='-1' test decides whether any children are visited.
        If siGlobs.objWrap.DoUpdateQuery(Sql, Nothing) Then
            Sql = "SELECT folders.ID FROM folders" &
                  " LEFT JOIN folders AS parent ON folders.ParentID=parent.ID" &
                  " WHERE folders.InstID='" & InstID & "' AND folders.ParentID='" & FolderID & "' AND folders.FolderType='4' AND parent.TotalBytesWithSubs='-1'"
            If siGlobs.objWrap.DoReadQuery(Sql, rs, True, True) Then
                If rs IsNot Nothing Then
                    While Not rs.EOF
                        ' The depth of recursion follows the depth of the folder tree.
                        If Not DisableTotalBytesWithSubsRecur(rs("ID").Value, InstID) Then
                            DisableTotalBytesWithSubsRecur = False
                            ' Stops at the first failing child, leaving later siblings unvisited;
                            ' rs is still cleaned up below.
                            Exit While
                        End If
                        rs.MoveNext()
                    End While
                    rs.CleanUp()
                End If
            Else
                ' A failed read makes the whole call return False, even though this folder's
                ' update succeeded.
                DisableTotalBytesWithSubsRecur = False
            End If
        Else
            DisableTotalBytesWithSubsRecur = False
        End If
    End Function

    ''' <summary>
    ''' Builds a console logger that writes to standard output and standard error. Its level is
    ''' DebugLevel when that is greater than Warning, otherwise Warning.
    ''' </summary>
    Public Sub InitLogger(configProvider As IConfigurationProvider)
        SILUtility.SetConsoleToUTF8()
        Dim debugSettings = configProvider.GetConfiguration(Of DebugLogSettings)()
        ' Example: a DebugLevel numerically at or below Warning gives Warning.
        Dim defaultLogLevel = If(debugSettings.DebugLevel > LogLev.Warning, debugSettings.DebugLevel, LogLev.Warning)
        Dim logger = New SimpleLogger(Console.Out, Console.Error, New DefaultDateTimeProvider()) With {.Level = CType(defaultLogLevel, LogLev)}
        logger.SetStandardPrefixes()
        ' Assigned only after the prefixes are set, so every later message carries them.
        _logger = logger
    End Sub

    ''' <summary>
    ''' Must run after InitLogger, because both file system factories take _logger.
    ''' </summary>
    Public Sub InitArgs(configProvider As IConfigurationProvider)
        IsAzureBlob = configProvider.GetConfiguration(Of AzureBlobSettings)().IsEnabled
        ' Picks Azure blob storage when it is enabled, otherwise local storage. The CType on the
        ' local branch gives both branches of the If operator the common type IFileSystem.
        FileSystem = If(IsAzureBlob,
            New ValvoVex.DMZ.Core.FileSystem.Azure.AzureFileSystemFactory(_logger, configProvider).Create(),
            CType(New ValvoVex.DMZ.Core.FileSystem.Local.LocalFileSystemFactory(_logger, configProvider).Create(), IFileSystem))
    End Sub

    ''' <summary>
    ''' Needs siGlobs to be initialised, because it reads the URL and sets the XSL path through
    ''' objUtility; Main calls it after InitGlobals.
    ''' </summary>
    Public Sub GetRegistrysettings()

        '  Get a usable version of the URL
        RegsiLockURL = siGlobs.objUtility.GetURLHuman("")

        RootDir = SystemSettings.FilesBaseDir
        ' An empty FilesBaseDir falls back to the relative path ValvoVexDMZ/files, using the
        ' platform's separator.
        If RootDir = "" Then
            RootDir = "ValvoVexDMZ" & System.IO.Path.DirectorySeparatorChar & "files"
        End If

        RegTemplatePath = SystemSettings.XSLPathRoot

        ' Sets the XSL path once for the run; DeleteFileEntriesInQuery applies it again after each
        ' identity switch.
        siGlobs.objUtility.XSLPath = RegTemplatePath
    End Sub

    Public Sub SignalSuccess(message As String)
        ' Appends the message to GarbageCollection.ok, a relative path, so the file lands in the
        ' working directory.
        TechBase.AppendStringToFile("GarbageCollection.ok", message)
    End Sub

    Public Sub SignalError(message As String)
        ' Logs the same message at both Warning and Error.
        _logger.Warning(message)
        _logger.Error(message)
    End Sub
    ''' <summary>
    ''' Entry point. It sets up the logger and file system, connects the globals, then runs the
    ''' cleanup steps in a fixed order and writes the success file only when every folded result
    ''' stayed at Info.
    ''' </summary>
    Sub Main()
        ' Setup errlog
        Dim configProvider As IConfigurationProvider = New DefaultConfigurationProvider()
        ' Logger first: InitArgs and InitGlobals both receive _logger.
        InitLogger(configProvider)
        InitArgs(configProvider)
        ' Console encoding is set again here; InitLogger has already done it once.
        SILUtility.SetConsoleToUTF8()

        siGlobs = New SILGlobals()
        siGlobs.InitGlobals(_logger)
        siGlobs.InitVariables(False)
        errcode = LogLev.Info
        ' One timestamp string is taken for the whole run, so every query and age test compares
        ' against the same "now".
        Dim NiceNowStr As String = siGlobs.objWrap.NiceNow(False)

        TotalDeleted = 0
        TotalDeletedNew = 0
        TotalDeletedPerm = 0
        TotalDeletedMsgPostsRecords = 0
        ' These String fields are assigned numeric zeros, which become "0".
        TotalEmails = 0
        SkippedEmails = 0
        ProblemEmails = 0

        ' A failed connection ends the run before any cleanup, and also before CleanupVariables
        ' and UnmountShareIfNecessary.
        If Not siGlobs.DBConnected Then
            MyMsg = $"{ModName}: Failed to Open Database."
            SignalError(MyMsg)
            Exit Sub
        End If

        MyMsg = $"{ModName} starting. Transfer version {"13.0.3.41"}"
        ShowMsg(MyMsg)

        ' Must run before DeleteFileEntriesInQuery, which reads RegTemplatePath.
        GetRegistrysettings()

        ShowMsg($"Running as if the time is {NiceNowStr}.", LogLev.Info)

        ' Do the delete of new file entries from table in database
        Dim NewQuery As New SQLBasicBuilder(siGlobs.objWrap, "newfiles", True)
        ' The row limit equals DELETE_LIMIT, so each select returns at most one batch, in line
        ' with the worker's cap.
        NewQuery.Limit = DELETE_LIMIT
        NewQuery.AddLeftJoin("files", "newfiles.FileID = files.ID")
        NewQuery.AddLeftJoin("folders", "newfiles.FolderID = folders.ID")
        ' Example: with NewTime 7, a file counts as no longer new once its upload time plus 7 days
        ' is before NiceNow.
        NewQuery.AddAndToWhere("TIMESTAMPADD(DAY,folders.NewTime,files.UploadStamp) < " & NiceNowStr)
        ' Covers folder types 4, 10 and 19; type 22 is handled by the later message pass.
        NewQuery.AddAndToWhere("folders.FolderType IN (" & SILUtility.MakeQuotedDelimString(",", "", "4", "10", "19") & ")")
        NewQuery.AddColumnToOrderBy("newfiles", "InstID", SQLBasicBuilder.OrderDirection.Ascending)
        NewQuery.AddColumnToOrderBy("newfiles", "FolderID", SQLBasicBuilder.OrderDirection.Ascending)
        ' Only the ID is selected, because the worker joins this single column into its IN list.
        NewQuery.AddColumnToSelect("newfiles", "ID")
        errcode = siGlobs.objUtility.WorseOf(Convert.ToInt32(errcode), DeleteNewFileEntriesInQuery(NewQuery, "file"))

        ' Selects files in folders with CleanType 2 and a positive CleanTime whose age has passed,
        ' leaving out type 22 folders. The newfiles left join with IS NULL keeps files that still
        ' have a newfiles row. Running the newfiles pass above first means entries that expired
        ' this run no longer hold back their files.
        Dim CleanQuery As SQLBasicBuilder = New SQLBasicBuilder(siGlobs.objWrap, "files", True).AddColumnToSelect("files", "ID").
            AddColumnToSelect("files", "FolderID").
            AddColumnToSelect("files", "InstID").
            AddColumnToSelect("files", "Name").
            AddColumnToSelect("files", "UploadStamp").
            AddLeftJoin("folders", "files.FolderID = folders.ID").
            AddColumnToSelect("folders", "FolderPath").
            AddColumnToSelect("folders", "CleanType").
            AddColumnToSelect("folders", "CleanTime").
            AddLeftJoin("newfiles", "newfiles.FileID = files.ID").
            AddAndToWhere("TIMESTAMPADD(DAY,folders.CleanTime,files.UploadStamp) < " & NiceNowStr).
            AddAndToWhere("folders.FolderType <> 22").
            AddAndToWhere("folders.CleanType = 2").
            AddAndToWhere("folders.CleanTime > 0").
            AddAndToWhere("newfiles.FileID IS NULL").
            AddColumnToOrderBy("files", "InstID", SQLBasicBuilder.OrderDirection.Ascending).
            AddColumnToOrderBy("files", "FolderID", SQLBasicBuilder.OrderDirection.Ascending).SetLimit(DELETE_LIMIT)
        ' The String result is converted to an integer before being folded into errcode.
        errcode = siGlobs.objUtility.WorseOf(Convert.ToInt32(errcode), DeleteFileEntriesInQuery(CleanQuery))

        ' Delete any old partial files (marked complete but never archived) from database
        errcode = siGlobs.objUtility.WorseOf(Convert.ToInt32(errcode), DeletePartialFiles(NiceNowStr))

        ' Delete empty subfolders with cleantype=2 from database
        errcode = siGlobs.objUtility.WorseOf(Convert.ToInt32(errcode), DeleteEmptySubfolders())

        ' The second newfiles pass, for type 22 folders, reaches the folder through files.FolderID
        ' rather than newfiles.FolderID.
        Dim NewArchQuery As New SQLBasicBuilder(siGlobs.objWrap, "newfiles", True)
        NewArchQuery.Limit = DELETE_LIMIT
        NewArchQuery.AddLeftJoin("files", "newfiles.FileID = files.ID")
        NewArchQuery.AddLeftJoin("folders", "files.FolderID = folders.ID")
        NewArchQuery.AddAndToWhere("TIMESTAMPADD(DAY,folders.NewTime,files.UploadStamp) < " & NiceNowStr)
        NewArchQuery.AddAndToWhere("folders.FolderType IN ('22')")
        NewArchQuery.AddColumnToOrderBy("newfiles", "InstID", SQLBasicBuilder.OrderDirection.Ascending)
        NewArchQuery.AddColumnToOrderBy("newfiles", "FolderID", SQLBasicBuilder.OrderDirection.Ascending)
        NewArchQuery.AddColumnToSelect("newfiles", "ID")
        ' The label "message" changes only the log text.
        errcode = siGlobs.objUtility.WorseOf(Convert.ToInt32(errcode), DeleteNewFileEntriesInQuery(NewArchQuery, "message"))

        Dim CertQuery As New SQLBasicBuilder(siGlobs.objWrap, "CertInfo", True)
        CertQuery.Limit = DELETE_LIMIT
        CertQuery.AddLeftJoin("Institutions", "org", "CertInfo.InstID = org.ID")
        ' Certificates of type 3 expire once the institution's HoldingTankTime in days has passed
        ' since their TimeStamp.
        CertQuery.AddAndToWhere("TIMESTAMPADD(DAY,org.HoldingTankTime,TimeStamp) < " & NiceNowStr)
        CertQuery.AddAndToWhere("CertType = 3")
        CertQuery.AddColumnToOrderBy("CertInfo", "InstID", SQLBasicBuilder.OrderDirection.Ascending)
        CertQuery.AddColumnToSelect("CertInfo", "ID")
        ' The String result is converted with Convert.ToInt32 inside WorseOf, like the other
        ' steps.
        errcode = siGlobs.objUtility.WorseOf(Convert.ToInt32(errcode), DeleteHoldingTank(CertQuery))

        ' Delete old msgposts entries from database
        Dim DeadMsgposts As New SQLBasicBuilder(siGlobs.objWrap, "msgposts", True)
        DeadMsgposts.Limit = DELETE_LIMIT
        ' The With block configures the same builder; order and selection match the other batch
        ' queries.
        With DeadMsgposts
            .AddLeftJoin("institutions", "org", "msgposts.InstID=org.ID")
            ' Posts expire once the institution's DefaultUserMsgQuotaTime in days has passed since
            ' UploadStamp.
            .AddAndToWhere("TIMESTAMPADD(DAY,org.DefaultUserMsgQuotaTime,msgposts.UploadStamp) < " & NiceNowStr)
            .AddColumnToOrderBy("msgposts", "InstID", SQLBasicBuilder.OrderDirection.Ascending)
            .AddColumnToSelect("msgposts", "ID")
        End With
        errcode = siGlobs.objUtility.WorseOf(Convert.ToInt32(errcode), DeleteOldMsgPostsEntries(DeadMsgposts))


        ' Runs after all deletions, so the recalculated totals reflect what was removed.
        errcode = siGlobs.objUtility.WorseOf(Convert.ToInt32(errcode), RecalculateTotalBytesWithSubs())

        ' Delete Checkpoint files from disk
        DeleteCheckpointFiles()

        ' Only Remove temporary files from Cloud storage when Blob Storage is disabled, 
        ' no need to perform GarabageCollection for Cloud storage since they are automatically
        ' removed by blob storage rule set
        If Not IsAzureBlob Then
            ' Delete MDN files from disk 24 hours old from /files/AS2MDN
            DeleteMDNFilesFromDisk()

            ' Delete any old temp package files from disk
            DeletePkgTempFilesFromDisk()
        End If

        ' Any step left at Error marks the whole run failed; the summary and the .ok file are then
        ' skipped.
        If errcode <> LogLev.Info Then
            MyMsg = $"{ModName}: Failed."
            SignalError(MyMsg)
        Else
            ' Email results are reported at Error level ahead of the summary.
            If SkippedEmails > 0 Then
                MyMsg = $"{ModName}: {SkippedEmails} Emails Skipped. No SMTP Server configured."
                ShowMsg(MyMsg, LogLev.Error)
            Else
                If TotalEmails > 0 Then
                    MyMsg = $"{ModName}: {ProblemEmails} errors out of {TotalEmails} Emails Sent."
                    ShowMsg(MyMsg, LogLev.Error)
                End If
            End If
            ' The summary leaves out partial files and empty subfolders, which are counted only
            ' inside their own methods.
            MyMsg = $"{ModName}: Complete. {TotalDeleted} old files, {TotalDeletedNew} new file entries, " &
                    $"{TotalDeletedMsgPostsRecords} old msgposts entries and {TotalDeletedPerm} session-related entries deleted."
            ShowMsg(MyMsg)
            ' Only a fully successful run writes GarbageCollection.ok.
            SignalSuccess(MyMsg)
        End If

        ' Cleanup runs after both the success and the failure branch.
        siGlobs.CleanupVariables()
        siGlobs.UnmountShareIfNecessary()

    End Sub

End Module
