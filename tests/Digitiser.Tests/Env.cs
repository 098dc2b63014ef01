using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Npgsql;
using Tasks.Base;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Digitiser.Tests
{
    /// <summary>The folders, databases and records the tests share (settings: App.config).</summary>
    internal static class Env
    {
        public static readonly string Queue = QueueLocations.Locations.DigitiserQueue;

        // In the test runner's AppDomain, Mono's System.Web swaps in the web configuration (without
        // these app settings) the first time HttpEncoder.Current is read, as Asset's query parsing
        // does; the service's own domain keeps its settings. Setting the encoder first avoids that.
        static Env()
        {
            System.Web.Util.HttpEncoder.Current = System.Web.Util.HttpEncoder.Default;
        }
        public const string Pg = "Host=127.0.0.1;Port=5432;Database=backend;Username=backend;Password=backend";
        public const string Carto = "Host=127.0.0.1;Port=5432;Database=carto;Username=carto;Password=carto";

        /// <summary>Runs the task as its controller does, with a log file of the test run.</summary>
        /// <summary>One instance per task class: a task's log repository can be made once per process.</summary>
        public static void Run<T>() where T : TaskBase
        {
            var log = new FileInfo(Path.Combine(Path.GetTempPath(), "digitiser-tests", typeof(T).Name + ".log"));
            if (!Tasks.ContainsKey(typeof(T)))
            {
                Tasks[typeof(T)] = (T)Activator.CreateInstance(typeof(T), Trigger.WhenServiceStarts(), log);
            }
            Tasks[typeof(T)].Execute();
        }

        private static readonly Dictionary<Type, TaskBase> Tasks = new Dictionary<Type, TaskBase>();

        public static object Scalar(string connection, string sql, params object[] values)
        {
            using (var conn = new NpgsqlConnection(connection))
            {
                conn.Open();
                var cmd = new NpgsqlCommand(sql, conn);
                for (int i = 0; i < values.Length; i++)
                {
                    cmd.Parameters.AddWithValue("p" + i, values[i]);
                }
                return cmd.ExecuteScalar();
            }
        }

        /// <summary>A new company with its K-Portal k-config.txt; the queue folder emptied of records.</summary>
        public static string Company(string settings = "")
        {
            foreach (var file in Directory.Exists(Queue) ? Directory.GetFiles(Queue) : new string[0])
            {
                File.Delete(file);
            }
            string company = "T" + Guid.NewGuid().ToString("N").Substring(0, 8);
            string folder = System.Configuration.ConfigurationManager.AppSettings["KPortalDataPath"] + "/" + company;
            Directory.CreateDirectory(folder);
            File.WriteAllText(folder + "/k-config.txt", "{\"DigitiseCheckFieldUser\":false,\"SENDEMAILTO\":\"ops@backend.test\"" + settings + "}");
            return company;
        }

        public static string Point(double lng, double lat)
        {
            return $"{{\"lat\":{lat},\"lng\":{lng},\"eastnorth\":{{\"x\":0,\"y\":0}}}}";
        }

        /// <summary>A digitiser record as the apps post it: a query string holding the record's JSON.</summary>
        public static string Dac(string company, string form, string type, string data, params string[] points)
        {
            return $"msgID=1&company={company}&project=P1&formname={form}&Foid={form}-{Guid.NewGuid():N}&fieldUser=u1&jobname=J1" +
                $"&digitiserjson=[{{\"type\":\"{type}\",\"points\":[{string.Join(",", points)}],\"data\":{data}}}]";
        }

        public static string Put(string folder, string text, string extension)
        {
            Directory.CreateDirectory(folder);
            string name = Guid.NewGuid().ToString("N") + extension;
            File.WriteAllText(Path.Combine(folder, name), text);
            return name;
        }

        /// <summary>Inserts an asset straight into PostgreSQL and the CARTO stand-in.</summary>
        public static void Asset(string table, string company, string foid, string featclass, string jobname, string json, string wkt)
        {
            Scalar(Pg, $"insert into kglobal.{table} (foid, featclass, company, jobname, project, json, geom) values (@p0, @p1, @p2, @p3, 'P1', @p4, ST_GeomFromText(@p5, 4326))", foid, featclass, company, jobname, json, wkt);
            Scalar(Carto, $"insert into {table} (foid, featclass, company, jobname, project, json, the_geom) values (@p0, @p1, @p2, @p3, 'P1', @p4, ST_GeomFromText(@p5, 4326))", foid, featclass, company, jobname, json, wkt);
        }

        public static string[] Files(string folder, string pattern = "*")
        {
            return Directory.Exists(folder) ? Directory.GetFiles(folder, pattern).Select(Path.GetFileName).ToArray() : new string[0];
        }
    }
}
