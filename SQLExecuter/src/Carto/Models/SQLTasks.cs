/*
 * Holds one task's SQL for Postgres and CARTO, a timeout and two completion flags; both SQL
 * getters return the stored text with every backslash replaced by a double quote.
 */
namespace Carto.Models
{
    public class SQLTasks
    {
        public string PostgresSQL
        {
            get
            {
                // Only the getter converts, so the field keeps the raw value as it was set.
                return postgresSQL.Replace("\\","\"");
            }
            set
            {
                postgresSQL = value;
            }
        }
        public string CartoSQL
        {
            get
            {
                return cartoSQL.Replace("\\", "\"");
            }
            set
            {
                cartoSQL = value;
            }
        }
        public int TimeOut { get; set; }
        public bool MoveOnFail { get; set; }
        public bool DeleteOnCompletion { get; set; }

        private string postgresSQL = "";
        private string cartoSQL = "";
    }
}
