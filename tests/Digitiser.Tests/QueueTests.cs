/*
 * Checks the record queues on .dac files built by Env.Dac. Each test sets up a fresh company and
 * drops records into the digitiser queue, the back-log queue or the processed folder. It then runs
 * the task through Env.Run and checks where the files went, the rows in the Pg and Carto
 * databases, and any mail or copy that was queued. Processed records land in Processed/<company>
 * under Env.Queue, while failures go to Failed under the digitiser folder with an .err file beside
 * them. Two tests call Asset directly instead of going through a queue.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Digitiser.Models;
using Digitiser.Tasks;
using Xunit;

namespace Digitiser.Tests
{
    public class QueueTests
    {
        [Fact]
        public void DigitiserQueueInsertsARecordMailsItsAlertQueuesItsProgressCopyAndFilesIt()
        {
            string company = Env.Company();
            // Point takes lng first, so (-0.1, 51.5) is stored as POINT(-0.1 51.5); the record
            // carries SendEmailAlert and an open taskstatus, which the test expects to yield a
            // mail and a PS- copy.
            string dac = Env.Put(Env.Queue, Env.Dac(company, "PM-Pole", "Point", "{\"SendEmailAlert\":true,\"taskstatus\":\"open\"}", Env.Point(-0.1, 51.5)), ".dac");
            // These are the names of .email files already queued, so the Except below finds only
            // the one this run adds.
            string[] mails = Env.Files(QueueLocations.Locations.MessageQueue, "*.email");

            Env.Run<DigitiserQueue>();

            Assert.True(File.Exists(Env.Queue + "Processed/" + company + "/" + dac));
            Assert.Equal(1L, Env.Scalar(Env.Pg, "select count(*) from kglobal.tblasset where company = @p0 and featclass = 'PM-Pole' and ST_AsText(geom) = 'POINT(-0.1 51.5)'", company));
            Assert.Equal(1L, Env.Scalar(Env.Carto, "select count(*) from tblasset where company = @p0 and featclass = 'PM-Pole'", company));
            var mail = Env.Files(QueueLocations.Locations.MessageQueue, "*.email").Except(mails).Single();
            // The address is SENDEMAILTO from the k-config.txt that Env.Company wrote.
            Assert.Contains("ops@backend.test", File.ReadAllText(QueueLocations.Locations.MessageQueue + mail));

            // The progress (PS-) copy waits in the queue for the next run.
            Assert.Contains("formname=PS-Pole", File.ReadAllText(Env.Queue + Env.Files(Env.Queue, "*.dac").Single()));
            // The second run processes the PS-Pole copy left by the first.
            Env.Run<DigitiserQueue>();
            Assert.Equal(1L, Env.Scalar(Env.Pg, "select count(*) from kglobal.tblasset where company = @p0 and featclass = 'PS-Pole'", company));
        }

        [Fact]
        public void BackLogQueueInsertsARecordAndFilesIt()
        {
            string company = Env.Company();
            string dac = Env.Put(QueueLocations.Locations.BackLogQueue, Env.Dac(company, "GL-Duct", "Linear", "{}", Env.Point(0, 0), Env.Point(1, 1)), ".dac");

            Env.Run<BackLogQueue>();

            // Even a back-log record is filed under Env.Queue's Processed folder.
            Assert.True(File.Exists(Env.Queue + "Processed/" + company + "/" + dac));
            Assert.Equal(1L, Env.Scalar(Env.Pg, "select count(*) from kglobal.tblasset_line where company = @p0 and ST_AsText(geom) = 'LINESTRING(0 0,1 1)'", company));
        }

        [Fact]
        public void RecordsWithoutEastingsOrWithAQuoteInTheirFoidAreInserted()
        {
            string company = Env.Company();
            // eastnorth is null instead of an object of eastings and northings.
            string point = "{\"lat\":51.5,\"lng\":-0.1,\"eastnorth\":null}", other = "{\"lat\":51.6,\"lng\":-0.2,\"eastnorth\":null}";
            string[] dacs =
            {
                Env.Put(Env.Queue, Env.Dac(company, "CT-Pole", "Point", "{}", point), ".dac"),
                Env.Put(Env.Queue, Env.Dac(company, "GL-Duct", "Linear", "{}", point, other), ".dac"),
                Env.Put(Env.Queue, Env.Dac(company, "CT-Zone", "Area", "{}", point, other, Env.Point(1, 2)), ".dac"),
                Env.Put(Env.Queue, Env.Dac(company, "CT-Mast", "Point", "{}", Env.Point(1, 2)).Replace("&Foid=", "&Foid=O'"), ".dac"),
            };

            Env.Run<DigitiserQueue>();

            Assert.All(dacs, dac => Assert.True(File.Exists(Env.Queue + "Processed/" + company + "/" + dac)));
            // This is a union of the point, line and area tables: all four records, in whichever
            // table they land, must have a non-null geometry.
            Assert.Equal(4L, Env.Scalar(Env.Pg, "select count(*) from (select company, geom from kglobal.tblasset union all select company, geom from kglobal.tblasset_line union all select company, geom from kglobal.tblasset_area) a where company = @p0 and geom is not null", company));
            // Dac builds Foid as form-GUID, so the edited one reads O'CT-Mast-<guid>; the doubled
            // apostrophe is SQL's escaped quote.
            Assert.Equal(1L, Env.Scalar(Env.Pg, "select count(*) from kglobal.tblasset where company = @p0 and foid like 'O''CT-Mast-%'", company));
        }

        [Fact]
        public void ALowerCasePlannedWorkFormQueuesItsProgressCopyAsPs()
        {
            string company = Env.Company();
            Env.Put(Env.Queue, Env.Dac(company, "pm-Pole", "Point", "{\"taskstatus\":\"open\"}", Env.Point(1, 2)), ".dac");
            Env.Put(QueueLocations.Locations.BackLogQueue, Env.Dac(company, "pm-Duct", "Linear", "{\"taskstatus\":\"open\"}", Env.Point(0, 0), Env.Point(1, 1)), ".dac");

            Env.Run<DigitiserQueue>();
            Env.Run<BackLogQueue>();

            // The original has moved to Processed, so the only .dac left in the queue is the PS-
            // copy.
            Assert.Contains("formname=PS-Pole", File.ReadAllText(Env.Queue + Env.Files(Env.Queue, "*.dac").Single()));
            // The back-log copy waits in the back-log queue, which Env.Company does not empty. It
            // is therefore found by company and deleted at the end, so that later back-log runs do
            // not process it.
            string copy = Directory.GetFiles(QueueLocations.Locations.BackLogQueue, "*.dac").Single(x => File.ReadAllText(x).Contains(company));
            Assert.Contains("formname=PS-Duct", File.ReadAllText(copy));
            File.Delete(copy);
        }

        [Fact]
        public void CompanySettingsOnJobsFieldUsersAndJobSummariesLetTheirRecordsIn()
        {
            // Three companies each carry one setting. jobs allows a record without jobname, users
            // checks fieldUser u1 against K-Users/u1.txt, and summary takes a JobSummary form
            // through ProcessJobSummary in its K-matic folder.
            string jobs = Env.Company(",\"MultipleJobAssignments\":true");
            string users = Env.Company();
            string kportal = System.Configuration.ConfigurationManager.AppSettings["KPortalDataPath"] + "/" + users;
            File.WriteAllText(kportal + "/k-config.txt", "{\"DigitiseCheckFieldUser\":true}");
            Directory.CreateDirectory(kportal + "/K-Users");
            File.WriteAllText(kportal + "/K-Users/u1.txt", "");
            string summary = Env.Company();
            // MasterConsoleDataPath is joined without a separator, so the setting must end with
            // one.
            string kmatic = System.Configuration.ConfigurationManager.AppSettings["MasterConsoleDataPath"] + summary + " K-matic";
            Directory.CreateDirectory(kmatic);
            File.WriteAllText(kmatic + "/k-config.txt", "{\"ProcessJobSummary\":true}");
            var dacs = new Dictionary<string, string>
            {
                [jobs] = Env.Put(Env.Queue, Env.Dac(jobs, "CT-Pole", "Point", "{}", Env.Point(1, 2)).Replace("&jobname=J1", ""), ".dac"),
                [users] = Env.Put(Env.Queue, Env.Dac(users, "CT-Pole", "Point", "{}", Env.Point(1, 2)), ".dac"),
                [summary] = Env.Put(Env.Queue, Env.Dac(summary, "JobSummary", "Point", "{}", Env.Point(1, 2)), ".dac"),
            };
            // A field user is a name in K-Users, not a path to another .txt.
            string outside = Env.Put(Env.Queue, Env.Dac(users, "CT-Pole", "Point", "{}", Env.Point(1, 2)).Replace("fieldUser=u1", "fieldUser=..\\k-config"), ".dac");

            Env.Run<DigitiserQueue>();

            // The record naming ..\k-config as its field user is refused and leaves an .err file
            // in Failed.
            Assert.Contains("fielduser doesn't exist", File.ReadAllText(QueueLocations.Locations.Digitiser + "Failed/" + Path.GetFileNameWithoutExtension(outside) + ".err"));

            foreach (var dac in dacs)
            {
                Assert.True(File.Exists(Env.Queue + "Processed/" + dac.Key + "/" + dac.Value));
                // One row per company also shows that the refused record added nothing for its
                // company.
                Assert.Equal(1L, Env.Scalar(Env.Pg, "select count(*) from kglobal.tblasset where company = @p0", dac.Key));
            }
        }

        [Fact]
        public void ParsedFormFieldsFillOnlyTheirOwnColumnsAndAFailedInsertIsNoSuccess()
        {
            string company = Env.Company();
            string kmatic = System.Configuration.ConfigurationManager.AppSettings["MasterConsoleDataPath"] + company + " K-Matic";
            Directory.CreateDirectory(kmatic);
            File.WriteAllText(kmatic + "/K-config.txt", "\"PARSEDIGITISERJSON\":true");
            // ProjectRef and Color are form fields; with PARSEDIGITISERJSON set, Color fills the
            // color column.
            string dac = Env.Put(Env.Queue, Env.Dac(company, "CT-Pole", "Point", "{\"ProjectRef\":\"R1\",\"Color\":\"red\"}", Env.Point(1, 2)), ".dac");

            Env.Run<DigitiserQueue>();

            Assert.True(File.Exists(Env.Queue + "Processed/" + company + "/" + dac));
            Assert.Equal("red", Env.Scalar(Env.Pg, "select color from kglobal.tblasset where company = @p0", company));
            // ProcessCall, run on an Asset outside any queue, must return false for this record
            // because the insert it makes fails.
            Assert.False(new Asset { CallJson = Env.Dac(company, "CT-Pole", "Point", "{\"SyncStatus\":\"pending\"}", Env.Point(1, 2)) }.ProcessCall());
            // Nor is an inspection whose update of its source line fails: k-sources names a column that tblasset_line lacks.
            File.WriteAllText(kmatic + "/K-Periods.txt", "{\"Frequencies\":[{\"Name\":\"12 Months\",\"Period\":\"12\"}]}");
            string sources = System.Configuration.ConfigurationManager.AppSettings["MasterConsoleDataPath"] + company + " K-matic/DesktopData";
            Directory.CreateDirectory(sources);
            File.WriteAllText(sources + "/k-sources.txt", "{class:\"ES_Inspection\",sourcetable:\"kglobal.tblasset\",sourcefoid:\"foid\",cartopointtable:\"tblasset\",sourceinspection:\"tblasset_line,foid,inspectionid\"}");
            // ProcessCall must likewise return false for the ES_Inspection record once these files
            // are in place.
            Assert.False(new Asset { CallJson = Env.Dac(company, "ES_Inspection", "Point", "{\"formname\":\"ES_Inspection\"}", Env.Point(1, 2)) }.ProcessCall());
        }

        [Fact]
        public void SortProcessedTasksMovesALooseRecordIntoItsCompanyFolder()
        {
            string company = Env.Company();
            // A record left straight in ProcessedFolder, outside any company folder.
            string dac = Env.Put(QueueLocations.Locations.ProcessedFolder, Env.Dac(company, "CT-Pole", "Point", "{}", Env.Point(1, 2)), ".dac");

            Env.Run<SortProcessedTasks>();

            // It keeps its name and moves under its company's subfolder.
            Assert.True(File.Exists(QueueLocations.Locations.ProcessedFolder + company + "/" + dac));
        }

        [Fact]
        public void AssetParsesAnAreaIntoItsTableAndAClosedPolygon()
        {
            var asset = new Asset { CallJson = Env.Dac(Env.Company(), "CT-Thing", "Area", "{}", Env.Point(1, 2), Env.Point(3, 4), Env.Point(5, 6)) };

            asset.ParseCall();

            Assert.Equal("tblasset_area", asset.Data["postgrestable"]);
            // The three points become a ring closed by repeating the first, so 1 2,3 4,5 6 gives
            // LINESTRING(1 2,3 4,5 6,1 2) inside ST_MakePolygon with SRID 4326.
            Assert.Equal("ST_SetSRID(ST_MakePolygon('LINESTRING(1 2,3 4,5 6,1 2)'),4326)", ((Dictionary<string, object>)asset.Data["data"])["geom"]);
        }

        [Fact]
        public void ARecordWithoutCompanyGoesToFailedWithItsError()
        {
            // Called only to empty the queue; the company it makes is not used.
            Env.Company();
            string dac = Env.Put(Env.Queue, Env.Dac("", "CT-Pole", "Point", "{}", Env.Point(1, 2)), ".dac");

            Env.Run<DigitiserQueue>();

            // The failed record goes to a Failed subfolder named after the error, with its .err
            // beside it under the record's name without the .dac extension.
            string failed = QueueLocations.Locations.Digitiser + "Failed/No company defined/";
            Assert.True(File.Exists(failed + dac));
            Assert.Contains("No company defined", File.ReadAllText(failed + Path.GetFileNameWithoutExtension(dac) + ".err"));
        }

        [Fact]
        public void APauseFileLeavesTheQueueAlone()
        {
            string company = Env.Company();
            string dac = Env.Put(Env.Queue, Env.Dac(company, "CT-Pole", "Point", "{}", Env.Point(1, 2)), ".dac");
            File.WriteAllText(Env.Queue + "~pause.txt", "");

            Env.Run<DigitiserQueue>();
            // The file is removed right after the run and before the assertion, so a failed check
            // cannot leave later tests paused.
            File.Delete(Env.Queue + "~pause.txt");

            // The record is still in the queue, unmoved.
            Assert.True(File.Exists(Env.Queue + dac));
        }
    }
}
