Option Compare Text
Imports System.IO
Imports System.Net
Imports System.Xml
Imports System.Runtime.Serialization
Imports IWshRuntimeLibrary
Imports System.Threading
Imports Ionic.Zip
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text
Imports dorvaRia.dorvaRia
Imports Microsoft.Win32
Imports System.Text.RegularExpressions
Imports System.Xml.Serialization


Public Class dllFTComm

    Private base_paypal As String = "https://payments.example/service1/"
    Private base As String = "https://updates.example/ftserver/"

#Region " Properties"
    Public rootlocation As String = "c:\FT"
    Public loglocation As String = ""
    Public token As String = ""
    Public muid As String = ""
    Public version As String = ""

    Public Const chunksize As Integer = 2048
    Public globaltimeout As Integer = 120000
    Public altdateToken As String = ""
#End Region

#Region "Logging"
    Public Event evtLogMessage(ByVal str As String)

#End Region

#Region "Message Helpers"
    Public Function makeget(ByVal _base As String, ByVal header As List(Of String), ByVal obj As Object, Optional ByVal timeout As Integer = 120000) As Object
        Dim ws As HttpWebRequest = System.Net.WebRequest.Create(_base)
        ws.Timeout = timeout
        If ws.Timeout <> globaltimeout Then ws.Timeout = globaltimeout

        If header IsNot Nothing Then
            For i As Integer = 0 To header.Count - 1
                Dim sp As String() = header(i).Split({"="c}, 2)
                ws.Headers.Add(sp(0), sp(1))
            Next
        End If

        Try
            Using response As System.IO.Stream = CType(ws.GetResponse(), System.Net.HttpWebResponse).GetResponseStream
                Dim dcs As New System.Runtime.Serialization.DataContractSerializer(obj.GetType())
                Dim quota As New XmlDictionaryReaderQuotas
                quota.MaxStringContentLength = Integer.MaxValue
                quota.MaxArrayLength = Integer.MaxValue
                Dim dataReader As XmlDictionaryReader = XmlDictionaryReader.CreateTextReader(response, quota)

                obj = dcs.ReadObject(dataReader)
                Return obj

            End Using

        Catch ex As System.Exception
            Throw New Exception(ex.Message)

        End Try
    End Function
    Private Function makejsonget(ByVal base As String, ByVal header As List(Of String), ByVal obj As Object) As Object
        Dim ws As HttpWebRequest = System.Net.WebRequest.Create(base)
        For i As Integer = 0 To header.Count - 1
            Dim sp As String() = header(i).Split({"="c}, 2)
            ws.Headers.Add(sp(0), sp(1))
        Next
        Using response As System.IO.Stream = CType(ws.GetResponse(), System.Net.HttpWebResponse).GetResponseStream
            Dim ser As System.Runtime.Serialization.Json.DataContractJsonSerializer _
                = New System.Runtime.Serialization.Json.DataContractJsonSerializer(obj.GetType)
            obj = ser.ReadObject(response)
            Return obj
        End Using

    End Function

    Private Function MakePOST(ByVal method As String, ByVal body As Object, ByVal header As List(Of String), ByVal expectedType As Object, Optional ByVal timeout As Integer = 240000, Optional ByVal ispaypal As Boolean = False) As Object
        Try
            Dim wbaddress As String = base & method
            If ispaypal Then wbaddress = base_paypal & method

            Dim ws As HttpWebRequest = System.Net.WebRequest.Create(wbaddress)
            For i As Integer = 0 To header.Count - 1
                Dim sp As String() = header(i).Split({"="c}, 2)
                ws.Headers.Add(sp(0), sp(1))
            Next
            ws.Method = "POST"
            ws.Timeout = timeout
            Dim xmlSerializer As XmlSerializer = New XmlSerializer(body.GetType)
            Dim sb As StringBuilder = New StringBuilder()
            Using writer As TextWriter = New StringWriter(sb)
                xmlSerializer.Serialize(writer, body)
                Dim formContent As Byte() = System.Text.Encoding.UTF8.GetBytes(writer.ToString())
                ws.ContentLength = formContent.Length
                Using rs As Stream = ws.GetRequestStream()
                    rs.Write(formContent, 0, formContent.Length)
                End Using
            End Using
            Using httpResponseStream As IO.Stream = CType(ws.GetResponse(), HttpWebResponse).GetResponseStream()
                Dim dcs As New System.Runtime.Serialization.DataContractSerializer(expectedType.GetType)
                Dim quota As New XmlDictionaryReaderQuotas
                quota.MaxStringContentLength = Integer.MaxValue
                quota.MaxArrayLength = Integer.MaxValue
                Dim dataReader As XmlDictionaryReader = XmlDictionaryReader.CreateTextReader(httpResponseStream, quota)
                Dim output As Object = dcs.ReadObject(dataReader)
                httpResponseStream.Close()
                Return output
            End Using
        Catch ex As System.Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

#End Region

#Region "Initial Startup"
    Public Function GetVersion(ByVal _version As String) As String
        Try
            Dim dorvaRia As New dorvaRia
            Dim headers As New List(Of String)
            Try
                muid = dorvaRia.MGUID_Read()
            Catch ex As Exception

            End Try

            headers.Add("muid=" & muid)
            headers.Add("version=" & _version)
            Return makeget(base & "version", headers, "", 30000)
        Catch ex As Exception
            Return ""
        End Try
    End Function
    Public Function Login(ByVal account As String, ByVal password As String, Optional ByVal justrefresh As Boolean = False) As String
        'ensures that the MUID is set
        Dim dorvaRia As New dorvaRia
        muid = dorvaRia.MGUID_Read()

        Dim tkn As String = ""
        If altdateToken = "" Then
            Dim headers As New List(Of String)
            headers.Add("account=" & account)
            headers.Add("password=" & password)
            headers.Add("muid=" & muid)
            headers.Add("version=" & version)
            Try
                tkn = makeget(base & "login", headers, "", 120000)
            Catch ex As Exception
                Throw New Exception(ex.Message & ". Are you connected to the internet? Can you browse webpages?")
            End Try
            If justrefresh = False Then tkn = tkn.Split("|").First

            checkresult(tkn)
            token = tkn
        Else
            token = altdateToken
            tkn = token
        End If

        If rootlocation.Trim = "" Then
            Throw New Exception("Invalid install path. This is typically set to C:\FT")
        End If

        If Not Directory.Exists(rootlocation) Then
            Directory.CreateDirectory(rootlocation)
        End If

        Dim lines As New List(Of String)
        Dim ft4winini As String = Path.Combine(rootlocation, "ft4win.ini")
        If File.Exists(ft4winini) Then
            Dim tmp As String = ""
            Using t As New StreamReader(ft4winini)
                tmp = t.ReadToEnd()
            End Using
            lines = tmp.Split(vbCrLf).ToList
            Dim existingaccount As String() = (From x In lines Where x.ToUpper.Contains("ACCOUNT=") Select x.Trim).ToArray
            Dim existingpassword As String() = (From x In lines Where x.ToUpper.Contains("PASSWORD=") Select x.Trim).ToArray
            Dim existingonlyaccount As String() = (From x In lines Where x.Trim = "" Select x.Trim).ToArray
            If (existingaccount.Count <> 1 OrElse existingpassword.Count <> 1) Or existingonlyaccount.Count > 0 Then
                'something is wrong with the ini file - erase it and write with the right data saving what is already in it.
                lines = (From x In lines Where Not x.ToUpper.Contains("ACCOUNT") Select x.Trim).ToList
                lines = (From x In lines Where Not x.ToUpper.Contains("PASSWORD") Select x.Trim).ToList
                lines = (From x In lines Where Not x.ToUpper.Contains("ACCOUNTINFO") Select x.Trim).ToList
                lines = (From x In lines Where x.Trim <> "" Select x.Trim).ToList
                Using wr As New StreamWriter(ft4winini, False)
                    lines.Add("[ACCOUNTINFO]")
                    lines.Add("ACCOUNT=" & account)
                    lines.Add("PASSWORD=" & password)
                    wr.Write(String.Join(vbCrLf, lines))
                End Using
            End If

        End If
        Dim rgKey As RegistryKey
        rgKey = Registry.CurrentUser.CreateSubKey("Software\VB and VBA Program Settings\FT4WIN\ACCOUNTINFO")
        rgKey.SetValue("ACCOUNT", account, RegistryValueKind.String)
        rgKey.SetValue("PASSWORD", password, RegistryValueKind.String)
        rgKey.Close()

        Dim tmpt As String = "".PadLeft(39) & account.ToUpper.Trim & "".PadLeft(17) & account.ToUpper.Trim & "".PadLeft(4) & password.ToUpper.Trim
        Using wr As New StreamWriter(rootlocation & "/STATUS.DAT", False)
            wr.Write(tmpt)
        End Using
        Return tkn

    End Function

    Public Function LoginConsole(ByVal account As String, ByVal password As String) As String
        'ensures that the MUID is set
        Dim dorvaRia As New dorvaRia
        muid = dorvaRia.MGUID_Read()

        Dim tkn As String = ""
        If altdateToken = "" Then

            Dim headers As New List(Of String)
            headers.Add("account=" & account)
            headers.Add("password=" & password)
            headers.Add("muid=" & muid)
            headers.Add("version=" & version)
            tkn = makeget(base & "loginconsole", headers, "", 120000)
            checkresult(tkn)
            token = tkn
        Else
            token = altdateToken
            tkn = token
        End If

        If Not Directory.Exists(rootlocation) Then Directory.CreateDirectory(rootlocation)

        Dim lines As New List(Of String)
        Dim ft4winini As String = Path.Combine(rootlocation, "ft4win.ini")

        If File.Exists(ft4winini) Then
            Using ts As New StreamReader(ft4winini)
                lines = ts.ReadToEnd.Split(vbCrLf).ToList
                lines = (From x In lines Where Not x.ToUpper.Contains("ACCOUNT") Select x.Trim).ToList
                lines = (From x In lines Where Not x.ToUpper.Contains("PASSWORD") Select x.Trim).ToList
                lines = (From x In lines Where Not x.ToUpper.Contains("ACCOUNTINFO") Select x.Trim).ToList
                lines = (From x In lines Where x.Trim <> "" Select x.Trim).ToList

            End Using
            Using tw As New StreamWriter(ft4winini, False)
                lines.Add("[ACCOUNTINFO]")
                lines.Add("ACCOUNT=" & account)
                lines.Add("PASSWORD=" & password)
                tw.Write(String.Join(vbCrLf, lines))
            End Using

        End If

        Dim rgKey As RegistryKey
        rgKey = Registry.CurrentUser.CreateSubKey("Software\VB and VBA Program Settings\FT4WIN\ACCOUNTINFO")
        rgKey.SetValue("ACCOUNT", account, RegistryValueKind.String)
        rgKey.SetValue("PASSWORD", password, RegistryValueKind.String)
        rgKey.Close()

        Dim tmpt As String = "".PadLeft(39) & account.ToUpper.Trim & "".PadLeft(17) & account.ToUpper.Trim & "".PadLeft(4) & password.ToUpper.Trim
        Using wr As New StreamWriter(rootlocation & "/STATUS.DAT", False)
            wr.Write(tmpt)
        End Using
        Return tkn

    End Function

    Public Function altdate(ByVal account As String, ByVal password As String) As String
        'ensures that the MUID is set
        Dim dorvaRia As New dorvaRia
        muid = dorvaRia.MGUID_Read()
        Dim tkn As String = ""
        Dim headers As New List(Of String)
        headers.Add("account=" & account)
        headers.Add("password=" & password)
        headers.Add("muid=" & muid)
        headers.Add("version=" & version)
        tkn = makeget(base & "altdate", headers, "", 120000)
        checkresult(tkn)
        Return tkn
    End Function

#End Region

#Region "Get Subscriptions"
    Public Function GetSubscriptions(ByVal token As String, ByVal muid As String) As CustSubscriptions
        Dim headers As New List(Of String)
        headers.Add("token=" & token)
        headers.Add("muid=" & muid)
        headers.Add("version=" & version)
        Return makeget(base & "getsubscription", headers, New CustSubscriptions, 120000)
    End Function
#End Region

#Region "Get Subscribed Update Lists"
    'returns the list of files to update sync
    Public Function GetUpdateFileList(ByVal custsub As CustSubscriptions) As CustSubscriptions

        'get synchronization list
        Dim headers As New List(Of String)
        headers.Add("token=" & token)
        headers.Add("muid=" & muid)
        headers.Add("version=" & version)
        Return MakePOST("GetUpdateFileList", custsub, headers, custsub, 240000)

    End Function
#End Region

#Region "Get Update Packages"
    Public Function GetUpdatePackage(ByVal req As UpdateRequest) As UpdatePackage
        Dim headers As New List(Of String)
        headers.Add("token=" & token)
        headers.Add("muid=" & muid)
        headers.Add("version=" & version)
        If req.strFileName.ToUpper.Contains(".ZAT") Then
            Return MakePOST("GetUpdatePackage", req, headers, New UpdatePackage, 600000)
        Else
            Return MakePOST("GetUpdatePackage", req, headers, New UpdatePackage, 240000)
        End If
    End Function
#End Region

#Region "Get MD5 list of files"
    'generates a list of MD5 (used for OCX,DLL, and FAMS. not used for OLIC - there are a lot of individual chunks)
    Public Function GetMD5s() As CustSubscriptions
        'get the list of subscriptions
        Dim headers As New List(Of String)
        headers.Add("token=" & token)
        headers.Add("muid=" & muid)
        headers.Add("version=" & version)
        Dim cs As New CustSubscriptions
        Return makeget(base & "GetMasterMD5s", headers, cs, 120000)
    End Function
    Public Function GetMasterMD5s() As CustSubscriptions
        'get the list of subscriptions
        Dim headers As New List(Of String)
        headers.Add("token=" & token)
        headers.Add("muid=" & muid)
        headers.Add("version=" & version)
        Dim cs As New CustSubscriptions
        cs = makeget(base & "GetMasterMD5s", headers, cs, 120000)
        Return cs
    End Function

    'for OLIC
    Public Function GetChunksMD5s(ByVal dbname As String) As OLICPackage
        Dim headers As New List(Of String)
        headers.Add("token=" & token)
        headers.Add("muid=" & muid)
        headers.Add("version=" & version)
        Dim fileguid As Guid = Guid.NewGuid
        Dim strFileGuid As String = fileguid.ToString

        headers.Add("fileguid=" & strFileGuid)
        Dim temppath As String = CreateTempDirectory()

        Dim zippack As New ZipPackage
        zippack = makeget(base & "GetChunksMD5xml/" & dbname, headers, zippack, 120000)

        'checks to see if it was able to store properly on the server
        If zippack.LastError IsNot Nothing AndAlso zippack.LastError <> "" Then
            Throw New Exception(zippack.LastError)
        End If

        Dim bt As Byte() = zippack.data
        Dim tempid As Guid = Guid.NewGuid
        Dim xmlfilepath As String = Path.Combine(temppath, tempid.ToString & ".txt")
        File.WriteAllBytes(xmlfilepath, bt)
        Using zi As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(xmlfilepath)
            zi.ZipErrorAction = ZipErrorAction.Throw
            zi.ExtractAll(temppath)
        End Using

        Dim lst As String() = {}
        Using tr As New StreamReader(Path.Combine(temppath, strFileGuid))
            Dim sr As New System.Xml.Serialization.XmlSerializer(lst.GetType)
            Using fs As New StreamReader(tr.BaseStream)
                lst = sr.Deserialize(fs)
            End Using
        End Using

        Dim pack As New OLICPackage
        For i As Integer = 0 To lst.Count - 1
            Dim ch As New OLICChunk With {.intRecord = i, .MD5 = lst(i)}
            pack.DB = dbname
            pack.lstOLICChunk.Add(ch)
        Next

        Return pack

    End Function

    Public Function GetChunksMD5sSlow(ByVal dbname As String, ByVal intposition As Integer) As OLICPackage
        Dim headers As New List(Of String)
        headers.Add("token=" & token)
        headers.Add("muid=" & muid)
        headers.Add("version=" & version)
        Dim fileguid As Guid = Guid.NewGuid
        Dim strFileGuid As String = fileguid.ToString

        headers.Add("fileguid=" & strFileGuid)
        Dim temppath As String = CreateTempDirectory()

        Dim zippack As New ZipPackage
        zippack = makeget(base & "GetChunksMD5xmlslow/" & dbname & "," & intposition.ToString, headers, zippack, 120000)

        'checks to see if it was able to store properly on the server
        If zippack.LastError IsNot Nothing AndAlso zippack.LastError <> "" Then
            Throw New Exception(zippack.LastError)
        End If

        Dim bt As Byte() = zippack.data
        Dim tempid As Guid = Guid.NewGuid
        Dim xmlfilepath As String = Path.Combine(temppath, tempid.ToString & ".txt")
        File.WriteAllBytes(xmlfilepath, bt)
        Using zi As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(xmlfilepath)
            zi.ZipErrorAction = ZipErrorAction.Throw
            zi.ExtractAll(temppath)
        End Using

        Dim lst As String() = {}
        Using tr As New StreamReader(Path.Combine(temppath, strFileGuid))
            Dim sr As New System.Xml.Serialization.XmlSerializer(lst.GetType)
            Using fs As New StreamReader(tr.BaseStream)
                lst = sr.Deserialize(fs)
            End Using
        End Using

        Dim pack As New OLICPackage
        For i As Integer = 0 To lst.Count - 1
            Dim ch As New OLICChunk With {.intRecord = i, .MD5 = lst(i)}
            pack.DB = dbname
            pack.lstOLICChunk.Add(ch)
        Next

        Return pack

    End Function
    Public Function GetChunks(ByVal pack As OLICPackage) As OLICPackage
        Dim headers As New List(Of String)
        headers.Add("token=" & token)
        headers.Add("muid=" & muid)
        headers.Add("version=" & version)
        Dim fileguid As Guid = Guid.NewGuid
        Dim strFileGuid As String = fileguid.ToString
        headers.Add("fileguid=" & strFileGuid)
        Dim zippack As New ZipPackage

        zippack = MakePOST("GetChunks", pack, headers, zippack, 240000)
        'checks to see if it was able to store properly on the server
        If zippack.LastError IsNot Nothing AndAlso zippack.LastError <> "" Then
            Throw New Exception(zippack.LastError)
        End If
        'its on the server, it was proceesed - lets download it to a temp folder:
        Dim bt As Byte() = zippack.data
        Dim tempid As Guid = Guid.NewGuid
        Dim temppath As String = CreateTempDirectory()
        Dim temppackzip As String = Path.Combine(temppath, tempid.ToString & ".txt")
        File.WriteAllBytes(temppackzip, bt)

        'transfers to temp to read the file:
        Using zi As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(temppackzip)
            zi.ZipErrorAction = ZipErrorAction.Throw
            zi.ExtractAll(temppath)
        End Using
        'now de-serialize the xml to get the zip package data
        Using tr As New StreamReader(Path.Combine(temppath, strFileGuid))
            Dim sr As New System.Xml.Serialization.XmlSerializer(pack.GetType)
            Using fs As New StreamReader(tr.BaseStream)
                pack = sr.Deserialize(fs)
            End Using
        End Using
        Return pack
    End Function
#End Region

#Region "Get all other Files"

    'mysig.ftm, mtgsig.ftm, etc..  plus any other files the ft4win folder
    Public Function GetOtherFileMD5() As OLICPackage
        Dim headers As New List(Of String)
        headers.Add("token=" & token)
        headers.Add("muid=" & muid)
        headers.Add("version=" & version)
        Dim pack As New OLICPackage
        Return makeget(base & "GetOtherMD5", headers, pack, 120000)
    End Function


#End Region

#Region "Progress"
    Public Event prgrss(ByVal str1 As String, ByVal str2 As String)
#End Region

#Region "Registration of DLLs and OCXs"

    Public Function getdlls() As Boolean
        If Not Directory.Exists(rootlocation) Then Directory.CreateDirectory(rootlocation)
        Dim temppath As String = CreateTempDirectory()
        Dim ft4winpath As String = Path.Combine(rootlocation, "ft4win")
        If Not Directory.Exists(ft4winpath) Then Directory.CreateDirectory(ft4winpath)

        Dim headers As New List(Of String)
        headers.Add("token=" & token)
        headers.Add("muid=" & muid)
        headers.Add("version=" & version)

        Dim zippack As New ZipPackage
        zippack = makeget(base & "getinstall/dll", headers, zippack, 120000)


        'checks to see if it was able to store properly on the server
        If zippack.LastError IsNot Nothing AndAlso zippack.LastError <> "" Then
            Throw New Exception(zippack.LastError)
        End If
        'its on the server, it was proceesed - lets download it to a temp folder:
        Dim bt As Byte() = zippack.data
        Dim ziptodownload As String = System.Guid.NewGuid.ToString
        Dim temppackzip As String = Path.Combine(temppath, ziptodownload & ".zip")

        File.WriteAllBytes(temppackzip, bt)

        'transfers to temp to read the file:

        Using zi As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(temppackzip)
            zi.ZipErrorAction = ZipErrorAction.Throw
            zi.ExtractAll(ft4winpath, ExtractExistingFileAction.OverwriteSilently)
        End Using


        'creates the removeall.bat file

        Dim lst As List(Of String) = Directory.GetFiles(ft4winpath).ToList()
        lst = (From x As String In lst Where x.ToUpper.Contains(".DLL") Select x).ToList
        Dim bat As New StringBuilder
        For i As Integer = 0 To lst.Count - 1
            bat.AppendLine("REGSVR32 " & lst(i) & " /s")
        Next
        Return True
    End Function

    Public Function getOCXs() As Boolean
        If Not Directory.Exists(rootlocation) Then Directory.CreateDirectory(rootlocation)
        Dim temppath As String = CreateTempDirectory()
        Dim ft4winpath As String = Path.Combine(rootlocation, "ft4win")
        If Not Directory.Exists(ft4winpath) Then Directory.CreateDirectory(ft4winpath)

        Dim headers As New List(Of String)
        headers.Add("token=" & token)
        headers.Add("muid=" & muid)
        headers.Add("version=" & version)

        Dim zippack As New ZipPackage
        zippack = makeget(base & "getinstall/ocx", headers, zippack, 120000)

        'checks to see if it was able to store properly on the server
        If zippack.LastError IsNot Nothing AndAlso zippack.LastError <> "" Then
            Throw New Exception(zippack.LastError)
        End If
        'its on the server, it was proceesed - lets download it to a temp folder:
        Dim bt As Byte() = zippack.data
        Dim ziptodownload As String = System.Guid.NewGuid.ToString
        Dim temppackzip As String = Path.Combine(temppath, ziptodownload & ".zip")

        File.WriteAllBytes(temppackzip, bt)

        'transfers to temp to read the file:

        Using zi As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(temppackzip)
            zi.ZipErrorAction = ZipErrorAction.Throw
            zi.ExtractAll(ft4winpath, ExtractExistingFileAction.OverwriteSilently)
        End Using

        'creates the removeall.bat file

        Dim lst As List(Of String) = Directory.GetFiles(ft4winpath).ToList()
        lst = (From x As String In lst Where x.ToUpper.Contains(".OCX") Select x).ToList
        Dim bat As New StringBuilder
        For i As Integer = 0 To lst.Count - 1
            bat.AppendLine("REGSVR32 " & lst(i) & " /s")
        Next
        Return True
    End Function
#End Region

    Public Function getFamilies() As Boolean
        If Not Directory.Exists(rootlocation) Then Directory.CreateDirectory(rootlocation)
        Dim temppath As String = CreateTempDirectory()
        Dim spath As String = Path.Combine(rootlocation, "FTDEF")
        If Not Directory.Exists(spath) Then Directory.CreateDirectory(spath)

        Dim headers As New List(Of String)
        headers.Add("token=" & token)
        headers.Add("muid=" & muid)
        headers.Add("version=" & version)
        Dim zippack As New ZipPackage
        zippack = makeget(base & "getinstall/ftdef", headers, zippack, 120000)

        'checks to see if it was able to store properly on the server
        If zippack.LastError IsNot Nothing AndAlso zippack.LastError <> "" Then
            Throw New Exception(zippack.LastError)
        End If

        'its on the server, it was proceesed - lets download it to a temp folder:
        Dim bt As Byte() = zippack.data
        Dim ziptodownload As String = System.Guid.NewGuid.ToString
        Dim temppackzip As String = Path.Combine(temppath, ziptodownload & ".zip")
        File.WriteAllBytes(temppackzip, bt)

        'transfers to temp to read the file:
        Using zi As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(temppackzip)
            zi.ZipErrorAction = ZipErrorAction.Throw
            zi.ExtractAll(spath, ExtractExistingFileAction.OverwriteSilently)
        End Using
        Return True
    End Function
    Public Function getOtherFT4WinFolders() As Boolean
        If Not Directory.Exists(rootlocation) Then Directory.CreateDirectory(rootlocation)
        Dim temppath As String = CreateTempDirectory()
        Dim spath As String = Path.Combine(rootlocation, "ft4win")
        If Not Directory.Exists(spath) Then Directory.CreateDirectory(spath)

        Dim headers As New List(Of String)
        headers.Add("token=" & token)
        headers.Add("muid=" & muid)
        headers.Add("version=" & version)
        Dim zippack As New ZipPackage
        zippack = makeget(base & "getinstall/otherfolders", headers, zippack, 120000)

        'checks to see if it was able to store properly on the server
        If zippack.LastError IsNot Nothing AndAlso zippack.LastError <> "" Then
            Throw New Exception(zippack.LastError)
        End If
        'its on the server, it was proceesed - lets download it to a temp folder:
        Dim bt As Byte() = zippack.data
        Dim ziptodownload As String = System.Guid.NewGuid.ToString
        Dim temppackzip As String = Path.Combine(temppath, ziptodownload & ".zip")
        File.WriteAllBytes(temppackzip, bt)

        'transfers to temp to read the file:
        Using zi As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(temppackzip)
            zi.ZipErrorAction = ZipErrorAction.Throw
            zi.ExtractAll(spath, ExtractExistingFileAction.OverwriteSilently)
        End Using
        If Not Directory.Exists(Path.Combine(rootlocation, "USERDEF")) Then Directory.CreateDirectory(Path.Combine(rootlocation, "USERDEF"))
        If Not Directory.Exists(Path.Combine(rootlocation, "SIG")) Then Directory.CreateDirectory(Path.Combine(rootlocation, "SIG"))
        Return True
    End Function

    Public Function getOtherFiles() As Boolean
        If Not Directory.Exists(rootlocation) Then Directory.CreateDirectory(rootlocation)
        Dim temppath As String = CreateTempDirectory()
        Dim spath As String = Path.Combine(rootlocation, "ft4win")
        If Not Directory.Exists(spath) Then Directory.CreateDirectory(spath)

        Dim headers As New List(Of String)
        headers.Add("token=" & token)
        headers.Add("muid=" & muid)
        headers.Add("version=" & version)
        Dim zippack As New ZipPackage
        zippack = makeget(base & "getinstall/otherfiles", headers, zippack, 120000)

        'checks to see if it was able to store properly on the server
        If zippack.LastError IsNot Nothing AndAlso zippack.LastError <> "" Then
            Throw New Exception(zippack.LastError)
        End If
        'its on the server, it was proceesed - lets download it to a temp folder:
        Dim bt As Byte() = zippack.data
        Dim ziptodownload As String = System.Guid.NewGuid.ToString
        Dim temppackzip As String = Path.Combine(temppath, ziptodownload & ".zip")
        File.WriteAllBytes(temppackzip, bt)

        'transfers to temp to read the file:
        Using zi As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(temppackzip)
            zi.ZipErrorAction = ZipErrorAction.Throw
            zi.ExtractAll(spath, ExtractExistingFileAction.OverwriteSilently)
        End Using
        Return True
    End Function

    Public Function getOTHERFTFOLDERS() As Boolean

        If Not Directory.Exists(rootlocation) Then Directory.CreateDirectory(rootlocation)
        Dim temppath As String = CreateTempDirectory()
        Dim spath As String = rootlocation
        If Not Directory.Exists(spath) Then Directory.CreateDirectory(spath)

        Dim headers As New List(Of String)
        headers.Add("token=" & token)
        headers.Add("muid=" & muid)
        headers.Add("version=" & version)
        Dim zippack As New ZipPackage
        zippack = makeget(base & "getinstall/otherft", headers, zippack, 120000)

        'checks to see if it was able to store properly on the server
        If zippack.LastError IsNot Nothing AndAlso zippack.LastError <> "" Then
            Throw New Exception(zippack.LastError)
        End If
        'its on the server, it was proceesed - lets download it to a temp folder:
        Dim bt As Byte() = zippack.data
        Dim ziptodownload As String = System.Guid.NewGuid.ToString
        Dim temppackzip As String = Path.Combine(temppath, ziptodownload & ".zip")
        File.WriteAllBytes(temppackzip, bt)

        'transfers to temp to read the file:
        Using zi As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(temppackzip)
            zi.ZipErrorAction = ZipErrorAction.Throw
            zi.ExtractAll(spath, ExtractExistingFileAction.OverwriteSilently)
        End Using
        Return True
    End Function
    Public Function getConsoleFOLDERS() As Boolean
        If Not Directory.Exists(rootlocation) Then Directory.CreateDirectory(rootlocation)
        Dim temppath As String = CreateTempDirectory()
        Dim spath As String = rootlocation
        If Not Directory.Exists(spath) Then Directory.CreateDirectory(spath)

        Dim headers As New List(Of String)
        headers.Add("token=" & token)
        headers.Add("muid=" & muid)
        headers.Add("version=" & version)
        Dim zippack As New ZipPackage
        zippack = makeget(base & "getinstall/console", headers, zippack, 120000)

        'checks to see if it was able to store properly on the server
        If zippack.LastError IsNot Nothing AndAlso zippack.LastError <> "" Then
            Throw New Exception(zippack.LastError)
        End If
        'its on the server, it was proceesed - lets download it to a temp folder:
        Dim bt As Byte() = zippack.data
        Dim ziptodownload As String = System.Guid.NewGuid.ToString
        Dim temppackzip As String = Path.Combine(temppath, ziptodownload & ".zip")
        File.WriteAllBytes(temppackzip, bt)

        'transfers to temp to read the file:
        Using zi As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(temppackzip)
            zi.ZipErrorAction = ZipErrorAction.Throw
            zi.ExtractAll(spath, ExtractExistingFileAction.OverwriteSilently)
        End Using
        Return True
    End Function


#Region "misc"

    Public Event evthnd(ByVal str1 As String, ByVal str2 As String)

    Public Sub hnd(ByVal str1 As String, ByVal str2 As String) Handles Me.prgrss
        RaiseEvent evthnd(str1, str2)
    End Sub
#End Region

#Region "register dlls ocx to the server"

    Public Function checkfilestructure() As Boolean

        Dim headers As New List(Of String)
        headers.Add("token=" & token)
        headers.Add("muid=" & muid)
        headers.Add("version=" & version)
        Dim lststruct As New List(Of String)
        lststruct = makeget(base & "checkfilestructure", headers, lststruct, 120000)
        Dim rtn As Boolean = True
        If lststruct.Count > 0 Then
            For i As Integer = 0 To lststruct.Count - 1
                Dim folder As String = Path.Combine(rootlocation, lststruct(i))
                If Not Directory.Exists(folder) Then
                    rtn = False
                    Exit For
                End If

            Next
        Else
            Throw New Exception("The server returned no folder structure")
        End If


        Return rtn
    End Function

    Private Sub checkresult(ByVal rtn As String)
        If rtn Is Nothing Then Throw New Exception("Connection error. Please check your internet connection or visit http://status.example/ for that status of TorsaRia's servers.")
        'wrong password number returns -5000000
        If IsNumeric(rtn) Then
            If rtn = "-5000000" Then Throw New Exception("Login failed. Please check your account # and password by clicking the ""User Settings"" tab at the top left.")
        End If


    End Sub

    Public Event registerDLLS()
    Public Function getOutOFSyncOthers(ByVal files2get As List(Of SyncFile)) As Integer
        Try
            Dim headers As New List(Of String)
            headers.Add("token=" & token)
            headers.Add("muid=" & muid)
            headers.Add("version=" & version)
            Dim fileguid As Guid = Guid.NewGuid
            Dim strFileGuid As String = fileguid.ToString
            headers.Add("fileguid=" & strFileGuid)
            Dim temppath As String = CreateTempDirectory()
            Dim zippack As New ZipPackage
            hnd("Fix", "Downloading fix files")
            zippack = MakePOST("getOutOFSyncOthers", files2get, headers, zippack, 240000)

            If zippack.LastError IsNot Nothing AndAlso zippack.LastError <> "" Then
                Throw New Exception(zippack.LastError)
            End If

            Dim bt As Byte() = zippack.data
            Dim tempid As Guid = Guid.NewGuid

            hnd("Fix", "Applying fix files")

            Dim xmlfilepath As String = Path.Combine(temppath, tempid.ToString & ".txt")
            File.WriteAllBytes(xmlfilepath, bt)
            Using zi As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(xmlfilepath)
                zi.ZipErrorAction = ZipErrorAction.Throw
                zi.ExtractAll(temppath)
            End Using

            'now de-serialize the xml to get the zip package data
            Dim chunkpack As New OLICPackage
            Using tr As New StreamReader(Path.Combine(temppath, strFileGuid))
                Dim sr As New System.Xml.Serialization.XmlSerializer(chunkpack.GetType)
                Using fs As New StreamReader(tr.BaseStream)
                    chunkpack = sr.Deserialize(fs)
                End Using
            End Using

            'now process it
            Dim actualpath As String = ""
            Dim tmppath As String = ""
            For i As Integer = 0 To chunkpack.lstOLICChunk.Count - 1
                actualpath = Path.Combine(rootlocation, chunkpack.lstOLICChunk(i).strFileName)
                tmppath = Path.GetDirectoryName(actualpath)
                If Not Directory.Exists(tmppath) Then Directory.CreateDirectory(tmppath)
                Try
                    File.WriteAllBytes(actualpath, chunkpack.lstOLICChunk(i).data)
                Catch ex As Exception
                    'if the DLL has issues, then it simply remains the same - and will be re-obtained when the user accesses the database through ft4win
                End Try

            Next

            Dim qryft4winexe = From x As OLICChunk In chunkpack.lstOLICChunk Where x.strFileName.ToUpper.Contains("ft4win.exe".ToUpper) Select x
            Dim ct As Integer = qryft4winexe.ToList.Count
            Try

                Dim desktopdir As String = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)
                Dim shortcutname As String = Path.Combine(desktopdir, "Charting - Ranking - Analysis.lnk")
                Dim mwshell As New WshShell()
                Dim shortcut As IWshShortcut = mwshell.CreateShortcut(shortcutname)
                shortcut.Description = "Launch FT4Win"
                Dim ft4winiconloc As String = Path.Combine(rootlocation, "ft4win\FT4win.ico")
                shortcut.IconLocation = ft4winiconloc
                ' TargetPath must be set last. OLE will reset it when the icon is set.
                Dim targetpath As String = Path.Combine(rootlocation, "ft4win\ft4win.exe")
                shortcut.TargetPath = targetpath
                shortcut.Save()
            Catch ex As Exception

            End Try


            Dim dllqry = From x As OLICChunk In chunkpack.lstOLICChunk Where x.strFileName.ToUpper.Contains(".DLL") Or x.strFileName.ToUpper.Contains(".OCX") Select x
            Dim lst As List(Of OLICChunk) = (From x In dllqry).ToList

            If lst.Count > 0 Then
                If Not lst(0).strFileName.ToUpper.Contains("dorvaRia".ToUpper) Then
                    registerDLLs_OCX()
                End If
            End If

        Catch ex As Exception
            Return 0

        Finally
            If Directory.Exists(Path.Combine(rootlocation, "temp")) Then Directory.Delete(Path.Combine(rootlocation, "temp"), True)
        End Try

        Return 1
    End Function

#End Region

#Region "Register DLLs and OCXs"
    Public Sub registerDLLs_OCX()
        Dim lst As List(Of String) = Directory.GetFiles(rootlocation, "*", SearchOption.AllDirectories).ToList
        lst = (From x As String In lst Where x.ToUpper.Contains(".DLL") Or x.ToUpper.Contains(".OCX") Select x.ToUpper).ToList

        For i As Integer = 0 To lst.Count - 1
            Shell("RegSvr32 /s """ & lst(i) & """", AppWinStyle.Hide, True, 500)
            RaiseEvent prgrss("Install", "Register " & Path.GetFileName(lst(i)))
        Next

        Dim winregpath As String = Path.Combine(rootlocation, "ft4win", "WinRegFix.exe")

        If System.IO.File.Exists(winregpath) Then
            Diagnostics.Process.Start(winregpath)
        End If

    End Sub

#End Region

#Region "Setup Historical Gateway Passwords"
    Public Sub DoNDs()

        RaiseEvent evtLogMessage("Getting subscription")
        Dim username As String = System.Security.Principal.WindowsIdentity.GetCurrent.Name
        RaiseEvent evtLogMessage("user name = " & username)
        Dim cs As CustSubscriptions = GetSubscriptions(token, muid)
        RaiseEvent evtLogMessage("Subscription gathered")
        Using reg As RegistryKey = Registry.CurrentUser
            Using ft As RegistryKey = reg.CreateSubKey("Software\TorsaRia")


                Using regsystem As RegistryKey = Registry.Users
                    Using ftusers As RegistryKey = reg.CreateSubKey("S-1-5-21-943901503-1247284114-4238018831-500\Software\TorsaRia")

                        cs.lstSubscriptions = (From x As DataBase In cs.lstSubscriptions Select x Order By x.intDB).ToList
                        Dim files() As String = {"nd2", "nd3", "nd4", "nd5", "nd6", "nd1"}
                        For i As Integer = 0 To cs.lstSubscriptions.Count - 1
                            Dim fileloc As String = Path.Combine(rootlocation, cs.lstSubscriptions(i).strFileName)
                            If cs.lstSubscriptions(i).isActive AndAlso File.Exists(fileloc) Then
                                'open up a file and read the first 10 bytes to get the md5 key (this is the new historical gateway 2007 version)
                                RaiseEvent evtLogMessage("Opening " & fileloc.Trim.ToUpper)
                                Dim bt As Byte() = New Byte(9) {}
                                Using fs As FileStream = File.OpenRead(fileloc)
                                    fs.Seek(0, SeekOrigin.Begin)
                                    fs.Read(bt, 0, 10)
                                End Using
                                Dim offset As Integer = BitConverter.ToInt16(bt, 8)

                                'registry
                                ft.DeleteValue(files(i), False)
                                ftusers.DeleteValue(files(i), False)
                                ft.SetValue(files(i), Oct(offset), RegistryValueKind.String)
                                ftusers.SetValue(files(i), Oct(offset), RegistryValueKind.String)
                                ft.Flush()
                                ftusers.Flush()

                            Else

                                RaiseEvent evtLogMessage("No subscription to " & fileloc)
                                'registry
                                If ft.GetValue(files(i)) IsNot Nothing Then
                                    ft.DeleteValue(files(i))
                                    RaiseEvent evtLogMessage("Delete registry for " & files(i))
                                End If

                            End If

                        Next

                        'big FNU toggle
                        If cs.EnableBigFNU Then
                            ft.SetValue("FNUs", "-999", RegistryValueKind.String)
                            Dim thr_onfnus As New Threading.Thread(AddressOf onfnus)
                            thr_onfnus.Start()
                        Else
                            ft.DeleteValue("FNUs", False)
                            Dim thr_offfnus As New Threading.Thread(AddressOf offfnus)
                            thr_offfnus.Start()
                        End If
                    End Using

                End Using

            End Using
        End Using

        'make sure that the ft4win.ini file does not have DBASES=
        Dim existft4winini As String() = {}
        Dim ft4winini As String = Path.Combine(rootlocation, "ft4win.ini")
        If File.Exists(ft4winini) Then
            Dim tmp As String = ""
            Using t As New StreamReader(ft4winini)
                tmp = t.ReadToEnd()
            End Using
            Dim t2 As String() = tmp.Split(vbCrLf)
            Dim existingonlyaccount As String() = (From x In t2 Where x.Trim = "" Select x.Trim).ToArray
            If tmp.Contains("DBASE") Or existingonlyaccount.Count > 0 Then
                existft4winini = tmp.Split(vbCrLf)
                existft4winini = (From x In existft4winini Where Not x.ToUpper.Contains("DBASE") Select x.Trim).ToArray
                existft4winini = (From x In existft4winini Where x.Trim <> "" Select x.Trim).ToArray
                Using wr As New StreamWriter(ft4winini)
                    wr.Write(String.Join(vbCrLf, existft4winini))
                End Using
            End If

        End If


        'fix for the win.ini
        Try
            Dim windir As String = Environment.GetEnvironmentVariable("WINDIR")
            If Directory.Exists(windir) Then
                Dim winini As String = Path.Combine(windir, "win.ini")
                If File.Exists(winini) Then
                    Using tr As New StreamReader(winini)
                        existft4winini = tr.ReadToEnd.Split(vbCrLf)

                        existft4winini = (From x In existft4winini Where Not x.ToUpper.Contains("FT4WIN") Select x.Trim).ToArray
                        existft4winini = (From x In existft4winini Where x <> "PATH=" & rootlocation Select x.Trim).ToArray
                    End Using
                    Using tw As New StreamWriter(winini)
                        tw.WriteLine(String.Join(vbCrLf, existft4winini))
                        tw.WriteLine("[FT4WIN]")
                        tw.WriteLine("PATH=" & rootlocation)
                    End Using
                Else
                    'win.ini does not exist - create it
                    Using tw As New StreamWriter(winini)
                        tw.WriteLine("[FT4WIN]")
                        tw.WriteLine("PATH=" & rootlocation)
                    End Using
                End If
            End If
        Catch ex As Exception

        End Try


    End Sub
#End Region

    Public Function getnonsyncMD5() As String
        'get the latest md5 of the other files
        Return makeget(base & "nonclickonceMD5", Nothing, "", 120000)
    End Function

    Public Function CreateTempDirectory() As String
        'creates the temp folder
        Dim temppath As String = Path.Combine(rootlocation, "temp")
        If Not Directory.Exists(temppath) Then Directory.CreateDirectory(temppath)
        Return temppath
    End Function

    Private Sub offfnus()
        'turns off all fnus
        Try
            Dim allfiles As List(Of String) = Directory.GetFiles(rootlocation, "*").ToList
            allfiles = (From x As String In allfiles Where Path.GetExtension(x).ToUpper.Trim = ".FNU" Select x).ToList
            For i As Integer = 0 To allfiles.Count - 1
                File.Move(allfiles(i), allfiles(i) & "x")
            Next
        Catch ex As Exception

        End Try
    End Sub

    Private Sub onfnus()
        'turns on all fnus
        Try
            Dim allfiles As List(Of String) = Directory.GetFiles(rootlocation, "*").ToList
            allfiles = (From x As String In allfiles Where Path.GetExtension(x).ToUpper.Trim = ".FNUx" Select x).ToList
            For i As Integer = 0 To allfiles.Count - 1
                File.Move(allfiles(i), Left(allfiles(i), allfiles(i).Trim.Count - 1))
            Next
        Catch ex As Exception

        End Try
    End Sub

    Public Function getmuidinfo(ByVal name As String) As MuidInfo
        Dim headers As New List(Of String)
        headers.Add("token=" & token)
        headers.Add("muid=" & muid)
        headers.Add("version=" & version)
        headers.Add("name=" & name)
        Dim mui As New dorvaRia.MuidInfo
        mui = makeget(base & "GetMUIDInfo", headers, mui, 120000)
        Return mui
    End Function

    Public Function UPDATEMachineName(ByVal name As String) As String
        If token = "" Then
            Return "-5000000"
        Else
            Dim headers As New List(Of String)
            headers.Add("token=" & token)
            headers.Add("muid=" & muid)
            headers.Add("version=" & version)
            headers.Add("name=" & name)
            Dim mui As New dorvaRia.MuidInfo
            mui = makeget(base & "UpdateMUIDName", headers, mui, 120000)
            'should not need to worry - as it is done by the routine above
            If mui Is Nothing Then
                Return ""
            End If

            Return mui.shortname
        End If
    End Function

    Public Function UpdateMainMachine(ByVal IsMain As String) As String
        Dim headers As New List(Of String)
        headers.Add("token=" & token)
        headers.Add("muid=" & muid)
        headers.Add("version=" & version)
        Dim rtn As String = ""
        rtn = makeget(base & "UpdateMainMachine/" & IsMain, headers, rtn, 120000)
        Return rtn
    End Function

    Function getdbdate() As String

        Dim headers As New List(Of String)
        headers.Add("token=" & token)
        headers.Add("muid=" & muid)
        headers.Add("version=" & version)
        Dim dy As Date = Today 'starts with todate, if found, overrides
        dy = makeget(base & "GetNextDay", headers, dy, 120000)
        Return dy
    End Function

    Function GetMUIDPrices() As MUIDPrices
        Dim headers As New List(Of String)
        headers.Add("token=" & token)
        headers.Add("muid=" & muid)
        headers.Add("version=" & version)

        Dim apr As New MUIDPrices
        Return makeget(base & "GetMUIDPrices", headers, apr, 120000)
    End Function

#Region "Backups"
    Public Event evt_startloop()
    Public Event evt_endloop()
    Public Event evt_increment(ByVal val As Single)
    Public Event evt_backupstatus(ByVal message As String)
    Public Event evt_restorestatus(ByVal mtype As String, ByVal message As String)

    Public Function backupfamily() As List(Of String)
        Dim rtnerrors As New List(Of String)
        Dim lst As New List(Of Ionic.Zip.ZipFile)
        Dim ftdefpath As String = Path.Combine(rootlocation, "userdef")
        Dim err As backupreturn = backupexisting(False, ftdefpath)
        If err.last_error IsNot Nothing AndAlso err.last_error.Trim <> "" Then
            Throw New Exception(err.last_error)
        Else
            lst = err.lst
        End If

        'lst now contains the zipfiles(.fam, other, exclusions)
        RaiseEvent evt_backupstatus("Compressing data")

        Dim dbf As dorvaRia.DownloadBackupFiles = getbackupfilesdescription()

        If dbf.LastError IsNot Nothing AndAlso dbf.LastError.Trim <> "" Then
            rtnerrors.Add(dbf.LastError)
        Else

            'now creates the backupfilezip object
            Dim lstbackupfilezip As New List(Of BackupFileZip)
            Dim ct As Integer = 0

            For i As Integer = 0 To lst.Count - 1  'there will be 3 iterations (0 to 2)
                lstbackupfilezip.Add(New BackupFileZip)
                Using ms As Stream = New MemoryStream
                    'creates the zip object (first has certain kind of files, 2nd has other kind, and 3rd is a exclude ZipFile
                    Dim bp As New BackupFileZip
                    bp.numFiles = lst(i).EntryFileNames.Count
                    bp.typeBackup = i

                    lst(i).Save(ms)
                    ms.Seek(0, SeekOrigin.Begin)
                    Dim md5 As New MD5CryptoServiceProvider
                    Dim md5data As Byte() = md5.ComputeHash(ms)
                    Dim sb As New StringBuilder
                    For Each b As Byte In md5data
                        sb.Append(String.Format("{0:X2}", b))
                    Next
                    Dim nmd5 As String = sb.ToString
                    bp.md5 = nmd5
                    Dim backupfiledetails As BackupFileZip = Nothing
                    For j As Integer = 0 To dbf.lstBackupFiles.Count - 1
                        If dbf.lstBackupFiles(j).typeBackup = i Then backupfiledetails = dbf.lstBackupFiles(j) : Exit For
                    Next

                    Try
                        'if the md5 is different, then post new file to the cloud
                        If backupfiledetails Is Nothing OrElse backupfiledetails.md5.Trim.ToUpper <> bp.md5.Trim.ToUpper Then

                            RaiseEvent evt_backupstatus("Sending to cloud")
                            'create the headers and make the post - checks is the file is different against the existing file
                            Using binreader As New BinaryReader(ms)
                                ms.Seek(0, SeekOrigin.Begin)
                                bp.bytes = binreader.ReadBytes(ms.Length)
                                Dim headers As New List(Of String)
                                headers.Add("token=" & token)
                                headers.Add("muid=" & muid)
                                headers.Add("version=" & version)
                                Dim rtn As String = MakePOST("PostBackupFiles", bp, headers, "", 240000)
                                lstbackupfilezip(i) = bp
                                ct += 1
                            End Using
                        Else 'doesnt need to be re-uploaded
                            lstbackupfilezip(i) = backupfiledetails
                        End If
                    Catch ex As Exception
                        rtnerrors.Add("Error posting back up file " & i.ToString)
                    End Try

                End Using

            Next
            For i As Integer = 0 To lstbackupfilezip.Count - 1
                lstbackupfilezip(i).bytes = Nothing
            Next
            If ct > 0 Then

                postnewbackuprecord(lstbackupfilezip)

            ElseIf rtnerrors.Count = 0 Then
                Throw New Exception("No Backup Necessary. Files match TorsaRia servers.")
            End If

        End If
        Return rtnerrors

    End Function

    Public Function getbackupfamilies() As Integer
        'gets most recent family back up
        Try
            RaiseEvent evt_restorestatus("Restore", "Downloading restore package")
            Dim headers As New List(Of String)
            headers.Add("token=" & token)
            headers.Add("muid=" & muid)
            headers.Add("version=" & version)
            Dim zps As New DownloadBackupFiles
            zps = makeget(base & "GetBackupFiles", headers, zps, 120000)
            If zps.LastError IsNot Nothing AndAlso zps.LastError <> "" Then
                Throw New Exception(zps.LastError)
            End If

            Dim temppath As String = rootlocation
            Dim tempzippath As String = Path.Combine(temppath, "temp")
            Dim safety As backupreturn = backupexisting(True, tempzippath)
            If safety.last_error IsNot Nothing AndAlso safety.last_error.Trim <> "" Then Throw New Exception(safety.last_error)
            RaiseEvent evt_restorestatus("Cleaning", "Cleaning folders")

            deleteoldfiles()

            If Not Directory.Exists(tempzippath) Then Directory.CreateDirectory(tempzippath)
            'extract the files and writes them to tempzippath
            For i As Integer = 0 To zps.lstBackupFiles.Count - 1
                Dim btfile As Byte() = zps.lstBackupFiles(i).bytes
                Dim zipguid As System.Guid = System.Guid.NewGuid()
                Dim strguid As String = zipguid.ToString
                Dim zipsavepath As String = Path.Combine(tempzippath, strguid & ".zip")
                File.WriteAllBytes(zipsavepath, btfile)

                RaiseEvent evt_restorestatus("Restore", "Extracting restore package")

                'extract it
                Using zp As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(zipsavepath)
                    Dim onfilepath As String = ""
                    For ct As Integer = 0 To zp.EntryFileNames.Count - 1
                        'seems that DLLs are kept in the wrong folders - will solve by deleting them
                        onfilepath = Path.Combine(rootlocation, zp.EntryFileNames(ct))


                        If File.Exists(onfilepath) Then File.Delete(onfilepath)

                        onfilepath = onfilepath & ".tmp"
                        If File.Exists(onfilepath) Then File.Delete(onfilepath)
                    Next

                    AddHandler zp.ExtractProgress, _
                      Sub(sender2 As Object, e2 As ExtractProgressEventArgs)
                          Try
                              Dim fraction As Single = CType(e2.EntriesExtracted / e2.EntriesTotal, Single)

                              If fraction > 0 Then
                                  RaiseEvent evt_restorestatus("Unzip", FormatPercent(fraction))
                              End If
                          Catch ex As Exception
                              'dont need to worry about progress failures
                          End Try
                      End Sub
                    zp.ExtractAll(temppath, ExtractExistingFileAction.OverwriteSilently)
                End Using

            Next

            RaiseEvent evt_restorestatus("Restore", "Finalizing")
            If Directory.Exists(tempzippath) Then Directory.Delete(tempzippath, True)
            Return 1
        Catch ex As Exception
            RaiseEvent evt_restorestatus("Error", ex.Message)
            Return 0
        End Try
    End Function

    Public Function getbackupfamiliesbyid(ByVal id As String, ByVal _option As String) As Integer
        'gets the selected family back up
        Try

            Dim option_explain As String = ""
            Select Case _option
                Case "N"
                    option_explain = "Merge Newer"
                Case "F"
                    option_explain = "Full Restore"
                Case "M"
                    option_explain = "Merge Missing"
            End Select

            RaiseEvent evt_restorestatus("Download", "Starting " & option_explain)
            RaiseEvent evt_restorestatus("Download", "Downloading backup data")
            Dim headers As New List(Of String)
            headers.Add("token=" & token)
            headers.Add("muid=" & muid)
            headers.Add("version=" & version)
            Dim zps As New DownloadBackupFiles
            zps = makeget(base & "GetBackupFiles/" & id, headers, zps, 120000)
            If zps.LastError IsNot Nothing AndAlso zps.LastError <> "" Then
                Throw New Exception(zps.LastError)
            End If

            Dim temppath As String = rootlocation
            Dim tempzippath As String = Path.Combine(temppath, "temp")
            Dim safety As backupreturn = backupexisting(True, tempzippath)
            RaiseEvent evt_restorestatus("Clean", "Cleaning folders")

            If _option = "F" Then
                If safety.last_error IsNot Nothing AndAlso safety.last_error.Trim <> "" Then Throw New Exception(safety.last_error)
                deleteoldfiles()
            End If


            If Not Directory.Exists(tempzippath) Then Directory.CreateDirectory(tempzippath)
            'extract the files and writes them to tempzippath

            Dim lbl As String() = {"FT4web configuration data", "FT4web family files", "signals, spreadsheets, timing, and all other backed up files"}
            For i As Integer = 0 To zps.lstBackupFiles.Count - 1
                Dim btfile As Byte() = zps.lstBackupFiles(i).bytes
                Dim zipguid As System.Guid = System.Guid.NewGuid()
                Dim strguid As String = zipguid.ToString
                Dim zipsavepath As String = Path.Combine(tempzippath, strguid & ".zip")
                File.WriteAllBytes(zipsavepath, btfile)

                If i <= lbl.Count - 1 Then
                    RaiseEvent evt_restorestatus("Restore", "Extracting " & lbl(i))
                Else
                    RaiseEvent evt_restorestatus("Restore", "Extracting restore package #" & i + 1)
                End If

                'extract it
                Using zp As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(zipsavepath)
                    Dim onfilepath As String = ""
                    For ct As Integer = 0 To zp.EntryFileNames.Count - 1
                        'seems that DLLs are kept in the wrong folders - will solve by deleting them
                        onfilepath = Path.Combine(rootlocation, zp.EntryFileNames(ct))

                        'if selecting full restore then delete all of the files
                        If File.Exists(onfilepath) Then
                            If _option = "F" Then File.Delete(onfilepath)
                        End If

                        onfilepath = onfilepath & ".tmp"
                        If File.Exists(onfilepath) Then File.Delete(onfilepath)

                    Next

                    AddHandler zp.ExtractProgress, _
                      Sub(sender2 As Object, e2 As ExtractProgressEventArgs)
                          Try
                              If e2.EventType = ZipProgressEventType.Extracting_AfterExtractEntry Then
                                  Dim fraction As Single = CType(e2.EntriesExtracted / e2.EntriesTotal, Single)

                                  If fraction > 0 Then
                                      Dim fn As String = e2.CurrentEntry.FileName
                                      RaiseEvent evt_restorestatus("Extract", e2.EntriesExtracted & " / " & e2.EntriesTotal & " - " & fn.Trim.ToUpper)
                                  End If
                              End If
                          Catch ex As Exception
                              'dont need to worry about progress failures
                          End Try
                      End Sub

                    If _option = "F" Then
                        zp.ExtractAll(temppath, ExtractExistingFileAction.OverwriteSilently)
                    Else
                        For Each ze As ZipEntry In zp.Entries
                            Dim fullpath As String = Path.Combine(rootlocation, ze.FileName)
                            If File.Exists(fullpath) AndAlso fullpath.ToUpper.Contains(".INI") = False Then
                                If _option = "N" AndAlso New IO.FileInfo(fullpath).LastWriteTime < ze.LastModified Then
                                    ze.Extract(temppath, ExtractExistingFileAction.OverwriteSilently)
                                    RaiseEvent evt_restorestatus("Restore", "Overwrote " & fullpath)
                                ElseIf _option = "M" AndAlso Not File.Exists(fullpath) Then
                                    RaiseEvent evt_restorestatus("Restore", "Overwrote " & fullpath)
                                ElseIf _option = "M" Then
                                    RaiseEvent evt_restorestatus("Restore", "Skipped " & fullpath & " - File already exists")
                                Else
                                    RaiseEvent evt_restorestatus("Restore", "Skipped " & fullpath & " - Server file older than local")
                                End If
                            Else
                                ze.Extract(temppath, ExtractExistingFileAction.OverwriteSilently)
                                RaiseEvent evt_restorestatus("Restore", "Overwrote " & fullpath)
                            End If
                        Next
                    End If
                End Using
            Next

            RaiseEvent evt_restorestatus("Restore", "Finalizing")
            If Directory.Exists(tempzippath) Then Directory.Delete(tempzippath, True)

            Try
                Dim ft4winini As String = Path.Combine(rootlocation, "ft4win.ini")
                If File.Exists(ft4winini) Then
                    Dim blanklines As String()
                    Dim lines As String()
                    Using tr As New StreamReader(ft4winini)
                        lines = tr.ReadToEnd.Split(vbCrLf)
                        blanklines = (From x In lines Where x.Trim = "" Select x).ToArray
                    End Using
                    If blanklines.Count > 0 Then
                        Using tw As New StreamWriter(ft4winini)
                            lines = (From x In lines Where x.Trim <> "" Select x.Trim).ToArray
                            tw.Write(String.Join(vbCrLf, lines))
                        End Using
                    End If
                End If
            Catch ex As Exception

            End Try
            Return 1
        Catch ex As Exception
            RaiseEvent evt_restorestatus("Error", ex.Message)
            Return 0
        End Try
    End Function
    Private Class backupreturn
        Public lst As List(Of Ionic.Zip.ZipFile)
        Public last_error As String

    End Class
    Public Function cleanuplocations() As CleanUpPackage
        Dim headers As New List(Of String)
        headers.Add("token=" & token)
        headers.Add("muid=" & muid)
        headers.Add("version=" & version)
        Dim cup As New CleanUpPackage
        cup = makeget(base & "GetCleanUpInfo", headers, cup, 120000)
        Return cup
    End Function

    Public Function getbackupfilesdescription() As DownloadBackupFiles
        Dim headers As New List(Of String)
        headers.Add("token=" & token)
        headers.Add("muid=" & muid)
        headers.Add("version=" & version)
        Dim bfd As New DownloadBackupFiles
        bfd = makeget(base & "GetBackupFilesDescription", headers, bfd, 120000)
        Return bfd
    End Function

    Public Function getimages() As String()
        Dim headers As New List(Of String)
        Dim imgs(-1) As String
        imgs = makeget(base_paypal & "getimages", headers, imgs, 120000)
        Return imgs
    End Function

    Private Function backupexisting(ByVal writetofile As Boolean, ByVal temppath As String) As backupreturn
        Dim brt As New backupreturn
        Try
            'make sure it exists
            If Directory.Exists(rootlocation) Then
                'backup all of the existing recods

                Dim lst_zp As New List(Of Ionic.Zip.ZipFile)
                Dim filename As String = "backup-" & Format(Now, "yyyyMMdd hh-mm-ss-tt") & "-" & _
                                            System.Text.RegularExpressions.Regex.Replace(Convert.ToBase64String(System.Guid.NewGuid().ToByteArray()), "[/+=]", "") & ".zip"
                Dim zippath As String = Path.Combine(rootlocation, "backups", filename)
                If Not Directory.Exists(Path.Combine(rootlocation, "backups")) Then Directory.CreateDirectory(Path.Combine(rootlocation, "backups"))

                Dim currdir As String = ""
                RaiseEvent evt_backupstatus("Backing up existing data")
                RaiseEvent evt_restorestatus("Backup", "Backing up existing data to: " & zippath)
                Dim backupinfo As BackUpDataList = getbackupdatalist()
                Dim lstbackupdirs() As backupfileobj = backupinfo.backups.ToArray
                Dim lstskipfamilies() As backupfileobj = backupinfo.skipFamilies.ToArray
                Dim lstskipothers() As backupfileobj = backupinfo.skipOthers.ToArray
                Dim dateoflastrecord As Date = backupinfo.LastDate

                RaiseEvent evt_startloop()
                If writetofile Then
                    'backing up to a file (homes/third part)
                    Using zp1 As New Ionic.Zip.ZipFile()
                        For i As Integer = 0 To lstbackupdirs.Count - 1
                            RaiseEvent evt_increment((i + 1) / lstbackupdirs.Count)
                            currdir = Path.Combine(rootlocation, lstbackupdirs(i).file_path)
                            If Directory.Exists(currdir) Then
                                Dim lstfiles As List(Of String) = Directory.GetFiles(currdir).ToList 'lists all files that are .fam and don't have a general tab
                                For j As Integer = lstfiles.Count - 1 To 0 Step -1
                                    If lstfiles(j).ToUpper.Contains(lstbackupdirs(i).file_extention) AndAlso _
                                        New IO.FileInfo(lstfiles(j)).LastAccessTime > DateAdd(DateInterval.Quarter, -2, dateoflastrecord) Then
                                        zp1.AddFile(lstfiles(j), lstbackupdirs(i).file_path)
                                    End If
                                Next
                            End If

                        Next
                        'include ft4win.ini here
                        Dim ft4winini As String = Path.Combine(rootlocation, "ft4win.ini")
                        If File.Exists(ft4winini) Then
                            Dim lines As String()
                            Dim lines2 As String()
                            Using tr As New StreamReader(ft4winini)
                                lines = tr.ReadToEnd.Split(vbCrLf)
                                lines2 = (From x In lines Where x.Trim <> "" Select x.Trim).ToArray
                            End Using
                            If lines2.Count <> lines.Count Then  'fixes corrupted ini file
                                Using tw As New StreamWriter(ft4winini)
                                    tw.Write(String.Join(vbCrLf, lines2))
                                End Using
                            End If
                            zp1.AddFile(Path.Combine(rootlocation, "ft4win.ini"), "")
                        End If


                        AddHandler zp1.SaveProgress, _
                          Sub(sender2 As Object, e2 As SaveProgressEventArgs)
                              Try
                                  If e2.EntriesSaved > 0 Then
                                      RaiseEvent evt_increment(CType(e2.EntriesSaved / e2.EntriesTotal, Single))
                                  End If
                              Catch ex As Exception
                                  'dont need to worry about progress failures
                              End Try
                          End Sub
                        zp1.Save(zippath)

                    End Using
                    Exit Try
                End If

                'gets & stores the skip list
                'zip is going to the cloud
                Using zp As New Ionic.Zip.ZipFile
                    If File.Exists(Path.Combine(rootlocation, "ft4win.ini")) Then zp.AddFile(Path.Combine(rootlocation, "ft4win.ini"), "")
                    lst_zp.Add(zp)
                End Using


                Using zp As New Ionic.Zip.ZipFile
                    RaiseEvent evt_increment(1 / (lstbackupdirs.Count))
                    For i As Integer = 0 To lstbackupdirs.Count - 1
                        If lstbackupdirs(i).file_extention.ToUpper = ".FAM" Then
                            currdir = Path.Combine(rootlocation, lstbackupdirs(i).file_path)
                            If Directory.Exists(currdir) Then
                                Dim lstfiles As List(Of String) = Directory.GetFiles(currdir).ToList 'lists all files that are .fam and don't have a general tab
                                For j As Integer = lstfiles.Count - 1 To 0 Step -1
                                    If lstfiles(j).ToUpper.Contains(lstbackupdirs(i).file_extention) AndAlso _
                                                                        New IO.FileInfo(lstfiles(j)).LastAccessTime > DateAdd(DateInterval.Quarter, -2, dateoflastrecord) Then
                                        zp.AddFile(lstfiles(j), lstbackupdirs(i).file_path)
                                    End If
                                Next
                            End If
                            'gets the sub skips

                            For j As Integer = 0 To lstskipfamilies.Count - 1
                                Dim fm As String = Path.Combine(lstskipfamilies(j).file_path, lstskipfamilies(j).file_extention)
                                If zp.ContainsEntry(fm) Then zp.RemoveEntry(fm)
                            Next
                        End If

                    Next
                    lst_zp.Add(zp)
                End Using

                Using zp As New Ionic.Zip.ZipFile
                    'might be longer
                    For i As Integer = 0 To lstbackupdirs.Count - 1
                        If lstbackupdirs(i).file_extention.ToUpper <> ".FAM" Then
                            RaiseEvent evt_increment(CType((i + 1) / (lstbackupdirs.Count), Single))
                            currdir = Path.Combine(rootlocation, lstbackupdirs(i).file_path)
                            If Directory.Exists(currdir) Then
                                Dim lstfiles As List(Of String) = Directory.GetFiles(currdir).ToList 'lists all files that are .fam and don't have a general tab
                                For j As Integer = lstfiles.Count - 1 To 0 Step -1
                                    If lstfiles(j).ToUpper.Contains(lstbackupdirs(i).file_extention) AndAlso _
                                                                        New IO.FileInfo(lstfiles(j)).LastAccessTime > DateAdd(DateInterval.Quarter, -2, dateoflastrecord) Then
                                        zp.AddFile(lstfiles(j), lstbackupdirs(i).file_path)
                                    End If
                                Next
                            End If
                        End If
                    Next
                    'removes other files that are not to be backed up
                    For j As Integer = 0 To lstskipothers.Count - 1
                        Dim fm As String = Path.Combine(lstskipothers(j).file_path, lstskipothers(j).file_extention)
                        If zp.ContainsEntry(fm) Then zp.RemoveEntry(fm)
                    Next
                    lst_zp.Add(zp)
                End Using
                brt.lst = lst_zp

            Else
                Throw New Exception("Directory does not exist")
            End If
            Return brt
        Catch ex As Exception
            brt = New backupreturn
            brt.last_error = ex.Message
            Return brt
        Finally
            RaiseEvent evt_endloop()
        End Try
        Return brt

    End Function


    Function getbackupdatalist() As BackUpDataList
        Dim headers As New List(Of String)
        headers.Add("token=" & token)
        headers.Add("muid=" & muid)
        headers.Add("version=" & version)
        Dim bul As New BackUpDataList
        bul = makeget(base & "getbackupdatalist", headers, bul, 120000)
        Return bul
    End Function

    Private Sub deleteoldfiles()
        Dim srcDirectory As String = ""
        Dim allfiles As List(Of String)


        Dim backupinfo As BackUpDataList = getbackupdatalist()

        RaiseEvent evt_startloop()
        For i As Integer = 0 To backupinfo.backups.Count - 1
            srcDirectory = Path.Combine(rootlocation, backupinfo.backups(i).file_path)
            If Directory.Exists(srcDirectory) Then
                allfiles = Directory.GetFiles(srcDirectory).ToList
                For j As Integer = allfiles.Count - 1 To 0 Step -1
                    If File.Exists(allfiles(j)) AndAlso allfiles(j).ToUpper.Contains(backupinfo.backups(i).file_extention) Then
                        File.Delete(allfiles(j))
                        RaiseEvent evt_increment(CType((allfiles.Count - j) / allfiles.Count, Single))
                    End If

                Next
            End If


        Next
        RaiseEvent evt_endloop()
    End Sub
#End Region

#Region "Record Handling"
    Function postnewbackuprecord(ByVal nbr As List(Of BackupFileZip)) As String
        Dim headers As New List(Of String)
        headers.Add("token=" & token)
        headers.Add("muid=" & muid)
        headers.Add("version=" & version)
        Return MakePOST("PostBackupRecord", nbr, headers, "", 240000)
    End Function
    Function getbackuprecordlist() As backuplist
        Dim headers As New List(Of String)
        headers.Add("token=" & token)
        headers.Add("muid=" & muid)
        headers.Add("version=" & version)
        Dim bl As New backuplist
        bl = makeget(base & "getBackupRecordList", headers, bl, 120000)
        Return bl
    End Function

    Function getbackupbyid() As backuplist
        Dim headers As New List(Of String)
        headers.Add("token=" & token)
        headers.Add("muid=" & muid)
        headers.Add("version=" & version)
        Dim bl As New backuplist
        bl = makeget(base & "getBackupRecordList", headers, bl, 120000)
        Return bl
    End Function
#End Region

#Region "Payments"


#Region "Credit Card"
    Public Function GetSavedCards() As ccInfo
        Dim headers As New List(Of String)
        headers.Add("token=" & token)
        headers.Add("muid=" & muid)
        headers.Add("version=" & version)
        Dim cc As New ccInfo
        cc = makeget(base_paypal & "getsavedcards", headers, cc, 120000)
        Return cc
    End Function
    Public Function PostCard() As String
        Dim headers As New List(Of String)
        headers.Add("token=" & token)
        headers.Add("muid=" & muid)
        headers.Add("version=" & version)
        Dim cc As String = ""
        cc = makeget(base_paypal & "postcard", headers, cc, 120000)
        Return cc
    End Function
    Public Function killsavedcard(ByVal pkey As Integer) As String
        Dim headers As New List(Of String)
        headers.Add("token=" & token)
        headers.Add("muid=" & muid)
        headers.Add("version=" & version)
        Dim cc As String = ""
        cc = MakePOST("killcard", pkey, headers, cc, 240000, True)
        Return cc
    End Function
    Public Function PayWithCC(ByVal cc As ccInfo) As ccPurchaseResponse
        Dim headers As New List(Of String)
        headers.Add("token=" & token)
        headers.Add("muid=" & muid)
        headers.Add("version=" & version)
        Dim resp As New ccPurchaseResponse
        Try
            resp = MakePOST("MakePurchase", cc, headers, resp, 240000, True)
        Catch ex As Exception
            resp.LastError = ex.Message
        End Try

        Return resp
    End Function

#End Region

#End Region


End Class
