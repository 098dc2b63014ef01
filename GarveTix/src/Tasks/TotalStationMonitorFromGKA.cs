/*
 * Parses the .gka text files waiting in GKDFolder and writes one .jfl file per input file, with
 * averaged positions for each station. Execute lists the files, stops if a ~pause.txt file is
 * present, and reads each file line by line. Lines of 15 fields fill a single GKAHeader, and lines
 * of 32 fields become GKAReading objects in its Readings list. CreateHeader then writes the file's
 * first record and CreateAsset one record per distinct station name, built from that station's
 * readings with Face equal to 1. Each file has its own try, so a bad file is logged and the rest
 * still run. Unlike the query-based monitor, nothing is uploaded here.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using DAL;
using Tasks.Base;
using GarveTix.Models;

namespace GarveTix.Tasks
{
    public class TotalStationMonitorFromGKA : TaskBase
    {
        private readonly string integrationServer = ConfigurationManager.AppSettings["IntegrationServer"];
        private readonly string intergrationDatabase = ConfigurationManager.AppSettings["IntergrationDatabase"];

        public TotalStationMonitorFromGKA(Trigger trigger, FileInfo logFile)
            : base("TotalStation Monitoring From GKA files", "Performs TotalStation monitoring from GKA files.", trigger, logFile)
        {
            this.Log.Info("Performs the TotalStation monitoring.");
            this.Log.Debug(string.Format("Parameter 'trigger' is '{0}'", trigger.ToString()));
        }

        public override void Execute()
        {
            this.Log.Info("Started TotalStation monitoring");

            Stopwatch taskExecutionTime = new Stopwatch();
            taskExecutionTime.Start();

            try
            {
                // Paths are built as gkdFileLocation + file, so this setting must end with a
                // directory separator.
                string gkdFileLocation = ConfigurationManager.AppSettings["GKDFolder"];

                Directory.CreateDirectory(gkdFileLocation);

                // With ~pause.txt in the folder the run does nothing beyond creating the folder.
                if (!System.IO.File.Exists(gkdFileLocation + "~pause.txt"))
                {
                    string[] extensions = {".gka"};

                    // The extension match ignores case, so ".GKA" files are included, and only
                    // bare names are kept. The list is taken once, so files that arrive mid-run
                    // wait for the next run.
                    var files = Directory.EnumerateFiles(gkdFileLocation)
                        .Where(x => extensions.Any(ext => ext.ToLower() == Path.GetExtension(x).ToLower()))
                        .Select(Path.GetFileName)
                        .ToList();

                    Log.Info("Files in queue: " + files.Count);

                    foreach (string file in files)
                    {
                        try
                        {

                            // A new header per file keeps readings from one file out of another's
                            // output.
                            GKAHeader gkaHeader = new GKAHeader();

                            // Creating ~pause.txt during a run stops here; break ends the loop
                            // over all files, and files already converted keep their .jfl output.
                            if (System.IO.File.Exists(gkdFileLocation + "~pause.txt"))
                            {
                                break;
                            }

                            foreach (string line in File.ReadLines(gkdFileLocation + file))
                            {

                                // Lines holding either marker, in any case, are dropped before
                                // splitting.
                                if (line.ToLower().Contains("#gnv11") || line.ToLower().Contains("#end11"))
                                {
                                    continue;
                                }

                                string[] row = line.Split(',');

                                // Lines are told apart only by field count: 15 fill the header and
                                // 32 make a reading. Any other count is ignored without a log
                                // entry; a blank line splits into one field. A later 15-field line
                                // overwrites an earlier one, so the last header line in the file
                                // wins.
                                if (row.Count() == 15)
                                {
                                    // The fields are read with dot decimals whatever the culture. A
                                    // field that does not parse throws, which aborts this file only.
                                    gkaHeader.StationId = int.Parse(row[0], CultureInfo.InvariantCulture);
                                    gkaHeader.StationName = row[1];
                                    gkaHeader.GPSWeeks = double.Parse(row[2], CultureInfo.InvariantCulture);
                                    gkaHeader.GPSDays = double.Parse(row[3], CultureInfo.InvariantCulture);
                                    gkaHeader.GPSSeconds = double.Parse(row[4], CultureInfo.InvariantCulture);
                                    gkaHeader.Unknown5 = decimal.Parse(row[5], CultureInfo.InvariantCulture);
                                    gkaHeader.Face = int.Parse(row[6], CultureInfo.InvariantCulture);
                                    gkaHeader.SD = decimal.Parse(row[7], CultureInfo.InvariantCulture);
                                    gkaHeader.DSD = decimal.Parse(row[8], CultureInfo.InvariantCulture);
                                    gkaHeader.Unknown9 = decimal.Parse(row[9], CultureInfo.InvariantCulture);
                                    gkaHeader.HA = decimal.Parse(row[10], CultureInfo.InvariantCulture);
                                    gkaHeader.DHA = decimal.Parse(row[11], CultureInfo.InvariantCulture);
                                    gkaHeader.VA = decimal.Parse(row[12], CultureInfo.InvariantCulture);
                                    gkaHeader.DVA = decimal.Parse(row[13], CultureInfo.InvariantCulture);
                                    gkaHeader.Unknown14 = decimal.Parse(row[14], CultureInfo.InvariantCulture);
                                }
                                else if (row.Count() == 32)
                                {

                                    // Fields 1, 27, 29 and 30 are kept as text and the rest parsed
                                    // as numbers; one bad field throws for the whole file.
                                    GKAReading reading = new GKAReading();

                                    reading.StationId = int.Parse(row[0], CultureInfo.InvariantCulture);
                                    reading.StationName = row[1];
                                    reading.GPSWeeks = double.Parse(row[2], CultureInfo.InvariantCulture);
                                    reading.GPSDays = double.Parse(row[3], CultureInfo.InvariantCulture);
                                    reading.GPSSeconds = double.Parse(row[4], CultureInfo.InvariantCulture);
                                    reading.Unknown5 = decimal.Parse(row[5], CultureInfo.InvariantCulture);
                                    reading.Face = int.Parse(row[6], CultureInfo.InvariantCulture);
                                    reading.SD = decimal.Parse(row[7], CultureInfo.InvariantCulture);
                                    reading.DSD = decimal.Parse(row[8], CultureInfo.InvariantCulture);
                                    reading.Unknown9 = decimal.Parse(row[9], CultureInfo.InvariantCulture);
                                    reading.HA = decimal.Parse(row[10], CultureInfo.InvariantCulture);
                                    reading.DHA = decimal.Parse(row[11], CultureInfo.InvariantCulture);
                                    reading.VA = decimal.Parse(row[12], CultureInfo.InvariantCulture);
                                    reading.DVA = decimal.Parse(row[13], CultureInfo.InvariantCulture);
                                    reading.Unknown14 = decimal.Parse(row[14], CultureInfo.InvariantCulture);
                                    reading.Unknown15 = decimal.Parse(row[15], CultureInfo.InvariantCulture);
                                    reading.Unknown16 = decimal.Parse(row[16], CultureInfo.InvariantCulture);
                                    reading.Unknown17 = decimal.Parse(row[17], CultureInfo.InvariantCulture);
                                    reading.Unknown18 = decimal.Parse(row[18], CultureInfo.InvariantCulture);
                                    reading.X = decimal.Parse(row[19], CultureInfo.InvariantCulture);
                                    reading.Y = decimal.Parse(row[20], CultureInfo.InvariantCulture);
                                    reading.Z = decimal.Parse(row[21], CultureInfo.InvariantCulture);
                                    reading.DE = decimal.Parse(row[22], CultureInfo.InvariantCulture);
                                    reading.DN = decimal.Parse(row[23], CultureInfo.InvariantCulture);
                                    reading.Unknown24 = decimal.Parse(row[24], CultureInfo.InvariantCulture);
                                    reading.Unknown25 = decimal.Parse(row[25], CultureInfo.InvariantCulture);
                                    reading.Unknown26 = decimal.Parse(row[26], CultureInfo.InvariantCulture);
                                    reading.Unknown27 = row[27];
                                    reading.Unknown28 = decimal.Parse(row[28], CultureInfo.InvariantCulture);
                                    reading.Unknown29 = row[29];
                                    reading.Unknown30 = row[30];
                                    reading.Unknown31 = decimal.Parse(row[31], CultureInfo.InvariantCulture);

                                    gkaHeader.Readings.Add(reading);
                                }

                            }

                            //Fetching the company of the geoevent server
                            string company = ConfigurationManager.AppSettings["Company"];

                            Log.Info("Creating jfl in memory");

                            //Creating the header of the json
                            Log.Info("Creating jfl header");
                            // The header is built even when no readings were found, so such a file
                            // still yields a .jfl holding only the header record.
                            string mem_table = CreateHeader(company);
                            Log.Info("Finished creating jfl header");

                            //Creating the assets of the json
                            Log.Info("Creating jfl assets");
                            // Distinct keeps the order in which station names first appear, so
                            // records follow file order.
                            List<string> stationNames = gkaHeader.Readings.Select(x => x.StationName).Distinct().ToList();

                            foreach (string station in stationNames)
                            {
                                // A station with no Face 1 reading adds an empty string and so no
                                // record.
                                mem_table += CreateAsset(gkaHeader, station);
                            }
                            Log.Info("Finished creating jfl assets");

                            Log.Info("Finished creating jfl in memory");

                            //Writing the jfl to a file
                            Log.Info("Creating jfl file");
                            string exportFolder = ConfigurationManager.AppSettings["JFLExportFolder"];

                            // Six characters of a new GUID keep apart files written in the same
                            // millisecond.
                            string guid = Guid.NewGuid().ToString().Substring(1, 6);
                            string fileName = "TotalStation Monitor - " + DateTime.Now.ToString("ddMMyyyyHHmmssfff") + "-" + guid + ".jfl";

                            Directory.CreateDirectory(exportFolder);
                            // WriteAllText creates or overwrites the output; the source .gka file
                            // is not touched here.
                            File.WriteAllText(exportFolder + fileName, mem_table);

                        }
                        catch (Exception ex)
                        {
                            // A file that does not read stays where it is, and the files after it go on.
                            Log.Error("Error in " + file + " " + ex);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Any .jfl files already written stay on disk.
                Log.Error("Error " + ex);
            }
            finally
            {
                taskExecutionTime.Stop();

                this.Log.Info("Completed the process in " + taskExecutionTime.Elapsed);

            }

            this.Log.Info("Finished TotalStation monitoring");
        }


        /*
         * The code below is used to create the jfl structure
         */

        private string CreateHeader(string company)
        {
            try
            {
                // Unlike the other monitor's header, DateCreated and TimeCreated both carry the
                // full date and time, taken from two separate reads of the clock.
                string elem = "{" + string.Format("Company:\"{0}\", Name:\"TotalStationReading\",User:\"TotalStationReader\",DateCreated:\"{1}\",TimeCreated:\"{2}\"", company, DateTime.Now.ToString("dd/MMM/yyyy HH:mm:ss"), DateTime.Now.ToString("dd/MMM/yyyy HH:mm:ss")) + "},\r\n";

                return elem;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }


        private string CreateAsset(GKAHeader gkaHeader, string stationName)
        {
            try
            {
                // Only readings of this station with Face 1 feed the record; & evaluates both
                // sides but gives the same result as && here.
                List<GKAReading> filteredReadings = gkaHeader.Readings.Where(x => x.StationName == stationName & x.Face == 1).ToList();

                if (filteredReadings.Count > 0)
                {
                    // X, Y, Z, DN and DE are plain means in decimal arithmetic: two readings with
                    // X 100.0 and 100.4 give 100.2.
                    decimal averageX = filteredReadings.Average(x => x.X);
                    decimal averageY = filteredReadings.Average(x => x.Y);
                    decimal averageZ = filteredReadings.Average(x => x.Z);
                    decimal dn = filteredReadings.Average(x => x.DN);
                    decimal de = filteredReadings.Average(x => x.DE);

                    // First and last follow file order, so MinLogTime comes from the first
                    // matching reading's EdittedDate, and MaxLogTime, kcapdate and _EDITTED from
                    // the last; they are picked by position, not by comparing times.
                    GKAReading firstReading = filteredReadings.FirstOrDefault();
                    GKAReading lastReading = filteredReadings.LastOrDefault();
                    // Writes the station name to the console. In the record built next, _FOID
                    // joins the header line's station name, the last reading's id and name, and
                    // today's date. _GEOM lists X, Y, Z in that order, and Face is always 1
                    // because of the filter. InvariantCulture gives the numbers dot decimals,
                    // while the dates are pre-formatted with the current culture's month names.
                    Console.WriteLine(lastReading.StationName);

                    // Write the foid.
                    string elem = "{" + string.Format(CultureInfo.InvariantCulture, "_CLASS:\"TotalStationReading\",_FOID:\"{0}\", _STYLE:\"Green,4,0\", _GEOM:\"POINT({10} {11} {12})\",kcapdate:\"{1}\", _EDITTED: \"{2}\", StationID:\"{3}\", m_SiteName:\"{4}\", m_StationId:\"{5}\", m_StationName:\"{6}\", Face:\"{7}\", DE:\"{8}\", DN:\"{9}\", X:\"{10}\", Y:\"{11}\", Z:\"{12}\", MinLogTime:\"{13}\", MaxLogTime:\"{14}\"", string.Format("{0}-{1}-{2}-{3}", gkaHeader.StationName, lastReading.StationId, lastReading.StationName, DateTime.Now.ToString("yyyyMMdd")), lastReading.EdittedDate.ToString("dd/MMM/yyyy HH:mm:ss"), lastReading.EdittedDate.ToString("dd/MMM/yyyy HH:mm:ss"), lastReading.StationId, gkaHeader.StationName, lastReading.StationId, lastReading.StationName, lastReading.Face, de, dn, averageX, averageY, averageZ, firstReading.EdittedDate.ToString("dd/MMM/yyyy HH:mm:ss"), lastReading.EdittedDate.ToString("dd/MMM/yyyy HH:mm:ss")) + "},\r\n";

                    return elem;
                }
                else
                {
                    // Returning "" rather than null lets Execute concatenate every result without
                    // a check.
                    return "";
                }
            }
            catch (Exception ex)
            {
                // The error goes on to Execute's per-file catch, which logs it and moves to the
                // next file.
                throw ex;
            }
        }
    }
}
