using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Mono.Data.Sqlite;
using pelrito;

namespace pelritoExternalData
{
    /// <summary>
    /// Reads the SQLite desktop database that DesktopExternalDataSource.LoadExternalDBFromJFL fills
    /// (one table per class). An empty name means K-DesktopData.db in the desktop data folder.
    /// </summary>
    public class pelritoDBaccess
    {
        private readonly string _sDatabase;

        public pelritoDBaccess(string sDatabase)
        {
            _sDatabase = sDatabase != "" ? sDatabase : pelritoUtils.GetMyDaldarixDesktopDataFolder() + "\\K-DesktopData.db";
        }

        /// <summary>
        /// Writes the records loaded between the two dates as JFL, class by class: only sClass when
        /// given, only those whose sField holds sValue when given; appends unless bOverwrite.
        /// Returns the number of records written.
        /// </summary>
        public int RebuildJFLfromDB(string sJFL, string sClass, DateTime dFrom, DateTime dTo, string sField, string sValue, bool bOverwrite)
        {
            Directory.CreateDirectory(Path.GetDirectoryName(sJFL));
            int written = 0;
            using (var db = Open(_sDatabase))
            using (var writer = new StreamWriter(sJFL, !bOverwrite))
            {
                foreach (string table in Tables(db).Where(t => sClass == "" || t == sClass))
                {
                    var columns = Columns(db, table);
                    if (sField != "" && !columns.Contains(sField))
                    {
                        continue;
                    }
                    using (var cmd = db.CreateCommand())
                    {
                        cmd.CommandText = "SELECT * FROM " + Quote(table) + " WHERE \"_LOADED\" BETWEEN @from AND @to" +
                            (sField != "" ? " AND " + Quote(sField) + " = @value" : "") + " ORDER BY rowid";
                        cmd.Parameters.AddWithValue("@from", DBDate(dFrom));
                        cmd.Parameters.AddWithValue("@to", DBDate(dTo));
                        cmd.Parameters.AddWithValue("@value", sValue);
                        using (var reader = cmd.ExecuteReader())
                        {
                            while (reader.Read())
                            {
                                writer.Write(DesktopExternalDataSource.JFLLine(Enumerable.Range(0, reader.FieldCount)
                                    .Where(i => !reader.IsDBNull(i) && reader.GetName(i) != "_LOADED")
                                    .Select(i => new KeyValuePair<string, string>(reader.GetName(i), reader.GetString(i)))));
                                written++;
                            }
                        }
                    }
                }
            }
            return written;
        }

        internal static SqliteConnection Open(string sDatabase)
        {
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(sDatabase)));
            var db = new SqliteConnection("Data Source=" + sDatabase + ";Version=3");
            db.Open();
            return db;
        }

        internal static string DBDate(DateTime d)
        {
            return d.ToString("yyyy-MM-dd HH:mm:ss");
        }

        internal static string Quote(string name)
        {
            return "\"" + name.Replace("\"", "\"\"") + "\"";
        }

        private static List<string> Tables(SqliteConnection db)
        {
            var tables = new List<string>();
            using (var cmd = db.CreateCommand())
            {
                cmd.CommandText = "SELECT name FROM sqlite_master WHERE type = 'table' ORDER BY name";
                using (var reader = cmd.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        tables.Add(reader.GetString(0));
                    }
                }
            }
            return tables;
        }

        internal static List<string> Columns(SqliteConnection db, string table)
        {
            var columns = new List<string>();
            using (var cmd = db.CreateCommand())
            {
                cmd.CommandText = "PRAGMA table_info(" + Quote(table) + ")";
                using (var reader = cmd.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        columns.Add(reader.GetString(1));
                    }
                }
            }
            return columns;
        }
    }
}
