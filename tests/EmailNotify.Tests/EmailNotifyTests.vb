Imports MySql.Data.MySqlClient

' Needs the server that tests/ValvoVex.DMZ.ClassLib.Tests/setup.sh prepares (database vvdmz with the
' tables from 043, its registry settings, the SMTP sink on 127.0.0.1:2599 storing mail in
' /var/lib/vvdmz-mail). The rows used here belong to organization 7010.
Public Class EmailNotifyTests

    <Fact>
    Public Sub EmailNotify_MailsUploadConfirmationNewFileAndNotDownloadedNotices_ToTheUsersDueThem()
        ' The bodies come from 068's views notification26-31.xsl, which the server's set-up puts into
        ' <WebBaseDir>/templates: the uploader reads HTML (30, 31), the recipient text (26).
        Dim sil = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\Standard Networks\siLock")
        sil.SetValue("EmailServer", "localhost")
        sil.SetValue("EmailServerPort", 2599, Microsoft.Win32.RegistryValueKind.DWord)
        Dim started = Date.UtcNow.AddSeconds(-1)

        Using conn As New MySqlConnection("Server=localhost;Database=vvdmz;Uid=vvdmz;Pwd=;SslMode=None;")
            conn.Open()
            For Each t In {"institutions WHERE ID=7010", "users WHERE InstID=7010", "folders WHERE InstID=7010", "files WHERE InstID=7010", "newfiles WHERE InstID=7010",
                           "folderuser WHERE InstID=7010", "foldernotifstamps WHERE InstID=7010", "log WHERE InstID=7010"}
                Exec(conn, "DELETE FROM " & t)
            Next
            Exec(conn, "INSERT INTO institutions (ID,Name,BaseURL,NoteSig,EmailNoteFlags) VALUES (7010,'Notify org','http://localhost/','Regards',0)")
            Exec(conn, "INSERT INTO users (Username,LoginName,InstID,RealName,Email,EmailFormat,ReceivesNotification,Status,Deleted,PassHistory,LangUser) VALUES " &
                 "('en010up','uploader',7010,'Uppy Loader','up@en010.test',1,1,'active',0,'','en')," &
                 "('en010rcp','recipient',7010,'Rita Recipient','rita@en010.test',2,1,'active',0,'','en')," &
                 "('en010off','quiet',7010,'Quentin Quiet','quiet@en010.test',1,0,'active',0,'','en')")
            ' A folder with batched upload confirmations and new-file alerts, and a drop folder whose
            ' files not downloaded after 5 minutes are reported to the uploader.
            Exec(conn, "INSERT INTO folders (ID,InstID,ParentID,Name,FolderPath,FolderType,SenderReminderType,SenderReminderTime,RecipientReminderType,RecipientReminderTime,NotificationStyle,NoDownloadNotificationType,NoDownloadNotificationTime) VALUES " &
                 "(7010001,7010,0,'Shared','/Shared',80,3,0,3,0,0,0,0),(7010002,7010,0,'Drop','/Drop',84,0,0,0,0,0,3,5)")
            Exec(conn, "INSERT INTO files (ID,InstID,FolderID,OriginalFilename,FileSize,UploadStamp,UploadUsername,Deleted,OriginalFileTypeID,CurrentFileTypeID,MiscBitField) VALUES " &
                 "(7010101,7010,7010001,'report.pdf',1234567,TIMESTAMPADD(MINUTE,-10,NOW()),'en010up',0,1,1,0)," &
                 "(7010103,7010,7010001,'notes.txt',7,TIMESTAMPADD(MINUTE,-10,NOW()),'en010up',0,1,1,0)," &
                 "(7010102,7010,7010002,'dropped.txt',42,TIMESTAMPADD(MINUTE,-10,NOW()),'en010up',0,1,1,16)," &
                 "(7010104,7010,7010002,'second.txt',43,TIMESTAMPADD(MINUTE,-10,NOW()),'en010up',0,1,1,16)")
            Exec(conn, "INSERT INTO newfiles (InstID,FolderID,FileID,Username) VALUES (7010,7010001,7010101,'en010rcp'),(7010,7010001,7010103,'en010rcp'),(7010,7010001,7010101,'en010off')")
            Exec(conn, "INSERT INTO folderuser (InstID,FolderID,Username,GroupID,Relationship) VALUES (7010,7010001,'en010rcp',0,1),(7010,7010001,'en010up',0,1),(7010,7010001,'en010off',0,1),(7010,7010002,'en010up',0,1)")

            Dim workDir = Path.Combine(Path.GetTempPath(), "vvdmz-emailnotify")
            Dim output = TestProgram.RunInFreshFolder(workDir, "EmailNotify.exe")
            Assert.True(File.Exists(Path.Combine(workDir, "EmailNotify.ok")), output)
            Assert.Equal("en010rcp,en010rcp,en010up,en010up,en010up,en010up", CStr(Exec(conn, "SELECT GROUP_CONCAT(TargetID ORDER BY TargetID) FROM log WHERE InstID=7010 AND Action='file_sentemail'")))
            ' The not-downloaded notice is sent once: the file loses its eligibility bit.
            Assert.Equal(0L, CLng(Exec(conn, "SELECT SUM(MiscBitField & 16) FROM files WHERE ID IN (7010102,7010104)")))
            ' The reminder stamps keep a second run from telling anyone of the same files again.
            TestProgram.RunMono(workDir, "EmailNotify.exe")
            Assert.Equal(6L, CLng(Exec(conn, "SELECT COUNT(*) FROM log WHERE InstID=7010 AND Action='file_sentemail'")))
        End Using

        Threading.Thread.Sleep(500)
        ' The sink keeps each message as sent: headers, a blank line, the body in base64.
        Dim mails = Directory.GetFiles("/var/lib/vvdmz-mail").Where(Function(f) File.GetLastWriteTimeUtc(f) >= started).
            Select(Function(f) File.ReadAllText(f)).Where(Function(m) m.Contains("@en010.test")).
            Select(Function(m) m.Substring(m.IndexOf("To: ") + 4, m.IndexOf("@en010.test", m.IndexOf("To: ")) - m.IndexOf("To: ") - 4) & " " &
                               Text.Encoding.UTF8.GetString(Convert.FromBase64String(m.Substring(m.IndexOf(vbLf & vbLf) + 2).Trim()))).ToList()
        Dim rita = Assert.Single(mails, Function(m) m.StartsWith("rita "))
        Assert.Contains("Rita Recipient (recipient), Notify org: 2 new file(s)" & vbLf & vbLf & "/Shared  http://localhost/human.aspx?OrgID=7010&Arg12=folder&Arg06=7010001", rita)
        Assert.Contains("  report.pdf  1,234,567 bytes  Uppy Loader  ", rita)
        Assert.Contains("  notes.txt  7 bytes  Uppy Loader  ", rita)
        Dim confirmation = Assert.Single(mails, Function(m) m.Contains("file(s) uploaded"))
        Assert.Contains("human.aspx?OrgID=7010&amp;Arg12=filedetails&amp;Arg06=7010101"">report.pdf</a>", confirmation)
        Assert.Contains(">notes.txt</a>", confirmation)
        Dim notDownloaded = Assert.Single(mails, Function(m) m.Contains("file(s) not downloaded"))
        Assert.Contains(">/Drop</a> (5 minutes)", notDownloaded)
        Assert.Contains(">dropped.txt</a>", notDownloaded)
        Assert.Contains(">second.txt</a>", notDownloaded)
    End Sub

End Class
