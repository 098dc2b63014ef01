using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;

namespace DAL.Extensions
{
    public static class DataReaderExtension
    {
        /// <summary>
        /// Writes every remaining row of the reader to the file, one line a row, after a line of
        /// column names when header is true. A value holding the delimiter, a quote or a line break
        /// is quoted, its quotes doubled.
        /// </summary>
        public static void ToCSV(this IDataReader reader, bool header, string delimiter, string file)
        {
            Directory.CreateDirectory(Path.GetDirectoryName(file));
            using (var writer = new StreamWriter(file))
            {
                if (header)
                {
                    writer.WriteLine(string.Join(delimiter, Enumerable.Range(0, reader.FieldCount).Select(i => Field(reader.GetName(i), delimiter))));
                }
                while (reader.Read())
                {
                    writer.WriteLine(string.Join(delimiter, Enumerable.Range(0, reader.FieldCount).Select(i => Field(reader[i]?.ToString(), delimiter))));
                }
            }
        }

        /// <summary>The value as one CSV field: quoted, its quotes doubled, when it holds the delimiter, a quote or a line break.</summary>
        public static string Field(string value, string delimiter)
        {
            if (value.Contains(delimiter) || value.Contains("\"") || value.Contains("\n") || value.Contains("\r"))
            {
                return "\"" + value.Replace("\"", "\"\"") + "\"";
            }
            return value;
        }
    }
}
