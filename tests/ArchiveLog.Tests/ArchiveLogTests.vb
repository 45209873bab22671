Imports MySql.Data.MySqlClient

' Needs the server that tests/ValvoVex.DMZ.ClassLib.Tests/setup.sh prepares (database vvdmz with the
' tables from 043, DSN vvdmz in the registry, database vvdmz_remote with user vvdmzremote). The rows
' used here belong to organization 7017.
Public Class ArchiveLogTests

    Private Shared Function Open(db As String) As MySqlConnection
        Dim conn As New MySqlConnection("Server=localhost;Database=" & db & ";Uid=vvdmz;Pwd=;SslMode=None;")
        conn.Open()
        Return conn
    End Function

    ''' <summary>Organization 7017 keeps 30 days of log; its log table gets one 40-day-old and one 5-day-old row.</summary>
    Private Shared Sub PrepareOrg(local As MySqlConnection, logs As MySqlConnection, archiveFirst As Integer)
        ' Rows that other tests left for organizations since removed would go to organization 0's log
        ' folder, which the set-up has not got (its inittables stops at the licence).
        Exec(local, "DELETE FROM log WHERE InstID NOT IN (SELECT ID FROM institutions)")
        Exec(logs, "DELETE FROM log WHERE InstID=7017")
        Exec(local, "DELETE FROM institutions WHERE ID=7017")
        Exec(local, "DELETE FROM folders WHERE InstID=7017")
        Exec(local, "INSERT INTO institutions (ID,Name,BaseURL,NoteSig,HistoryTime,ArchiveLogsBeforeDeleting) VALUES (7017,'Archive org','','',30," & archiveFirst & ")")
        Exec(local, "INSERT INTO folders (ID,InstID,ParentID,Name,FolderType,SystemType) VALUES (701710,7017,0,'Logs',10,1)")
        Exec(logs, "INSERT INTO log (LogTime,Action,InstID,Username) VALUES (TIMESTAMPADD(DAY,-40,NOW()),'user_signon',7017,'old'),(TIMESTAMPADD(DAY,-5,NOW()),'user_signon',7017,'new')")
    End Sub

    <Fact>
    Public Sub ArchiveLog_DeletesLogRowsOlderThanTheHistoryTime()
        Using local = Open("vvdmz")
            PrepareOrg(local, local, 0)
            ' A negative organization ID falls under organization 0, which keeps its log.
            Exec(local, "INSERT INTO log (LogTime,Action,InstID,Username) VALUES (TIMESTAMPADD(DAY,-5,NOW()),'user_signon',-7017,'system')")
            Dim workDir = Path.Combine(Path.GetTempPath(), "vvdmz-archivelog")
            Dim output = TestProgram.RunInFreshFolder(workDir, "ArchiveLog.exe")
            Assert.True(File.Exists(Path.Combine(workDir, "ArchiveLog.ok")), output)
            Assert.Equal("new", CStr(Exec(local, "SELECT GROUP_CONCAT(Username) FROM log WHERE InstID=7017")))
            Assert.Equal(1L, CLng(Exec(local, "SELECT COUNT(*) FROM log WHERE InstID=-7017")))
            Exec(local, "DELETE FROM log WHERE InstID=-7017")
        End Using
    End Sub

    <Fact>
    Public Sub ArchiveLog_WorksOnTheLogTableOfARemoteDatabase()
        Using local = Open("vvdmz"), remote = Open("vvdmz_remote")
            Exec(remote, "CREATE TABLE IF NOT EXISTS log LIKE vvdmz.log")
            PrepareOrg(local, remote, 0)
            Exec(local, "DELETE FROM log WHERE InstID=7017")
            Exec(local, "INSERT INTO log (LogTime,Action,InstID,Username) VALUES (TIMESTAMPADD(DAY,-40,NOW()),'user_signon',7017,'localold')")
            Dim workDir = Path.Combine(Path.GetTempPath(), "vvdmz-archivelog-remote")
            Dim output = TestProgram.RunInFreshFolder(workDir, "ArchiveLog.exe", "-remoteserver localhost -remoteengine MySQL -remotedb vvdmz_remote -remoteuser vvdmzremote -remotepw remotepw")
            Assert.True(File.Exists(Path.Combine(workDir, "ArchiveLog.ok")), output)
            Assert.Equal("new", CStr(Exec(remote, "SELECT GROUP_CONCAT(Username) FROM log WHERE InstID=7017")))
            ' The local log table is not the one archived.
            Assert.Equal("localold", CStr(Exec(local, "SELECT GROUP_CONCAT(Username) FROM log WHERE InstID=7017")))
        End Using
    End Sub

    <Fact>
    Public Sub ArchiveLog_KeepsTheRows_WhenTheArchiveFileCannotBeWritten()
        ' Archive files are stored encrypted; the crypto layer refuses without a licence, so the
        ' archive fails and nothing may be deleted.
        Using local = Open("vvdmz")
            PrepareOrg(local, local, 1)
            Dim workDir = Path.Combine(Path.GetTempPath(), "vvdmz-archivelog-nolicence")
            Dim output = TestProgram.RunInFreshFolder(workDir, "ArchiveLog.exe")
            Assert.False(File.Exists(Path.Combine(workDir, "ArchiveLog.ok")), output)
            Assert.Contains("Could Not Save File", output)
            Assert.Equal(2L, CLng(Exec(local, "SELECT COUNT(*) FROM log WHERE InstID=7017")))
            Assert.Equal(0L, CLng(Exec(local, "SELECT COUNT(*) FROM files WHERE FolderID=701710")))
        End Using
    End Sub

End Class
