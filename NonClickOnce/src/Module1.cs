using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Runtime.Serialization;
using System.Xml;
using Ionic.Zip;

namespace NonClickOnce
{
    internal static class Module1
    {
        private static string @base = "https://updates.example/server/";


        public class ZipPackage
        {
            public byte[] data;
            public string LastError;


        }

        [STAThread]
        public static void Main()
        {
            var listArgs = Environment.GetCommandLineArgs();

            if (listArgs.Count() == 3)
            {
                try
                {
                    Console.WriteLine("Downloading new files");
                    var token = listArgs[2];
                    var appPath = listArgs[1];
                    List<string> header = new List<string>();

                    header.Add("token=" + token);
                    header.Add("muid=");

                    byte[] package = new byte[0];
                    package = (byte[])makeget(@base + "nonclickonce", header, package);
                    Console.WriteLine("Download complete");


                    string tempPath = Path.Combine(appPath, "temp");
                    if (!Directory.Exists(tempPath))
                    {
                        Directory.CreateDirectory(tempPath);
                    }
                    Console.WriteLine("Saving zip");
                    string guid = System.Guid.NewGuid().ToString();
                    string outputPath = Path.Combine(tempPath, guid + ".zip");

                    File.WriteAllBytes(outputPath, package);

                    Console.WriteLine("Sleep 5 seconds");
                    System.Threading.Thread.Sleep(5000);

                    Console.WriteLine("Extract new files");
                    string target = appPath;
                    if (!Directory.Exists(target))
                    {
                        Directory.CreateDirectory(target);
                    }

                    using (ZipFile zip = ZipFile.Read(outputPath))
                    {
                        for (int count = 0; count <= zip.EntryFileNames.Count - 1; count++)
                        {
                            var fileName = Path.GetFileName(zip.EntryFileNames.ElementAtOrDefault(count));
                            var currentFile = Path.Combine(appPath, fileName);
                            if (File.Exists(currentFile))
                            {
                                File.Delete(currentFile);
                            }

                            if (File.Exists(currentFile + ".tmp"))
                            {
                                File.Delete(currentFile + ".tmp");
                            }
                        }
                        zip.ExtractAll(target, ExtractExistingFileAction.OverwriteSilently);
                    }


                    Console.WriteLine("Clean up");
                    if (Directory.Exists(tempPath))
                    {
                        Directory.Delete(tempPath, true);
                    }

                    Console.WriteLine("Update Finished. Please re-open FT Comm. (Press enter to continue)");
                    Console.Read();
                    Console.WriteLine("Goodbye");
                }
                catch (Exception ex)
                {
                    Console.Write(ex.Message);
                    Console.Read();
                }
            }
        }

        public static object makeget(string _base, List<string> header, object obj)
        {
            HttpWebRequest req = (HttpWebRequest)WebRequest.Create(_base);
            for (int count = 0; count <= header.Count - 1; count++)
            {
                var x = header[count].Split(new[] { '=' }, 2);
                req.Headers.Add(x[0], x[1]);
            }

            try
            {
                Stream s = ((HttpWebResponse)req.GetResponse()).GetResponseStream();

                DataContractSerializer ser = new DataContractSerializer(obj.GetType());

                XmlDictionaryReaderQuotas reader_quotas = new XmlDictionaryReaderQuotas();
                reader_quotas.MaxStringContentLength = int.MaxValue;
                reader_quotas.MaxArrayLength = int.MaxValue;

                XmlDictionaryReader reader = XmlDictionaryReader.CreateTextReader(s, reader_quotas);


                obj = ser.ReadObject(reader);
                s.Close();


                return obj;
            }
            catch (Exception)
            {

                return null;
            }

        }

    }
}
