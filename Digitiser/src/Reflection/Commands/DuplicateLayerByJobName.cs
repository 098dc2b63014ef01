/*
 * Copies a job's layer to a new layer id in Postgres and then in Carto, clearing any existing
 * destination layer in each store first.
 */
using Carto;
using Postgres;
using System;
using System.Collections.Generic;

namespace Reflection.Commands
{
    public class DuplicateLayerByJobName
    {
        public static bool Execute(Dictionary<string, string> parameters)
        {
            bool success = false;
            try
            {
                // A missing key throws KeyNotFoundException, which is rethrown to the caller.
                string Company = parameters["Company"];
                string JobName = parameters["JobName"];
                string Source = parameters["LayerId"];
                string Dest = parameters["NewLayerId"];

                PostgresHandler pg = new PostgresHandler();

                // Replace swaps every occurrence, so job "roads_L1" moved from L1 to L2 becomes
                // "roads_L2". This delete's result is ignored.
                pg.DeleteLayerByJobName(Company, JobName.Replace(Source, Dest), Dest);

                bool pg_success = pg.DuplicateLayerByJobName(Company, JobName, Source, Dest);

                CartoHandler carto = new CartoHandler();

                bool carto_success = carto.DeleteLayerByJobName(Company, JobName.Replace(Source, Dest), Dest);

                // This overwrites the delete result, so only the copy decides Carto success.
                carto_success = carto.DuplicateLayerByJobName(Company, JobName, Source, Dest);

                success = pg_success && carto_success;
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return success;
        }
    }
}
