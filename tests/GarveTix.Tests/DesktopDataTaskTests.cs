using System;
using System.IO;
using System.Linq;
using System.Text;
using System.Xml.Linq;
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
    /// <summary>Runs ProcessNewDataIntoSqlLite in a domain of its own, under the configuration given to it.</summary>
    public class SqlLiteDeployment : MarshalByRefObject
    {
        public void Run()
        {
            Run<ProcessNewDataIntoSqlLite>();
        }
    }

    /// <summary>The tasks that hand features to the desktop data classes, the ArcGIS stand-in and the portal stand-in.</summary>
    public class DesktopDataTaskTests
    {
        private const string Maps = "/var/tmp/backend-tests/garvetix/maps/", Shapes = "/var/tmp/backend-tests/garvetix/shapes/";

        private static string Record(JObject feature)
        {
            return "{_CLASS:\"GarveTixPole\",_FOID:\"" + feature["foid"] + "\",_GEOM:\"POINT(-1.5 53.8)\",Height:\"12\"}";
        }

        /// <summary>A Windows shortcut (.lnk) whose link info holds the target's local path.</summary>
        private static void Link(string lnk, string target)
        {
            byte[] path = Encoding.UTF8.GetBytes(target);
            using (var link = new BinaryWriter(File.Create(lnk)))
            {
                link.Write(0x4C); link.Write(new byte[16]); link.Write(3); link.Write(new byte[0x34]);
                link.Write((short)2); link.Write((short)0);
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
            Assert.Equal(Record(feature) + "\r\n", File.ReadAllText(Maps + "Poles.GarveTixPole.jfl"));
        }

        [Fact]
        public void ProcessNewDataIntoSqlLiteLoadsTheFeatureIntoTheDatabaseItsSettingNames()
        {
            // In this deployment IntergrationDatabase names the SQLite file; the SQL Server tasks read it as a connection string.
            string database = "/var/tmp/backend-tests/garvetix/desktop.db", config = "/var/tmp/backend-tests/garvetix/sqllite.config";
            Empty("ESRIExportFolder", "SqlLiteLastImported.txt");
            File.Delete(database);
            var xml = XDocument.Load(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile);
            xml.Descendants("add").Single(e => (string)e.Attribute("key") == "IntergrationDatabase").SetAttributeValue("value", database);
            xml.Save(config);
            var feature = Give(new { Height = "12" });

            var domain = AppDomain.CreateDomain("SqlLite", null, new AppDomainSetup { ApplicationBase = AppDomain.CurrentDomain.BaseDirectory, ConfigurationFile = config });
            try { ((SqlLiteDeployment)domain.CreateInstanceAndUnwrap(typeof(SqlLiteDeployment).Assembly.FullName, typeof(SqlLiteDeployment).FullName)).Run(); }
            finally { AppDomain.Unload(domain); }

            using (var db = new SqliteConnection("Data Source=" + database))
            {
                db.Open();
                var select = new SqliteCommand("SELECT \"_GEOM\", \"Height\" FROM \"GarveTixPole\" WHERE \"_FOID\" = @foid", db);
                select.Parameters.AddWithValue("@foid", feature["foid"].ToString());
                using (var row = select.ExecuteReader())
                {
                    Assert.True(row.Read());
                    Assert.Equal(new object[] { "POINT(-1.5 53.8)", "12" }, new object[] { row[0], row[1] });
                }
            }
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
            Assert.Equal(job, File.ReadAllText(PortalStore + "shared/Poles.JFL"));
            var assignment = JObject.Parse(File.ReadLines("/var/tmp/backend/portal/assignments.jsonl").Last());
            Assert.Equal(new[] { "alice", "Poles.JFL,", "garvetixtest" }, new[] { "sfielduser", "sfiles", "sspecifiedcompany" }.Select(k => assignment[k].ToString()));
            Assert.Equal("15", Shapefile.ReadAllFeatures(Shapes + "Poles.shp").Single().Attributes["HEIGHT"]);
        }
    }
}
