using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

// runs ConsoleFTComm and NonClickOnce as a user does, with mono, against the stand-in server on content written here
public class ProgramTests
{
    static readonly string Bin = AppDomain.CurrentDomain.BaseDirectory;
    static readonly string Content = Folder();
    static readonly FTServer.Server Server = Start();

    static string Folder()
    {
        var f = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString());
        Directory.CreateDirectory(f);
        return f;
    }

    static void Put(string root, string name, string data)
    {
        var p = Path.Combine(root, name);
        Directory.CreateDirectory(Path.GetDirectoryName(p));
        File.WriteAllText(p, data);
    }

    static string Read(string root, string name) => File.Exists(Path.Combine(root, name)) ? File.ReadAllText(Path.Combine(root, name)) : null;

    static FTServer.Server Start()
    {
        Put(Content, "accounts.txt", "1001 secret 1 FUT.DAT\n1002 pw 0 FUT.DAT\n");
        Put(Content, "db/FUT.DAT", "FTDAT01 AB futures");
        Put(Content, "db/HIST.DAT", "FTDAT01 CD history");
        Put(Content, "program/ft4win/ft4win.exe", "new exe");
        Put(Content, "program/ft4win/FTCHART.DLL", "chart");
        Put(Content, "program/mysig.ftm", "sig");
        Put(Content, "nonclickonce/FTComm.txt", "new comm");
        var server = new FTServer.Server(Content);
        server.Start(0);
        return server;
    }

    // a working folder with its own HOME and install LOCATION
    class Run
    {
        public readonly string Dir = Folder(), Home, Location;
        public Run() { Home = Path.Combine(Dir, "home"); Location = Path.Combine(Dir, "loc"); Directory.CreateDirectory(Location); }

        public string Go(string exe, string stdin, params string[] args)
        {
            var psi = new ProcessStartInfo("mono", Path.Combine(Bin, exe) + " " + string.Join(" ", args))
            { UseShellExecute = false, RedirectStandardInput = true, RedirectStandardOutput = true, WorkingDirectory = Dir };
            var stubs = Path.GetFullPath(Path.Combine(Bin, "../../../../stubs/regsvr32"));
            psi.EnvironmentVariables["PATH"] = stubs + ":" + Environment.GetEnvironmentVariable("PATH");
            psi.EnvironmentVariables["http_proxy"] = "http://127.0.0.1:" + Server.Port;
            psi.EnvironmentVariables["HOME"] = Home;
            psi.EnvironmentVariables["XDG_CONFIG_HOME"] = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData); // where Mono trusts the stand-in's certificate
            psi.EnvironmentVariables["REGSVR32_LOG"] = Path.Combine(Dir, "regsvr32.log");
            psi.EnvironmentVariables["WINDIR"] = Dir;
            using (var p = Process.Start(psi))
            {
                p.StandardInput.Write(stdin);
                p.StandardInput.Close();
                var output = p.StandardOutput.ReadToEnd();
                Assert.True(p.WaitForExit(60000));
                return output;
            }
        }

        public string Comm(string account, string password, string flag, params string[] more) =>
            Go("ConsoleFTComm.exe", "", new[] { account, password, Location, flag }.Concat(more).ToArray());

        public string Registry(string name)
        {
            var values = Read(Home, ".mono/registry/CurrentUser/software/torsaria/values.xml") ?? "";
            var m = Regex.Match(values, "name=\"" + name + "\"\\s+type=\"string\">([^<]*)<");
            return m.Success ? m.Groups[1].Value : null;
        }
    }

    [Fact]
    public void UpdateDownloadsActiveDatabasesAndDropsInactiveOnes()
    {
        var run = new Run();
        Put(run.Location, "HIST.DAT", "old history");
        var output = run.Comm("1001", "secret", "-U");
        Assert.Contains("16961 " + Path.Combine(run.Location, "FUT.DAT").ToUpper(), output);
        Assert.Equal("FTDAT01 AB futures", Read(run.Location, "FUT.DAT"));
        Assert.Null(Read(run.Location, "HIST.DAT"));
        Assert.False(Directory.Exists(Path.Combine(run.Location, "temp")));
        Assert.Equal("41101", run.Registry("nd2"));
        Assert.EndsWith("Finished\n", output);
    }

    [Fact]
    public void ProgramFileSyncFetchesChangedAndMissingFiles()
    {
        var run = new Run();
        Assert.Contains("Install corrupt", run.Comm("1001", "secret", "-O"));
        for (int i = 0; i < 10; i++) Put(run.Location, "f" + i + ".txt", "x");
        Put(run.Location, "mysig.ftm", "sig");
        Put(run.Location, "ft4win/ft4win.exe", "old exe");
        Directory.CreateDirectory(Path.Combine(run.Home, "Desktop"));
        Assert.Contains("2 program files and families need updating", run.Comm("1001", "secret", "-O"));
        Assert.Equal(new[] { "new exe", "chart" }, new[] { Read(run.Location, "ft4win/ft4win.exe"), Read(run.Location, "ft4win/FTCHART.DLL") });
        Assert.Contains("TargetPath=" + Path.Combine(run.Location, "ft4win\\ft4win.exe"), Read(run.Home, "Desktop/Charting - Ranking - Analysis.lnk"));
        Assert.Equal(Path.Combine(run.Location, "ft4win/FTCHART.DLL").ToUpper() + "\n", Read(run.Dir, "regsvr32.log"));
    }

    [Fact]
    public void RefreshSetsRegistryFnusAndIniFiles()
    {
        var run = new Run();
        Put(run.Location, "FUT.DAT", "FTDAT01 AB futures");
        Put(run.Location, "A.FNU", "");
        Put(run.Location, "ft4win.ini", "[FT]\r\nDBASE=C:\\FT\r\n\r\nCOLOR=1");
        Put(run.Dir, "win.ini", "[fonts]\r\nx=1\r\n[Office]\r\nPATH=c:\\office\r\nSOFTWARE=1\r\n[FT4WIN]\r\nPATH=" + run.Location + "\r\n");
        run.Comm("1002", "pw", "-R");
        Assert.Equal(new[] { "A.FNUx" }, Directory.GetFiles(run.Location, "*.FNU*").Select(Path.GetFileName));
        Assert.Null(run.Registry("FNUs"));
        Assert.Equal("[FT]\r\nCOLOR=1", Read(run.Location, "ft4win.ini"));
        Assert.Equal("[fonts]\r\nx=1\r\n[Office]\r\nPATH=c:\\office\r\nSOFTWARE=1\r\n\n[FT4WIN]\nPATH=" + run.Location + "\n", Read(run.Dir, "win.ini"));
        run.Comm("1001", "secret", "-R");
        Assert.Equal(new[] { "A.FNU" }, Directory.GetFiles(run.Location, "*.FNU*").Select(Path.GetFileName));
        Assert.Equal("-999", run.Registry("FNUs"));
        Assert.Equal("41101", run.Registry("nd2"));
    }

    [Fact]
    public void BadArgumentsEndInTheirMessages()
    {
        var run = new Run();
        Assert.Contains("Invalid arguments.", run.Go("ConsoleFTComm.exe", "", "1001", "secret"));
        Assert.Contains("Invalid argument.\nPlease format arguments", run.Comm("1001", "secret", "-X"));
        Assert.Contains("path /nowhere does not exist", run.Go("ConsoleFTComm.exe", "", "1001", "secret", "/nowhere", "-U"));
        Assert.Contains("Login failed", run.Comm("1001", "wrong", "-U"));
        Directory.CreateDirectory(Path.Combine(run.Dir, "c:\\FT")); // the default install folder, where /s logs
        Assert.Equal("", run.Comm("1001", "wrong", "-U", "0", "/s"));
        var log = File.ReadAllText(Directory.GetFiles(Path.Combine(run.Dir, "c:\\FT"), "consoleupdate-*.log").Single());
        Assert.Contains("Logging in", log);
        Assert.Contains("Login failed", log);
    }

    [Fact]
    public void NonClickOnceUnpacksThePackageIntoTheAppFolder()
    {
        var run = new Run();
        Put(run.Location, "FTComm.txt", "old comm");
        System.Net.WebRequest.DefaultWebProxy = new System.Net.WebProxy("http://127.0.0.1:" + Server.Port);
        var token = new dorvaRia.dllFTComm { rootlocation = run.Dir }.LoginConsole("1001", "secret");
        var output = run.Go("NonClickOnce.exe", "\n", run.Location, token);
        Assert.Contains("Goodbye", output);
        Assert.Equal("new comm", Read(run.Location, "FTComm.txt"));
        Assert.False(Directory.Exists(Path.Combine(run.Location, "temp")));
        Assert.Contains("Value cannot be null", run.Go("NonClickOnce.exe", "\n", run.Location, "refused"));
    }
}
