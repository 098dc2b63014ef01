using System;
using System.Collections.Generic;
using System.Configuration;
using System.Data.SqlClient;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Text;
using System.Threading;
using System.Xml.Linq;
using DAL;
using GarveTix.Models;
using GarveTix.Tasks;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Tasks.Base;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace GarveTix.Tests
{
    /// <summary>Runs a task in a domain of its own, under this configuration with one setting changed.</summary>
    public class Deployment : MarshalByRefObject
    {
        /// <summary>
        /// Builds the task inside whichever domain this proxy lives in, so it reads that domain's
        /// configuration file, and executes it once.
        /// </summary>
        public void Run(Type task)
        {
            ((TaskBase)Activator.CreateInstance(task, Trigger.WhenServiceStarts(), new FileInfo("/var/tmp/backend-tests/garvetix/logs/" + task.Name + ".log"))).Execute();
        }

        /// <summary>
        /// Copies the current configuration, sets one appSettings value, and runs the task in a
        /// fresh domain that reads the copy.
        /// </summary>
        internal static void In(Type task, string key, string value)
        {
            // Each task type gets its own configuration file, so two calls for the same type
            // overwrite the same copy.
            string config = "/var/tmp/backend-tests/garvetix/" + task.Name + ".config";
            var xml = XDocument.Load(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile);
            // Single throws unless exactly one add element carries the key, so the setting must
            // already exist once in the configuration.
            xml.Descendants("add").Single(e => (string)e.Attribute("key") == key).SetAttributeValue("value", value);
            xml.Save(config);
            // The new domain shares the test's base directory, so it loads the same assemblies and
            // differs only in its configuration file.
            var domain = AppDomain.CreateDomain(task.Name, null, new AppDomainSetup { ApplicationBase = AppDomain.CurrentDomain.BaseDirectory, ConfigurationFile = config });
            try
            {
                ((Deployment)domain.CreateInstanceAndUnwrap(typeof(Deployment).Assembly.FullName, typeof(Deployment).FullName)).Run(task);
            }
            finally
            {
                // Unloading runs even when the task throws, so each domain goes away together with
                // its loggers.
                AppDomain.Unload(domain);
            }
        }
    }

    /// <summary>
    /// Each task as the service runs it, with this assembly's App.config, against the portal
    /// stand-in on 127.0.0.1:8103 (.ci/servers.d/50-portal.sh) and the SQL Server stand-in.
    /// </summary>
    public class GarveTixTaskTests
    {
        /// <summary>
        /// Root folder of the files that the portal server keeps; tests read uploaded copies from
        /// it and seed files that downloads fetch.
        /// </summary>
        internal const string PortalStore = "/var/tmp/backend/portal/store/";
        private static readonly HttpClient Http = new HttpClient();
        /// <summary>
        /// Holds one built task per type for the whole process; later Run calls reuse the same
        /// instance.
        /// </summary>
        private static readonly Dictionary<Type, TaskBase> Tasks = new Dictionary<Type, TaskBase>();
        /// <summary>
        /// Read once per process; every feature, request and expected path uses this company.
        /// </summary>
        private static readonly string Company = ConfigurationManager.AppSettings["Company"];
        /// <summary>
        /// Last value that Now returned; it is shared by all tests, which run one at a time because
        /// parallel runs are turned off for the assembly.
        /// </summary>
        private static DateTime _lastTime;

        /// <summary>A task's logger can be made once a process, so each task is built once.</summary>
        internal static T Run<T>() where T : TaskBase
        {
            // A type seen before skips construction and only executes again, so any state the task
            // keeps carries over from run to run.
            if (!Tasks.TryGetValue(typeof(T), out TaskBase task))
                Tasks[typeof(T)] = task = (T)Activator.CreateInstance(typeof(T), Trigger.WhenServiceStarts(), new FileInfo("/var/tmp/backend-tests/garvetix/logs/" + typeof(T).Name + ".log"));
            task.Execute();
            return (T)task;
        }

        /// <summary>
        /// Deletes the configured folder and its contents. With a watermark, it recreates the
        /// folder and writes the watermark file holding the current time. Without one, the folder
        /// stays absent. The returned path is the raw setting, and callers append file names to it,
        /// so the setting must end with a separator.
        /// </summary>
        internal static string Empty(string setting, string watermark = null)
        {
            string folder = ConfigurationManager.AppSettings[setting];
            if (Directory.Exists(folder))
            {
                // Recursive delete, so files left by earlier tests or runs are removed.
                Directory.Delete(folder, true);
            }
            // A watermark of now leaves out the features that earlier runs gave the stand-in.
            if (watermark != null)
            {
                Directory.CreateDirectory(folder);
            }
            if (watermark != null)
            {
                // Seven fractional digits keep the watermark as precise as the modified times that
                // Give writes.
                File.WriteAllText(folder + watermark, Now().ToString("dd/MMM/yyyy HH:mm:ss.fffffff"));
            }
            return folder;
        }

        /// <summary>Now, or a tick past the last time given if that is not yet past: features and watermarks keep the order they are given in.</summary>
        private static DateTime Now()
        {
            DateTime now = DateTime.Now;
            // If two calls fall within the same clock tick, the second one returns the first value
            // plus one tick, so the result always increases strictly.
            _lastTime = now > _lastTime ? now : _lastTime.AddTicks(1);
            return _lastTime;
        }

        /// <summary>Gives the portal stand-in one new feature of the configured company and class, modified now (json null: no attributes).</summary>
        internal static JObject Give(object json, string foid = null)
        {
            // Every feature shares the company, class, point and job name. Only foid, modified and
            // the attribute object differ between features.
            var feature = new JObject
            {
                ["company"] = Company, ["featclass"] = ConfigurationManager.AppSettings["FeatClass"], ["foid"] = foid ?? Guid.NewGuid().ToString("N"),
                ["geom"] = "POINT(-1.5 53.8)", ["jobname"] = "Job1",
                ["modified"] = Now().ToString("yyyy-MM-ddTHH:mm:ss.fffffff"), ["json"] = json == null ? JValue.CreateNull() : (JToken)JObject.FromObject(json)
            };
            // Blocks on the post, and EnsureSuccessStatusCode throws on any non-success status, so
            // a feature the server refused fails the test at this point.
            Http.PostAsync("http://127.0.0.1:8103/features", new StringContent(feature.ToString(), Encoding.UTF8, "application/json")).Result.EnsureSuccessStatusCode();
            // Returns the posted object, so tests can compare its foid and modified values with
            // what a task wrote.
            return feature;
        }

        /// <summary>Runs the SQL, its values given as @p0, @p1, ... on the integration database.</summary>
        internal static SqlConnection Sql(string sql, params object[] values)
        {
            // The connection opens before any statement runs. The caller owns it and must dispose
            // it, either with using or by calling Dispose right away.
            var connection = new SqlConnection(ConfigurationManager.AppSettings["IntergrationDatabase"]);
            connection.Open();
            // A null statement only opens the connection, for callers that then run their own
            // commands.
            if (sql != null)
            {
                var command = new SqlCommand(sql, connection);
                for (int i = 0; i < values.Length; i++)
                {
                    // Values bind by position: the first value becomes @p0, the second @p1, and so
                    // on.
                    command.Parameters.AddWithValue("@p" + i, values[i]);
                }
                command.ExecuteNonQuery();
            }
            return connection;
        }

        private static DownloadRequest Queue(string source)
        {
            string queue = ConfigurationManager.AppSettings["DownloaderQueue"];
            Directory.CreateDirectory(queue);
            // The request is always written as r.drf, so a second call replaces the first request.
            File.WriteAllText(queue + "r.drf", JsonConvert.SerializeObject(new DownloadRequest { Company = Company, Source = source, Destination = "/" }));
            // Reads the file back so the result is the request exactly as the task will find it on
            // disk.
            return JsonConvert.DeserializeObject<DownloadRequest>(File.ReadAllText(queue + "r.drf"));
        }

        [Fact]
        public void DownloaderFetchesTheFileAndCompletesTheRequest()
        {
            // The queue and download folders are removed with no watermark; the task or the test
            // creates them again.
            string queue = Empty("DownloaderQueue"), files = Empty("DownloaderLocation");
            Directory.CreateDirectory(PortalStore + Company);
            File.WriteAllText(PortalStore + Company + "/photo1.jpg", "jpeg bytes");
            // The source points at the file seeded above, which the portal server serves under
            // /store/.
            Queue("http://127.0.0.1:8103/store/" + Company + "/photo1.jpg");

            Run<Downloader>();

            Assert.Equal("jpeg bytes", File.ReadAllText(files + "/photo1.jpg"));
            // A completed request moves into the Completed subfolder and leaves the queue root.
            Assert.True(File.Exists(queue + "Completed/r.drf"));
            Assert.False(File.Exists(queue + "r.drf"));
        }

        [Fact]
        public void DownloaderRetriesABadRequestTenTimesThenMovesItToFailed()
        {
            string queue = Empty("DownloaderQueue");
            Queue("http://127.0.0.1:8103/store/" + Company + "/missing.jpg");

            // Nine runs against a file that does not exist; each failure leaves the request in the
            // queue.
            for (int run = 1; run < 10; run++)
            {
                Run<Downloader>();
            }
            var request = JsonConvert.DeserializeObject<DownloadRequest>(File.ReadAllText(queue + "r.drf"));
            // After nine runs the request records nine attempts, and its last error holds the 404
            // status.
            Assert.Equal(9, request.DownloadAttempts);
            Assert.Contains("404", request.LastError);

            // The tenth failing run moves the request out of the queue root.
            Run<Downloader>();
            Assert.False(File.Exists(queue + "r.drf"));
            // The request in the Failed folder shows zero attempts.
            Assert.Equal(0, JsonConvert.DeserializeObject<DownloadRequest>(File.ReadAllText(queue + "Failed/r.drf")).DownloadAttempts);
        }

        [Fact]
        public void DownloaderLeavesAFileWithoutAReadableRequestAsItIs()
        {
            // The text ends without its closing brace, so it does not parse as a request.
            string queue = Empty("DownloaderQueue"), text = "{\"Company\":\"" + Company + "\",\"Source\":\"http://127.0.0.1:8103/store/x.jpg\"";
            Directory.CreateDirectory(queue);
            File.WriteAllText(queue + "r.drf", text);

            Run<Downloader>();

            // The task neither moves nor rewrites a file it cannot read.
            Assert.Equal(text, File.ReadAllText(queue + "r.drf"));
        }

        [Fact]
        public void ProcessNewDataIntoJsonWritesEachNewFeatureAndMovesTheWatermark()
        {
            // Seeds the watermark with the current time, so only features given after this line
            // are newer.
            string folder = Empty("JSONExportFolder", "FileLastImported.txt");
            var feature = Give(new { Height = "12" });

            Run<ProcessNewDataIntoJson>();

            // Exactly one json file is expected, which means the watermark kept out features from
            // earlier runs.
            var written = JObject.Parse(File.ReadAllText(Directory.GetFiles(folder, "*.json").Single()));
            Assert.Equal(feature["foid"], written["foid"]);
            Assert.Equal("12", written["json"]["Height"]);
            // The watermark advances to the modified time of the newest feature written.
            Assert.Equal(DateTime.Parse(feature["modified"].ToString()), DateTime.Parse(File.ReadAllText(folder + "FileLastImported.txt")));
        }

        [Fact]
        public void TheNextRunFetchesOnlyWhatChangedAfterTheWatermark()
        {
            string folder = Empty("JSONExportFolder", "FileLastImported.txt");
            Give(new { Height = "12" });
            Run<ProcessNewDataIntoJson>();
            // Paths already written, which the Except below subtracts.
            var before = Directory.GetFiles(folder, "*.json");

            // The feature at the watermark is not fetched again, and a run with nothing new keeps the watermark.
            var second = Give(new { Height = "14" });
            // The first of these runs picks up only the second feature. The run after it finds
            // nothing newer and writes nothing.
            Run<ProcessNewDataIntoJson>();
            Run<ProcessNewDataIntoJson>();

            var added = Directory.GetFiles(folder, "*.json").Except(before).Select(f => JObject.Parse(File.ReadAllText(f))["foid"].ToString());
            Assert.Equal(new[] { second["foid"].ToString() }, added);
            // The watermark still holds the second feature's time after the empty run, so an empty
            // run leaves it unchanged.
            Assert.Equal(DateTime.Parse(second["modified"].ToString()), DateTime.Parse(File.ReadAllText(folder + "FileLastImported.txt")));
        }

        [Fact]
        public void AccentedTextReachesTheJsonJflAndDatabaseExportsUnchanged()
        {
            // Each exporter keeps its own folder and watermark, so all three pick up the same
            // feature.
            string json = Empty("JSONExportFolder", "FileLastImported.txt"), jfl = Empty("JFLExportFolder", "JFLLastImported.txt");
            Empty("ExportFolder", "DatabaseLastImported.txt");
            // Dropping both tables makes the database task create them again from this feature's
            // columns.
            Sql("DROP TABLE IF EXISTS dbo.GarveTixPole; DROP TABLE IF EXISTS dbo.GarveTixPole_LastUpdated").Dispose();
            Give(new { Street = "Église Noël" });

            Run<ProcessNewDataIntoJson>();
            Run<ProcessNewDataIntoJFL>();
            Run<ProcessNewDataIntoDatabase>();

            Assert.Equal("Église Noël", (string)JObject.Parse(File.ReadAllText(Directory.GetFiles(json, "*.json").Single()))["json"]["Street"]);
            Assert.Contains("Street:\"Église Noël\"", File.ReadAllText(Directory.GetFiles(jfl, "*.jfl").Single()));
            // Opens a connection with no statement, only to run the query below.
            using (var connection = Sql(null))
            {
                Assert.Equal("Église Noël", new SqlCommand("SELECT street FROM dbo.GarveTixPole", connection).ExecuteScalar());
            }
        }

        [Fact]
        public void ProcessNewDataWritesEachItemIntoAFileOfItsOwn()
        {
            string folder = Empty("JSONExportFolder", "FileLastImported.txt");
            var first = Give(new { Height = "12" });
            var second = Give(new { Street = "Église Noël" });

            // Its task name is ProcessNewDataIntoJson's, so it runs in a domain of its own.
            Deployment.In(typeof(ProcessNewData), "Company", Company);

            // Features from earlier runs are cleared by the watermark, so only the two given above
            // should appear.
            var written = Directory.GetFiles(folder, "*.json").Select(f => JObject.Parse(File.ReadAllText(f))).ToList();
            Assert.Equal(new[] { first, second }.Select(f => (string)f["foid"]).OrderBy(f => f), written.Select(o => (string)o["foid"]).OrderBy(f => f));
            // In these files the attribute appears as a top-level street field, not nested under
            // json.
            Assert.Equal("Église Noël", (string)written.Single(o => (string)o["foid"] == (string)second["foid"])["street"]);
        }

        [Fact]
        public void ProcessNewDataIntoCSVGivesEachFeatureItsHeadersQuotedValuesAndEveryImageRequest()
        {
            // The CSV folder gets a watermark; the download queue is emptied and created again
            // below so that only this run's requests are counted.
            string folder = Empty("CSVExportFolder", "CSVLastImported.txt"), queue = Empty("DownloaderQueue");
            Directory.CreateDirectory(queue);
            Give(new { Height = "12" });
            var feature = Give(new { Note = "Église, north", P1 = "a.jpg", P2 = "b.jpg", P3 = "c.jpg", P4 = "d.jpg" });

            Run<ProcessNewDataIntoCSV>();

            // The task may write one file per feature, so the test picks the file whose data line
            // holds this feature's foid.
            var lines = Directory.GetFiles(folder, "*.csv").Select(File.ReadAllLines).Single(l => l[1].Contains((string)feature["foid"]));
            // The header lists the fixed feature fields first, then this feature's own attribute
            // names in the order they were given.
            Assert.Equal("company,featclass,foid,geom,jobname,modified,Note,P1,P2,P3,P4", lines[0]);
            // The value that contains a comma is quoted; the image names without commas are not.
            Assert.EndsWith(",\"Église, north\",a.jpg,b.jpg,c.jpg,d.jpg", lines[1]);
            // One download request is queued for each of P1 to P4; the first feature has no image,
            // so it adds none.
            Assert.Equal(4, Directory.GetFiles(queue, "*.drf").Length);
        }

        [Fact]
        public void ProcessNewDataIntoCSVWritesTheFeatureAndQueuesItsImages()
        {
            string folder = Empty("CSVExportFolder", "CSVLastImported.txt"), queue = Empty("DownloaderQueue");
            Directory.CreateDirectory(queue);
            var feature = Give(new { Height = "12", Photo = "pole1.jpg" });

            Run<ProcessNewDataIntoCSV>();

            var lines = Directory.GetFiles(folder, "*.csv").Select(File.ReadAllLines).Single(l => l[1].Contains(feature["foid"].ToString()));
            Assert.Equal("company,featclass,foid,geom,jobname,modified,Height,Photo", lines[0]);
            // The expectation formats the modified time with DateTime.ToString in the current
            // culture, so the task must format it the same way.
            Assert.EndsWith(",Job1," + DateTime.Parse(feature["modified"].ToString()) + ",12,pole1.jpg", lines[1]);
            var requests = Directory.GetFiles(queue, "*.drf").Select(f => JsonConvert.DeserializeObject<DownloadRequest>(File.ReadAllText(f)));
            // The image request points at the company's folder in the portal store and has "/" as
            // its destination.
            Assert.Contains(requests, r => r.Source == "http://127.0.0.1:8103/store/" + Company + "/pole1.jpg" && r.Destination == "/");
        }

        [Fact]
        public void ProcessNewDataIntoJFLWritesTheFeatureAsAJFLRecord()
        {
            string folder = Empty("JFLExportFolder", "JFLLastImported.txt");
            var feature = Give(new { Height = "12" });

            Run<ProcessNewDataIntoJFL>();

            // The record uses the class GarveTixPole and the feature's foid and point, with every
            // attribute as a quoted string.
            Assert.Contains(Directory.GetFiles(folder, "*.jfl").Select(File.ReadAllText),
                t => t == "{_CLASS:\"GarveTixPole\",_FOID:\"" + feature["foid"] + "\",_GEOM:\"POINT(-1.5 53.8)\",Height:\"12\"}");
            Assert.Equal(DateTime.Parse(feature["modified"].ToString()), DateTime.Parse(File.ReadAllText(folder + "JFLLastImported.txt")));
        }

        [Fact]
        public void ProcessNewDataIntoDatabaseCreatesTheTableThenInsertsAndUpdatesByFoid()
        {
            Empty("ExportFolder", "DatabaseLastImported.txt");
            // Dropping both tables makes the first run create the table from this feature.
            Sql("DROP TABLE IF EXISTS dbo.GarveTixPole; DROP TABLE IF EXISTS dbo.GarveTixPole_LastUpdated").Dispose();
            // A numeric Height, so the column is expected to be created as bigint; GetInt64 below
            // depends on that.
            var feature = Give(new { Height = 12 });
            Run<ProcessNewDataIntoDatabase>();
            // The same foid changed later updates its row.
            Give(new { Height = 15 }, feature["foid"].ToString());
            Run<ProcessNewDataIntoDatabase>();

            using (var connection = Sql(null))
            using (var reader = new SqlCommand("SELECT jobname, height, created FROM dbo.GarveTixPole WHERE foid = @foid", connection) { Parameters = { new SqlParameter("@foid", feature["foid"].ToString()) } }.ExecuteReader())
            {
                Assert.True(reader.Read());
                Assert.Equal("Job1", reader.GetString(0));
                // Height 12 was replaced by 15, so the second run updated the row instead of
                // inserting one.
                Assert.Equal(15L, reader.GetInt64(1));
                // The created column is filled in, even though the feature never supplies it.
                Assert.False(reader.IsDBNull(2));
                // Only one row per foid.
                Assert.False(reader.Read());
            }
        }

        [Fact]
        public void GetLastUpdatedReadsTheTimeFromTheTableCreateLastUpdateTableMakes()
        {
            // Dropping the table first means CreateLastUpdateTable below has to create it.
            Sql("DROP TABLE IF EXISTS dbo.GarveTixRead_LastUpdated").Dispose();
            var handler = new SQLServerHandler { ConnectionString = ConfigurationManager.AppSettings["IntergrationDatabase"] };
            // Given the bare name GarveTixRead, this makes the table GarveTixRead_LastUpdated, the
            // one dropped above and read below.
            handler.CreateLastUpdateTable("", "GarveTixRead");
            Sql("INSERT INTO dbo.GarveTixRead_LastUpdated (LastUpdated) VALUES (@p0)", new DateTime(2026, 12, 1, 8, 30, 0)).Dispose();

            // Unlike CreateLastUpdateTable, GetLastUpdated takes the full table name, including
            // the _LastUpdated suffix.
            Assert.Equal(new DateTime(2026, 12, 1, 8, 30, 0), handler.GetLastUpdated("", "GarveTixRead_LastUpdated"));
        }

        [Fact]
        public void TotalStationMonitorWritesAndUploadsTheQueryRowsAsJFL()
        {
            // No watermark here; the folder is only cleared so that exactly one output file
            // appears.
            string folder = Empty("JFLExportFolder");
            Sql("DELETE FROM dbo.TotalStationReading; " +
                "INSERT INTO dbo.TotalStationReading VALUES (7, 'Brücke', 3, 'P3', 0.001, 0.002, 0.003, 430000.5, 433000.25, 12.5, '2026-12-01T08:00:00', '2026-12-01T09:30:00')").Dispose();
            string log = "/var/tmp/backend-tests/garvetix/logs/TotalStationMonitor.log";
            // Records where the log ends before this run, so the check below reads only the bytes
            // this run appends.
            long logged = File.Exists(log) ? new FileInfo(log).Length : 0;

            Run<TotalStationMonitor>();

            // The run logs the database it reads, not the credentials of its connection string.
            byte[] run = File.ReadAllBytes(log);
            // Decodes only the appended bytes, starting at the offset recorded above.
            Assert.DoesNotContain("Password=", Encoding.UTF8.GetString(run, (int)logged, run.Length - (int)logged));

            // The file name begins "TotalStation Monitor - ", and exactly one such file is
            // expected.
            string file = Directory.GetFiles(folder, "TotalStation Monitor - *.jfl").Single();
            string jfl = File.ReadAllText(file);
            Assert.StartsWith("{Company:\"" + Company + "\", Name:\"TotalStationReading\"", jfl);
            // The point lists the ninth inserted value first, then the eighth, then the tenth.
            Assert.Contains("_GEOM:\"POINT(433000.25 430000.5 12.5)\"", jfl);
            Assert.Contains("m_SiteName:\"Brücke\"", jfl);
            // The two time columns appear in dd/MMM/yyyy HH:mm:ss form, with no fractional
            // seconds.
            Assert.Contains("MinLogTime:\"01/Dec/2026 08:00:00\", MaxLogTime:\"01/Dec/2026 09:30:00\"", jfl);
            // The copy uploaded to the portal store's shared folder matches the local file byte
            // for byte.
            Assert.Equal(jfl, File.ReadAllText(PortalStore + "shared/" + Path.GetFileName(file)));
        }

        /// <summary>A .gka file of one station: face one readings at X 10.0 and lastX, a face two reading between them.</summary>
        private static string[] Gka(string lastX)
        {
            // {0} is the face field and {1} the X value; the other fields are identical on every
            // reading.
            string reading = "3,P3,2400,2,36000,0.0002,{0},10.5,0.001,0.00003,45.1,0.01,90.2,0.01,0,0,0,0,0,{1},200.0,5.0,0.002,0.004,0,0,9.0,12/5/2015 10:25:01,8.5,0529,12/5/2015 10:25:25,0.11";
            return new[] { "#GNV11", "1,Bridge,2400,2,36000,0.0002,1,10.5,0.001,0.00003,45.1,0.01,90.2,0.01,0",
                string.Format(reading, 1, "10.0"), string.Format(reading, 2, "50.0"), string.Format(reading, 1, lastX), "#END11" };
        }

        [Fact]
        public void TotalStationMonitorFromGKAAveragesEachStationsFaceOneReadings()
        {
            // Both folders are cleared; the GKD folder is created again below to hold the input
            // file.
            string gka = Empty("GKDFolder"), folder = Empty("JFLExportFolder");
            Directory.CreateDirectory(gka);
            File.WriteAllLines(gka + "site.gka", Gka("10.2"));

            Run<TotalStationMonitorFromGKA>();

            string jfl = File.ReadAllText(Directory.GetFiles(folder, "TotalStation Monitor - *.jfl").Single());
            // The foid joins the station name, the two reading fields and the date of the run.
            Assert.Contains("_FOID:\"Bridge-3-P3-" + DateTime.Now.ToString("yyyyMMdd") + "\"", jfl);
            // The face one readings have X values 10.0 and 10.2, which average to 10.1. The face
            // two reading at 50.0 is left out.
            Assert.Contains("X:\"10.1\", Y:\"200.0\", Z:\"5.0\"", jfl);
            // MinLogTime is the reading's week and seconds fields added to the date the assertion
            // starts from, written without fractions.
            Assert.Contains("MinLogTime:\"" + new DateTime(1980, 1, 6).AddDays(2400 * 7).AddSeconds(36000).ToString("dd/MMM/yyyy HH:mm:ss") + "\"", jfl);
        }

        [Fact]
        public void TotalStationMonitorFromGKAReadsDotDecimalsUnderACommaCultureAndGoesOnPastAFileThatDoesNotRead()
        {
            string gka = Empty("GKDFolder"), folder = Empty("JFLExportFolder");
            Directory.CreateDirectory(gka);
            File.WriteAllLines(gka + "a.gka", Gka("10.2"));
            File.WriteAllLines(gka + "b.gka", Gka("10.2"));
            // The file the task reads first holds a field that does not read.
            File.WriteAllLines(Directory.EnumerateFiles(gka).First(), Gka("1O.2"));
            var culture = Thread.CurrentThread.CurrentCulture;
            // Under de-DE the decimal separator is a comma, so the task must parse "10.2" without
            // using the thread culture.
            Thread.CurrentThread.CurrentCulture = new CultureInfo("de-DE");
            try
            {
                Run<TotalStationMonitorFromGKA>();
            }
            finally
            {
                // Restores the culture even if the run throws, because later tests run on the same
                // thread.
                Thread.CurrentThread.CurrentCulture = culture;
            }

            // The file that does not read produces no output, and the other still averages to
            // 10.1.
            Assert.Contains("X:\"10.1\", Y:\"200.0\", Z:\"5.0\"", File.ReadAllText(Directory.GetFiles(folder, "TotalStation Monitor - *.jfl").Single()));
        }

        [Fact]
        public void AssignJobsFromDatabaseExportsAssignedRowsUploadsThemAndClearsTheFlag()
        {
            // Empty returns the configured path, and the assignment files are written into a
            // subfolder beneath it.
            string assignments = Empty("MasterConsolePath") + "Tordavel Daldarix/Assignments/";
            // Only the first row is assigned and belongs to this company. The second is not
            // assigned, and the third belongs to another company.
            Sql("DELETE FROM dbo.NewMeterReading; " +
                "INSERT INTO dbo.NewMeterReading (company, meter, assigned) VALUES (@p0, 'M1, west', 1), (@p0, 'M2', 0), ('other', 'M3', 1)", Company).Dispose();

            Run<AssignJobsFromDatabase>();

            string file = Directory.GetFiles(assignments, "*.csv").Single();
            // The id goes on from earlier runs: each line is compared from its second column.
            Assert.Equal(new[] { "company,meter,assigned", Company + ",\"M1, west\",True" }, File.ReadAllLines(file).Select(line => line.Substring(line.IndexOf(',') + 1)));
            // The uploaded copy in the company's portal folder matches the local file.
            Assert.Equal(File.ReadAllText(file), File.ReadAllText(PortalStore + Company + "/" + Path.GetFileName(file)));
            // The other company's assignment stays; so does a new one whose upload fails.
            Sql("INSERT INTO dbo.NewMeterReading (company, meter, assigned) VALUES (@p0, 'M4', 1)", Company).Dispose();
            // Points PortalServer at port 9 on localhost so the upload fails, and runs the task
            // under that setting in its own domain.
            Deployment.In(typeof(AssignJobsFromDatabase), "PortalServer", "http://127.0.0.1:9");
            var assigned = new List<string>();
            using (var connection = Sql(null))
            using (var reader = new SqlCommand("SELECT meter FROM dbo.NewMeterReading WHERE assigned = 1 ORDER BY meter", connection).ExecuteReader())
            {
                while (reader.Read())
                {
                    assigned.Add(reader.GetString(0));
                }
            }
            // M1 was cleared by the successful run. M3 belongs to another company, and the upload
            // for M4 failed, so both stay assigned.
            Assert.Equal(new[] { "M3", "M4" }, assigned);
        }

        [Fact]
        public void EveryUploaderReportsTheServicesSuccess()
        {
            string file = "/var/tmp/backend-tests/garvetix/upload.txt", host = "http://127.0.0.1:8103/tracker/uploadfile";
            File.WriteAllText(file, "x");

            // Each of the three uploader and downloader classes posts the same file to the tracker
            // endpoint and must report success.
            Assert.True(new FileUploaderHandler.FileUploader { Host = host, Company = Company, File = file }.SendFile().Result);
            Assert.True(new FileHandler.FileUploader { Host = host, Company = Company, File = file }.SendFile().Result);
            Assert.True(new FileHandler.FileDownloader { Host = host, Company = Company, File = file }.SendFile().Result);
        }
    }
}
