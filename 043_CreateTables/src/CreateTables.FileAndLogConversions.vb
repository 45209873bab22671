' Runs one-time data conversions over the FolderFile, Files, Log, Institutions, Folders and Users
' tables, each identified by a short script name kept in the scriptsrun string. Every routine has
' the same shape. With SkipRun set, it calls MarkScriptAsRun and returns True without touching any
' table. Otherwise it acts only when ScriptHasNotBeenRun reports its name, reads rows through
' siGlobs.objWrap, and issues UPDATE or INSERT statements row by row. MarkScriptAsRun is reached
' only after every statement succeeds, and any failed query returns False at once, leaving the
' name unmarked while rows already changed stay changed.
Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.DMZ.Core

Partial Module CreateTables
#Region "Populate_Viewed"
	''' <summary>
	''' Populates the FolderFile.Viewed and Files.ReadStatus fields as necessary
	''' </summary>
	Public Function [Populate_Viewed](ByRef scriptsrun As String, ByVal SkipRun As Boolean) As Boolean
		' scriptname is the same key passed to both ScriptHasNotBeenRun and MarkScriptAsRun, so
		' the check and the marking must agree on it.
		Const scriptname As String = "pop_viewed"

		' Skipping marks the script as run and reports success without reading or writing any
		' table.
		If SkipRun = True Then
			MarkScriptAsRun(scriptsrun, scriptname)
			Return True
		End If

		Dim sql As String
		Dim FileOwnersRS As ADORecordset = Nothing

		If ScriptHasNotBeenRun(scriptsrun, scriptname) = True Then
			Dim message As String
			message = "Running Populate_Viewed..."

			ShowStatusMsg(message)

			'Check to see if this ever ran before
			sql = "SELECT 1 FROM FolderFile WHERE Viewed=1 LIMIT 1;"

			' If any FolderFile row already has Viewed=1, the whole body is skipped but the name
			' is still marked below.
			If siGlobs.objWrap.Exists(sql, False) = False Then
				' Every row starts as viewed, and the loop below clears Viewed only for specific
				' file and owner pairs.
				sql = "UPDATE FolderFile SET Viewed=1"
				If siGlobs.objWrap.DoUpdateQuery(sql, Nothing) = False Then
					Return False
				End If

				'Grab info for all files that aren't viewed by their owner
				sql = "SELECT NewFiles.FileID,NewFiles.Username FROM NewFiles LEFT JOIN Files ON NewFiles.FileID=Files.ID WHERE Files.CurrentFileTypeID=7"
				' Only NewFiles rows whose file has CurrentFileTypeID 7 are returned, and each row
				' names a file and a user who has not viewed it.
				If siGlobs.objWrap.DoReadQuery(sql, FileOwnersRS, True, True) = False Then
					Return False
				End If

				While FileOwnersRS.EOF = False
					'Viewed = 0, unless file's owner is someone other than the uploader
					sql = "UPDATE FolderFile SET Viewed=0 WHERE FileID='" & FileOwnersRS("FileID").Value & "' AND Owner='" & EscapeSqlText(FileOwnersRS("Username").Value) & "'"
					If siGlobs.objWrap.DoUpdateQuery(sql, Nothing) = False Then
						' The recordset is cleaned up before each early return so it is not left
						' open.
						FileOwnersRS.CleanUp()
						Return False
					End If

					FileOwnersRS.MoveNext()
				End While
				FileOwnersRS.CleanUp()

				'Grab info for all files that aren't viewed by all folder-mates
				sql = "SELECT DISTINCT FileID FROM FolderFile"

				' This second pass runs per distinct file and derives Files.ReadStatus from the
				' Viewed flags just set by the first pass, so the two passes must stay in this
				' order.
				If siGlobs.objWrap.DoReadQuery(sql, FileOwnersRS, True, True) = False Then
					Return False
				End If

				Dim ReadStatus As String

				While FileOwnersRS.EOF = False
					' ReadStatus starts at 0. It becomes 5 when someone other than the uploader
					' has viewed the file, and 10 when no owner row has Viewed=0, which overrides
					' 5. For example, uploader A with Viewed=0 and owner B with Viewed=1 give 5.
					' If A also has Viewed=1, the result is 10.
					ReadStatus = "0"

					sql = "SELECT 1 FROM FolderFile LEFT JOIN Files ON FolderFile.FileID=Files.ID WHERE FolderFile.FileID='" & FileOwnersRS("FileID").Value & "' AND FolderFile.Viewed=1 AND Files.UploadUsername!=FolderFile.Owner"
					If siGlobs.objWrap.Exists(sql, False) = True Then
						'At least one owner != uploader viewed it
						ReadStatus = "5"
					End If

					'If no owners still have the file unviewed, change the read status
					sql = "SELECT 1 FROM FolderFile WHERE FileID='" & FileOwnersRS("FileID").Value & "' AND Viewed=0"
					If siGlobs.objWrap.Exists(sql, False) = False Then
						ReadStatus = "10"
					End If

					' The status is written as a quoted string and is always one of 0, 5 or 10.
					sql = "UPDATE Files SET ReadStatus='" & ReadStatus & "' WHERE ID='" & FileOwnersRS("FileID").Value & "'"
					If siGlobs.objWrap.DoUpdateQuery(sql, Nothing) = False Then
						FileOwnersRS.CleanUp()
						Return False
					End If

					FileOwnersRS.MoveNext()
				End While
				FileOwnersRS.CleanUp()
			End If

			MarkScriptAsRun(scriptsrun, scriptname)
		End If

		Return True
	End Function
#End Region

#Region "Populate_Filename"
	''' <summary>
	''' Populates the Files.Name field from the original filename
	''' </summary>
	Public Function [Populate_Filename](ByRef scriptsrun As String, ByVal SkipRun As Boolean) As Boolean
		Const scriptname As String = "pop_filename"

		If SkipRun = True Then
			MarkScriptAsRun(scriptsrun, scriptname)
			Return True
		End If

		Dim sql As String
		Dim FileNameRS As ADORecordset = Nothing

		If ScriptHasNotBeenRun(scriptsrun, scriptname) = True Then
			Dim message As String
			Dim cleanfilename As String
			Dim fileid As String

			message = "Running Populate_Filename..."

			ShowStatusMsg(message)

			' Files whose folder has no FolderType, including files with no matching folder, are
			' not read. EnforceUniqueFilenames then decides how Name is built.
			sql = "SELECT Files.ID,Files.OriginalFilename,Folders.EnforceUniqueFilenames,Folders.FolderType FROM Files LEFT JOIN Folders ON Files.FolderID=Folders.ID WHERE Folders.FolderType IS NOT NULL;"
			If siGlobs.objWrap.DoReadQuery(sql, FileNameRS, True, True) = False Then
				Return False
			End If

			While FileNameRS.EOF = False
				cleanfilename = CType(FileNameRS("OriginalFilename").Value, String)
				fileid = CType(FileNameRS("ID").Value, String)

				' OriginalFilename itself is rewritten, and Name below is built from the replaced
				' text. For example, "it's.txt" becomes "it&apos;s.txt".
				If InStr(cleanfilename, "'") > 0 Then
					'Dealing with a quote problem
					cleanfilename = Replace(cleanfilename, "'", "&apos;")

					' The stored OriginalFilename keeps the &apos; form, so any later read of that
					' column, such as the one in Populate_Logfields, sees the replaced text.
					sql = "UPDATE Files SET OriginalFilename='" & EscapeSqlText(cleanfilename) & "' WHERE ID='" & fileid & "'"
					If siGlobs.objWrap.DoUpdateQuery(sql, Nothing) = False Then
						FileNameRS.CleanUp()
						Return False
					End If
				End If

				Dim newfilename As String

				' For this setting, the file id is inserted into the name, so equal original names
				' still produce different Name values.
				If FileNameRS("EnforceUniqueFilenames").Value = "0" Then
					'Set to the last folder portion of the path in case there's no original filename (legacy data)
					'Or just leave the filename
					If cleanfilename = "" Then
						'This is added here for MSM filepath anonymizing code
						Select Case Convert.ToInt32(FileNameRS("FolderType").Value)
							' An empty original name falls back to a prefix chosen by folder type
							' plus the id. Type 19 gives WebPost_, type 22 gives Message_, and any
							' other type gives File_. For example, id 42 in a type 19 folder
							' becomes WebPost_42.
							Case 19
								newfilename = "WebPost_" & fileid

							Case 22
								newfilename = "Message_" & fileid

							Case Else
								newfilename = "File_" & fileid
						End Select
					Else
						'Rename actual file with real name
						If InStrRev(cleanfilename, ".") > 0 Then
							' InStrRev finds the last dot, so only the final extension goes after
							' the id: "report.v2.txt" with id 42 gives "report.v2_42.txt". A name
							' that starts with its only dot, such as ".cfg", gives "_42.cfg".
							newfilename = Left(cleanfilename, InStrRev(cleanfilename, ".") - 1) & "_" & fileid & Mid(cleanfilename, InStrRev(cleanfilename, "."))
						Else
							'No extension
							newfilename = cleanfilename & "_" & fileid
						End If
					End If

					sql = "UPDATE Files SET Name='" & EscapeSqlText(newfilename) & "' WHERE ID='" & fileid & "'"
					If siGlobs.objWrap.DoUpdateQuery(sql, Nothing) = False Then
						FileNameRS.CleanUp()
						Return False
					End If
				Else
					'Set to the last folder portion of the path in case there's no original filename (legacy file)
					If cleanfilename = "" Then
						'This is added here for MSM filepath anonymizing code
						Select Case Convert.ToInt32(FileNameRS("FolderType").Value)
							' Same empty-name fallback as in the branch above.
							Case 19
								newfilename = "WebPost_" & fileid

							Case 22
								newfilename = "Message_" & fileid

							Case Else
								newfilename = "File_" & fileid
						End Select
					Else
						'Renaming filename
						newfilename = cleanfilename
					End If

					' When enforcement is on, Name is the original filename unchanged apart from
					' the quote replacement done earlier.
					sql = "UPDATE Files SET Name='" & EscapeSqlText(newfilename) & "' WHERE ID='" & fileid & "'"
					If siGlobs.objWrap.DoUpdateQuery(sql, Nothing) = False Then
						FileNameRS.CleanUp()
						Return False
					End If
				End If

				FileNameRS.MoveNext()
			End While
			FileNameRS.CleanUp()

			MarkScriptAsRun(scriptsrun, scriptname)
		End If

		Return True
	End Function
#End Region

#Region "Populate_Logfields"
	Public Function Populate_Logfields(ByRef scriptsrun As String,ByVal SkipRun As Boolean) As Boolean
		Const scriptname As String = "pop_logfields"

		If SkipRun = True Then
			MarkScriptAsRun(scriptsrun, scriptname)
			Return True
		End If

		Dim sql As String
		Dim LogRS As ADORecordset = Nothing
		Dim updateclause As String = String.Empty

		'Optimization
		Dim FileNameCache As New SILDictionary(Of String, String)(String.Empty)
		Dim FolderPathCache As New SILDictionary(Of String, String)(String.Empty)

		If ScriptHasNotBeenRun(scriptsrun,scriptname) = True Then
			Dim message As String
			message = "Running Populate_Logfields..."

			ShowStatusMsg(message)

			' Only Log rows that reference a file or a folder are read, and each can receive
			' FileName, FolderPath or both.
			sql = "SELECT ID,FileID,FolderID FROM Log WHERE FileID!='' OR FolderID!='';"

			If siGlobs.objWrap.DoReadQuery(sql, LogRS, True, True) = False Then
				Return False
			End If

			While LogRS.EOF = False
				If CType(LogRS("FileID").Value,String) <> String.Empty Then
					Dim fid As String

					fid = LogRS("FileID").Value

					If FileNameCache.ContainsKey(fid) Then
						If FileNameCache(fid) <> String.Empty Then
							updateclause = "FileName='" & EscapeSqlText(FileNameCache(fid)) & "'"
						End If
					Else
						sql = "SELECT OriginalFilename FROM Files WHERE ID='" & LogRS("FileID").Value & "'"
						' The value is added to the cache before it is tested, so a later row with
						' the same id takes the cached branch above.
						FileNameCache.Add(fid, siGlobs.objWrap.GetValue(sql, "OriginalFilename", False))
						If FileNameCache(fid) <> String.Empty Then
							updateclause = "FileName='" & EscapeSqlText(FileNameCache(fid)) & "'"
						End If
					End If
				End If

				If CType(LogRS("FolderID").Value,String) <> String.Empty Then
					Dim fid As String

					fid = LogRS("FolderID").Value

					If FolderPathCache.ContainsKey(fid) Then
						If FolderPathCache(fid) <> String.Empty Then
							' A comma is added only when a FileName part already exists, giving
							' for example FileName='a.txt',FolderPath='Docs'.
							If updateclause <> String.Empty Then updateclause &= ","
							updateclause &= "FolderPath='" & EscapeSqlText(FolderPathCache(fid)) & "'"
						End If
					Else
						sql = "SELECT FolderPath FROM Folders WHERE ID='" & LogRS("FolderID").Value & "'"
						FolderPathCache.Add(fid, siGlobs.objWrap.GetValue(sql, "FolderPath", False))
						If FolderPathCache(fid) <> String.Empty Then
							If updateclause <> String.Empty Then updateclause &= ","
							updateclause &= "FolderPath='" & EscapeSqlText(FolderPathCache(fid)) & "'"
						End If
					End If
				End If

				' A row whose lookups all came back empty gets no UPDATE at all.
				If updateclause <> String.Empty Then
					sql = "UPDATE Log SET " & updateclause & " WHERE ID='" & LogRS("ID").Value & "'"
					If siGlobs.objWrap.DoUpdateQuery(sql, Nothing) = False Then
						LogRS.CleanUp()
						Return False
					End If

					' updateclause is shared across loop iterations. It is non-empty only when
					' this block runs, so clearing it here keeps one row's values from leaking
					' into the next.
					updateclause = String.Empty
				End If

				LogRS.MoveNext()
			End While
			LogRS.CleanUp()

			MarkScriptAsRun(scriptsrun,scriptname)
		End If

		Return True
	End Function
#End Region

#Region "Convert_EmailNotes"
	''' <summary>
	''' Sets InstPermissionsDB.EmailNoteFlags properly
	''' </summary>
	Public Function [Convert_EmailNotes](ByRef scriptsrun As String, ByVal SkipRun As Boolean) As Boolean
		Const scriptname As String = "conv_emailnotes"

		If SkipRun = True Then
			MarkScriptAsRun(scriptsrun, scriptname)
			Return True
		End If

		Dim sql As String
		Dim EmailNoteRS As ADORecordset = Nothing

		If ScriptHasNotBeenRun(scriptsrun, scriptname) = True Then
			Dim message As String
			Dim updateclause As String

			message = "Running Convert_EmailNotes..."

			ShowStatusMsg(message)

			' Every institution is read, and rows without bit 1 are left untouched.
			sql = "SELECT ID,EmailNoteFlags FROM Institutions"

			If siGlobs.objWrap.DoReadQuery(sql, EmailNoteRS, True, True) = False Then
				Return False
			End If

			While EmailNoteRS.EOF = False
				'Change 0x00000001, reply to mail, 0x00000010, forward mail, to new equivalent value
				If (CInt(EmailNoteRS("EmailNoteFlags").Value) And 1L) > 0 Then
					' Bit 16 is added while bit 1 is kept: flags 1 become 17, flags 5 become 21,
					' and flags 17 stay 17 but are still written back. The integer result is
					' turned into text for the quoted value.
					updateclause = CInt(EmailNoteRS("EmailNoteFlags").Value) Or 16

					sql = "UPDATE Institutions SET EmailNoteFlags='" & updateclause & "' WHERE ID='" & EmailNoteRS("ID").Value & "'"
					If siGlobs.objWrap.DoUpdateQuery(sql, Nothing) = False Then
						EmailNoteRS.CleanUp()
						Return False
					End If
				End If

				EmailNoteRS.MoveNext()
			End While
			EmailNoteRS.CleanUp()

			MarkScriptAsRun(scriptsrun, scriptname)
		End If

		Return True
	End Function
#End Region

#Region "Convert_Owners"
	''' <summary>
	''' Moves data out of the Owner column and puts into folderuser table. Also deletes string in owner field.
	''' </summary>
	Public Function [Convert_Owners](ByRef scriptsrun As String, ByVal SkipRun As Boolean) As Boolean
		Const scriptname As String = "conv_owners"

		If SkipRun = True Then
			MarkScriptAsRun(scriptsrun, scriptname)
			Return True
		End If

		Dim sql As String
		Dim FolderRS As ADORecordset = Nothing

		If ScriptHasNotBeenRun(scriptsrun, scriptname) = True Then
			Dim message As String
			Dim newrelationshipval As Integer

			message = "Running Convert_Owners..."

			ShowStatusMsg(message)

			' Only folders of types 4 and 19 that have a non-empty Owner are moved into
			' FolderUser.
			sql = "SELECT ID,Owner,InstID FROM Folders WHERE FolderType IN (4,19) AND Owner<>''"

			If siGlobs.objWrap.DoReadQuery(sql, FolderRS, True, True) = False Then
				Return False
			End If

			' Every inserted FolderUser row gets this same fixed Relationship value.
			newrelationshipval = 49283077

			While FolderRS.EOF = False
				' The insert runs before Owner is cleared, so an owner name is never erased before
				' it has been copied.
				sql = "INSERT INTO FolderUser (Username,FolderID,Relationship,InstID) VALUES ('" & EscapeSqlText(FolderRS("Owner").Value) & "','" & FolderRS("ID").Value & "','" & newrelationshipval & "','" & FolderRS("InstID").Value & "')"
				If siGlobs.objWrap.DoUpdateQuery(sql, Nothing) = False Then
					FolderRS.CleanUp()
					Return False
				End If

				sql = "UPDATE Folders SET Owner='' WHERE ID='" & FolderRS("ID").Value & "'"
				If siGlobs.objWrap.DoUpdateQuery(sql, Nothing) = False Then
					FolderRS.CleanUp()
					Return False
				End If

				FolderRS.MoveNext()
			End While
			FolderRS.CleanUp()

			MarkScriptAsRun(scriptsrun, scriptname)
		End If

		Return True
	End Function
#End Region

#Region "Convert_Quotas"
	Public Function [Convert_Quotas](ByRef scriptsrun As String, ByVal SkipRun As Boolean) As Boolean
		Const scriptname As String = "conv_quotas"

		If SkipRun = True Then
			MarkScriptAsRun(scriptsrun, scriptname)
			Return True
		End If

		Dim sql As String
		Dim HFQuotaRS As ADORecordset = Nothing

		If ScriptHasNotBeenRun(scriptsrun, scriptname) = True Then
			Dim message As String

			message = "Running Convert_Quota..."

			ShowStatusMsg(message)

			' Folders of type 7 that have an owner and a positive quota are read. CStr(7) places
			' the type inside a quoted literal.
			sql = "SELECT ID,Owner,Quota FROM Folders WHERE FolderType='" & CStr(7) & "' AND Owner<>'' AND Quota>0"

			If siGlobs.objWrap.DoReadQuery(sql, HFQuotaRS, True, True) = False Then
				Return False
			End If

			While HFQuotaRS.EOF = False
				'Set user's Quota to same value as Home Folder's Quota
				sql = "UPDATE Users SET Quota='" & HFQuotaRS("Quota").Value & "' WHERE Username='" & EscapeSqlText(HFQuotaRS("Owner").Value) & "'"
				If siGlobs.objWrap.DoUpdateQuery(sql, Nothing) = False Then
					HFQuotaRS.CleanUp()
					Return False
				End If

				'Reset Home Folders to 0, we're only using User.Quota now.
				sql = "UPDATE Folders SET Quota='0' WHERE ID='" & HFQuotaRS("ID").Value & "'"
				If siGlobs.objWrap.DoUpdateQuery(sql, Nothing) = False Then
					HFQuotaRS.CleanUp()
					Return False
				End If

				HFQuotaRS.MoveNext()
			End While
			HFQuotaRS.CleanUp()

			MarkScriptAsRun(scriptsrun, scriptname)
		End If

		Return True
	End Function
#End Region

#Region "Convert_Archive"
	''' <summary>
	''' Archive dir now made consistent with others, upper case. So fix log FolderPath values
	''' </summary>
	Public Function [Convert_Archive](ByRef scriptsrun As String, ByVal SkipRun As Boolean) As Boolean
		Const scriptname As String = "conv_archive"

		If SkipRun = True Then
			MarkScriptAsRun(scriptsrun, scriptname)
			Return True
		End If

		Dim sql As String

		If ScriptHasNotBeenRun(scriptsrun, scriptname) = True Then
			Dim message As String
			message = "Running Convert_Archive..."

			ShowStatusMsg(message)

			' A single set-based statement with no recordset to read or clean up: every folder of
			' type 10 gets the FolderPath 'Archive/Logs'.
			sql = "UPDATE Folders SET FolderPath='Archive/Logs' WHERE FolderType='" & CStr(10) & "'"
			If siGlobs.objWrap.DoUpdateQuery(sql, Nothing) = False Then
				Return False
			End If

			MarkScriptAsRun(scriptsrun,scriptname)
		End If

		Return True
	End Function
#End Region

#Region "Variables"
#End Region

	''' <summary>
	''' Returns the value as text for use inside a quoted SQL string literal
	''' </summary>
	Private Function EscapeSqlText(ByVal value As Object) As String
		' Nothing and DBNull both yield an empty string, so null database values are written as an
		' empty quoted literal.
		If value Is Nothing OrElse IsDBNull(value) Then Return String.Empty
		' Backslashes and single quotes are both doubled for the quoted literal: O'Brien becomes
		' O''Brien, and C:\x becomes C:\\x.
		Return CStr(value).Replace("\", "\\").Replace("'", "''")
	End Function
End Module
