/*
 * Turns *.repro files in the point cloud folders back into .zip files while running under the
 * network credentials set up by Impersonator. Folders are chosen as in the other tasks: immediate
 * subfolders of the comma-separated UnzipPointClouds roots whose path contains "-pc" and that have
 * no ~pause.txt. Each .repro file is renamed to a .zip name built from its own name, replacing any
 * file already there.
 */
using log4net;
using System;
using System.Configuration;
using System.Diagnostics;
using System.IO;
using System.Linq;
using Tasks.Base;
using Tools.Network;

namespace Unzipper.Tasks
{
	public class ProcessReproFiles : TaskBase
    {
        public ProcessReproFiles(Trigger trigger, FileInfo logFile)
            : base("Process the repro files", "Process the repro files.", trigger, logFile)
        {
            Log.Info("Delete delme files");
            Log.Debug($"Parameter 'trigger' is '{trigger}'");
        }

        public override void Execute()
        {
            Log.Info("Looking for delme files to delete");

            using (new Impersonator("serviceuser", "AZURE", "<password>", LogonType.LOGON32_LOGON_NEW_CREDENTIALS, LogonProvider.LOGON32_PROVIDER_WINNT50))
            {
                var rootFolders = ConfigurationManager.AppSettings["UnzipPointClouds"];

                var directories = rootFolders.Split(',').SelectMany(x => Directory.EnumerateDirectories(x)).Where(x => x.Contains("-pc")).ToList();
                foreach (var itemDir in directories)
                {
                    if (!File.Exists(itemDir + "\\~pause.txt"))
                    {
                        var files = Directory.EnumerateFiles(itemDir, "*.repro").Select(Path.GetFileName).ToList();
                        // The target name is the part before the first '~', minus its extension,
                        // plus ".zip": "scan.zip~a1.repro" gives "scan.zip", and "scan.repro" with
                        // no '~' also gives "scan.zip". The existing target is deleted first
                        // because File.Move throws when the destination exists.
                        foreach (var item in files)
                        {
                            Log.Info("Processing file " + itemDir + "\\" + item);
                            var sw = new Stopwatch();
                            sw.Start();

                            // first delete destination file
                            if (File.Exists(itemDir + "\\" + Path.GetFileNameWithoutExtension(item.Split('~').First()) + ".zip"))
                                File.Delete(itemDir + "\\" + Path.GetFileNameWithoutExtension(item.Split('~').First()) + ".zip");
                            // move the file to the destination with the zip extension
                            File.Move(itemDir + "\\" + item, itemDir + "\\" + Path.GetFileNameWithoutExtension(item.Split('~').First()) + ".zip");

                            sw.Stop();
                            Log.Info("Completed processing of file " + itemDir + "\\" + item + " in " + sw.Elapsed);

                        }
                    }

                }
            }

            Log.Info("Finished unzipping the pointclouds");
        }
    }
}
