Imports System.Security.Cryptography

Public Class InstallTests

    Private Shared Function Hash(ByVal data As String) As String
        Return String.Concat(MD5.Create().ComputeHash(Text.Encoding.ASCII.GetBytes(data)).Select(Function(b) b.ToString("X2")))
    End Function

    <Fact>
    Public Sub ChunkSyncHandsOutEachBlockAndItsMd5()
        Dim app As dllFTComm = Client()
        Dim full As String = Hash(New String("x"c, 2048)), last As String = Hash(New String("x"c, 5000 - 4096))
        Assert.Equal({full, full, last}, app.GetChunksMD5s("BIG.DAT").lstOLICChunk.Select(Function(c) c.MD5))
        Assert.Equal({last}, app.GetChunksMD5sSlow("BIG.DAT", 2).lstOLICChunk.Select(Function(c) c.MD5))
        Dim pack As New dorvaRia.OLICPackage With {.DB = "BIG.DAT"}
        pack.lstOLICChunk.Add(New dorvaRia.OLICChunk With {.intRecord = 2})
        Assert.Equal(904, app.GetChunks(pack).lstOLICChunk(0).data.Length)
    End Sub

    <Fact>
    Public Sub InstallPackagesUnpackWhereTheirCodeSays()
        Dim app As dllFTComm = Client()
        Assert.False(app.checkfilestructure())
        Assert.True(app.getdlls() And app.getOCXs() And app.getFamilies() And app.getOtherFT4WinFolders() And app.getOtherFiles() And app.getOTHERFTFOLDERS() And app.getConsoleFOLDERS())
        For Each f As String In {"ft4win/A.DLL", "ft4win/B.OCX", "FTDEF/C.FAM", "ft4win/HELP/d.txt", "ft4win/e.ico", "SIG/f.sig", "g.txt", "USERDEF"}
            Assert.True(File.Exists(Path.Combine(app.rootlocation, f)) Or Directory.Exists(Path.Combine(app.rootlocation, f)), f)
        Next
        Assert.True(app.checkfilestructure())
    End Sub

    <Fact>
    Public Sub MachineCallsKeepTheNameAndTheMainMachine()
        Dim app As dllFTComm = Client()
        Assert.Equal("-5000000", Client(False).UPDATEMachineName("desk"))
        Assert.Equal("desk", app.UPDATEMachineName("desk"))
        Assert.Equal("desk", app.getmuidinfo("other").shortname)
        Assert.Equal(app.muid, app.UpdateMainMachine("True"))
        Dim day As Date = CDate(app.getdbdate())
        Assert.True(day > Today AndAlso day.DayOfWeek <> DayOfWeek.Saturday AndAlso day.DayOfWeek <> DayOfWeek.Sunday)
        Assert.NotNull(app.GetMUIDPrices())
    End Sub
End Class
