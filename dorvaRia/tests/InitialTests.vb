Imports Microsoft.Win32

Public Class InitialTests

    <Fact>
    Public Sub MachineIdIsMadeOnceAndKept()
        Dim id As String = New dorvaRia().MGUID_Read()
        Assert.Equal(36, id.Length)
        Assert.Equal(id, New dorvaRia().MGUID_Read())
    End Sub

    <Fact>
    Public Sub VersionChecksAnswerTheServersFigures()
        Dim app As dllFTComm = Client(False)
        Assert.Equal("2.5.0.1", app.GetVersion("1.0"))
        Assert.Matches("^[0-9A-F]{32}$", app.getnonsyncMD5())
    End Sub

    <Fact>
    Public Sub AccountsTravelOverTlsOnly()
        Dim plain As New FTServer.Server(Content, "none") 'without a certificate it answers plain http alone
        plain.Start(0)
        Dim proxy As System.Net.IWebProxy = System.Net.WebRequest.DefaultWebProxy
        System.Net.WebRequest.DefaultWebProxy = New System.Net.WebProxy("http://127.0.0.1:" & plain.Port)
        Try
            Assert.ThrowsAny(Of Exception)(Function() Client(False).LoginConsole("1001", "secret"))
        Finally
            System.Net.WebRequest.DefaultWebProxy = proxy
        End Try
    End Sub

    <Fact>
    Public Sub LoginRepairsTheIniAndStoresTheAccount()
        Dim app As dllFTComm = Client(False)
        Put(app.rootlocation, "ft4win.ini", "[FT]" & vbCrLf & "ACCOUNT=9" & vbCrLf & "ACCOUNT=8" & vbCrLf & vbCrLf & "COLOR=1")
        Assert.Equal(36, app.Login("1001", "secret").Length)
        Assert.Equal("[FT]" & vbCrLf & "COLOR=1" & vbCrLf & "[ACCOUNTINFO]" & vbCrLf & "ACCOUNT=1001" & vbCrLf & "PASSWORD=secret", File.ReadAllText(Path.Combine(app.rootlocation, "ft4win.ini")))
        Assert.Equal("secret", Registry.CurrentUser.OpenSubKey("Software\VB and VBA Program Settings\FT4WIN\ACCOUNTINFO").GetValue("PASSWORD"))
        Assert.Equal(Space(39) & "1001" & Space(17) & "1001" & Space(4) & "SECRET", File.ReadAllText(Path.Combine(app.rootlocation, "STATUS.DAT")))
    End Sub

    <Fact>
    Public Sub LoginLeavesASoundIniAlone()
        Dim app As dllFTComm = Client(False)
        Put(app.rootlocation, "ft4win.ini", "[ACCOUNTINFO]" & vbCrLf & "ACCOUNT=9" & vbCrLf & "PASSWORD=old")
        app.Login("1001", "secret")
        Assert.Equal("[ACCOUNTINFO]" & vbCrLf & "ACCOUNT=9" & vbCrLf & "PASSWORD=old", File.ReadAllText(Path.Combine(app.rootlocation, "ft4win.ini")))
    End Sub

    <Fact>
    Public Sub ConsoleLoginRewritesTheIniAndWrongPasswordsFail()
        Dim app As dllFTComm = Client(False)
        Put(app.rootlocation, "ft4win.ini", "[FT]" & vbCrLf & "ACCOUNT=9" & vbCrLf & "PASSWORD=old")
        Assert.Equal(36, app.LoginConsole("1002", "pw").Length)
        Assert.Equal("[FT]" & vbCrLf & "[ACCOUNTINFO]" & vbCrLf & "ACCOUNT=1002" & vbCrLf & "PASSWORD=pw", File.ReadAllText(Path.Combine(app.rootlocation, "ft4win.ini")))
        Assert.Equal(36, app.altdate("1002", "pw").Length)
        Assert.Equal(36, app.LoginConsole("1003", "a=b=").Length)
        Assert.StartsWith("Login failed", Assert.ThrowsAny(Of Exception)(Function() app.LoginConsole("1002", "wrong")).Message)
        Assert.StartsWith("Login failed", Assert.ThrowsAny(Of Exception)(Function() app.Login("1001", "wrong")).Message)
    End Sub

    <Fact>
    Public Sub MasterListsNameEachDatabaseAsTheAccountHasIt()
        Dim app As dllFTComm = Client()
        For Each cs As dorvaRia.CustSubscriptions In {app.GetMD5s(), app.GetMasterMD5s()}
            Assert.True(cs.EnableBigFNU)
            Assert.Equal({"BIG.DAT True", "FUT.DAT True", "HIST.DAT False"}, cs.lstSubscriptions.Select(Function(d) d.strFileName & " " & d.isActive))
        Next
    End Sub
End Class
