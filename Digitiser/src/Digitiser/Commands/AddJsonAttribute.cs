/*
 * Writes one JSON attribute for a feature to Postgres and then to Carto.
 */
using Carto;
using Postgres;

namespace Digitiser.Commands
{
    public class AddJsonAttribute
    {
        public static bool Execute(string Company, string Foid, string Attribute, string Value)
        {
            PostgresHandler pgHandler = new PostgresHandler();
            bool pg_success = pgHandler.AddJsonAttribute(Company, Foid, Attribute, Value);

            CartoHandler cartoHandler = new CartoHandler();
            bool carto_success = cartoHandler.AddJsonAttribute(Company, Foid, Attribute, Value);

            // Both writes have already run, so one store can change while the other fails, and
            // false does not say which.
            return pg_success && carto_success;
        }
    }
}
