using System;
using System.Collections.Generic;
using System.Data;
using Carto;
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
            {
                throw new Exception("Parent asset " + foid + " not found");
            }
            string table = found.Rows[0]["table"].ToString();

            new PostgresHandler().UpdateInspectJson(table, company, foid, inspectJson);
            new CartoHandler().UpdateInspectJson(table, company, foid, inspectJson);
            return true;
        }
    }
}
