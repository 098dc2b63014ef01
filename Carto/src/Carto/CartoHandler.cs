using Carto.Models;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;

namespace Carto
{
    /// <summary>
    /// The program's CARTO client: the SQL API (one statement, answered with rows) and the Batch API
    /// (jobs run in the background) at the address of the CartoSqlApi setting, with the CartoApiKey
    /// setting as the key. The SQL API takes no parameters, so values go in as quoted literals.
    /// </summary>
    public class CartoHandler
    {
        private readonly string sqlApi = ConfigurationManager.AppSettings["CartoSqlApi"];
        private readonly string apiKey = ConfigurationManager.AppSettings["CartoApiKey"];
        private static readonly string[] Tables = { "tblasset", "tblasset_line", "tblasset_area" };

        /// <summary>Runs one statement through the SQL API and returns the rows it reports.</summary>
        public long ExecuteWebRequest(string sql)
        {
            return Query(sql).total_rows;
        }

        public CartoResponse Query(string sql)
        {
            var form = new System.Collections.Specialized.NameValueCollection { { "q", sql }, { "api_key", apiKey } };
            return JsonConvert.DeserializeObject<CartoResponse>(Send(client => Encoding.UTF8.GetString(client.UploadValues(sqlApi, form))));
        }

        /// <summary>Creates a Batch API job running the statements in order.</summary>
        public CartoJobResponse CreateCartoJob(string[] sql)
        {
            string body = JsonConvert.SerializeObject(new { query = sql });
            return JsonConvert.DeserializeObject<CartoJobResponse>(Send(client =>
            {
                client.Headers[HttpRequestHeader.ContentType] = "application/json";
                return client.UploadString(JobUrl(""), body);
            }));
        }

        /// <summary>
        /// Reads the job's status every second until it is done (true), failed or cancelled (false),
        /// or the minutes have passed (false).
        /// </summary>
        public bool CartoWaitForJob(CartoJobResponse job, int minutes)
        {
            DateTime until = DateTime.Now.AddMinutes(minutes);
            while (true)
            {
                job = JsonConvert.DeserializeObject<CartoJobResponse>(Send(client => client.DownloadString(JobUrl("/" + job.job_id))));
                if (job.status == "done")
                {
                    return true;
                }
                if (job.status == "failed" || job.status == "cancelled" || DateTime.Now > until)
                {
                    return false;
                }
                Thread.Sleep(1000);
            }
        }

        public bool SetIsDeletedByJobname(string table, string company, string jobName)
        {
            Query($"update {table} set isdeleted = true where company = {Literal(company)} and jobname = {Literal(jobName)}");
            return true;
        }

        /// <summary>The statement that adds the attribute to the json of GL- assets inside the polygon.</summary>
        public string AddAttributeInsidePolygon(string table, string company, string polygon, string attribute, string value)
        {
            return AddAttributeWhere(table, company, attribute, value, $"ST_Within(the_geom, ST_GeomFromText({Literal(polygon)}, 4326))");
        }

        /// <summary>The statement that adds the attribute to GL- lines whose middle is inside the polygon.</summary>
        public string AddAttributeMiddleInsidePolygon(string table, string company, string polygon, string attribute, string value)
        {
            return AddAttributeWhere(table, company, attribute, value, $"ST_Within(ST_LineInterpolatePoint(the_geom, 0.50), ST_GeomFromText({Literal(polygon)}, 4326)) and ST_GeometryType(the_geom) = 'ST_LineString'");
        }

        private static string AddAttributeWhere(string table, string company, string attribute, string value, string where)
        {
            return $"update {table} set json = (json::jsonb || jsonb_build_object({Literal(attribute)}, {Literal(value)}))::text where company = {Literal(company)} and featclass like 'GL-%' and {where}";
        }

        public bool UpdateCableWorksId(string company, string foid, string worksId)
        {
            Query($"update tblasset_line set json = (coalesce(json, '{{}}')::jsonb || jsonb_build_object('worksid', {Literal(worksId)}))::text where company = {Literal(company)} and featclass = 'GL-cables' and foid = {Literal(foid)}");
            return true;
        }

        public bool UpdateInspectJson(string table, string company, string foid, string inspectJson)
        {
            Query($"update {table} set inspectjson = {Literal(inspectJson)} where company = {Literal(company)} and foid = {Literal(foid)}");
            return true;
        }

        public bool DeleteLayerByJobName(string company, string jobName, string layerId)
        {
            foreach (string table in Tables)
            {
                Query($"delete from {table} where company = {Literal(company)} and featclass like {Literal(layerId + "%")} and jobname = {Literal(jobName)}");
            }
            return true;
        }

        public bool DuplicateLayerByJobName(string company, string jobName, string layerId, string newLayerId)
        {
            string layer = Literal(layerId), newLayer = Literal(newLayerId);
            foreach (string table in Tables)
            {
                Query($@"insert into {table} (foid, featclass, the_geom, fielduser, lastedit, json, company, jobname, inspectjson, syncstatus, allowdeletion, kcapdate, created, modified, project, editable, deletable, isdeleted, lastinspectionid)
                    select {newLayer} || replace(foid, {layer}, ''), replace(featclass, {layer}, {newLayer}), the_geom, fielduser, lastedit, json, company, replace(jobname, {layer}, {newLayer}), inspectjson, syncstatus, true, kcapdate, created, modified,
                    project, true, true, isdeleted, lastinspectionid from {table} where company = {Literal(company)} and featclass like {Literal(layerId + "%")} and jobname = {Literal(jobName)}");
            }
            return true;
        }

        /// <summary>
        /// Writes the asset's data into its CARTO table (cartotable, keyed by cartofoidfield and
        /// cartoprimarykey): a row is added for a new foid, then the known columns are set; geom is
        /// a SQL expression and goes into the_geom.
        /// </summary>
        public bool InsertAsset(Dictionary<string, object> AssetData)
        {
            var data = (Dictionary<string, object>)AssetData["data"];
            string table = AssetData["cartotable"].ToString(), key = AssetData["cartoprimarykey"].ToString(), foidField = AssetData["cartofoidfield"].ToString();
            string find = $"select {key} from {table} where {foidField} = {Literal(data["foid"].ToString())} order by {key} desc limit 1";
            CartoResponse found = Query(find);
            if (found.total_rows == 0)
            {
                found = Query($"insert into {table} ({foidField}) values ({Literal(data["foid"].ToString())}) returning {key}");
            }
            int id = found.Rows[0].cartodb_id;

            // As in PostgresHandler.InsertAsset: the asset tables take their known columns, other tables every key.
            bool assetTable = table.Contains("tblasset");
            string[] tableColumns = { "color", "featclass", "fielduser", "lastedit", "json", "company", "jobname", "inspectjson", "syncstatus", "allowdeletion", "kcapdate", "created", "modified", "project", "editable", "deletable", "isdeleted", "lastinspectionid" };
            var sets = data.Where(item => item.Key.ToLower() == "geom").Select(item => $"the_geom = {item.Value}")
                .Concat(data.Where(item => item.Key.ToLower() != "geom" && (!assetTable || tableColumns.Contains(item.Key.ToLower()))).Select(item => $"{item.Key.ToLower()} = {Literal(item.Value?.ToString() ?? "")}"));
            Query($"update {table} set {string.Join(", ", sets)} where {key} = {id}");
            return true;
        }

        /// <summary>Makes one request; an error answer is thrown with the error text CARTO sent.</summary>
        private static string Send(Func<WebClient, string> request)
        {
            using (WebClient client = new WebClient { Encoding = Encoding.UTF8 })
            {
                try
                {
                    return request(client);
                }
                catch (WebException e)
                {
                    if (e.Response == null)
                    {
                        throw;
                    }
                    using (var reader = new System.IO.StreamReader(e.Response.GetResponseStream()))
                    {
                        throw new Exception("CARTO: " + string.Join("; ", JObject.Parse(reader.ReadToEnd())["error"].Values<string>()), e);
                    }
                }
            }
        }

        private string JobUrl(string job)
        {
            return sqlApi + "/job" + job + "?api_key=" + Uri.EscapeDataString(apiKey);
        }

        private static string Literal(string value)
        {
            return "'" + value.Replace("'", "''") + "'";
        }
    }
}
