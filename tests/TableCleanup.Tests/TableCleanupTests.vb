Imports MySql.Data.MySqlClient

' Needs the server that tests/ValvoVex.DMZ.ClassLib.Tests/setup.sh prepares (database vvdmz with the
' tables from 043, DSN vvdmz in the registry). The rows used here belong to organization 7024.
Public Class TableCleanupTests

    <Fact>
    Public Sub TableCleanup_RemovesStaleRows_AndUnlocksUsersPastTheLockoutTime()
        Using conn As New MySqlConnection("Server=localhost;Database=vvdmz;Uid=vvdmz;Pwd=;SslMode=None;")
            conn.Open()
            For Each t In {"log WHERE InstID=7024", "institutions WHERE ID=7024", "users WHERE InstID=7024", "activesessions WHERE InstID=7024", "userusedmfacodes WHERE Username LIKE 'tc024%'"}
                Exec(conn, "DELETE FROM " & t)
            Next
            Exec(conn, "INSERT INTO institutions (ID,Name,BaseURL,NoteSig,UserLockoutExpireTime) VALUES (7024,'TableCleanup org','','',15)")
            Exec(conn, "INSERT INTO users (Username,LoginName,InstID,RealName,Status,PassHistory) VALUES ('tc024old','old',7024,'Old Lock','lockedout',''),('tc024new','new',7024,'New Lock','lockedout','')")
            Exec(conn, "INSERT INTO log (LogTime,Action,InstID,TargetID,Parm2) VALUES (TIMESTAMPADD(MINUTE,-20,NOW()),'user_xsecurity',7024,'tc024old','lockedout'),(TIMESTAMPADD(MINUTE,-5,NOW()),'user_xsecurity',7024,'tc024new','lockedout')")
            Exec(conn, "INSERT INTO activesessions (SessionID,InstID,Username,LastTouch,Timeout) VALUES ('tc024stale',7024,'tc024old',TIMESTAMPADD(MINUTE,-30,NOW()),10),('tc024live',7024,'tc024new',NOW(),10)")
            Exec(conn, "INSERT INTO userusedmfacodes (Username,UsedStamp) VALUES ('tc024old',TIMESTAMPADD(HOUR,-1,NOW()))")

            Dim workDir = Path.Combine(Path.GetTempPath(), "vvdmz-tablecleanup")
            Dim output = TestProgram.RunInFreshFolder(workDir, "TableCleanup.exe")

            Assert.True(File.Exists(Path.Combine(workDir, "TableCleanup.ok")), output)
            Assert.Equal("tc024live", CStr(Exec(conn, "SELECT GROUP_CONCAT(SessionID) FROM activesessions WHERE InstID=7024")))
            Assert.Equal(0L, CLng(Exec(conn, "SELECT COUNT(*) FROM userusedmfacodes WHERE Username LIKE 'tc024%'")))
            Assert.Equal("active", CStr(Exec(conn, "SELECT Status FROM users WHERE Username='tc024old'")))
            Assert.Equal("lockedout", CStr(Exec(conn, "SELECT Status FROM users WHERE Username='tc024new'")))
            Assert.Equal(1L, CLng(Exec(conn, "SELECT COUNT(*) FROM log WHERE InstID=7024 AND TargetID='tc024old' AND Parm2='active' AND Username='Automation'")))
        End Using
    End Sub

End Class
