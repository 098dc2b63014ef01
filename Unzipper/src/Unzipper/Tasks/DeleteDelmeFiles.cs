/*
 * Deletes old *.delme files from the point cloud folders while running under the network
 * credentials set up by Impersonator. The comma-separated UnzipPointClouds setting lists root
 * folders. Each immediate subfolder whose path contains "-pc" and that has no ~pause.txt is
 * scanned, and every *.delme file created more than one month before the run is deleted, with the
 * time spent on each file logged.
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
    public class DeleteDelmeFiles : TaskBase
    {
        public DeleteDelmeFiles(Trigger trigger, FileInfo logFile)
            : base("Delete delme files", "Deletes the delme files.", trigger, logFile)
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

                // Contains is case-sensitive and is tested on the full path, so "-pc" anywhere in
                // a root path selects all of that root's subfolders; a missing root folder throws
                // and ends the run.
                var directories = rootFolders.Split(',').SelectMany(x => Directory.EnumerateDirectories(x)).Where(x => x.Contains("-pc")).ToList();
                foreach (var itemDir in directories)
                {
                    if (!File.Exists(itemDir + "\\~pause.txt"))
                    {
                        var files = Directory.EnumerateFiles(itemDir, "*.delme").Select(Path.GetFileName).ToList();
                        foreach (var item in files)
                        {
                            Log.Info("Processing file " + itemDir + "\\" + item);
                            var sw = new Stopwatch();
                            sw.Start();

                            var creationTime = File.GetCreationTime(itemDir + "\\" + item);
                            // Both times are local; a file created 40 days ago is deleted, while
                            // one created 20 days ago stays until a later run.
                            if (creationTime < DateTime.Now.AddMonths(-1))
                            {
                                Log.Info("Deleting delme file " + itemDir + "\\" + item);
                                File.Delete(itemDir + "\\" + item);
                            }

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
