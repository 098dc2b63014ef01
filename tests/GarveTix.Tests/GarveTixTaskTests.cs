using System;
using System.Collections.Generic;
using System.Configuration;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Text;
using GarveTix.Models;
using GarveTix.Tasks;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Tasks.Base;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace GarveTix.Tests
{
    /// <summary>
    /// Each task as the service runs it, with this assembly's App.config, against the portal
    /// stand-in on 127.0.0.1:8103 (.ci/servers.d/50-portal.sh) and the SQL Server stand-in.
    /// </summary>
    public class GarveTixTaskTests
    {
        internal const string PortalStore = "/var/tmp/backend/portal/store/";
        private static readonly HttpClient Http = new HttpClient();
        private static readonly Dictionary<Type, TaskBase> Tasks = new Dictionary<Type, TaskBase>();
        private static readonly string Company = ConfigurationManager.AppSettings["Company"];
        private static int _features;

        /// <summary>A task's logger can be made once a process, so each task is built once.</summary>
        internal static T Run<T>() where T : TaskBase
        {
            if (!Tasks.TryGetValue(typeof(T), out TaskBase task))
                Tasks[typeof(T)] = task = (T)Activator.CreateInstance(typeof(T), Trigger.WhenServiceStarts(), new FileInfo("/var/tmp/backend-tests/garvetix/logs/" + typeof(T).Name + ".log"));
            task.Execute();
            return (T)task;
        }

        internal static string Empty(string setting, string watermark = null)
        {
            string folder = ConfigurationManager.AppSettings[setting];
            if (Directory.Exists(folder))
            {
                Directory.Delete(folder, true);
            }
            // A watermark of now leaves out the features that earlier runs gave the stand-in.
            if (watermark != null)
            {
                Directory.CreateDirectory(folder);
            }
            if (watermark != null)
            {
                File.WriteAllText(folder + watermark, DateTime.Now.ToString("dd/MMM/yyyy HH:mm:ss.fffffff"));
            }
            return folder;
        }

        /// <summary>Gives the portal stand-in one new feature of the configured company and class, modified now.</summary>
        internal static JObject Give(object json, string foid = null)
        {
            var feature = new JObject
            {
                ["company"] = Company, ["featclass"] = ConfigurationManager.AppSettings["FeatClass"], ["foid"] = foid ?? Guid.NewGuid().ToString("N"),
                ["geom"] = "POINT(-1.5 53.8)", ["jobname"] = "Job1",
                ["modified"] = DateTime.Now.AddMilliseconds(++_features).ToString("yyyy-MM-ddTHH:mm:ss.fffffff"), ["json"] = JObject.FromObject(json)
            };
            Http.PostAsync("http://127.0.0.1:8103/features", new StringContent(feature.ToString(), Encoding.UTF8, "application/json")).Result.EnsureSuccessStatusCode();
            return feature;
        }

        /// <summary>Runs the SQL, its values given as @p0, @p1, ... on the integration database.</summary>
        internal static SqlConnection Sql(string sql, params object[] values)
        {
            var connection = new SqlConnection(ConfigurationManager.AppSettings["IntergrationDatabase"]);
            connection.Open();
            if (sql != null)
            {
                var command = new SqlCommand(sql, connection);
                for (int i = 0; i < values.Length; i++)
                {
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
            File.WriteAllText(queue + "r.drf", JsonConvert.SerializeObject(new DownloadRequest { Company = Company, Source = source, Destination = "/" }));
            return JsonConvert.DeserializeObject<DownloadRequest>(File.ReadAllText(queue + "r.drf"));
        }

        [Fact]
        public void DownloaderFetchesTheFileAndCompletesTheRequest()
        {
            string queue = Empty("DownloaderQueue"), files = Empty("DownloaderLocation");
            Directory.CreateDirectory(PortalStore + Company);
            File.WriteAllText(PortalStore + Company + "/photo1.jpg", "jpeg bytes");
            Queue("http://127.0.0.1:8103/store/" + Company + "/photo1.jpg");

            Run<Downloader>();

            Assert.Equal("jpeg bytes", File.ReadAllText(files + "/photo1.jpg"));
            Assert.True(File.Exists(queue + "Completed/r.drf"));
            Assert.False(File.Exists(queue + "r.drf"));
        }

        [Fact]
        public void DownloaderRetriesABadRequestTenTimesThenMovesItToFailed()
        {
            string queue = Empty("DownloaderQueue");
            Queue("http://127.0.0.1:8103/store/" + Company + "/missing.jpg");

            for (int run = 1; run < 10; run++)
            {
                Run<Downloader>();
            }
            var request = JsonConvert.DeserializeObject<DownloadRequest>(File.ReadAllText(queue + "r.drf"));
            Assert.Equal(9, request.DownloadAttempts);
            Assert.Contains("404", request.LastError);

            Run<Downloader>();
            Assert.False(File.Exists(queue + "r.drf"));
            Assert.Equal(0, JsonConvert.DeserializeObject<DownloadRequest>(File.ReadAllText(queue + "Failed/r.drf")).DownloadAttempts);
        }

        [Fact]
        public void ProcessNewDataIntoJsonWritesEachNewFeatureAndMovesTheWatermark()
        {
            string folder = Empty("JSONExportFolder", "FileLastImported.txt");
            var feature = Give(new { Height = "12" });

            Run<ProcessNewDataIntoJson>();

            var written = JObject.Parse(File.ReadAllText(Directory.GetFiles(folder, "*.json").Single()));
            Assert.Equal(feature["foid"], written["foid"]);
            Assert.Equal("12", written["json"]["Height"]);
            Assert.Equal(DateTime.Parse(feature["modified"].ToString()), DateTime.Parse(File.ReadAllText(folder + "FileLastImported.txt")));
        }

        [Fact]
        public void TheNextRunFetchesOnlyWhatChangedAfterTheWatermark()
        {
            string folder = Empty("JSONExportFolder", "FileLastImported.txt");
            Give(new { Height = "12" });
            Run<ProcessNewDataIntoJson>();
            var before = Directory.GetFiles(folder, "*.json");

            // The feature at the watermark is not fetched again, and a run with nothing new keeps the watermark.
            var second = Give(new { Height = "14" });
            Run<ProcessNewDataIntoJson>();
            Run<ProcessNewDataIntoJson>();

            var added = Directory.GetFiles(folder, "*.json").Except(before).Select(f => JObject.Parse(File.ReadAllText(f))["foid"].ToString());
            Assert.Equal(new[] { second["foid"].ToString() }, added);
            Assert.Equal(DateTime.Parse(second["modified"].ToString()), DateTime.Parse(File.ReadAllText(folder + "FileLastImported.txt")));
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
            Assert.EndsWith(",Job1," + DateTime.Parse(feature["modified"].ToString()) + ",12,pole1.jpg", lines[1]);
            var requests = Directory.GetFiles(queue, "*.drf").Select(f => JsonConvert.DeserializeObject<DownloadRequest>(File.ReadAllText(f)));
            Assert.Contains(requests, r => r.Source == "http://127.0.0.1:8103/store/" + Company + "/pole1.jpg" && r.Destination == "/");
        }

        [Fact]
        public void ProcessNewDataIntoJFLWritesTheFeatureAsAJFLRecord()
        {
            string folder = Empty("JFLExportFolder", "JFLLastImported.txt");
            var feature = Give(new { Height = "12" });

            Run<ProcessNewDataIntoJFL>();

            Assert.Contains(Directory.GetFiles(folder, "*.jfl").Select(File.ReadAllText),
                t => t == "{_CLASS:\"GarveTixPole\",_FOID:\"" + feature["foid"] + "\",_GEOM:\"POINT(-1.5 53.8)\",Height:\"12\"}");
            Assert.Equal(DateTime.Parse(feature["modified"].ToString()), DateTime.Parse(File.ReadAllText(folder + "JFLLastImported.txt")));
        }

        [Fact]
        public void ProcessNewDataIntoDatabaseCreatesTheTableThenInsertsAndUpdatesByFoid()
        {
            Empty("ExportFolder", "DatabaseLastImported.txt");
            Sql("DROP TABLE IF EXISTS dbo.GarveTixPole; DROP TABLE IF EXISTS dbo.GarveTixPole_LastUpdated").Dispose();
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
                Assert.Equal(15L, reader.GetInt64(1));
                Assert.False(reader.IsDBNull(2));
                Assert.False(reader.Read());
            }
        }

        [Fact]
        public void TotalStationMonitorWritesAndUploadsTheQueryRowsAsJFL()
        {
            string folder = Empty("JFLExportFolder");
            Sql("DELETE FROM dbo.TotalStationReading; " +
                "INSERT INTO dbo.TotalStationReading VALUES (7, 'Bridge', 3, 'P3', 0.001, 0.002, 0.003, 430000.5, 433000.25, 12.5, '2026-12-01T08:00:00', '2026-12-01T09:30:00')").Dispose();

            Run<TotalStationMonitor>();

            string file = Directory.GetFiles(folder, "TotalStation Monitor - *.jfl").Single();
            string jfl = File.ReadAllText(file);
            Assert.StartsWith("{Company:\"" + Company + "\", Name:\"TotalStationReading\"", jfl);
            Assert.Contains("_GEOM:\"POINT(433000.25 430000.5 12.5)\"", jfl);
            Assert.Contains("m_SiteName:\"Bridge\"", jfl);
            Assert.Contains("MinLogTime:\"01/Dec/2026 08:00:00\", MaxLogTime:\"01/Dec/2026 09:30:00\"", jfl);
            Assert.Equal(jfl, File.ReadAllText(PortalStore + "shared/" + Path.GetFileName(file)));
        }

        [Fact]
        public void TotalStationMonitorFromGKAAveragesEachStationsFaceOneReadings()
        {
            string gka = Empty("GKDFolder"), folder = Empty("JFLExportFolder");
            Directory.CreateDirectory(gka);
            string reading = "3,P3,2400,2,36000,0.0002,{0},10.5,0.001,0.00003,45.1,0.01,90.2,0.01,0,0,0,0,0,{1},200.0,5.0,0.002,0.004,0,0,9.0,12/5/2015 10:25:01,8.5,0529,12/5/2015 10:25:25,0.11";
            File.WriteAllLines(gka + "site.gka", new[] { "#GNV11", "1,Bridge,2400,2,36000,0.0002,1,10.5,0.001,0.00003,45.1,0.01,90.2,0.01,0",
                string.Format(reading, 1, "10.0"), string.Format(reading, 2, "50.0"), string.Format(reading, 1, "10.2"), "#END11" });

            Run<TotalStationMonitorFromGKA>();

            string jfl = File.ReadAllText(Directory.GetFiles(folder, "TotalStation Monitor - *.jfl").Single());
            Assert.Contains("_FOID:\"Bridge-3-P3-" + DateTime.Now.ToString("yyyyMMdd") + "\"", jfl);
            Assert.Contains("X:\"10.1\", Y:\"200.0\", Z:\"5.0\"", jfl);
            Assert.Contains("MinLogTime:\"" + new DateTime(1980, 1, 6).AddDays(2400 * 7).AddSeconds(36000).ToString("dd/MMM/yyyy HH:mm:ss") + "\"", jfl);
        }

        [Fact]
        public void AssignJobsFromDatabaseExportsAssignedRowsUploadsThemAndClearsTheFlag()
        {
            string assignments = Empty("MasterConsolePath") + "Tordavel Daldarix/Assignments/";
            Sql("DELETE FROM dbo.NewMeterReading; " +
                "INSERT INTO dbo.NewMeterReading (company, meter, assigned) VALUES (@p0, 'M1, west', 1), (@p0, 'M2', 0), ('other', 'M3', 1)", Company).Dispose();

            Run<AssignJobsFromDatabase>();

            string file = Directory.GetFiles(assignments, "*.csv").Single();
            // The id goes on from earlier runs: each line is compared from its second column.
            Assert.Equal(new[] { "company,meter,assigned", Company + ",\"M1, west\",True" }, File.ReadAllLines(file).Select(line => line.Substring(line.IndexOf(',') + 1)));
            Assert.Equal(File.ReadAllText(file), File.ReadAllText(PortalStore + Company + "/" + Path.GetFileName(file)));
            using (var connection = Sql(null))
                Assert.Equal(0, (int)new SqlCommand("SELECT COUNT(*) FROM dbo.NewMeterReading WHERE assigned = 1", connection).ExecuteScalar());
        }
    }
}
