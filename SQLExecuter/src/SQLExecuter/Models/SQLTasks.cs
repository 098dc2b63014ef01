/*
 * Holds one task's SQL texts and run options; each SQL getter turns every backslash into a double
 * quote on read, while the stored text keeps what was set.
 */
namespace SQLExecuter.Models
{
    public class SQLTasks
    {
        private string postgresSQL = "";
        private string cartoSQL = "";

        public string PostgresSQL
        {
            get {
                // The swap happens on each get, so a stored a\b\c reads back as a"b"c.
                return postgresSQL.Replace("\\", "\"");
            }
            set {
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
    }
}
