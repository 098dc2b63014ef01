using System;
using System.Collections.Generic;
using System.Configuration;
using System.Data;
using Carto;
using Npgsql;
using Postgres;

namespace Reflection.Commands
{
    /// <summary>
    /// Queued by DigitiserQueue for a record with a parent: saves the record's JSON (InspectJson) as
    /// the inspectjson of the parent asset (Company, Foid), in PostgreSQL and in CARTO.
    /// </summary>
    public class UpdateInspectJson
    {
        public static bool Execute(Dictionary<string, string> parameters)
        {
            string company = parameters["Company"];
            string foid = parameters["Foid"];
            string inspectJson = parameters["InspectJson"].Trim();

            DataTable found = new PostgresHandler().FindFoidInTable(company, foid);
            if (found == null || found.Rows.Count == 0)
                throw new Exception("Parent asset " + foid + " not found");
            string table = found.Rows[0]["table"].ToString();

            using (NpgsqlConnection conn = new NpgsqlConnection(ConfigurationManager.AppSettings["postgres"]))
            {
                conn.Open();
                NpgsqlCommand cmd = new NpgsqlCommand($"update kglobal.{table} set inspectjson = @inspectjson where company = @company and foid = @foid", conn);
                cmd.Parameters.AddWithValue("inspectjson", inspectJson);
                cmd.Parameters.AddWithValue("company", company);
                cmd.Parameters.AddWithValue("foid", foid);
                cmd.ExecuteNonQuery();
            }

            // The CARTO SQL API takes no parameters: the values go in as quoted literals.
            Func<string, string> literal = value => "'" + value.Replace("'", "''") + "'";
            new CartoHandler().Query($"update {table} set inspectjson = {literal(inspectJson)} where company = {literal(company)} and foid = {literal(foid)}");
            return true;
        }
    }
}
