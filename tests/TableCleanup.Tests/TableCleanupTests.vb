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

    <Fact>
    Public Sub TableCleanup_DropsTheFolderRightsCache_WhichActingAsTheUserBuildsAgain_AndFolderUsersComeFromTheEntries()
        Using conn As New MySqlConnection("Server=localhost;Database=vvdmz;Uid=vvdmz;Pwd=;SslMode=None;")
            conn.Open()
            For Each t In {"institutions WHERE ID=7024", "users WHERE Username='tc024fp'", "folders WHERE ID=7024001", "folderuser WHERE InstID=7024", "groupuser WHERE InstID=7024", "folderperms WHERE Username='tc024fp'", "folderperminfo WHERE Username='tc024fp'"}
                Exec(conn, "DELETE FROM " & t)
            Next
            Exec(conn, "INSERT INTO institutions (ID,Name,BaseURL,NoteSig) VALUES (7024,'TableCleanup org','','')")
            Exec(conn, "INSERT INTO users (Username,LoginName,InstID,RealName,Permission,Status,Deleted,PassHistory) VALUES ('tc024fp','fp',7024,'Folder User',10,'active',0,'')")
            Exec(conn, "INSERT INTO folders (ID,InstID,ParentID,Name,FolderPath,FolderType,Owner) VALUES (7024001,7024,0,'Shared','/Shared',4,'')")
            ' Read rights (1) as the user's own entry, list files (bit 22) through its group's.
            Exec(conn, "INSERT INTO folderuser (InstID,FolderID,Username,GroupID,Relationship) VALUES (7024,7024001,'tc024fp',0,1),(7024,7024001,'',7024,4194304)")
            Exec(conn, "INSERT INTO groupuser (InstID,GroupID,Username) VALUES (7024,7024,'tc024fp')")
            Exec(conn, "INSERT INTO folderperms (ID,Username,FolderPath,Permission) VALUES (7024001,'tc024fp','/Shared',4194305)")

            Dim workDir = Path.Combine(Path.GetTempPath(), "vvdmz-tablecleanup")
            Dim output = TestProgram.RunInFreshFolder(workDir, "TableCleanup.exe")
            Assert.True(File.Exists(Path.Combine(workDir, "TableCleanup.ok")), output)
            Assert.Equal(0L, CLng(Exec(conn, "SELECT COUNT(*) FROM folderperms WHERE Username='tc024fp'")))

            Dim g As New ValvoVex.DMZ.ClassLib.SILGlobals("TableCleanupTests")
            g.InitGlobals(CType(Nothing, ValvoVex.DMZ.Core.ILogger))
            g.InitVariables(False)
            g.objUser.ActAsAutomation(7024)
            Dim users = g.objEngine.folderEngine.FolderGetUsersWithPermission(ValvoVex.DMZ.ClassLib.SILFolder.FromID(g.objWrap, "7024001"), ValvoVex.DMZ.ClassLib.PermissionSet.All)
            Assert.Equal({"tc024fp /Shared"}, users.Select(Function(u) u("Username") & " " & u("FolderPath")).ToArray())
            Assert.True(g.objUser.ActAsUser("tc024fp"))
            Assert.Equal(4194305L, g.objEngine.folderEngine.FolderGetDetails(7024001).Relationship)
            Assert.Equal(0L, CLng(Exec(conn, "SELECT ClearFolderPerms FROM folderperminfo WHERE Username='tc024fp'")))
            g.CleanupVariables()
        End Using
    End Sub

End Class
