/*
 * Checks each digitiser command by writing it as a .djc JSON file into the queue, running
 * DigitiserQueue, and confirming that the file is consumed. The effect is then read from the Pg
 * database, the Carto database or a company's scheduled-tasks CSV. Each test works under a fresh
 * company from Env.Company, so rows left by other tests never match its queries.
 */
using System.IO;
using Digitiser.Tasks;
using SQLExecuter.Tasks;
using Xunit;

namespace Digitiser.Tests
{
    /// <summary>Each command from a .djc file in the digitiser queue, as DigitiserQueue runs it.</summary>
    public class CommandTests
    {
        /// <summary>
        /// A closed ring from 0 0 to 10 10; the pole at POINT(5 5) lies inside it.
        /// </summary>
        private const string Square = "POLYGON((0 0,0 10,10 10,10 0,0 0))";

        private static void RunCommand(string company, string command, string parameters = "")
        {
            // With command X, company T1 and parameters ,"Project":"P1" the file reads
            // {"Command":"X","Parameters":[{"Company":"T1","Project":"P1"}]}, so parameters must
            // start with a comma; the doubled braces are literal braces.
            Env.Put(Env.Queue, $"{{\"Command\":\"{command}\",\"Parameters\":[{{\"Company\":\"{company}\"{parameters}}}]}}", ".djc");
            Env.Run<DigitiserQueue>();
            Assert.Empty(Env.Files(Env.Queue, "*.djc"));
        }

        private static object Json(string connection, string table, string company, string key)
        {
            // Reads one key of the GL-Pole's json as text; it is null when the key is absent, so
            // an unstamped pole fails the assertion.
            return Env.Scalar(connection, $"select (json::jsonb)->>@p1 from {table} where company = @p0 and featclass = 'GL-Pole'", company, key);
        }

        [Theory]
        [InlineData("AssignWorkPackages", "JM-WorksPackage", "{\"WorksID\":\"W7\"}", "worksid", "W7")]
        [InlineData("AssignDayShifts", "JM-DayShift", "{\"ShiftNum\":\"3\"}", "shiftnum", "3")]
        public void AStampCommandStampsTheAssetsInsideItsPolygonsHereAndThroughTheSqlExecuterInCarto(string command, string featclass, string json, string key, string value)
        {
            string company = Env.Company();
            Env.Asset("tblasset_area", company, "A1", featclass, "J1", json, Square);
            Env.Asset("tblasset", company, "G1", "GL-Pole", "J1", "{}", "POINT(5 5)");

            RunCommand(company, command, ",\"Project\":\"P1\"");
            Assert.Equal(value, Json(Env.Pg, "kglobal.tblasset", company, key));

            // Carto is checked only after the SQLExecuter task ProcessFiles has run.
            Env.Run<ProcessFiles>();
            Assert.Equal(value, Json(Env.Carto, "tblasset", company, key));
        }

        [Fact]
        public void CreateScheduledTasksAddsALinePerWorkPackage()
        {
            string company = Env.Company();
            string file = System.Configuration.ConfigurationManager.AppSettings["KPortalDataPath"] + "/" + company + "/K-ScheduledTasks.csv";
            // The file holds only the header; the expected line follows it after \r\n, with job J1
            // and WorksID 7 giving the name J1-7.
            File.WriteAllText(file, "Type,Name,Job,Filter,Attribute");
            Env.Asset("tblasset_area", company, "A1", "JM-WorksPackage", "J1", "{\"WorksID\":\"7\"}", Square);

            RunCommand(company, "CreateScheduledTasks");

            Assert.Contains("\r\nCivils,J1-7,J1,jobname|PM-J1/PM-%,WorksID:7", File.ReadAllText(file));
        }

        [Fact]
        public void DuplicateLayerByJobNameCopiesTheLayerHereAndInCarto()
        {
            string company = Env.Company();
            Env.Asset("tblasset", company, "L1-1", "L1-Pole", "JOBL1", "{}", "POINT(1 1)");

            // Run twice: the second run replaces the first copy (job name JOBL2) in both.
            RunCommand(company, "DuplicateLayerByJobName", ",\"JobName\":\"JOBL1\",\"LayerId\":\"L1\",\"NewLayerId\":\"L2\"");
            // The count of exactly one in each database at the end shows that the second run
            // replaced the copy rather than adding another.
            RunCommand(company, "DuplicateLayerByJobName", ",\"JobName\":\"JOBL1\",\"LayerId\":\"L1\",\"NewLayerId\":\"L2\"");

            Assert.Equal(1L, Env.Scalar(Env.Pg, "select count(*) from kglobal.tblasset where company = @p0 and featclass = 'L2-Pole' and foid = 'L2-1' and jobname = 'JOBL2'", company));
            Assert.Equal(1L, Env.Scalar(Env.Carto, "select count(*) from tblasset where company = @p0 and featclass = 'L2-Pole' and foid = 'L2-1' and jobname = 'JOBL2'", company));
        }

        [Fact]
        public void ARecordWithAParentQueuesUpdateInspectJsonWhichSavesItOnTheParent()
        {
            // The extra text goes inside the k-config JSON and names "parent" as the field that
            // holds a record's parent foid.
            string company = Env.Company(",\"CT-Insp-ParentField\":\"parent\"");
            // Quote characters appear in both the parent's foid and the saved result, so the
            // update is checked with them in the key and in the value.
            Env.Asset("tblasset", company, "PAR-\"1", "CT-Pole", "J1", "{}", "POINT(1 1)");
            Env.Put(Env.Queue, Env.Dac(company, "CT-Insp", "Point", "{\"parent\":\"PAR-\\\"1\",\"result\":\"it's \\\"ok\\\"\"}", Env.Point(1, 1)), ".dac");
            // A record without the parent field has no parent.
            string orphan = Env.Put(Env.Queue, Env.Dac(company, "CT-Insp", "Point", "{\"result\":\"none\"}", Env.Point(1, 1)), ".dac");

            Env.Run<DigitiserQueue>();
            // The first run files the records and queues UpdateInspectJson; the second run
            // executes it.
            Env.Run<DigitiserQueue>();

            Assert.True(File.Exists(Env.Queue + "Processed/" + company + "/" + orphan));
            const string sql = "select (inspectjson::jsonb)->>'result' from {0} where company = @p0 and foid = 'PAR-\"1'";
            Assert.Equal("it's \"ok\"", Env.Scalar(Env.Pg, string.Format(sql, "kglobal.tblasset"), company));
            Assert.Equal("it's \"ok\"", Env.Scalar(Env.Carto, string.Format(sql, "tblasset"), company));
        }
    }
}
