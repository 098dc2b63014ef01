/*
 * Turns field-assignment inputs into jobs uploaded to a portal server. Execute first converts
 * shapefiles reached through .lnk shortcuts under the assign-jobs folder into per-user JFL files,
 * then feeds exported JFL files back into those shapefiles, then uploads each pending CSV (or, if
 * there is none, each JFL) and asks the portal to assign it to the user named by the file's
 * folder. getListOfAccessibleFiles feeds both shapefile steps with pipe-joined "target|user|asset
 * class" strings. Files that are assigned successfully move into a Processed subfolder, which
 * later scans skip.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading.Tasks;
using FileHandler;
using GarveTix.Models;
using Newtonsoft.Json;
using Tasks.Base;
using pelritoExternalData;
using pelrito;

namespace GarveTix.Tasks
{
    public class AssignJobsFromCSV : TaskBase
    {
        private readonly string integrationServer = ConfigurationManager.AppSettings["IntegrationServer"];
        private readonly string username = ConfigurationManager.AppSettings["Username"];
        private readonly string password = ConfigurationManager.AppSettings["Password"];
        private readonly string company = ConfigurationManager.AppSettings["Company"];
        private readonly string featClass = ConfigurationManager.AppSettings["FeatClass"];
        private readonly string intergrationDatabase = ConfigurationManager.AppSettings["IntergrationDatabase"];
        /// <summary>
        /// Root folder scanned recursively for shortcuts, CSV and JFL files; it is also the prefix
        /// of the per-user JFL paths, which are joined to it by plain concatenation, so the setting
        /// must end with a directory separator.
        /// </summary>
        private readonly string assignJobsFolder = ConfigurationManager.AppSettings["AssignJobsFolder"];

        public AssignJobsFromCSV(Trigger trigger, FileInfo logFile)
            : base("Assign Jobs From CSV", "Performs the processing of assigning jobs.", trigger, logFile)
        {
            this.Log.Info("Performs the processing of assigning jobs.");
            this.Log.Debug($"Parameter 'trigger' is '{trigger.ToString()}'");
        }

        /// <summary>
        /// Posts the file to the portal's SaveUploadedFile endpoint with WebClient.UploadFile,
        /// which blocks until the upload finishes; any exception is logged and returned as false,
        /// so Execute skips the assignment call for that file.
        /// </summary>
        private async Task<bool> UploadJobs(string file)
        {
            try
            {
                string url = ConfigurationManager.AppSettings["PortalServer"] + "/development-mvclocation/tracker/SaveUploadedFile";
                this.Log.Info("  Uploading:" + file);
                WebClient wc = new WebClient();
                wc.UploadFile(url, file);
                return true;
            }
            catch (Exception err)
            {
                this.Log.Info("  Upload Err:" + err.Message);
                return false;
            }
        }
        /// <summary>
        /// Appends the whole temporary JFL onto the per-user assignment JFL, creating it if absent,
        /// and deletes the temporary file only after the append returns, so a failed append leaves
        /// the temporary file in place.
        /// </summary>
        private void ConsumeJFLs(string sJFLToAssign, string sTempJFL)
        {
            string sFileContent = File.ReadAllText(sTempJFL);
            File.AppendAllText(sJFLToAssign, sFileContent);
            File.Delete(sTempJFL);
        }
        
        /// <summary>
        /// Reads the target path out of a Windows shell link (.lnk) by walking its binary layout
        /// directly.
        /// </summary>
        public static string GetLnkTargetPath(string filepath)
        {
            using (var fileStream = File.OpenRead(filepath))
            using (var reader = new BinaryReader(fileStream))
            {
                // Skips the header size and CLSID, so the next uint read is the LinkFlags field.
                reader.ReadBytes(0x14);
                var linkFlags = reader.ReadUInt32();

                // Flag bit 0x1 means a LinkTargetIDList follows the 0x4C-byte header; the
                // remaining 0x34 header bytes are skipped, then the list, whose byte length is its
                // leading ushort.
                if ((linkFlags & 0x1) == 0x1)
                {
                    reader.ReadBytes(0x34);
                    var shellLength = reader.ReadUInt16();
                    reader.ReadBytes(shellLength);
                }

                // The reader is now at the LinkInfo block: after its size, 0x0C bytes are skipped
                // and the next uint is read, which the code uses as the offset of the path from
                // the start of LinkInfo.
                var linkInfoSize = reader.ReadUInt32();
                reader.ReadBytes(0x0C);
                var linkInfoHeaderSize = reader.ReadUInt32();

                // 0x14 bytes of LinkInfo are already consumed, so skipping offset minus 0x14 lands
                // on the path; everything from there to the end of LinkInfo, minus two bytes, is
                // decoded as UTF-8. For example, size 0x60 and offset 0x2D skip 0x19 bytes and
                // read 0x31.
                reader.ReadBytes((int)linkInfoHeaderSize - 0x14);
                var length = linkInfoSize - linkInfoHeaderSize - 2;
                var bytes = reader.ReadBytes((int)(length));
                String path = Encoding.UTF8.GetString(bytes, 0, bytes.Length);
                return path;
            }
        }

        /// <summary>
        /// Resolves every .lnk at any depth below the folder and keeps targets with a .shp
        /// extension in any case. A shapefile is kept only when both it and its sibling .dbf can be
        /// opened; since fileisLocked reports any open failure as locked, a missing .dbf also
        /// excludes it.
        /// </summary>
        private List<string> getListOfAccessibleFiles(string assignJobsFolder)
        {
            string[] files = Directory.GetFiles(assignJobsFolder, "*.lnk", SearchOption.AllDirectories);
            List<string> lnks = new List<string>();
            foreach(string file in files)
            {
                string targetpath = GetLnkTargetPath(file);
                if (Path.GetExtension(targetpath).ToUpper() == ".SHP")
                {
                    if (fileisLocked(targetpath))
                    {
                        this.Log.Info("  SHP Sync file locked:" + Path.GetFileName(targetpath));
                    }
                    else if (fileisLocked(Path.ChangeExtension(targetpath,".dbf")))
                    {
                        this.Log.Info("  DBF Sync file locked:" + Path.GetFileName(targetpath));
                    }
                    else
                    {
                        string sFieldUser = Path.GetFileName(Path.GetDirectoryName(Path.GetDirectoryName(file)));
                        string sAssetClass = Path.GetFileName(Path.GetDirectoryName(file));
                        lnks.Add(targetpath + "|" + sFieldUser + "|" + sAssetClass);
                    }
                }

            }
            return lnks;
        }

        /// <summary>
        /// For each usable shapefile without a .mrk marker beside it, converts it to a .JFL next to
        /// the shapefile and merges that into assignFolder + user + "\" + asset class + ".JFL".
        /// </summary>
        private void ProcessAnySHPstoJFLs(string assignFolder)
        {
            List<string> filesInPlay = getListOfAccessibleFiles(assignJobsFolder);
            foreach (string assetFile in filesInPlay)
            {
                string[] assetInfo = assetFile.Split(new char[] { '|' });
                string targetFile = assetInfo[0];
                string sAssigneeName = assetInfo[1];
                string sAssetType = assetInfo[2];

                string sTempJFL = Path.ChangeExtension(targetFile, ".JFL");
                string sMarkerFile = Path.ChangeExtension(targetFile, ".mrk");// we are going to mark the file as we process it

                // A marker means the shapefile was already converted; it is skipped for as long as
                // the marker exists.
                if (File.Exists(sMarkerFile)) { }
                else
                {
                    DesktopExternalDataSource aExternalDataSource = new DesktopExternalDataSource();
                    aExternalDataSource.GenericConversion(targetFile, sTempJFL);
                    // The marker is written only when the conversion produced a file, and before
                    // the merge, so a shapefile whose conversion left no JFL is tried again on the
                    // next run.
                    if (File.Exists(sTempJFL))
                    {
                        File.WriteAllText(sMarkerFile, "Done!");
                        string sJFLToAssign = assignFolder + sAssigneeName + "\\" + sAssetType + ".JFL";
                        ConsumeJFLs(sJFLToAssign, sTempJFL);
                    }
                }
            }
        }
        /// <summary>
        /// Opens the file for reading while letting others write; any exception, including a
        /// missing file or denied access, counts as locked.
        /// </summary>
        private bool fileisLocked(string sFile)
        {
            FileStream fs;
            try
            {
                fs = new FileStream(sFile, FileMode.Open, FileAccess.Read, FileShare.Write);
                fs.Close();
                return false;
            }
            catch (IOException ex)
            {
                return true;
            }
            catch (Exception ex2)
            {
                return true;
            }
        }
        /// <summary>
        /// Does anything only when the top level of the JFLExportFolder setting holds at least one
        /// .jfl file; then, once per usable shapefile, hands the "*.jfl" pattern in that folder to
        /// GenericConversion with the shapefile as the target.
        /// </summary>
        private void UpdateAnySHPswithJFLauditUpdates(string assignFolder)
        {
            string sJFLExportFolder = ConfigurationManager.AppSettings["JFLExportFolder"];
            string[] jflFiles = System.IO.Directory.GetFiles(sJFLExportFolder, "*.jfl", System.IO.SearchOption.TopDirectoryOnly);

            if (jflFiles.Length == 0) return;

            List<string> filesInPlay = getListOfAccessibleFiles(assignJobsFolder);

            foreach (string assetFile in filesInPlay)
            {
                string[] assetInfo = assetFile.Split(new char[] { '|' });
                string targetFile = assetInfo[0];
                string sAssigneeName = assetInfo[1];
                string sAssetType = assetInfo[2];

                DesktopExternalDataSource aExternalDataSource = new DesktopExternalDataSource();
                aExternalDataSource.GenericConversion(Path.Combine(sJFLExportFolder, "*.jfl"), targetFile);
                this.Log.Info("  Sync updated applied");
            }
        }
        
        /// <summary>
        /// The shapefile steps run before the scan below, so JFLs merged in this run can be found
        /// by the same run's scan.
        /// </summary>
        public override async void Execute()
        {
            Log.Info("ASSIGNMENT - Checking for Task Assignment.");

            var stopWatch = new Stopwatch();
            stopWatch.Start();
            string sCompany = ConfigurationManager.AppSettings["Company"];
            try
            {
                // Six hex characters of a new GUID, from its second character on, shared by every
                // file in this run; they suffix task names and clashing archive names.
                string uniqueId = Guid.NewGuid().ToString().Substring(1, 6);

                System.IO.Directory.CreateDirectory(this.assignJobsFolder);
                
                ProcessAnySHPstoJFLs(this.assignJobsFolder);
                UpdateAnySHPswithJFLauditUpdates(this.assignJobsFolder);
                
                // Paths containing a separator followed by "processed", in any case, are skipped,
                // which excludes the archive folders. JFL files are considered only when no CSV is
                // pending, so CSVs take priority.
                var files = Directory.EnumerateFiles(this.assignJobsFolder, "*.csv", SearchOption.AllDirectories).Where(s => !s.ToLower().Contains(Path.DirectorySeparatorChar + "processed")).ToList();
                if (files.Count == 0)
                {
                    files = Directory.EnumerateFiles(this.assignJobsFolder, "*.JFL", SearchOption.AllDirectories).Where(s => !s.ToLower().Contains(Path.DirectorySeparatorChar + "processed")).ToList();
                }
                if (files.Count > 0)
                {
                    foreach (string file in files)
                    {
                        string fileName = Path.GetFileName(file);
                        string folder = Path.GetDirectoryName(file);
                        string fieldUser = Path.GetDirectoryName(file).Split(new char[] { Path.DirectorySeparatorChar }).Last();
                        // The upload is waited on synchronously, so the assignment request goes
                        // out only after the upload call has returned.
                        var task = UploadJobs(file);
                        task.Wait();
                        using (WebClient client = new WebClient())
                        {
                            // The task name is the file's base name plus the run id, and sfiles
                            // carries the uploaded file's name.
                            string requestContent = $"/Tracker/ixvetorSchedAssignTaskTordavel?msgId={Guid.NewGuid()}&sTaskType=Generic&sTaskName={Path.GetFileNameWithoutExtension(file) + "-" + uniqueId}&sFieldUser={fieldUser}&sQuery=tblasset&sFilter=LL%7CLat:Lng&sExtra=%20,,&sfiles={Path.GetFileName(file)},&sSpecifiedCompany={sCompany}";
                            string requestUrl = ConfigurationManager.AppSettings["PortalServer"] + "/development-mvclocation" + requestContent;
                            // After a failed upload the file stays in place and is picked up again
                            // on the next run.
                            if (task.Result)
                            {
                                this.Log.Info($"  Sending Assignment Instruction: {requestUrl}");
                                client.DownloadString(requestUrl);
                                System.IO.Directory.CreateDirectory(folder + "\\Processed\\");
                                string archivedFile = folder + "\\Processed\\" + fileName;
                                // If a file of that name is already archived, the new one gets its
                                // base name plus the run id instead, so the earlier archive is not
                                // overwritten.
                                if (File.Exists(archivedFile)) archivedFile = folder + "\\Processed\\" + Path.GetFileNameWithoutExtension(file)+ "-" + uniqueId + ".csv";
                                File.Move(file, archivedFile);
                                this.Log.Info("  Assignment file uploaded successfully.");
                            }
                            else
                            {
                                this.Log.Info("  Assignment CSV file upload failed.");
                            }
                            
                        }
                    }
                }
            }
            catch (Exception ee)
            {
                // Any exception stops the remaining files of this run; it is logged, and the
                // finally block still reports the elapsed time.
                Log.Error("Error " + ee?.ToString());
            }
            finally
            {
                stopWatch.Stop();
                this.Log.Info("  Assignment Checks Complete" + stopWatch.Elapsed);
            }

            Log.Info("ASSIGNMENT - Finished.");
        }
    }
}
