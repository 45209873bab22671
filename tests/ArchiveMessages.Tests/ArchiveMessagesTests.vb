Imports System.Runtime.InteropServices
Imports ICSharpCode.SharpZipLib.Zip
Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.DMZ.Core.Cryptography
Imports ValvoVex.DMZ.Application.Contracts.FileSystem

' Needs the server that tests/ValvoVex.DMZ.ClassLib.Tests/setup.sh prepares (database vvdmz with the
' tables from 043, its registry settings, the file store).
Public Class ArchiveMessagesTests

    <DllImport(CryptoEngineName.Library, CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function StandInSetLicensed(licensed As Integer) As Integer
    End Function

    ' Runs the program's own entry in this process, which the test has moved past the engine's
    ' licence check, with the working directory the scheduler would give it.
    Private Shared Function RunInProcess(workDir As String) As String
        If Directory.Exists(workDir) Then Directory.Delete(workDir, True)
        Directory.CreateDirectory(workDir)
        Dim before = Environment.CurrentDirectory
        Environment.CurrentDirectory = workDir
        Dim out = Console.Out, err = Console.Error, log As New StringWriter()
        Console.SetOut(log)
        Console.SetError(log)
        Try
            Reflection.Assembly.LoadFrom(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ArchiveMessages.exe")).
                GetType("ArchiveMessages.ArchiveMessages").GetMethod("Main").Invoke(Nothing, Nothing)
        Finally
            Environment.CurrentDirectory = before
            Console.SetOut(out)
            Console.SetError(err)
        End Try
        Return log.ToString()
    End Function

    ' An organization with messaging whose messages folder (cleaned after 30 days) holds an expired
    ' sent message with an attachment and a recent message, stored encrypted as the server stores them.
    Private Shared Function SetUp(ByRef org As Integer, ByRef msgFolder As String, ByRef pkgFolder As String, ByRef ids As List(Of String)) As SILGlobals
        ' The organization key and the file store encryption need the crypto engine: the test's own
        ' call into its stand-in moves this process past the licence check.
        Assert.Equal(0, StandInSetLicensed(1))
        Dim g As New SILGlobals("ArchiveMessagesTests")
        g.InitGlobals(CType(Nothing, ValvoVex.DMZ.Core.ILogger))
        g.InitVariables(False)
        Assert.True(g.DBConnected())
        g.objUser.ActAsAutomation(0)
        ' The program works through every organization with messaging: earlier runs' ones stay out.
        g.objWrap.DoUpdateQuery("UPDATE institutions SET Messaging=0 WHERE Name LIKE 'Archive %'")
        Dim pass = "Pass-" & Guid.NewGuid().ToString("N")
        org = g.objEngine.orgEngine.InstAdd("Archive " & Guid.NewGuid().ToString("N").Substring(0, 8), pass, pass, "tests")
        Assert.True(org > 0, g.objEngine.ErrorDescription)
        g.objWrap.DoUpdateQuery("UPDATE institutions SET Messaging=1, ArchiveMessages=1 WHERE ID=" & org)
        msgFolder = g.objEngine.folderEngine.FolderNewID()
        g.objWrap.DoUpdateQuery("INSERT INTO folders (ID,InstID,ParentID,Name,FolderPath,FolderType,CleanType,CleanTime) VALUES (" & msgFolder & "," & org & ",0,'Messages','/Messages',22,2,30)")
        pkgFolder = g.objEngine.folderEngine.FolderNewID()
        g.objWrap.DoUpdateQuery("INSERT INTO folders (ID,InstID,ParentID,Name,FolderPath,FolderType) VALUES (" & pkgFolder & "," & org & ",0,'Packages','/Packages',10)")

        For Each folder In {msgFolder, pkgFolder}
            Directory.CreateDirectory(Path.Combine(ValvoVex.DMZ.Core.SystemSettings.FilesBaseDir, org.ToString(), folder))
        Next
        ' Message type 7 (UTF-8, bit 3), attachment type 31.
        Dim fs = g.FileSystemFactory.Create()
        ids = New List(Of String)
        For Each f In {Tuple.Create("7", "0", -40, "<message>old news</message>"), Tuple.Create("31", "old", -40, "attached bytes"), Tuple.Create("7", "0", -2, "<message>fresh</message>")}
            Dim id = g.objEngine.fileEngine.FileMakeNewID()
            ids.Add(id)
            g.objWrap.DoUpdateQuery("INSERT INTO files (ID,InstID,FolderID,ParentID,CurrentFileTypeID,OriginalFileTypeID,OriginalFilename,MiscBitField,UploadStamp,UploadUsername,Deleted) VALUES ('" &
                                    id & "'," & org & "," & msgFolder & ",'" & If(f.Item2 = "old", ids(0), "0") & "'," & f.Item1 & "," & f.Item1 & ",'m.txt',8,TIMESTAMPADD(DAY," & f.Item3 & ",NOW()),'Automation',0)")
            Using s = Encryption.OpenFileForEncryption(New DataFilePath(org, CInt(msgFolder), id), fs)
                Dim bytes = Text.Encoding.UTF8.GetBytes(f.Item4)
                s.Write(bytes, 0, bytes.Length)
                s.Finish()
            End Using
        Next

        Return g
    End Function

    <Fact>
    Public Sub ExpiredMessages_AreZippedIntoThePackagesFolder_AndDeleted()
        Dim org As Integer, msgFolder As String = Nothing, pkgFolder As String = Nothing, ids As List(Of String) = Nothing
        Dim g = SetUp(org, msgFolder, pkgFolder, ids)
        Dim fs = g.FileSystemFactory.Create()
        ' No Packages folder yet: the program adds it (parent "0", the top of the organization).
        g.objWrap.DoUpdateQuery("DELETE FROM folders WHERE ID=" & pkgFolder)
        Dim workDir = Path.Combine(Path.GetTempPath(), "vvdmz-archivemessages")
        Dim output = RunInProcess(workDir)

        Assert.True(File.Exists(Path.Combine(workDir, "ArchiveMessages.ok")), output)
        pkgFolder = g.objWrap.GetValue("SELECT ID FROM folders WHERE InstID=" & org & " AND FolderType=10 AND Name='Packages'", "ID")
        Assert.Equal(ids(2), g.objWrap.GetValue("SELECT GROUP_CONCAT(ID) FROM files WHERE FolderID=" & msgFolder, "GROUP_CONCAT(ID)"))
        Dim zipId = g.objWrap.GetValue("SELECT ID FROM files WHERE FolderID=" & pkgFolder & " AND OriginalFilename LIKE 'PckgArch_%.zip'", "ID")
        Dim zipBytes = Encryption.DecryptFromFile(New DataFilePath(org, CInt(pkgFolder), zipId), fs)
        Dim entries As New Dictionary(Of String, String)
        Using zip As New ZipInputStream(New MemoryStream(zipBytes))
            Dim e = zip.GetNextEntry()
            While e IsNot Nothing
                Using r As New StreamReader(zip, Text.Encoding.UTF8, False, 1024, True)
                    entries(e.Name) = r.ReadToEnd()
                End Using
                e = zip.GetNextEntry()
            End While
        End Using
        Assert.Equal(ids.Take(2).OrderBy(Function(k) k), entries.Keys.OrderBy(Function(k) k))
        Assert.Contains("<message>old news</message>", entries(ids(0)))
        Assert.Equal("attached bytes", entries(ids(1)))
    End Sub

    <Fact>
    Public Sub WithoutALicence_TheArchiveIsRefused_AndNoMessageIsDeleted()
        Dim org As Integer, msgFolder As String = Nothing, pkgFolder As String = Nothing, ids As List(Of String) = Nothing
        Dim g = SetUp(org, msgFolder, pkgFolder, ids)
        ' A process of its own: the crypto engine there starts behind its licence check.
        Dim workDir = Path.Combine(Path.GetTempPath(), "vvdmz-archivemessages-unlicensed")
        Dim output = TestProgram.RunInFreshFolder(workDir, "ArchiveMessages.exe")

        Assert.False(File.Exists(Path.Combine(workDir, "ArchiveMessages.ok")), output)
        Assert.Equal(3L, CLng(g.objWrap.GetValue("SELECT COUNT(*) AS n FROM files WHERE FolderID=" & msgFolder, "n")))
        Assert.Equal(0L, CLng(g.objWrap.GetValue("SELECT COUNT(*) AS n FROM files WHERE FolderID=" & pkgFolder, "n")))
        g.objWrap.DoUpdateQuery("UPDATE institutions SET Messaging=0 WHERE ID=" & org)
    End Sub

    ' Without archiving the run needs no crypto engine: the expired message is deleted, and its sender, who
    ' asked for a receipt, gets one through the shipped view notification9.xsl naming both unread recipients.
    <Fact>
    Public Sub WithoutArchiving_TheSenderOfAMessageRemovedUnread_GetsAReceiptNamingItsRecipients()
        Dim org As Integer, msgFolder As String = Nothing, pkgFolder As String = Nothing, ids As List(Of String) = Nothing
        Dim g = SetUp(org, msgFolder, pkgFolder, ids)
        Dim mailBefore = Directory.GetFiles("/var/lib/vvdmz-mail")
        g.objWrap.DoUpdateQuery("UPDATE institutions SET ArchiveMessages=0 WHERE ID=" & org)
        For Each u In {"snd", "r1", "r2"}
            g.objWrap.DoUpdateQuery("INSERT INTO users (Username,LoginName,InstID,RealName,Email,EmailFormat,Status,Deleted,Permission,PassHistory,LangUser) VALUES ('am" & org & u & "','" & u & org & "'," & org & ",'Real " & u & "','" & u & org & "@dmz.example',2,'active',0,10,'','en')")
        Next
        g.objWrap.DoUpdateQuery("UPDATE files SET UploadUsername='am" & org & "snd',UploadComment='Quarterly figures',DeliveryRcpt=1 WHERE ID=" & ids(0))
        g.objWrap.DoUpdateQuery("INSERT INTO folderfile (InstID,FolderID,FileID,Owner,Username,Viewed) VALUES (" & org & "," & msgFolder & "," & ids(0) & ",'am" & org & "r1','am" & org & "r1',0),(" & org & "," & msgFolder & "," & ids(0) & ",'am" & org & "r2','am" & org & "r2',0)")
        Dim workDir = Path.Combine(Path.GetTempPath(), "vvdmz-archivemessages-receipts")
        Dim output = TestProgram.RunInFreshFolder(workDir, "ArchiveMessages.exe")
        g.objWrap.DoUpdateQuery("UPDATE institutions SET Messaging=0 WHERE ID=" & org)

        Assert.True(File.Exists(Path.Combine(workDir, "ArchiveMessages.ok")), output)
        Threading.Thread.Sleep(500)
        Dim mail = Assert.Single(Directory.GetFiles("/var/lib/vvdmz-mail").Except(mailBefore).Select(Function(f) File.ReadAllText(f)).Where(Function(m) m.Contains("snd" & org & "@dmz.example")))
        Dim body = Text.Encoding.UTF8.GetString(Convert.FromBase64String(mail.Substring(mail.IndexOf(vbLf & vbLf) + 2).Trim())).Replace(vbCr, "")
        Assert.Contains("Real snd (snd" & org & "), your package ""Quarterly figures"" (" & ids(0) & ") at Archive ", body)
        Assert.Contains(" was removed unread by:" & vbLf & "- ", body)
        Assert.Contains(vbLf & "- Real r1 (r1" & org & ")" & vbLf, body)
        Assert.Contains(vbLf & "- Real r2 (r2" & org & ")" & vbLf, body)
    End Sub

End Class
