Imports System.Data.Entity
Imports BELREDOR.CALTANIA
Imports Xunit

''' <summary>The drive rows the server's drive actions (024 DriveFileActions) read and change.</summary>
Public Class DriveDataTests

    <Fact>
    Public Sub DriveFiles_ListTheNewestVersionPerFileOfAFolder()
        Database.SetInitializer(Of Entity.ServerDbContext)(New Provider.SQLiteCreateTablesIfNotExist(Of Entity.ServerDbContext))
        Dim db As New LSDb(LSDb.SQLiteConnectionString(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".db3")))
        For Each v In {("k1", "v1", #1/1/2026#, ""), ("k1", "v2", #2/1/2026#, ""), ("k2", "v1", #1/1/2026#, "Docs")}
            db.AddDriveFile(New DTO.DriveFiles With {.UserID = 5, .RoomKey = "", .FileKey = v.Item1, .VersionKey = v.Item2, .ModifiedDate = v.Item3, .SubFolder = v.Item4, .FileName = v.Item1 & ".txt", .FilePath = v.Item1})
        Next
        Dim top = db.GetDriveFiles(5, "", "")
        Assert.Equal("v2", Assert.Single(top).VersionKey)
        Assert.Equal(2, db.GetDriveFileVersions("k1").Count)
        db.MoveDriveFile("k1", "Docs")
        Assert.Equal({"k1", "k2"}, db.GetDriveFiles(5, "", "Docs").Select(Function(f) f.FileKey).OrderBy(Function(k) k))
        db.DeleteDriveFile("k1")
        Assert.Null(db.GetDriveFile("k1"))
        Assert.Empty(db.GetDriveFiles(7, "", "Docs"))
    End Sub
End Class
