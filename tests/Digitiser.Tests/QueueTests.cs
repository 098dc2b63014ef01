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
            string dac = Env.Put(Env.Queue, Env.Dac(company, "PM-Pole", "Point", "{\"SendEmailAlert\":true,\"taskstatus\":\"open\"}", Env.Point(-0.1, 51.5)), ".dac");
            string[] mails = Env.Files(QueueLocations.Locations.MessageQueue, "*.email");

            Env.Run<DigitiserQueue>();

            Assert.True(File.Exists(Env.Queue + "Processed/" + company + "/" + dac));
            Assert.Equal(1L, Env.Scalar(Env.Pg, "select count(*) from kglobal.tblasset where company = @p0 and featclass = 'PM-Pole' and ST_AsText(geom) = 'POINT(-0.1 51.5)'", company));
            Assert.Equal(1L, Env.Scalar(Env.Carto, "select count(*) from tblasset where company = @p0 and featclass = 'PM-Pole'", company));
            var mail = Env.Files(QueueLocations.Locations.MessageQueue, "*.email").Except(mails).Single();
            Assert.Contains("ops@backend.test", File.ReadAllText(QueueLocations.Locations.MessageQueue + mail));

            // The progress (PS-) copy waits in the queue for the next run.
            Assert.Contains("formname=PS-Pole", File.ReadAllText(Env.Queue + Env.Files(Env.Queue, "*.dac").Single()));
            Env.Run<DigitiserQueue>();
            Assert.Equal(1L, Env.Scalar(Env.Pg, "select count(*) from kglobal.tblasset where company = @p0 and featclass = 'PS-Pole'", company));
        }

        [Fact]
        public void BackLogQueueInsertsARecordAndFilesIt()
        {
            string company = Env.Company();
            string dac = Env.Put(QueueLocations.Locations.BackLogQueue, Env.Dac(company, "GL-Duct", "Linear", "{}", Env.Point(0, 0), Env.Point(1, 1)), ".dac");

            Env.Run<BackLogQueue>();

            Assert.True(File.Exists(Env.Queue + "Processed/" + company + "/" + dac));
            Assert.Equal(1L, Env.Scalar(Env.Pg, "select count(*) from kglobal.tblasset_line where company = @p0 and ST_AsText(geom) = 'LINESTRING(0 0,1 1)'", company));
        }

        [Fact]
        public void SortProcessedTasksMovesALooseRecordIntoItsCompanyFolder()
        {
            string company = Env.Company();
            string dac = Env.Put(QueueLocations.Locations.ProcessedFolder, Env.Dac(company, "CT-Pole", "Point", "{}", Env.Point(1, 2)), ".dac");

            Env.Run<SortProcessedTasks>();

            Assert.True(File.Exists(QueueLocations.Locations.ProcessedFolder + company + "/" + dac));
        }

        [Fact]
        public void AssetParsesAnAreaIntoItsTableAndAClosedPolygon()
        {
            var asset = new Asset { CallJson = Env.Dac(Env.Company(), "CT-Thing", "Area", "{}", Env.Point(1, 2), Env.Point(3, 4), Env.Point(5, 6)) };

            asset.ParseCall();

            Assert.Equal("tblasset_area", asset.Data["postgrestable"]);
            Assert.Equal("ST_SetSRID(ST_MakePolygon('LINESTRING(1 2,3 4,5 6,1 2)'),4326)", ((Dictionary<string, object>)asset.Data["data"])["geom"]);
        }

        [Fact]
        public void ARecordWithoutCompanyGoesToFailedWithItsError()
        {
            Env.Company();
            string dac = Env.Put(Env.Queue, Env.Dac("", "CT-Pole", "Point", "{}", Env.Point(1, 2)), ".dac");

            Env.Run<DigitiserQueue>();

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
            File.Delete(Env.Queue + "~pause.txt");

            Assert.True(File.Exists(Env.Queue + dac));
        }
    }
}
