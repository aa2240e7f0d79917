Imports System.Net

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

'starts the stand-in server once, on content written here, and hands out clients that reach it through the proxy setting
Public Module Stand
    Public ReadOnly Content As String = Folder()
    Private ReadOnly server As FTServer.Server = StartServer() 'started with the module, before its first use

    Public Function Folder() As String
        Dim f As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString)
        Directory.CreateDirectory(f)
        Return f
    End Function

    Public Sub Put(ByVal root As String, ByVal name As String, ByVal data As String)
        Dim p As String = Path.Combine(root, name)
        Directory.CreateDirectory(Path.GetDirectoryName(p))
        File.WriteAllText(p, data)
    End Sub

    Private Function StartServer() As FTServer.Server
        Put(Content, "accounts.txt", "1001 secret 1 FUT.DAT BIG.DAT" & vbLf & "1002 pw 0 FUT.DAT" & vbLf & "1003 a=b= 0")
        Put(Content, "db/FUT.DAT", "FTDAT01 AB futures")
        Put(Content, "db/BIG.DAT", New String("x"c, 5000))
        Put(Content, "db/HIST.DAT", "FTDAT01 CD history")
        For Each n As String In {"dll/A.DLL", "ocx/B.OCX", "ftdef/C.FAM", "otherfolders/HELP/d.txt", "otherfiles/e.ico", "otherft/SIG/f.sig", "console/g.txt"}
            Put(Content, "install/" & n, n)
        Next
        Put(Content, "nonclickonce/FTComm.txt", "package")
        Put(Content, "images/visa.png", "img")
        Put(Content, "folders.txt", "ft4win" & vbLf & "SIG")
        Put(Content, "backup.txt", "backup USERDEF .FAM" & vbLf & "backup SIG .SIG" & vbLf & "skipfamily USERDEF TEMP.FAM")
        Put(Content, "version.txt", "2.5.0.1")
        Dim s As New FTServer.Server(Content)
        s.Start(0)
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & s.Port)
        Return s
    End Function

    'a client with an install folder of its own, logged in unless said otherwise
    Public Function Client(Optional ByVal login As Boolean = True) As dllFTComm
        Dim app As New dllFTComm With {.rootlocation = Folder()}
        If login Then app.LoginConsole("1001", "secret")
        Return app
    End Function
End Module
