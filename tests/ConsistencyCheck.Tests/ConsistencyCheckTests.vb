Imports MySql.Data.MySqlClient
Imports ValvoVex.DMZ.Core

' Needs the server that tests/ValvoVex.DMZ.ClassLib.Tests/setup.sh prepares (database vvdmz, DSN and
' file store in the registry). The rows and files used here belong to organization 7040.
Public Class ConsistencyCheckTests

    <Fact>
    Public Sub ConsistencyCheck_WritesRepairsForAFileRowWithoutItsFile_AndForAStrayFile()
        Dim folderDir = Path.Combine(SystemSettings.FilesBaseDir, "7040", "704001")
        If Directory.Exists(Path.Combine(SystemSettings.FilesBaseDir, "7040")) Then Directory.Delete(Path.Combine(SystemSettings.FilesBaseDir, "7040"), True)
        Directory.CreateDirectory(folderDir)
        For Each f In {"70400102", "70400199"}
            File.WriteAllText(Path.Combine(folderDir, f), "content")
            File.SetLastWriteTime(Path.Combine(folderDir, f), Now.AddDays(-2))
            File.SetCreationTime(Path.Combine(folderDir, f), Now.AddDays(-2))
        Next

        Using conn As New MySqlConnection("Server=localhost;Database=vvdmz;Uid=vvdmz;Pwd=;SslMode=None;")
            conn.Open()
            For Each t In {"institutions WHERE ID=7040", "folders WHERE InstID=7040", "files WHERE InstID=7040"}
                Exec(conn, "DELETE FROM " & t)
            Next
            Exec(conn, "INSERT INTO institutions (ID,Name,BaseURL,NoteSig,SchemeID) VALUES (7040,'Consistency org','','',100)")
            Exec(conn, "INSERT INTO folders (ID,InstID,FolderType,Name,ParentID) VALUES (704001,7040,4,'Distribution',0)")
            ' 70400101 has lost its stored file; 70400102 is whole; 70400199 on disk has no row.
            Exec(conn, "INSERT INTO files (ID,InstID,FolderID,OriginalFilename,FileSize,UploadStamp,OriginalFileTypeID,CurrentFileTypeID,Thumbnail) VALUES " &
                 "(70400101,7040,704001,'gone.txt',7,TIMESTAMPADD(DAY,-2,NOW()),31,31,0),(70400102,7040,704001,'here.txt',7,TIMESTAMPADD(DAY,-2,NOW()),31,31,0)")

            Dim workDir = Path.Combine(Path.GetTempPath(), "vvdmz-consistencycheck")
            Dim output = TestProgram.RunInFreshFolder(workDir, "ConsistencyCheck.exe")

            Assert.True(File.Exists(Path.Combine(workDir, "ConsistencyCheck.ok")), output)
            Dim sql = File.ReadAllText(Path.Combine(workDir, "ConsistencyCheck.SQL"))
            Dim crs = File.ReadAllText(Path.Combine(workDir, "ConsistencyCheck.CRS"))
            Assert.Contains("DELETE FROM files WHERE ID='70400101';", sql)
            Assert.Contains("DELETE FROM folderfile WHERE FileID='70400101';", sql)
            Assert.DoesNotContain("70400102", sql)
            Assert.Contains("del ""7040|704001|70400199""", crs)
            Assert.DoesNotContain("70400102", crs)
        End Using
    End Sub

End Class
