/*
 * Tests the ProcessFiles task obtained through the service's own configuration loader. Each test
 * writes JSON command files into the queue folder and runs the task once through Execute. Each
 * command file holds a Command name and a one-element Parameters array. The test then checks where
 * each file ended up (~Completed, ~Failed or still in the queue), what the task wrote back into it
 * (LastError, LastExecution), and the rows in the backend and carto PostgreSQL databases. The
 * constructor empties the queue and deletes the test company's rows before every test, and every
 * database check goes through Sql, which opens a new connection per call.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using Newtonsoft.Json.Linq;
using Npgsql;
using Tasks.Base;
using Xunit;

namespace Reflection.Tests
{
    /// <summary>
    /// ProcessFiles as App.config lists it, run on command files in its queue, against PostgreSQL
    /// (database backend) and the CARTO stand-in (its database carto); .ci/servers starts both.
    /// </summary>
    public class ProcessFilesTests
    {
        /// <summary>
        /// Rows are removed with like Company + "%", which also catches derived companies such as
        /// the "_old" one in the archive test.
        /// </summary>
        private const string Company = "reflection-tests";
        /// <summary>
        /// Backslashes become forward slashes so that this path and the '/' suffixes appended below
        /// agree; file names are appended directly, so the path must end in a separator.
        /// </summary>
        private static readonly string Queue = SQLExecuter.Models.QueueLocations.SQLExecuterQueue.Replace('\\', '/');

        public ProcessFilesTests()
        {
            // Removing the whole tree also clears ~Completed, ~Failed and a ~pause.txt left by an
            // earlier test, which would otherwise stop every later run.
            if (Directory.Exists(Queue))
            {
                Directory.Delete(Queue, true);
            }
            foreach (string table in new[] { "tblasset", "tblasset_line", "tblasset_area" })
            {
                // Both schemas are cleared because ArchiveIsDeleted moves rows from kglobal into
                // archived.
                Sql("backend", $"delete from kglobal.{table} where company like @p0; delete from archived.{table} where company like @p0", Company + "%");
                Sql("carto", $"delete from {table} where company like @p0", Company + "%");
            }
        }

        [Fact]
        public void ExecuteSqlRunsShortStatementsAndLongOnesAsABatchJob()
        {
            Sql("carto", "insert into tblasset (foid, company, json) values ('F1', @p0, '{}'), ('F2', @p0, '{}')", Company);
            // The stored value is a JSON string: a quote, 1600 x's and a quote, 1602 characters in
            // all, which is the length asserted below.
            string longSql = $"update tblasset set json = '\"{new string('x', 1600)}\"' where company = '{Company}' and foid = 'F2'";

            // PostgresSQL is given as the text "[]" while CartoSQL is a real array holding one
            // short and one long statement.
            Run("execute.djc", "ExecuteSQL", new JObject { ["PostgresSQL"] = "[]", ["CartoSQL"] = new JArray($"update tblasset set color = 'red' where company = '{Company}' and foid = 'F1'", longSql) });

            Assert.True(File.Exists(Queue + "~Completed/execute.djc"));
            Assert.Equal("red", Sql("carto", "select color from tblasset where company = @p0 and foid = 'F1'", Company));
            Assert.Equal(1602, Sql("carto", "select length(json) from tblasset where company = @p0 and foid = 'F2'", Company));
        }

        [Fact]
        public void SetIsDeletedByJobNameFlagsTheJobsAssetsInBothDatabases()
        {
            // F1 and L1 belong to job J1 across two tables; F2 belongs to J2 and must stay
            // unflagged.
            Sql("backend", "insert into kglobal.tblasset (foid, company, jobname) values ('F1', @p0, 'J1'), ('F2', @p0, 'J2'); insert into kglobal.tblasset_line (foid, company, jobname) values ('L1', @p0, 'J1')", Company);
            Sql("carto", "insert into tblasset (foid, company, jobname) values ('F1', @p0, 'J1'), ('F2', @p0, 'J2'); insert into tblasset_line (foid, company, jobname) values ('L1', @p0, 'J1')", Company);

            Run("setisdeleted.djc", "SetIsDeletedByJobName", new JObject { ["Company"] = Company, ["JobName"] = "J1" });

            Assert.True(File.Exists(Queue + "~Completed/setisdeleted.djc"));
            // {0} is filled by string.Format with "kglobal." for backend and nothing for carto;
            // the ordered string_agg over both tables gives "F1,L1".
            string flagged = "select string_agg(foid, ',' order by foid) from (select foid, company, isdeleted from {0}tblasset union all select foid, company, isdeleted from {0}tblasset_line) a where company = @p0 and isdeleted";
            Assert.Equal("F1,L1", Sql("backend", string.Format(flagged, "kglobal."), Company));
            Assert.Equal("F1,L1", Sql("carto", string.Format(flagged, ""), Company));
        }

        [Fact]
        public void ArchiveIsDeletedArchivesAndDeletesFlaggedAssetsAndFlagsOldOnesInCarto()
        {
            Sql("backend", "insert into kglobal.tblasset (foid, company, isdeleted) values ('F1', @p0, true), ('F2', @p0, false)", Company);
            // F3 has the company reflection-tests_old and an old modified time; the expected end
            // state keeps F2, flags F3 and removes F1.
            Sql("carto", "insert into tblasset (foid, company, isdeleted, modified) values ('F1', @p0, true, now()), ('F2', @p0, false, now()), ('F3', @p0 || '_old', false, '2019-06-01')", Company);

            Run("archive.djc", "ArchiveIsDeleted", new JObject { ["Schema"] = "kglobal" });

            Assert.True(File.Exists(Queue + "~Completed/archive.djc"));
            Assert.Equal("F2", Sql("backend", "select string_agg(foid, ',') from kglobal.tblasset where company = @p0", Company));
            Assert.Equal("F1", Sql("backend", "select string_agg(foid, ',') from archived.tblasset where company = @p0", Company));
            // The CARTO jobs run on after the command returns.
            string carto = "select string_agg(foid || ':' || isdeleted, ',' order by foid) from tblasset where company like @p0";
            // Polls up to 50 times, 200 ms apart, so about 10 seconds, and stops early once the
            // expected text appears; the assert after it reports what was actually there.
            for (int i = 0; i < 50 && (string)Sql("carto", carto, Company + "%") != "F2:false,F3:true"; i++)
            {
                Thread.Sleep(200);
            }
            Assert.Equal("F2:false,F3:true", Sql("carto", carto, Company + "%"));
        }

        [Fact]
        public void AFailingOrUnknownCommandLandsInFailedWithItsError()
        {
            // The non-null fourth argument only keeps Run from executing, so both files are
            // processed in one pass; the column colour does not exist, so PostgreSQL's own error
            // text ends up in LastError.
            Run("mistake.sql", "ExecuteSQL", new JObject { ["PostgresSQL"] = "[]", ["CartoSQL"] = new JArray("update tblasset set colour = 'red'") }, "unknown.djc");
            File.WriteAllText(Queue + "unknown.djc", "{\"Command\":\"NoSuchCommand\",\"Parameters\":[{}]}");
            Execute();

            Assert.Contains("column \"colour\" of relation \"tblasset\" does not exist", LastError("~Failed/mistake.sql"));
            // Only non-emptiness is checked because the text for an unknown command is not pinned
            // down.
            Assert.NotEmpty(LastError("~Failed/unknown.djc"));
        }

        [Fact]
        public void AFileThatIsNoCommandOrABatchJobThatFailsLandsInFailed()
        {
            // A statement this long takes the batch path, and its unknown column makes the job
            // fail, which the task reports as "did not finish".
            string longSql = $"update tblasset set colour = '{new string('x', 1600)}' where company = '{Company}'";
            Run("job.djc", "ExecuteSQL", new JObject { ["PostgresSQL"] = "[]", ["CartoSQL"] = new JArray(longSql) }, "broken.djc");
            // Truncated JSON and an empty file cannot be parsed as commands; both must reach
            // ~Failed byte for byte unchanged.
            File.WriteAllText(Queue + "broken.djc", "{\"Command\": \"ExecuteSQL\", \"Parameters\": [{");
            File.WriteAllText(Queue + "empty.djc", "");
            Execute();

            Assert.Equal("{\"Command\": \"ExecuteSQL\", \"Parameters\": [{", File.ReadAllText(Queue + "~Failed/broken.djc"));
            Assert.Equal("", File.ReadAllText(Queue + "~Failed/empty.djc"));
            Assert.Contains("did not finish", LastError("~Failed/job.djc"));
        }

        [Fact]
        public void MoveOnCompletionAndMoveOnFailFalseKeepTheFileInTheQueue()
        {
            // MoveOnCompletion is the string "false" here, while the next file gives MoveOnFail as
            // a JSON boolean.
            Run("kept.djc", "SetIsDeletedByJobName", new JObject { ["Company"] = Company, ["JobName"] = "J1", ["MoveOnCompletion"] = "false" }, "failed.djc");
            // Without Company and JobName the command throws KeyNotFoundException, which is
            // recorded in LastError.
            File.WriteAllText(Queue + "failed.djc", "{\"Command\":\"SetIsDeletedByJobName\",\"Parameters\":[{\"MoveOnFail\":false}]}");
            Execute();

            // A successful run leaves LastError as an empty string rather than removing it.
            Assert.Equal("", LastError("kept.djc"));
            Assert.Contains("KeyNotFoundException", LastError("failed.djc"));
            // Neither target folder is even created when both flags keep the files in place.
            Assert.False(Directory.Exists(Queue + "~Completed") || Directory.Exists(Queue + "~Failed"));
        }

        [Fact]
        public void APausedQueueRunsNoFile()
        {
            Directory.CreateDirectory(Queue);
            // The pause marker exists before Run writes and executes the command file.
            File.WriteAllText(Queue + "~pause.txt", "");
            Run("paused.djc", "SetIsDeletedByJobName", new JObject { ["Company"] = Company, ["JobName"] = "J1" });

            // A missing LastExecution shows the file was never run.
            Assert.Null(JObject.Parse(File.ReadAllText(Queue + "paused.djc"))["Parameters"][0]["LastExecution"]);
        }

        /// <summary>Writes the command file, then (unless more files are to come) runs the queue once.</summary>
        private static void Run(string file, string command, JObject parameters, string more = null)
        {
            Directory.CreateDirectory(Queue);
            // Parameters is a one-element array; LastError and the pause test read index 0.
            File.WriteAllText(Queue + file, new JObject { ["Command"] = command, ["Parameters"] = new JArray(parameters) }.ToString());
            // more is only a signal that the caller will write further files and call Execute
            // itself; its value is not used.
            if (more == null)
            {
                Execute();
            }
        }

        /// <summary>Program's own loader reads this assembly's App.config once; its one task is ProcessFiles.</summary>
        private static readonly Lazy<TaskBase> Task = new Lazy<TaskBase>(() =>
            ((List<TaskBase>)Assembly.Load("Tasks.Service").GetType("Tasks.Service.Program")
                .GetMethod("LoadTasksFromApplicationConfig", BindingFlags.NonPublic | BindingFlags.Static).Invoke(null, null)).Single());

        private static void Execute()
        {
            // IsType both checks the configured task's type and returns it typed; the Lazy loads
            // the configuration once per process.
            Assert.IsType<SQLExecuter.Tasks.ProcessFiles>(Task.Value).Execute();
        }

        private static string LastError(string file)
        {
            // Returns null when the task has not written LastError.
            return (string)JObject.Parse(File.ReadAllText(Queue + file))["Parameters"][0]["LastError"];
        }

        /// <summary>Runs the SQL, its values given as @p0, @p1, ...; returns the first column of the first row.</summary>
        private static object Sql(string database, string sql, params object[] values)
        {
            // Each database uses its own name as user name and password.
            using (var conn = new NpgsqlConnection($"Host=127.0.0.1;Database={database};Username={database};Password={database}"))
            {
                conn.Open();
                var command = new NpgsqlCommand(sql, conn);
                for (int i = 0; i < values.Length; i++)
                {
                    // Values bind as p0, p1, ... in order and are referenced as @p0, @p1 in the
                    // SQL.
                    command.Parameters.AddWithValue("p" + i, values[i]);
                }
                object value = command.ExecuteScalar();
                // bigint results such as count(*) become int so they equal int literals, and
                // DBNull, for example from string_agg over no rows, becomes null.
                return value is long count ? (int)count : value is DBNull ? null : value;
            }
        }
    }
}
