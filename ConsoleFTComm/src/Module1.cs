/*
 * Runs a command-line updater that logs in to a remote service with an account and password taken
 * from the arguments. Depending on a mode flag, it then downloads and unpacks subscribed database
 * packages, re-fetches other files whose MD5 differs from the server's list, or only refreshes.
 * All work goes through one shared dllFTComm instance, and Main sets its root location, log
 * location, timeout and version before any mode runs. Messages go to the console, or with /s are
 * appended to a log file. Paths built from server-supplied names and zip entries are checked with
 * ensureinside before files are written.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using dorvaRia;
using System.Security.Cryptography;
using System.IO;
using Microsoft.VisualBasic;
using Ionic.Zip;
using Microsoft.VisualBasic.CompilerServices;

namespace ConsoleFTComm
{
    internal static class Module1
    {
        /// <summary>
        /// Single shared instance used by every method here, so settings made in Main
        /// (rootlocation, globaltimeout, version) carry into doDOWNLOAD and checkNonDBfiles.
        /// </summary>
        static dllFTComm app = new dllFTComm();
        /// <summary>
        /// Set by a "/s" argument in any position; switches output from the console to the log file
        /// and suppresses the waits for a key press.
        /// </summary>
        static bool runsilent = false;
        /// <summary>
        /// Default log path, used until Main replaces it; hour and minute are not zero-padded, so
        /// 9:05 gives a name ending "-9-5.log".
        /// </summary>
        static string logfile = @"c:\ft\consoleupdate-" + Strings.Format(DateTime.Now, "yyyy-MM-dd") + "-" + DateTime.Now.Hour + "-" + DateTime.Now.Minute + ".log";
        /// <summary>
        /// Shared hasher reused by every computehash call.
        /// </summary>
        static MD5CryptoServiceProvider md5 = new MD5CryptoServiceProvider();

        /// <summary>
        /// Main function
        /// </summary>
        [STAThread]
        public static void Main()
        {
            //get arguments
            var strargs = System.Environment.GetCommandLineArgs();
            //check for /s flag
            for (var cnt = 0; cnt < strargs.Count(); cnt++)
            {
                // Only an exact, case-sensitive "/s" counts; "/S" is ignored.
                if (strargs[cnt] == "/s")
                {
                    runsilent = true;
                }
            }

            //check arguments
            if (strargs.Count() >= 5)
            {


                // GetCommandLineArgs puts the executable path at index 0, so five or more entries
                // means at least the four required arguments.
                try
                {
                    // Built from whatever rootlocation the app holds at this point; rootlocation
                    // is only set to the install location further down.
                    logfile = System.IO.Path.Combine(app.rootlocation, "consoleupdate-" + Strings.Format(DateTime.Now, "yyyy-MM-dd") + "-" + DateTime.Now.Hour + "-" + DateTime.Now.Minute + ".log");
                    app.loglocation = logfile;
                    //vars
                    var acct = strargs[1];
                    var pw = strargs[2];
                    var subtoken = string.Empty;

                    //functions
                    updatemessage("Logging in");

                    // The returned token is judged below only by its length after trimming.
                    subtoken = app.LoginConsole(acct, pw);

                    var location = strargs[3];

                    if (!Directory.Exists(location))
                    {
                        throw new Exception("path " + location + " does not exist");
                    }

                    // "/s" also counts as an argument, so "exe acct pw loc -U /s" has six entries,
                    // but "/s" at index 5 is not numeric and leaves the timeout unchanged.
                    if (strargs.Count() >= 6)
                    {
                        if (Information.IsNumeric(strargs[5]))
                        {

                            app.globaltimeout = Conversions.ToInteger(strargs[5]);
                        }
                    }


                    //check params and do stuff
                    var an = System.Reflection.Assembly.GetCallingAssembly().GetName();
                    app.version = an.Version.ToString();

                    updatemessage("Version " + app.version);
                    app.rootlocation = location;

                    // From here on, messages the app raises through evtLogMessage are printed or
                    // logged like this module's own.
                    app.evtLogMessage += updatemessage;

                    // A null token or one that is not exactly 36 characters after trimming is
                    // treated as a failed login.
                    if (subtoken != null && subtoken.Trim().Length == 36)
                    {

                        updatemessage("Login Success");
                        // Mode letters are compared after trimming and upper-casing, so "-u" and "
                        // -U " both select the database update.
                        if (strargs[4].Trim().ToUpper() == "-U")
                        {//update the dbase
                            doDOWNLOAD();
                            app.DoNDs();

                        }
                        else if (strargs[4].Trim().ToUpper() == "-O")
                        {//update the "other" files
                            checkNonDBfiles();
                            app.DoNDs();
                        }
                        else if (strargs[4].Trim().ToUpper() == "-R")
                        {
                            //refresh site
                            app.DoNDs();
                        }
                        else
                        {
                            updatemessage("Invalid argument.");
                            throw new Exception("Please format arguments [account number] [password] [install location] [-U|-O] [optional-http timout in millisecond]");
                        }
                    }
                    else
                    {
                        throw new Exception("Login failed");
                    }


                    updatemessage("Finished");

                }
                catch (Exception ex)
                {
                    // Any failure in the steps above ends here with exit code 1; the
                    // wrong-argument-count branch below leaves the exit code unchanged.
                    Environment.ExitCode = 1;
                    handleerror(ex.Message);
                }
            }
            else
            {
                updatemessage("Invalid arguments.");
                updatemessage("Please format arguments [account number] [password] [install location] [-U|-O] [optional-http timout in millisecond]");
                if (!runsilent)
                {
                    // Keeps the console open for the user to read the usage text when not silent.
                    Console.Read();
                }
            }
        }

        /// <summary>
        /// prints error
        /// </summary>
        /// <param name="message"></param>
        /// <remarks></remarks>
        public static void handleerror(string message)
        {
            // Blocks on Enter only in interactive mode, so silent runs never wait.
            updatemessage(message);
            if (!runsilent)
            {
                Console.ReadLine();
            }
        }

        /// <summary>
        /// log to file
        /// </summary>
        /// <param name="msg"></param>
        /// <remarks></remarks>
        private static void updatemessage(string msg)
        {
            if (!runsilent)
            {
                Console.WriteLine(msg);
            }
            else
            {
                // Opens and closes the log in append mode for each message, so every line is
                // written to disk before the next step runs.
                using (StreamWriter sw = new StreamWriter(logfile, true))
                {
                    sw.WriteLine(Conversions.ToString(DateTime.Now) + " - " + msg);
                }
            }
        }

        /// <summary>
        /// downloads and unpacks the subscribed database files
        /// </summary>
        private static void doDOWNLOAD()
        {
            // The temp folder is always recreated empty, so leftover files from an earlier run
            // cannot be unpacked again.
            string temppath = System.IO.Path.Combine(app.rootlocation, "temp");

            if (!System.IO.Directory.Exists(temppath))
            {
                System.IO.Directory.CreateDirectory(temppath);
            }
            else
            {
                System.IO.Directory.Delete(temppath, true);
                System.IO.Directory.CreateDirectory(temppath);
            }

            //get subs
            updatemessage("Getting subscription info");

            var CustSubscriptions = app.GetSubscriptions(app.token, app.muid);
            for (var i = 0; i < CustSubscriptions.lstSubscriptions.Count; i++)
            {
                if (CustSubscriptions.lstSubscriptions[i].isActive)
                {
                    // Every active subscription gets this intLastDate before the list is sent to
                    // GetUpdateFileList.
                    CustSubscriptions.lstSubscriptions[i].intLastDate = 32387;
                }
            }

            updatemessage("Getting download list");
            //get changes
            CustSubscriptions = app.GetUpdateFileList(CustSubscriptions);
            for (var i = 0; i < CustSubscriptions.lstSubscriptions.Count; i++)
            {
                string dblocation = System.IO.Path.Combine(app.rootlocation, CustSubscriptions.lstSubscriptions[i].strFileName);
                // Throws before any delete or download if a server-supplied file name resolves
                // outside the install folder.
                ensureinside(app.rootlocation, dblocation);

                if (CustSubscriptions.lstSubscriptions[i].isActive)
                {
                    var req = new dorvaRia.dorvaRia.UpdateRequest();
                    req.intDB = CustSubscriptions.lstSubscriptions[i].intDB;
                    req.strFileName = CustSubscriptions.lstSubscriptions[i].strFileName;

                    updatemessage("Download " + req.strFileName);
                    var file = app.GetUpdatePackage(req);
                    var fileloc = System.IO.Path.Combine(temppath, file.strFileName);
                    ensureinside(temppath, fileloc);

                    //delete file if it exists
                    if (System.IO.File.Exists(fileloc))
                    {
                        System.IO.File.Delete(fileloc);
                    }

                    // Clears a stale unpacked copy in the temp folder too; for example
                    // temp\ABC.ZAT also removes temp\ABC.DAT.
                    if (fileloc.Contains(".ZAT"))
                    {
                        string dbfile = fileloc.Replace(".ZAT", ".DAT");
                        if (System.IO.File.Exists(dbfile))
                        {
                            System.IO.File.Delete(dbfile);
                        }
                    }

                    updatemessage("Unzipping " + req.strFileName);
                    //copy the file
                    System.IO.File.WriteAllBytes(fileloc, file.data);

                    using (ZipFile zip1 = ZipFile.Read(fileloc))
                    {
                        // Makes extraction problems throw instead of being skipped, so the error
                        // reaches Main's handler.
                        zip1.ZipErrorAction = ZipErrorAction.Throw;
                        foreach (ZipEntry entry in zip1)
                        {
                            // All entry names are checked before anything is extracted, so one bad
                            // entry stops the whole package with nothing written.
                            ensureinside(app.rootlocation, System.IO.Path.Combine(app.rootlocation, entry.FileName));
                        }
                        // Removes a leftover "<name>.DAT.tmp" in the install folder before
                        // extraction overwrites the files there.
                        if (System.IO.File.Exists(System.IO.Path.Combine(app.rootlocation, req.strFileName.Replace(".ZAT", ".DAT") + ".tmp")))
                        {
                            System.IO.File.Delete(System.IO.Path.Combine(app.rootlocation, req.strFileName.Replace(".ZAT", ".DAT") + ".tmp"));
                        }
                        zip1.ExtractAll(app.rootlocation, ExtractExistingFileAction.OverwriteSilently);
                    }

                    //remove the zipped file
                    System.IO.File.Delete(fileloc);

                    // Logs the header value of the newly extracted .DAT file.
                    WriteFileInfo2Log(System.IO.Path.Combine(app.rootlocation, req.strFileName.Replace(".ZAT", ".DAT")));
                }
                else
                {
                    //remove files of inactive subscriptions
                    try
                    {
                        if (System.IO.File.Exists(dblocation))
                        {
                            // Resets attributes such as read-only first, so the delete below is
                            // not refused because of them.
                            Microsoft.VisualBasic.FileSystem.SetAttr(dblocation, FileAttribute.Normal);
                            System.IO.File.Delete(dblocation);
                        }
                    }
                    catch (Exception ex)
                    {
                        // Rethrows with only the message, so Main's handler prints just that text.
                        throw new Exception(ex.Message);
                    }

                }
            }

            updatemessage("Cleaning up");
            if (System.IO.Directory.Exists(temppath))
            {
                // Also runs after the last package, leaving no temp folder behind on success; a
                // failure earlier skips this cleanup.
                System.IO.Directory.Delete(temppath, true);
            }


        }

        /// <summary>
        /// checks the non-versioned files against the server and fetches the ones out of sync
        /// </summary>
        /// <remarks></remarks>
        private static void checkNonDBfiles()
        {
            updatemessage("Checking for program file updates");

            //'special check cause this was mucking things up
            if (System.IO.Directory.GetFiles(app.rootlocation, "*", System.IO.SearchOption.AllDirectories).Count() < 10)
            {
                // Fewer than 10 files anywhere under the install folder stops the run before any
                // server call.
                throw new Exception("Install corrupt. Please open FT Comm UI and run integrity check");
            }

            //get server
            var server = app.GetOtherFileMD5();

            //check error message
            if (server.LastError != null && server.LastError.Trim() != "")
            {
                // A non-blank LastError from the server aborts the check before any file is
                // compared.
                throw new Exception(server.LastError);
            }


            var svrchunks = server.lstOLICChunk;
            List<dorvaRia.dorvaRia.SyncFile> syncfiles = new List<dorvaRia.dorvaRia.SyncFile>();
            string filepath = "";

            // A file is queued when it is missing or when its MD5 differs; hashes are compared
            // trimmed and upper-cased, so letter case and spaces do not matter.
            for (var i = 0; i < svrchunks.Count; i++)
            {
                filepath = System.IO.Path.Combine(app.rootlocation, svrchunks[i].strFileName);
                ensureinside(app.rootlocation, filepath);
                //check to see if file exists
                if (System.IO.File.Exists(filepath))
                {
                    //check md5 against server
                    if (computehash(filepath).Trim().ToUpper() != svrchunks[i].MD5.Trim().ToUpper())
                    {
                        var sf = new dorvaRia.dorvaRia.SyncFile();
                        // The request carries the chunk's record number as text, not a path.
                        sf.FilePath = svrchunks[i].intRecord.ToString();

                        syncfiles.Add(sf);
                    }
                }
                else
                {
                    //get the file
                    var sf = new dorvaRia.dorvaRia.SyncFile();
                    sf.FilePath = svrchunks[i].intRecord.ToString();

                    syncfiles.Add(sf);
                }
            }


            if (syncfiles.Count > 0)
            {
                updatemessage(syncfiles.Count.ToString() + " program files and families need updating");
                // Only the queued entries are passed on, and only when at least one exists.
                app.getOutOFSyncOthers(syncfiles);
            }
            else
            {
                updatemessage("No program files and families need updating");
            }


        }

        /// <summary>
        /// gets md5 hash
        /// </summary>
        /// <param name="filelocation"></param>
        /// <returns></returns>
        /// <remarks></remarks>
        public static string computehash(string filelocation)
        {
            // Reads the whole file into memory before hashing.
            var tocheck = File.ReadAllBytes(filelocation);

            StringBuilder sb = new StringBuilder();
            byte[] hash = md5.ComputeHash(tocheck);

            // convert byte array to hex string
            foreach (var b in hash)
            {
                // Two upper-case hex digits per byte give a 32-character string for the 16-byte
                // MD5 hash.
                sb.Append(string.Format("{0:X2}", b));
            }

            return sb.ToString();
        }

        /// <summary>
        /// makes sure a path lies within the given base folder
        /// </summary>
        private static void ensureinside(string basepath, string path)
        {
            // An empty or null base means the current directory.
            string root = System.IO.Path.GetFullPath(string.IsNullOrEmpty(basepath) ? "." : basepath);
            // The trailing separator stops a sibling folder from passing: with base C:\ft, a path
            // in C:\ftx would otherwise match "C:\ft".
            if (!root.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()))
            {
                root += System.IO.Path.DirectorySeparatorChar;
            }
            // Combine returns path unchanged when it is absolute, so both absolute and relative
            // inputs are checked; ".." parts are resolved, so C:\ft\..\x.dat becomes C:\x.dat and
            // is rejected.
            string full = System.IO.Path.GetFullPath(System.IO.Path.Combine(root, path));
            // Compared case-insensitively, so a root that differs only in letter case still counts
            // as inside.
            if (!full.StartsWith(root, StringComparison.OrdinalIgnoreCase))
            {
                throw new Exception("path " + path + " is outside " + basepath);
            }
        }

        /// <summary>
        /// writes the file stats to log
        /// </summary>
        /// <param name="filepath"></param>
        /// <remarks></remarks>
        private static void WriteFileInfo2Log(string filepath)
        {
            try
            {
                byte[] bytes = new byte[10];
                using (FileStream stream = System.IO.File.OpenRead(filepath))
                {
                    stream.Seek(0L, SeekOrigin.Begin);
                    // If the file is shorter than 10 bytes, the unread bytes stay zero.
                    stream.Read(bytes, 0, 10);
                }
                // Bytes 8 and 9 are read as a 16-bit integer in the machine's byte order and
                // logged with the upper-cased path; any error, such as a missing file, is
                // swallowed, and nothing is logged.
                updatemessage(BitConverter.ToInt16(bytes, 8).ToString() + " " + filepath.Trim().ToUpper());
            }
            catch (Exception)
            {
            }
        }
    }
}
