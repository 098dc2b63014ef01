/*
 * Tests ProcessReports and its EmailReport command with this project's App.config. Each test
 * instance gets a fresh id that is used as the workbook name and in the subject, so files from
 * other tests cannot match. The constructor clears the Locations.Digitiser folder and waits until
 * early in a minute. Definition builds a report due at the given moment, and the tests then check
 * either the workbook and .email file written under Locations.MessageQueue together with LastSent
 * written back into the definition, or that nothing was queued.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using ClosedXML.Excel;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using QueueLocations;
using ReportGenerator.Commands;
using ReportGenerator.Tasks;
using Tasks.Base;
using Xunit;

namespace ReportGenerator.Tests
{
    /// <summary>
    /// ProcessReports and its command EmailReport, with the settings of this project's App.config and
    /// the report SQL run on the PostgreSQL server on 127.0.0.1.
    /// </summary>
    public class ReportTests
    {
        /// <summary>
        /// Two rows: the URL in Alice's link column becomes a hyperlink cell showing "Open", while
        /// Bob's 'none' stays plain text.
        /// </summary>
        private const string Rows = "select * from (values ('Alice', 'https://example.test/a'), ('Bob', 'none')) as t(name, link)";
        /// <summary>
        /// xUnit makes a new instance per test, so every test has its own id.
        /// </summary>
        private readonly string id = Guid.NewGuid().ToString("N");

        public ReportTests()
        {
            if (Directory.Exists(Locations.Digitiser))
            {
                Directory.Delete(Locations.Digitiser, true);
            }
            // EmailReport compares the time to the minute: start early in a minute.
            while (DateTime.Now.Second > 50)
            {
                // Stopping at second 50 leaves about ten seconds before the minute changes, so
                // ScheduledTime still equals the current short time when EmailReport compares
                // them.
                Thread.Sleep(1000);
            }
        }

        private Dictionary<string, string> Definition(DateTime when, string lastSent = "", string sql = Rows)
        {
            // ScheduledDay and ScheduledTime come from when; an empty LastSent means the report
            // has never been sent.
            return new Dictionary<string, string>
            {
                ["Company"] = "Acme", ["LastSent"] = lastSent, ["ScheduledDay"] = when.DayOfWeek.ToString(),
                ["ScheduledTime"] = when.ToShortTimeString(), ["SQL"] = sql, ["FileName"] = id + ".xlsx",
                ["Recipients"] = "boss@example.test", ["Subject"] = "Report " + id, ["Body"] = "The weekly report."
            };
        }

        [Fact]
        public void ProcessReportsSendsADueReportThroughTheMessageQueue()
        {
            Directory.CreateDirectory(Locations.ReportGeneratorQueue);
            var definition = Locations.ReportGeneratorQueue + id + ".rgf";
            // The definition file has the same Command plus Parameters array shape that
            // ProcessReports reads.
            File.WriteAllText(definition, JsonConvert.SerializeObject(new { Command = "EmailReport", Parameters = new[] { Definition(DateTime.Now) } }));

            // Execute runs once on this thread; the log file goes to the temp folder.
            new ProcessReports(Trigger.WhenServiceStarts(), new FileInfo(Path.Combine(Path.GetTempPath(), "report-tests.log"))).Execute();

            // The workbook lies where MessageQueue reads attachments.
            using (var workbook = new XLWorkbook(Locations.MessageQueue + "attachments\\" + id + ".xlsx"))
            {
                var sheet = workbook.Worksheet("Data");
                Assert.Equal(new[] { "name", "link" }, sheet.Row(1).Cells(1, 2).Select(x => x.GetString()));
                // The range's cells are read row by row: A2, B2, A3, B3.
                Assert.Equal(new[] { "Alice", "Open", "Bob", "none" }, sheet.Range("A2:B3").Cells().Select(x => x.GetString()));
                Assert.Equal("https://example.test/a", sheet.Cell("B2").Hyperlink.ExternalAddress.ToString());
            }
            // Single also asserts that exactly one email was queued.
            var email = JObject.Parse(File.ReadAllText(Directory.EnumerateFiles(Locations.MessageQueue, "*.email").Single()));
            Assert.Equal(id + ".xlsx", (string)email["Attachments"]);
            Assert.Equal("Report " + id, (string)email["Subject"]);
            var sent = JObject.Parse(File.ReadAllText(definition));
            // LastSent is written back as today's short date, the same form the theory below uses
            // for an already-sent report.
            Assert.Equal(DateTime.Now.ToShortDateString(), (string)sent["Parameters"][0]["LastSent"]);
        }

        [Fact]
        public void EmailReportQueuesTheReportWithoutTheLoneWorkerTemplate()
        {
            // The templates folder is removed so the report must be queued without it.
            var templates = Path.Combine(AppContext.BaseDirectory, "templates");
            if (Directory.Exists(templates))
            {
                Directory.Delete(templates, true);
            }

            Assert.True(EmailReport.Execute(Definition(DateTime.Now)));
            Assert.Single(Directory.EnumerateFiles(Locations.MessageQueue, "*.email"));
        }

        [Fact]
        public void EmailReportRunsItsSqlOnce()
        {
            // The SQL inserts a row and returns it; a count of exactly one shows the query ran
            // once and not, for example, once more to build the workbook.
            Assert.True(EmailReport.Execute(Definition(DateTime.Now, sql: $"insert into kglobal.tblasset (foid, company) values ('{id}', 'report-tests') returning foid")));

            using (var conn = new Npgsql.NpgsqlConnection(System.Configuration.ConfigurationManager.AppSettings["postgres"]))
            {
                conn.Open();
                // count(*) is bigint, hence 1L.
                Assert.Equal(1L, new Npgsql.NpgsqlCommand($"select count(*) from kglobal.tblasset where foid = '{id}'", conn).ExecuteScalar());
            }
        }

        /// <summary>
        /// Cases: due tomorrow, due a minute later, already sent today, and a query with no rows;
        /// each must return false and queue nothing.
        /// </summary>
        [Theory]
        [InlineData(1, 0, false, Rows)]
        [InlineData(0, 1, false, Rows)]
        [InlineData(0, 0, true, Rows)]
        [InlineData(0, 0, false, Rows + " where false")]
        public void EmailReportSendsNothingOffScheduleOnceSentOrWithoutRows(int days, int minutes, bool sentToday, string sql)
        {
            var when = DateTime.Now.AddDays(days).AddMinutes(minutes);
            var parameters = Definition(when, sentToday ? DateTime.Now.ToShortDateString() : "", sql);

            Assert.False(EmailReport.Execute(parameters));
            // Passes if the message queue folder is missing or empty.
            Assert.False(Directory.Exists(Locations.MessageQueue) && Directory.EnumerateFiles(Locations.MessageQueue).Any());
        }
    }
}
