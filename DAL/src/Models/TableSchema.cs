/*
 * Builds T-SQL text for a feature table from a feature's key/value dictionary. Values may be plain
 * objects or Json.NET tokens. ColumnAsCreateTable infers each column's type from the values
 * themselves. ColumnsAsInsert and ColumnsAsUpdate write only the columns listed in Columns, so
 * Columns has to be filled first, for example by SQLServerHandler.GetTableDefinition. Raw unwraps
 * tokens, Name brackets identifiers, and Literal formats each value for its column's type name.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace DAL.Models
{
    /// <summary>
    /// The columns of a feature class table and the T-SQL that creates and fills it. The table is
    /// named by the feature's "featclass" value; "id" is its identity key, "created" and "modified"
    /// are added as timestamps after it is created.
    /// </summary>
    public class TableSchema
    {
        /// <summary>
        /// These are left out of CREATE TABLE because "id" is declared there as the identity, and
        /// "created" and "modified" are added later by AddTimestampToColumn.
        /// </summary>
        private static readonly string[] OwnColumns = { "id", "created", "modified" };

        public List<ColumnDefinition> Columns { get; set; } = new List<ColumnDefinition>();

        public string ColumnAsCreateTable(Dictionary<string, object> columns)
        {
            // Keys are lowercased before the check, so "ID" or "Created" are skipped too, while
            // "featclass" itself becomes an ordinary column.
            var fields = columns.Where(c => !OwnColumns.Contains(c.Key.ToLower())).Select(c => $"{Name(c.Key)} {SqlType(Raw(c.Value))} NULL");
            return $"CREATE TABLE [dbo].{Name(columns["featclass"])}([id] [int] IDENTITY(1, 1) NOT NULL, {string.Join(", ", fields)});";
        }

        public string AddTimestampToColumn(string schema, string table, string column)
        {
            // Adding a NOT NULL column with a GETDATE() default fills rows that already exist with
            // the current time.
            return $"ALTER TABLE [dbo].{Name(table)} ADD {Name(column)} [datetime] NOT NULL DEFAULT (GETDATE());";
        }

        public string ColumnsAsInsert(Dictionary<string, object> columns)
        {
            var values = Values(columns).ToList();
            // The trailing SELECT returns the new identity from the same batch, as an int.
            return $"INSERT INTO [dbo].{Name(columns["featclass"])} ({string.Join(", ", values.Select(v => v.Key))}) VALUES ({string.Join(", ", values.Select(v => v.Value))}); SELECT CAST(SCOPE_IDENTITY() AS int);";
        }

        public string ColumnsAsUpdate(Dictionary<string, object> columns)
        {
            var values = Values(columns).Select(v => v.Key + " = " + v.Value);
            // The row is chosen by the feature's "id". A JValue 12 unwraps to a long and gives
            // WHERE [id] = 12.
            return $"UPDATE [dbo].{Name(columns["featclass"])} SET {string.Join(", ", values)} WHERE [id] = {Convert.ToInt32(Raw(columns["id"]), CultureInfo.InvariantCulture)};";
        }

        /// <summary>
        /// The table's columns but "id" that the feature holds (names matched without regard to
        /// case), as quoted names and T-SQL literals of the column's type.
        /// </summary>
        private IEnumerable<KeyValuePair<string, string>> Values(Dictionary<string, object> columns)
        {
            // A case-insensitive copy lets key "FeatClass" match column "featclass". Two keys that
            // differ only by case make this constructor throw.
            var byName = new Dictionary<string, object>(columns, StringComparer.OrdinalIgnoreCase);
            return Columns.Where(c => c.ColumnName.ToLower() != "id" && byName.ContainsKey(c.ColumnName))
                .Select(c => new KeyValuePair<string, string>(Name(c.ColumnName), Literal(Raw(byName[c.ColumnName]), c.DataType)));
        }

        private static object Raw(object value)
        {
            JValue jValue = value as JValue;
            if (jValue != null)
            {
                // JSON integers come out as long, decimals as double, and null as null.
                return jValue.Value;
            }
            JToken token = value as JToken;
            // Objects and arrays become compact JSON text.
            return token != null ? token.ToString(Formatting.None) : value;
        }

        private static string Name(object name)
        {
            // A closing bracket is doubled, so "a]b" becomes [a]]b].
            return "[" + Raw(name)?.ToString().Replace("]", "]]") + "]";
        }

        private static string SqlType(object value)
        {
            if (value is bool)
            {
                return "[bit]";
            }
            // Json.NET integers are long, so every whole number gets bigint.
            if (value is long || value is int)
            {
                return "[bigint]";
            }
            if (value is double || value is decimal || value is float)
            {
                return "[float]";
            }
            if (value is DateTime)
            {
                return "[datetime]";
            }
            return "[nvarchar](max)";
        }

        private static string Literal(object value, string dataType)
        {
            if (value == null || value is DBNull)
            {
                return "NULL";
            }
            switch (dataType)
            {
                case "System.Boolean":
                    return Convert.ToBoolean(value, CultureInfo.InvariantCulture) ? "1" : "0";
                case "System.Byte":
                case "System.Int16":
                case "System.Int32":
                case "System.Int64":
                case "System.Decimal":
                    // All integer and decimal columns go through decimal, so the text "12" is
                    // written as 12.
                    return Convert.ToDecimal(value, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture);
                case "System.Single":
                case "System.Double":
                    // "R" writes a double that parses back to the same value.
                    return Convert.ToDouble(value, CultureInfo.InvariantCulture).ToString("R", CultureInfo.InvariantCulture);
                case "System.DateTime":
                    return "'" + Convert.ToDateTime(value, CultureInfo.InvariantCulture).ToString("yyyy-MM-ddTHH:mm:ss.fff", CultureInfo.InvariantCulture) + "'";
                default:
                    // Unicode text goes out as an N'' literal with its quotes doubled, so O'Neil
                    // becomes N'O''Neil'. A DateTime in a text column keeps all seven fraction
                    // digits.
                    string text = value is DateTime ? ((DateTime)value).ToString("yyyy-MM-ddTHH:mm:ss.fffffff", CultureInfo.InvariantCulture) : Convert.ToString(value, CultureInfo.InvariantCulture);
                    return "N'" + text.Replace("'", "''") + "'";
            }
        }
    }
}
