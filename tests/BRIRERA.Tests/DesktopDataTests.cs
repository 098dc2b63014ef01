using System;
using System.IO;
using System.Linq;
using System.Reflection;
using BRIRERA.Tasks;
using ClosedXML.Excel;
using pelritoExternalData;
using Xunit;

namespace BRIRERA.Tests
{
    public class DesktopDataTests
    {
        private const string Folder = "/var/tmp/backend/tests/brirera/desktop/";
        private const string Records =
            "{_CLASS:\"Pole\",_FOID:\"P1\",_GEOM:\"POINT(530000.5 180000.25 12)\",Height:\"9\",Owner:\"North\"},\r\n" +
            "{_CLASS:\"Pole\",_FOID:\"P2\",_GEOM:\"POINT(530010 180020 14)\",Height:\"11\",Owner:\"South\"},\r\n" +
            "{_CLASS:\"Cable\",_FOID:\"C1\",_GEOM:\"LINESTRING(530000.5 180000.25,530010 180020)\",Voltage:\"11kV\"},\r\n";

        public DesktopDataTests()
        {
            if (Directory.Exists(Folder))
            {
                Directory.Delete(Folder, true);
            }
            Directory.CreateDirectory(Folder);
        }

        [Fact]
        public void JFLRoundTripsThroughAShapefileAndUpdatesGoBackIn()
        {
            var source = new DesktopExternalDataSource();
            File.WriteAllText(Folder + "Pole.JFL", Records.Substring(0, Records.IndexOf("{_CLASS:\"Cable\"")));
            source.GenericConversion(Folder + "*.JFL", Folder + "Pole.shp");
            source.GenericConversion(Folder + "Pole.shp", Folder + "Back.JFL");
            Assert.Equal(File.ReadAllText(Folder + "Pole.JFL"), File.ReadAllText(Folder + "Back.JFL"));

            File.Delete(Folder + "Back.JFL");
            File.WriteAllText(Folder + "Pole.JFL", "{_CLASS:\"Pole\",_FOID:\"P2\",_GEOM:\"POINT(1 2 3)\",Height:\"12\"},\r\n{_CLASS:\"Pole\",_FOID:\"P3\",_GEOM:\"POINT (4 5)\",Owner:\"East\"},\r\n");
            source.GenericConversion(Folder + "*.JFL", Folder + "Pole.shp");
            source.GenericConversion(Folder + "Pole.shp", Folder + "Back.JFL");
            Assert.Equal(new[]
            {
                "{_CLASS:\"Pole\",_FOID:\"P1\",_GEOM:\"POINT(530000.5 180000.25 12)\",Height:\"9\",Owner:\"North\"},",
                "{_CLASS:\"Pole\",_FOID:\"P2\",_GEOM:\"POINT(1 2 3)\",Height:\"12\",Owner:\"South\"},",
                "{_CLASS:\"Pole\",_FOID:\"P3\",_GEOM:\"POINT(4 5 0)\",Height:\"\",Owner:\"East\"},",
            }, File.ReadAllLines(Folder + "Back.JFL"));
        }

        [Fact]
        public void WeeklyReportTurnsTheDesktopDatabaseIntoThreeSpreadsheets()
        {
            // pelritoUtils finds the K-matic folder through Redirect.txt beside its assembly.
            string kmatic = Folder + "kmatic";
            Directory.CreateDirectory(kmatic);
            File.WriteAllText(Path.GetDirectoryName(typeof(WeeklyReport).Assembly.Location) + "/Redirect.txt", kmatic);
            File.WriteAllText(Folder + "a.jfl", Records);
            new DesktopExternalDataSource().LoadExternalDBFromJFL(kmatic + "/DesktopData/K-DesktopData.db", Folder + "a.jfl");

            // Execute writes only on Fridays; the same steps are run below on any day.
            var task = ConfiguredTasks.Get<WeeklyReport>();
            task.Execute();
            Assert.Equal(DateTime.Now.DayOfWeek == DayOfWeek.Friday, File.Exists(kmatic + "/temp/FullDump.XLSX"));
            Step(task, "ExportToFullDumpJFL");
            foreach (var name in new[] { "FullDump", "HighExposure", "MV Inventry" })
            {
                Step(task, "ExportFullDump", name);
                using (var book = new XLWorkbook(kmatic + "/temp/" + name + ".XLSX"))
                {
                    Assert.Equal(new[] { "Cable", "Pole" }, book.Worksheets.Select(s => s.Name));
                    var poles = book.Worksheet("Pole");
                    Assert.Equal("_FOID X Y Z Height Owner", string.Join(" ", poles.Row(1).CellsUsed().Select(c => c.GetString())));
                    Assert.Equal("P2 530010.000 180020.000 14.000 11 South", string.Join(" ", poles.Row(3).CellsUsed().Select(c => c.GetString())));
                    Assert.Equal("C1 LINESTRING(530000.5 180000.25,530010 180020) 11kV", string.Join(" ", book.Worksheet("Cable").Row(2).CellsUsed().Select(c => c.GetString())));
                }
            }
        }

        [Fact]
        public void GridPointsSouthOfTheTrueOriginConvertBack()
        {
            var coords = new pelrito.UKCoordSys();
            double e, n, z, lat, lng, alt;
            // An empty grid-shift file: OSGB's conversions then add no shift.
            File.WriteAllText(Folder + "OSTN02.dat", "");
            foreach (double[] point in new[] { new[] { 1, 48.9, -2.5 }, new[] { 2, 51.9, -8.47 }, new[] { 3, 51.9, -8.47 } })
            {
                Assert.True(coords.SetCoordSystem((int)point[0], Folder + "OSTN02.dat"));
                Assert.True(coords.LatLngAltToENZ(point[1], point[2], 0, out e, out n, out z));
                Assert.True(coords.ENZToLatLngAlt(e, n, z, out lat, out lng, out alt));
                Assert.Equal(point[1], lat, 6);
                Assert.Equal(point[2], lng, 6);
            }
        }

        [Fact]
        public void ScaledDegreeConversionsReportSuccess()
        {
            var coords = new pelrito.UKCoordSys();
            double e, n, z, lat, lng, alt;
            coords.SetCoordSystem(4, "");
            Assert.True(coords.LatLngAltToENZ(51.5, -0.25, 7, out e, out n, out z));
            Assert.Equal(new[] { -25000.0, 5150000.0 }, new[] { e, n });
            Assert.True(coords.ENZToLatLngAlt(e, n, z, out lat, out lng, out alt));
            Assert.Equal(new[] { 51.5, -0.25 }, new[] { lat, lng });
        }

        private static void Step(WeeklyReport task, string method, params object[] args)
        {
            typeof(WeeklyReport).GetMethod(method, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(task, args);
        }
    }
}
