// Stand-in for the update server (updates.example/ftserver/ and /server/) and the payment store
// (payments.example/service1/), for runs and tests on this machine. Written from the callers in dllFTComm.vb and
// NonClickOnce's Module1.cs. It listens on 127.0.0.1 as an HTTP proxy: absolute-URI requests for http, CONNECT then TLS
// for https. Answers are computed from a content folder:
//   accounts.txt  lines "ACCOUNT PASSWORD BIGFNU(0|1) ACTIVE.DAT ..."   db/*.DAT        the database files
//   program/      program files (GetOtherMD5)       install/NAME/  getinstall/NAME     nonclickonce/  the update package
//   folders.txt   checkfilestructure's folders      backup.txt     lines "backup|skipfamily|skipother PATH EXT"
//   images/       the store's images                version.txt    the version answered
// Sign-in issues a GUID token (wrong password: -5000000); the store is a plain stand-in and answers unpaid.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Runtime.Serialization;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading;
using System.Xml.Serialization;
using Ionic.Zip;
using static dorvaRia.dorvaRia;

namespace FTServer
{
    public class Server
    {
        class Record { public DateTime When; public List<BackupFileZip> Files; }

        readonly string content;
        readonly X509Certificate2 cert;
        readonly Dictionary<string, string> tokens = new Dictionary<string, string>();
        readonly Dictionary<string, string> names = new Dictionary<string, string>();
        readonly Dictionary<string, string> mainMachine = new Dictionary<string, string>();
        readonly Dictionary<string, byte[]> posted = new Dictionary<string, byte[]>();
        readonly Dictionary<string, List<Record>> records = new Dictionary<string, List<Record>>();
        TcpListener listener;
        public int Port;

        public static void Main(string[] args)
        {
            var server = new Server(args[0], args.Length > 2 ? args[2] : null);
            server.Start(args.Length > 1 ? int.Parse(args[1]) : 0);
            Console.WriteLine("http_proxy=http://127.0.0.1:" + server.Port);
            Thread.Sleep(Timeout.Infinite);
        }

        public Server(string content, string pfx = null)
        {
            this.content = content;
            pfx = pfx ?? Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".ftserver", "server.pfx");
            if (File.Exists(pfx)) cert = new X509Certificate2(pfx, "");
        }

        public int Start(int port)
        {
            listener = new TcpListener(IPAddress.Loopback, port);
            listener.Start();
            Port = ((IPEndPoint)listener.LocalEndpoint).Port;
            new Thread(() => { while (true) { var c = listener.AcceptTcpClient(); ThreadPool.QueueUserWorkItem(_ => Serve(c)); } }) { IsBackground = true }.Start();
            return Port;
        }

        void Serve(TcpClient client)
        {
            using (client)
            {
                try
                {
                    Stream s = client.GetStream();
                    var req = ReadHead(s, out var headers);
                    if (req[0] == "CONNECT")
                    {
                        if (cert == null) { Write(s, "502 No Certificate", Encoding.UTF8.GetBytes("no certificate")); return; }
                        Send(s, "HTTP/1.1 200 Connection established\r\n\r\n");
                        var ssl = new SslStream(s);
                        ssl.AuthenticateAsServer(cert);
                        s = ssl;
                        req = ReadHead(s, out headers);
                    }
                    byte[] body = new byte[0];
                    if (headers.TryGetValue("Content-Length", out var len))
                    {
                        if (headers.ContainsKey("Expect")) Send(s, "HTTP/1.1 100 Continue\r\n\r\n");
                        body = new byte[int.Parse(len)];
                        for (int read = 0; read < body.Length;) read += s.Read(body, read, body.Length - read);
                    }
                    var path = Uri.UnescapeDataString(req[1].StartsWith("/") ? req[1] : new Uri(req[1]).AbsolutePath).Trim('/');
                    object answer;
                    lock (this) answer = Answer(path, headers, body);
                    if (answer == null) Write(s, "401 Unauthorized", Encoding.UTF8.GetBytes("token refused"));
                    else
                    {
                        var ms = new MemoryStream();
                        new DataContractSerializer(answer.GetType()).WriteObject(ms, answer);
                        Write(s, "200 OK", ms.ToArray());
                    }
                    s.Flush();
                }
                catch (Exception ex)
                {
                    Console.Error.WriteLine(ex);
                }
            }
        }

        static string[] ReadHead(Stream s, out Dictionary<string, string> headers)
        {
            var sb = new StringBuilder();
            while (!sb.ToString().EndsWith("\r\n\r\n"))
            {
                int b = s.ReadByte();
                if (b < 0) throw new IOException("connection closed");
                sb.Append((char)b);
            }
            var lines = sb.ToString().Split(new[] { "\r\n" }, StringSplitOptions.RemoveEmptyEntries);
            headers = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            foreach (var l in lines.Skip(1)) headers[l.Substring(0, l.IndexOf(':'))] = l.Substring(l.IndexOf(':') + 1).Trim();
            return lines[0].Split(' ');
        }

        static void Write(Stream s, string status, byte[] data)
        {
            Send(s, "HTTP/1.1 " + status + "\r\nContent-Type: text/xml\r\nContent-Length: " + data.Length + "\r\nConnection: close\r\n\r\n");
            s.Write(data, 0, data.Length);
        }

        static void Send(Stream s, string text) => s.Write(Encoding.ASCII.GetBytes(text), 0, text.Length);

        // answers one request; null refuses it
        object Answer(string path, Dictionary<string, string> h, byte[] body)
        {
            var parts = path.Split(new[] { '/' }, 3);
            string Header(string name) => h.TryGetValue(name, out var v) ? v : "";
            string[] Account(string name) => File.ReadAllLines(Path.Combine(content, "accounts.txt")).Select(l => l.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries))
                .FirstOrDefault(a => a.Length > 2 && a[0] == name);
            var account = Account(Header("account"));
            if (parts[0] == "service1") return Store(parts[1], body);
            switch (parts[1])
            {
                case "version": return File.ReadAllText(Path.Combine(content, "version.txt")).Trim();
                case "login": case "loginconsole": case "altdate":
                    if (account == null || account[1] != Header("password")) return "-5000000";
                    var token = Guid.NewGuid().ToString();
                    tokens[token] = account[0];
                    return token;
                case "nonclickonceMD5": return Md5(ZipFolder(Path.Combine(content, "nonclickonce")));
            }
            if (!tokens.TryGetValue(Header("token"), out var acct)) return null;
            account = Account(acct);
            bool Subscribed(string file) => account.Skip(3).Contains(file, StringComparer.OrdinalIgnoreCase);
            if (parts[0] == "server") return ZipFolder(Path.Combine(content, "nonclickonce"));
            var arg = parts.Length > 2 ? parts[2] : "";
            var db = Path.Combine(content, "db");
            var program = Path.Combine(content, "program");
            List<string> ProgramFiles() => Directory.GetFiles(program, "*", SearchOption.AllDirectories).Select(f => f.Substring(program.Length + 1)).OrderBy(f => f, StringComparer.Ordinal).ToList();
            if (!records.ContainsKey(acct)) records[acct] = new List<Record>();
            var recs = records[acct];
            switch (parts[1])
            {
                case "getsubscription": case "GetMasterMD5s":
                    var cs = new CustSubscriptions { EnableBigFNU = account[2] == "1" };
                    var files = Directory.GetFiles(db, "*.DAT").Select(Path.GetFileName).OrderBy(f => f, StringComparer.OrdinalIgnoreCase).ToList();
                    for (int i = 0; i < files.Count; i++)
                        cs.lstSubscriptions.Add(new DataBase { intDB = i + 1, strFileName = files[i], isActive = Subscribed(files[i]), intLastDate = LastDate(Path.Combine(db, files[i])) });
                    return cs;
                case "GetUpdateFileList":
                    var sent = Body<CustSubscriptions>(body);
                    var changed = new CustSubscriptions { EnableBigFNU = sent.EnableBigFNU };
                    foreach (var d in sent.lstSubscriptions)
                    {
                        var file = Path.Combine(db, Path.GetFileName(d.strFileName));
                        if (!d.isActive) changed.lstSubscriptions.Add(d);
                        else if (File.Exists(file) && LastDate(file) > d.intLastDate)
                        {
                            d.strFileName = Path.ChangeExtension(d.strFileName, ".ZAT");
                            changed.lstSubscriptions.Add(d);
                        }
                    }
                    return changed;
                case "GetUpdatePackage":
                    var req = Body<UpdateRequest>(body);
                    var dat = Path.GetFileName(Path.ChangeExtension(req.strFileName, ".DAT"));
                    if (!Subscribed(dat)) return null;
                    return new UpdatePackage { strFileName = req.strFileName, data = Zip(dat, File.ReadAllBytes(Path.Combine(db, dat))) };
                case "GetChunksMD5xml": case "GetChunksMD5xmlslow":
                    var a = arg.Split(',');
                    var bytes = File.ReadAllBytes(Path.Combine(db, Path.GetFileName(a[0])));
                    var md5s = new List<string>();
                    for (int pos = a.Length > 1 ? int.Parse(a[1]) : 0; pos * dorvaRia.dllFTComm.chunksize < bytes.Length; pos++) md5s.Add(Md5(Chunk(bytes, pos)));
                    return new ZipPackage { data = Zip(Header("fileguid"), Xml(md5s.ToArray())) };
                case "GetChunks":
                    var pack = Body<OLICPackage>(body);
                    var whole = File.ReadAllBytes(Path.Combine(db, Path.GetFileName(pack.DB)));
                    foreach (var c in pack.lstOLICChunk) c.data = Chunk(whole, c.intRecord);
                    return new ZipPackage { data = Zip(Header("fileguid"), Xml(pack)) };
                case "GetOtherMD5":
                    var others = new OLICPackage();
                    var programFiles = ProgramFiles();
                    for (int i = 0; i < programFiles.Count; i++)
                        others.lstOLICChunk.Add(new OLICChunk { intRecord = i, strFileName = programFiles[i], MD5 = Md5(File.ReadAllBytes(Path.Combine(program, programFiles[i]))) });
                    return others;
                case "getOutOFSyncOthers":
                    var outOfSync = new OLICPackage();
                    var wanted = ProgramFiles();
                    foreach (var f in Body<List<SyncFile>>(body))
                    {
                        int i = int.Parse(f.FilePath);
                        outOfSync.lstOLICChunk.Add(new OLICChunk { intRecord = i, strFileName = wanted[i], data = File.ReadAllBytes(Path.Combine(program, wanted[i])) });
                    }
                    return new ZipPackage { data = Zip(Header("fileguid"), Xml(outOfSync)) };
                case "getinstall":
                    var folder = Path.Combine(content, "install", Path.GetFileName(arg));
                    return Directory.Exists(folder) ? new ZipPackage { data = ZipFolder(folder) } : new ZipPackage { LastError = "No install package " + arg };
                case "checkfilestructure": return File.ReadAllLines(Path.Combine(content, "folders.txt")).Where(l => l.Trim() != "").ToList();
                case "GetMUIDInfo":
                    if (!names.ContainsKey(Header("muid"))) names[Header("muid")] = Header("name");
                    return new MuidInfo { shortname = names[Header("muid")] };
                case "UpdateMUIDName":
                    names[Header("muid")] = Header("name");
                    return new MuidInfo { shortname = Header("name") };
                case "UpdateMainMachine":
                    string main;
                    if (arg.Equals("true", StringComparison.OrdinalIgnoreCase)) mainMachine[acct] = Header("muid");
                    else if (mainMachine.TryGetValue(acct, out main) && main == Header("muid")) mainMachine.Remove(acct);
                    return mainMachine.TryGetValue(acct, out main) ? main : "";
                case "GetNextDay":
                    var day = DateTime.Today.AddDays(1);
                    while (day.DayOfWeek == DayOfWeek.Saturday || day.DayOfWeek == DayOfWeek.Sunday) day = day.AddDays(1);
                    return day;
                case "GetMUIDPrices": return new MUIDPrices();
                case "GetCleanUpInfo": return new CleanUpPackage();
                case "getbackupdatalist":
                    var bl = new BackUpDataList { LastDate = recs.Count > 0 ? recs.Last().When : DateTime.Now };
                    foreach (var l in File.ReadAllLines(Path.Combine(content, "backup.txt")).Select(l => l.Split(' ')).Where(l => l.Length == 3))
                        (l[0] == "backup" ? bl.backups : l[0] == "skipfamily" ? bl.skipFamilies : bl.skipOthers).Add(new backupfileobj { file_path = l[1], file_extention = l[2] });
                    return bl;
                case "PostBackupFiles":
                    var bp = Body<BackupFileZip>(body);
                    posted[bp.md5.ToUpper()] = bp.bytes;
                    return bp.md5;
                case "PostBackupRecord":
                    var rec = Body<List<BackupFileZip>>(body).Where(f => f.md5 != null && posted.ContainsKey(f.md5.ToUpper())).ToList();
                    recs.Add(new Record { When = DateTime.Now, Files = rec });
                    return recs.Count.ToString();
                case "GetBackupFilesDescription": case "GetBackupFiles":
                    var dl = new DownloadBackupFiles();
                    int id = arg == "" ? recs.Count : int.Parse(arg);
                    if (id < 1 || id > recs.Count) dl.LastError = parts[1] == "GetBackupFiles" ? "No backup " + arg : null;
                    else dl.lstBackupFiles = recs[id - 1].Files.Select(f => new BackupFileZip { typeBackup = f.typeBackup, numFiles = f.numFiles, md5 = f.md5, bytes = parts[1] == "GetBackupFiles" ? posted[f.md5.ToUpper()] : null }).ToList();
                    return dl;
                case "getBackupRecordList": return new backuplist();
            }
            throw new ArgumentException("unknown path " + path);
        }

        object Store(string method, byte[] body)
        {
            switch (method)
            {
                case "getimages":
                    var images = Path.Combine(content, "images");
                    return Directory.Exists(images) ? Directory.GetFiles(images).Select(Path.GetFileName).OrderBy(f => f).ToArray() : new string[0];
                case "getsavedcards": return new ccInfo();
                case "postcard": return "No card saved: the store stand-in keeps no cards";
                case "killcard": return "Card " + Body<int>(body) + " not found";
                case "MakePurchase": return new ccPurchaseResponse { LastError = "Unpaid: the store stand-in takes no payment" };
            }
            throw new ArgumentException("unknown store call " + method);
        }

        static int LastDate(string file) => (int)File.GetLastWriteTime(file).ToOADate();

        static byte[] Chunk(byte[] data, int pos) => data.Skip(pos * dorvaRia.dllFTComm.chunksize).Take(dorvaRia.dllFTComm.chunksize).ToArray();

        static string Md5(byte[] data) => string.Concat(MD5.Create().ComputeHash(data).Select(b => b.ToString("X2")));

        static T Body<T>(byte[] body) => (T)new XmlSerializer(typeof(T)).Deserialize(new StringReader(Encoding.UTF8.GetString(body)));

        static byte[] Xml(object o)
        {
            var ms = new MemoryStream();
            new XmlSerializer(o.GetType()).Serialize(ms, o);
            return ms.ToArray();
        }

        static byte[] Zip(string name, byte[] data)
        {
            using (var zip = new ZipFile())
            {
                zip.AddEntry(name, data);
                return Save(zip);
            }
        }

        static byte[] ZipFolder(string folder)
        {
            using (var zip = new ZipFile())
            {
                zip.AddDirectory(folder);
                return Save(zip);
            }
        }

        static byte[] Save(ZipFile zip)
        {
            var ms = new MemoryStream();
            zip.Save(ms);
            return ms.ToArray();
        }
    }
}
