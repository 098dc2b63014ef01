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
    /// <summary>
    /// Renames *.lep files in point cloud folders by inserting a hyphen before their last 28
    /// characters.
    /// </summary>
    public class FixFileNames : TaskBase
    {
        public FixFileNames(Trigger trigger, FileInfo logFile)
            : base("fix files", "fix files", trigger, logFile)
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

                // The match is case sensitive, so only folder paths containing "-PC" in upper case
                // are renamed here, unlike the other tasks which look for "-pc".
                var directories = rootFolders.Split(',').SelectMany(x => Directory.EnumerateDirectories(x)).Where(x => x.Contains("-PC")).ToList();
                foreach (var itemDir in directories)
                {
                    // A ~pause.txt file in a folder makes every task skip that folder for this
                    // run.
                    if (!File.Exists(itemDir + "\\~pause.txt"))
                    {
                        // The file list is taken in full before renaming, so renamed files are not
                        // picked up again while the folder is being walked.
                        var files = Directory.EnumerateFiles(itemDir, "*.lep").Select(Path.GetFileName).ToList();
                        foreach (var item in files)
                        {
                            Log.Info("Processing file " + itemDir + "\\" + item);
                            var sw = new Stopwatch();
                            sw.Start();

                            // Splits the name 28 characters from the end; names of 28 characters
                            // or fewer throw here. Example: a 40 character name gives head as the
                            // first 12 characters and tail as the last 28.
                            var head = item.Substring(0, item.Length - 28);
                            var tail = item.Substring(head.Length);
                            // A name that already has the hyphen there (renamed by an earlier run)
                            // is left as it is. File.Move throws if the hyphenated name already
                            // exists, which stops the whole run.
                            if (!head.EndsWith("-"))
                            {
                                File.Move(itemDir + "\\" + item, itemDir + "\\" + head + "-" + tail);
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
