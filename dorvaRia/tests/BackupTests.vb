Public Class BackupTests

    'a client whose install holds two families (one on the skip list), a signal and ft4win.ini, backed up once
    Private Shared Function BackedUp() As dllFTComm
        Dim app As dllFTComm = Client()
        Put(app.rootlocation, "USERDEF/A.FAM", "family a")
        Put(app.rootlocation, "USERDEF/TEMP.FAM", "scratch")
        Put(app.rootlocation, "SIG/s.SIG", "signal")
        Put(app.rootlocation, "ft4win.ini", "[FT]" & vbCrLf & "COLOR=1")
        For Each f As String In Directory.GetFiles(app.rootlocation, "*", SearchOption.AllDirectories)
            File.ReadAllBytes(f) 'settles the access times that the zips carry
        Next
        Assert.Empty(app.backupfamily())
        Return app
    End Function

    Private Shared Function Read(ByVal app As dllFTComm, ByVal name As String) As String
        Dim p As String = Path.Combine(app.rootlocation, name)
        Return If(File.Exists(p), File.ReadAllText(p), Nothing)
    End Function

    <Fact>
    Public Sub BackupPostsTheZipsOnceAndKeepsARecord()
        Dim app As dllFTComm = BackedUp()
        Dim files As List(Of dorvaRia.BackupFileZip) = app.getbackupfilesdescription().lstBackupFiles
        Assert.Equal({"0 1", "1 1", "2 1"}, files.Select(Function(f) f.typeBackup & " " & f.numFiles))
        Assert.Equal("No Backup Necessary. Files match TorsaRia servers.", Assert.ThrowsAny(Of Exception)(Function() app.backupfamily()).Message)
        Assert.True(IsNumeric(app.postnewbackuprecord(files)))
        Assert.NotNull(app.getbackuprecordlist())
        Assert.NotNull(app.getbackupbyid())
        Assert.NotNull(app.cleanuplocations())
        Put(app.rootlocation, "SIG/s.SIG", "changed")
        AddHandler app.evt_backupstatus, Sub(m) If m = "Sending to cloud" Then app.token = "" 'the session ends before the upload
        Assert.Equal({"Error posting back up file 2"}, app.backupfamily())
    End Sub

    <Fact>
    Public Sub RestoreOfTheLatestBackupReplacesTheFamilies()
        Dim app As dllFTComm = BackedUp()
        Dim said As New List(Of String)
        AddHandler app.evt_restorestatus, Sub(t, m) said.Add(t)
        File.Delete(Path.Combine(app.rootlocation, "USERDEF/A.FAM"))
        Put(app.rootlocation, "SIG/s.SIG", "changed")
        Put(app.rootlocation, "SIG/new.SIG", "extra")
        Directory.Delete(Path.Combine(app.rootlocation, "backups"))
        Put(app.rootlocation, "backups", "a file where the safety backups go")
        Assert.Equal(0, app.getbackupfamilies())
        Assert.Equal("changed", Read(app, "SIG/s.SIG"))
        File.Delete(Path.Combine(app.rootlocation, "backups"))
        Assert.Equal(1, app.getbackupfamilies())
        Assert.Equal({"family a", "signal", Nothing, Nothing}, {"USERDEF/A.FAM", "SIG/s.SIG", "SIG/new.SIG", "USERDEF/TEMP.FAM"}.Select(Function(f) Read(app, f)))
        Assert.Single(Directory.GetFiles(Path.Combine(app.rootlocation, "backups")))
        Assert.Contains("Backup", said)
    End Sub

    <Fact>
    Public Sub RestoreOptionsChooseWhichFilesComeBack()
        Dim app As dllFTComm = BackedUp()
        Dim id As String = app.postnewbackuprecord(app.getbackupfilesdescription().lstBackupFiles)
        Dim errors As New List(Of String)
        AddHandler app.evt_restorestatus, Sub(t, m) If t = "Error" Then errors.Add(m)

        Put(app.rootlocation, "USERDEF/A.FAM", "mine")
        File.Delete(Path.Combine(app.rootlocation, "SIG/s.SIG"))
        Assert.Equal(1, app.getbackupfamiliesbyid(id, "M"))
        Assert.Equal({"mine", "signal"}, {Read(app, "USERDEF/A.FAM"), Read(app, "SIG/s.SIG")})

        File.SetLastWriteTime(Path.Combine(app.rootlocation, "USERDEF/A.FAM"), Now.AddHours(1))
        Put(app.rootlocation, "SIG/s.SIG", "old")
        File.SetLastWriteTime(Path.Combine(app.rootlocation, "SIG/s.SIG"), New Date(2000, 1, 1))
        Assert.Equal(1, app.getbackupfamiliesbyid(id, "N"))
        Assert.Equal({"mine", "signal"}, {Read(app, "USERDEF/A.FAM"), Read(app, "SIG/s.SIG")})

        Put(app.rootlocation, "SIG/new.SIG", "extra")
        Directory.Move(Path.Combine(app.rootlocation, "backups"), Path.Combine(app.rootlocation, "kept"))
        Put(app.rootlocation, "backups", "a file where the safety backups go")
        Assert.Equal(0, app.getbackupfamiliesbyid(id, "F"))
        Assert.Equal("extra", Read(app, "SIG/new.SIG"))
        File.Delete(Path.Combine(app.rootlocation, "backups"))
        Directory.Move(Path.Combine(app.rootlocation, "kept"), Path.Combine(app.rootlocation, "backups"))
        Assert.Equal(1, app.getbackupfamiliesbyid(id, "F"))
        Assert.Equal({"family a", Nothing}, {Read(app, "USERDEF/A.FAM"), Read(app, "SIG/new.SIG")})
        Assert.Equal(3, Directory.GetFiles(Path.Combine(app.rootlocation, "backups")).Count)

        Assert.Equal(0, app.getbackupfamiliesbyid("99", "F"))
        Assert.Equal({"No backup 99"}, errors.Skip(1)) 'the first is the safety backup's
    End Sub

    <Fact>
    Public Sub StoreListsImagesAndLeavesPurchasesUnpaid()
        Dim app As dllFTComm = Client()
        Assert.Equal({"visa.png"}, app.getimages())
        Assert.NotNull(app.GetSavedCards())
        Assert.NotEmpty(app.PostCard())
        Assert.Contains("7", app.killsavedcard(7))
        Assert.StartsWith("Unpaid", app.PayWithCC(New dorvaRia.ccInfo).LastError)
    End Sub
End Class
