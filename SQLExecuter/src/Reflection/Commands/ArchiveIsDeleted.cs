/*
 * For each of three asset tables that holds rows flagged isdeleted, copies those rows from the
 * given Postgres schema into the archived schema and deletes them from the source once the copy
 * succeeds. It also queues two CARTO jobs for that table, one deleting flagged rows and one
 * flagging further rows. Tables with no flagged rows are skipped.
 */
using Carto;
using Carto.Models;
using Postgres;
using System.Collections.Generic;

namespace Reflection.Commands
{
    public class ArchiveIsDeleted
    {
        public static bool Execute(Dictionary<string, string> parameters)
        {
            bool archived = false;
            bool deleted = false;
            PostgresHandler pgh = new PostgresHandler();
            string schema = parameters["Schema"];
            string quotedSchema = QuoteIdentifier(schema);

            string[] tables = { "tblasset", "tblasset_line", "tblasset_area" };

            foreach (string table in tables)
            {
                long deletedCount = pgh.GetIsDeletedCount(schema, table);
                if (deletedCount > 0)
                {
                    string insert = string.Format("insert into archived.{1} select * from {0}.{1} where isdeleted = true", quotedSchema, table);
                    int timeout = 240;
                    if (parameters.ContainsKey("TimeOut")) int.TryParse(parameters["TimeOut"], out timeout);
                    archived = pgh.Execute(insert, timeout);

                    if (archived)
                    {
                        // write the delete
                        string delete = string.Format("delete from {0}.{1} where isdeleted = true", quotedSchema, table);
                        // Runs only after a successful copy, so rows are not removed before they
                        // exist in the archive.
                        deleted = pgh.Execute(delete, 240);
                    }

                    CartoHandler ch = new CartoHandler();
                    string deleteSQL = string.Format("delete from {0} where isdeleted = true", table);
                    string[] sql = { deleteSQL };
                    ch.CreateCartoJob(sql);

                    string archiveSQL = string.Format("update {0} set isdeleted=true where company Ilike '%_old' and modified< '2020-jan-01 00:00:00'", table);
                    string[] sql2 = { archiveSQL};
                    ch.CreateCartoJob(sql2);
                }
            }
            // Both flags hold only the last table that had flagged rows, and both stay false when
            // no table had any.
            return archived & deleted;
        }

        private static string QuoteIdentifier(string name)
        {
            // Lowercases the name, doubles any embedded quote and wraps the result in quotes, so
            // Ab"c becomes "ab""c"; null gives an empty quoted name.
            return "\"" + (name ?? "").ToLowerInvariant().Replace("\"", "\"\"") + "\"";
        }
    }
}
