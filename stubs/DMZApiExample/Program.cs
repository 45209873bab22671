// Example program of the client SDK 056 (ValvoVex.DMZ.API.Client): against a running site it gives a
// wrong password once, then signs on, lists the folders, uploads a file into the home folder (or the
// first folder listed), lists that folder, downloads the file again and signs off, printing the
// server's answer (code and description) after every step.
// Usage: mono DMZApiExample.exe <host> <port> <login name> <password> [file to upload] [--https]

using System;
using System.IO;
using System.Linq;
using ValvoVex.DMZ.API;

namespace DMZApiExample
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            bool https = args.Contains("--https");
            args = args.Where(a => a != "--https").ToArray();
            if (args.Length < 4 || !int.TryParse(args[1], out int port))
            {
                Console.Error.WriteLine("usage: mono DMZApiExample.exe <host> <port> <login name> <password> [file to upload] [--https]");
                return 2;
            }
            string upload = args.Length > 4 ? args[4] : Path.Combine(Path.GetTempPath(), "dmzapiexample.txt");
            if (args.Length <= 4)
                File.WriteAllText(upload, "Example file written at " + DateTime.Now.ToString("s") + "\n");

            var client = new Client { Host = args[0], Port = port, Secure = https, IgnoreCertProbs = https, ScriptPath = "/" };

            Step(client, "signon with a wrong password", client.Signon(args[2], args[3] + "-wrong"));
            if (!Step(client, "signon", client.Signon(args[2], args[3])))
                return 1;

            var folders = client.FolderListFoldersAll();
            Step(client, "folder list", folders != null);
            foreach (var f in folders ?? Enumerable.Empty<ValvoVexFolderInfo>())
                Console.WriteLine("    folder " + f.ID + " " + f.Path);

            string target = !string.IsNullOrEmpty(client.HomeFolderPath) ? client.HomeFolderPath : folders?.FirstOrDefault()?.Path;
            if (target == null)
            {
                Console.WriteLine("no folder to upload into");
                client.Signoff();
                return 1;
            }
            string id = client.FileUpload(upload, target);
            Step(client, "upload " + upload + " into " + target, !string.IsNullOrEmpty(id));

            var files = client.FolderListFiles(target);
            Step(client, "files in " + target, files != null);
            foreach (var f in files ?? Enumerable.Empty<ValvoVexFileInfo>())
                Console.WriteLine("    file " + f.ID + " " + f.Name + " " + f.FileSize + " bytes");

            string back = Path.Combine(Path.GetTempPath(), "dmzapiexample-download");
            Directory.CreateDirectory(back);
            bool downloaded = client.FileDownload(target + "/" + Path.GetFileName(upload), back);
            Step(client, "download into " + back, downloaded);
            if (downloaded)
                Console.WriteLine("    same content: " + File.ReadAllBytes(upload).SequenceEqual(File.ReadAllBytes(Path.Combine(back, Path.GetFileName(upload)))));

            Step(client, "signoff", client.Signoff());
            return 0;
        }

        private static bool Step(Client client, string what, bool ok)
        {
            Console.WriteLine("{0}: {1} (code {2}: {3})", what, ok ? "ok" : "failed", client.StatusCode, client.StatusDescription);
            return ok;
        }
    }
}
