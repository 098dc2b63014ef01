/*
 * Checks the GarveTix tasks that pass features on. ProcessNewDataIntoESRI writes them as JFL
 * records and into a map layer file, and ProcessNewDataIntoSqlLite loads them into a SQLite table.
 * AssignJobsFromCSV turns shapefiles reached through shortcuts, or CSV files, into uploaded and
 * assigned jobs. Features come from Give and folders from Empty, both in GarveTixTaskTests. Both
 * ProcessNewData tests also check that the watermark file stops at the last feature converted,
 * before one without attributes.
 */
using System;
using System.IO;
using System.Linq;
using System.Text;
using GarveTix.Tasks;
using Mono.Data.Sqlite;
using NetTopologySuite.Features;
using NetTopologySuite.Geometries;
using NetTopologySuite.IO.Esri;
using Newtonsoft.Json.Linq;
using Xunit;
using static GarveTix.Tests.GarveTixTaskTests;

namespace GarveTix.Tests
{
    /// <summary>The tasks that hand features to the desktop data classes, the ArcGIS stand-in and the portal stand-in.</summary>
    public class DesktopDataTaskTests
    {
        /// <summary>
        /// These are fixed folders that the tests delete first, so only what a run writes is found
        /// there.
        /// </summary>
        private const string Maps = "/var/tmp/backend-tests/garvetix/maps/", Shapes = "/var/tmp/backend-tests/garvetix/shapes/";

        private static string Record(JObject feature)
        {
            // This is the expected JFL text of a feature from Give with Height 12: only its foid
            // varies, while the class and geometry are fixed.
            return "{_CLASS:\"GarveTixPole\",_FOID:\"" + feature["foid"] + "\",_GEOM:\"POINT(-1.5 53.8)\",Height:\"12\"}";
        }

        /// <summary>A Windows shortcut (.lnk) whose link info holds the target's local path.</summary>
        private static void Link(string lnk, string target)
        {
            byte[] path = Encoding.UTF8.GetBytes(target);
            using (var link = new BinaryWriter(File.Create(lnk)))
            {
                // BinaryWriter writes the fixed header and link-info fields little-endian; the
                // target path follows as UTF-8 bytes ended by two zero bytes.
                link.Write(0x4C); link.Write(new byte[16]); link.Write(3); link.Write(new byte[0x34]);
                link.Write((short)2); link.Write((short)0);
                // Two of the values depend on the path: for a 20-byte path the first is 0x1C + 22
                // and the last 0x1C + 21.
                foreach (int value in new[] { 0x1C + path.Length + 2, 0x1C, 1, 0, 0x1C, 0, 0x1C + path.Length + 1 })
                {
                    link.Write(value);
                }
                link.Write(path); link.Write((short)0);
            }
        }

        [Fact]
        public void ProcessNewDataIntoESRIWritesTheFeatureAsJFLAndLoadsItIntoTheMapLayer()
        {
            string folder = Empty("ESRIExportFolder", "ESRILastImported.txt");
            if (Directory.Exists(Maps))
            {
                Directory.Delete(Maps, true);
            }
            var feature = Give(new { Height = "12" });

            Run<ProcessNewDataIntoESRI>();

            Assert.Equal(Record(feature), File.ReadAllText(Directory.GetFiles(folder, "*.jfl").Single()));
            // The map layer file holds the same record followed by a CRLF.
            Assert.Equal(Record(feature) + "\r\n", File.ReadAllText(Maps + "Poles.GarveTixPole.jfl"));
        }

        [Fact]
        public void ProcessNewDataIntoESRIKeepsAccentsAndMovesTheWatermarkOnlyPastTheFeaturesDone()
        {
            string folder = Empty("ESRIExportFolder", "ESRILastImported.txt");
            var feature = Give(new { Street = "Église Noël" });
            // A feature without attributes does not convert; it and the one after it wait for the next run.
            Give(null);
            Give(new { Height = "12" });

            Run<ProcessNewDataIntoESRI>();

            Assert.Contains("Street:\"Église Noël\"", File.ReadAllText(Directory.GetFiles(folder, "*.jfl").Single()));
            // The watermark equals the modified time of the first feature, the last one done
            // before the feature without attributes.
            Assert.Equal(DateTime.Parse(feature["modified"].ToString()), DateTime.Parse(File.ReadAllText(folder + "ESRILastImported.txt")));
        }

        [Fact]
        public void ProcessNewDataIntoSqlLiteLoadsTheFeatureIntoTheDatabaseItsSettingNames()
        {
            // In this deployment IntergrationDatabase names the SQLite file; the SQL Server tasks read it as a connection string.
            string database = "/var/tmp/backend-tests/garvetix/desktop.db", folder = Empty("ESRIExportFolder", "SqlLiteLastImported.txt");
            File.Delete(database);
            var feature = Give(new { Height = "12", Street = "Église Noël" });
            // A feature without attributes does not load; it and the one after it wait for the next run.
            Give(null);
            Give(new { Height = "14" });

            // The task runs through Deployment.In with IntergrationDatabase set to the SQLite file
            // path.
            Deployment.In(typeof(ProcessNewDataIntoSqlLite), "IntergrationDatabase", database);

            using (var db = new SqliteConnection("Data Source=" + database))
            {
                db.Open();
                var select = new SqliteCommand("SELECT \"_GEOM\", \"Height\", \"Street\" FROM \"GarveTixPole\" WHERE \"_FOID\" = @foid", db);
                select.Parameters.AddWithValue("@foid", feature["foid"].ToString());
                using (var row = select.ExecuteReader())
                {
                    Assert.True(row.Read());
                    // The geometry stays WKT text, and the accented street survives the load.
                    Assert.Equal(new object[] { "POINT(-1.5 53.8)", "12", "Église Noël" }, new object[] { row[0], row[1], row[2] });
                }
            }
            // As in the ESRI test, the watermark stops at the first feature.
            Assert.Equal(DateTime.Parse(feature["modified"].ToString()), DateTime.Parse(File.ReadAllText(folder + "SqlLiteLastImported.txt")));
        }

        [Fact]
        public void AssignJobsFromCSVMakesJobsOfLinkedShapefilesAppliesAuditsAndAssignsThem()
        {
            string assign = Empty("AssignJobsFolder"), audits = Empty("JFLExportFolder");
            if (Directory.Exists(Shapes))
            {
                Directory.Delete(Shapes, true);
            }
            Directory.CreateDirectory(Shapes);
            Directory.CreateDirectory(assign + "alice/Poles");
            Directory.CreateDirectory(audits);
            // A one-point shapefile, P1 with HEIGHT 12, is reached only through the shortcut in
            // alice/Poles. The audit file holds one Poles record for P1 with HEIGHT 15 and one
            // Hydrants record.
            Shapefile.WriteAllFeatures(new[] { new Feature(new Point(-1.5, 53.8), new AttributesTable { { "FOID", "P1" }, { "HEIGHT", "12" } }) }, Shapes + "Poles.shp");
            Link(assign + "alice/Poles/Poles.lnk", Shapes + "Poles.shp");
            File.WriteAllText(audits + "audit.jfl", "{_CLASS:\"Poles\",_FOID:\"P1\",_GEOM:\"POINT(-1.5 53.8)\",HEIGHT:\"15\"},\r\n" +
                "{_CLASS:\"Hydrants\",_FOID:\"H9\",_GEOM:\"POINT(-1.6 53.9)\",HEIGHT:\"7\"},\r\n");

            Run<AssignJobsFromCSV>();

            // The shapefile became alice's job, uploaded and assigned to her; the audit record of its class then
            // updated the shapefile, and the record of another class stayed out of it.
            string job = File.ReadAllText(assign + "alice/Processed/Poles.JFL");
            Assert.Contains("_FOID:\"P1\"", job);
            Assert.Contains("HEIGHT:\"12\"", job);
            // The uploaded copy in the portal store matches the processed job exactly.
            Assert.Equal(job, File.ReadAllText(PortalStore + "shared/Poles.JFL"));
            var assignment = JObject.Parse(File.ReadLines("/var/tmp/backend/portal/assignments.jsonl").Last());
            // The newest line of the assignments log names alice, the file list "Poles.JFL," with
            // its trailing comma, and the company garvetixtest.
            Assert.Equal(new[] { "alice", "Poles.JFL,", "garvetixtest" }, new[] { "sfielduser", "sfiles", "sspecifiedcompany" }.Select(k => assignment[k].ToString()));
            // After the audit the shapefile's HEIGHT is 15, while the job still holds the 12 it
            // had at export.
            Assert.Equal("15", Shapefile.ReadAllFeatures(Shapes + "Poles.shp").Single().Attributes["HEIGHT"]);
        }

        [Fact]
        public void AssignJobsFromCSVAssignsNoJobWhoseUploadFailed()
        {
            // A random CSV name means the log check below can match only this job.
            string assign = Empty("AssignJobsFolder"), job = Guid.NewGuid().ToString("N") + ".csv", assignments = "/var/tmp/backend/portal/assignments.jsonl";
            Directory.CreateDirectory(Empty("JFLExportFolder"));
            Directory.CreateDirectory(assign + "bob");
            File.WriteAllText(assign + "bob/" + job, "meter\r\nM1\r\n");
            // The file store cannot keep the job: a folder there already has its name.
            Directory.CreateDirectory(PortalStore + "shared/" + job);
            // The finally removes the blocking folder even when the run throws, so it cannot stay
            // behind in the store.
            try
            {
                Run<AssignJobsFromCSV>();
            }
            finally
            {
                Directory.Delete(PortalStore + "shared/" + job);
            }

            // The log is either absent or never names this job, and the CSV stays in bob's folder.
            Assert.DoesNotContain(job, File.Exists(assignments) ? File.ReadAllText(assignments) : "");
            Assert.True(File.Exists(assign + "bob/" + job));
        }
    }
}
