/*
 * Converts desktop data between JFL text files, shapefiles and a SQLite database.
 * GenericConversion picks the direction from which path ends in .SHP. A shapefile becomes JFL
 * lines through ShapefileToJFL, each line starting with _CLASS, _FOID and _GEOM. JFL files go the
 * other way through ReadJFL and JFLsIntoShapefile, which merges the records into any existing
 * shapefile by _FOID. LoadExternalDBFromJFL writes each record into a table for its class and adds
 * columns as new field names appear. Geometry travels as text through ToWKT and FromWKT.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using Mono.Data.Sqlite;
using NetTopologySuite.Features;
using NetTopologySuite.Geometries;
using NetTopologySuite.IO.Esri;
using pelrito;

namespace pelritoExternalData
{
    /// <summary>
    /// Moves desktop data between JFL files (one {name:"value",...}, record a line, as pelritoUtils
    /// reads and writes them), shapefiles and the SQLite desktop database (one table per _CLASS).
    /// </summary>
    public class DesktopExternalDataSource
    {
        /// <summary>A shapefile into a JFL, or the records of its class in JFL files (the source may hold a wildcard) into a shapefile.</summary>
        public void GenericConversion(string sSource, string sTarget)
        {
            // The .SHP test ignores case; when neither path ends in .SHP the call does nothing.
            if (sSource.ToUpper().EndsWith(".SHP"))
            {
                // Each line from ShapefileToJFL already ends in ",\r\n", so joining them gives one
                // record per line; an existing target is overwritten.
                File.WriteAllText(sTarget, string.Concat(ShapefileToJFL(sSource)));
            }
            else if (sTarget.ToUpper().EndsWith(".SHP"))
            {
                // The shapefile's class is its name, as ShapefileToJFL gives it.
                string sClass = Path.GetFileNameWithoutExtension(sTarget);
                // Records without _CLASS are dropped and the class match ignores case, so target
                // "out\Poles.shp" keeps records whose _CLASS is "poles" or "POLES".
                JFLsIntoShapefile(JFLFiles(sSource).SelectMany(ReadJFL).Where(r => r.ContainsKey("_CLASS") && r["_CLASS"].Equals(sClass, StringComparison.OrdinalIgnoreCase)).ToList(), sTarget);
            }
        }

        /// <summary>Stores each record of the JFL in the table of its class, keyed by _FOID (a later load replaces it).</summary>
        public void LoadExternalDBFromJFL(string sDatabase, string sJFL)
        {
            using (var db = pelritoDBaccess.Open(sDatabase))
            {
                // One timestamp is taken for the whole load, so every row this call writes carries
                // the same _LOADED text.
                string loaded = pelritoDBaccess.DBDate(DateTime.Now);
                foreach (var record in ReadJFL(sJFL).Where(r => r.ContainsKey("_CLASS")))
                {
                    string table = pelritoDBaccess.Quote(record["_CLASS"]);
                    // The fixed columns exist only from first creation; _FOID as primary key lets
                    // INSERT OR REPLACE swap out an earlier row with the same _FOID.
                    Execute(db, "CREATE TABLE IF NOT EXISTS " + table + " (\"_CLASS\" TEXT, \"_FOID\" TEXT PRIMARY KEY, \"_GEOM\" TEXT, \"_LOADED\" TEXT)");
                    // The column list is read again for each record, so columns added for an
                    // earlier record are seen; comparing without case keeps "Height" from being
                    // added beside "height".
                    var columns = new HashSet<string>(pelritoDBaccess.Columns(db, record["_CLASS"]), StringComparer.OrdinalIgnoreCase);
                    // A record with a field the table lacks widens the table before its insert;
                    // rows stored earlier hold NULL in the new column.
                    foreach (var name in record.Keys.Where(n => !columns.Contains(n)))
                    {
                        Execute(db, "ALTER TABLE " + table + " ADD COLUMN " + pelritoDBaccess.Quote(name) + " TEXT");
                    }

                    var values = record.ToList();
                    values.Add(new KeyValuePair<string, string>("_LOADED", loaded));
                    using (var cmd = db.CreateCommand())
                    {
                        // Names go into the text while values are bound as parameters; a record
                        // with _CLASS, _FOID and _GEOM plus _LOADED gives four columns and @p0 to
                        // @p3.
                        cmd.CommandText = "INSERT OR REPLACE INTO " + table + " (" + string.Join(",", values.Select(v => pelritoDBaccess.Quote(v.Key))) +
                            ") VALUES (" + string.Join(",", values.Select((v, i) => "@p" + i)) + ")";
                        for (int i = 0; i < values.Count; i++)
                        {
                            cmd.Parameters.AddWithValue("@p" + i, values[i].Value);
                        }
                        cmd.ExecuteNonQuery();
                    }
                }
            }
        }

        private static void Execute(SqliteConnection db, string sql)
        {
            using (var cmd = db.CreateCommand()) { cmd.CommandText = sql; cmd.ExecuteNonQuery(); }
        }

        /// <summary>name:"value" with or without spaces around the colon and after the comma (TotalStationMonitor's form).</summary>
        private static readonly Regex JFLField = new Regex(@"([^\s{},:""]+)\s*:\s*""([^""]*)""");

        /// <summary>The records of a JFL file, each field in file order; lines without fields are skipped.</summary>
        internal static IEnumerable<Dictionary<string, string>> ReadJFL(string sJFL)
        {
            // Only lines whose trimmed text starts with "{" are read, so blank or header lines are
            // skipped and each kept line is one record.
            foreach (string line in File.ReadAllLines(sJFL).Where(l => l.Trim().StartsWith("{")))
            {
                var record = new Dictionary<string, string>();
                foreach (Match field in JFLField.Matches(line))
                {
                    // A name repeated on one line keeps its last value; a value ends at its first
                    // double quote, so {_CLASS:"Pole", _FOID :"12"} gives _CLASS=Pole and
                    // _FOID=12.
                    record[field.Groups[1].Value] = field.Groups[2].Value;
                }
                if (record.Count > 0)
                {
                    yield return record;
                }
            }
        }

        /// <summary>One JFL line: {name:"value",...},</summary>
        internal static string JFLLine(IEnumerable<KeyValuePair<string, string>> fields)
        {
            return "{" + string.Join(",", fields.Select(f => pelritoUtils.mkJSONpair(f.Key, f.Value))) + "},\r\n";
        }

        private static IEnumerable<string> JFLFiles(string sSource)
        {
            string folder = Path.GetDirectoryName(sSource);
            // The file part of the source is a search pattern such as "*.jfl"; files come in name
            // order, so for a shared _FOID the later file's record is applied last. A missing
            // folder yields no records.
            return Directory.Exists(folder) ? Directory.GetFiles(folder, Path.GetFileName(sSource)).OrderBy(f => f) : Enumerable.Empty<string>();
        }

        /// <summary>The class is the shapefile's name; _FOID is its FOID field, else the record number.</summary>
        private static IEnumerable<string> ShapefileToJFL(string sShapefile)
        {
            string sClass = Path.GetFileNameWithoutExtension(sShapefile);
            int number = 0;
            foreach (var feature in Shapefile.ReadAllFeatures(sShapefile))
            {
                number++;
                var names = feature.Attributes.GetNames();
                string foidField = FoidField(names);
                // Without a FOID field, _FOID is the 1-based feature number, the same key
                // JFLsIntoShapefile gives features of a shapefile without FOID.
                string foid = foidField != null ? Text(feature.Attributes[foidField]) : number.ToString();
                var fields = new List<KeyValuePair<string, string>>
                {
                    new KeyValuePair<string, string>("_CLASS", sClass),
                    new KeyValuePair<string, string>("_FOID", foid),
                    new KeyValuePair<string, string>("_GEOM", ToWKT(feature.Geometry)),
                };
                // The FOID field is left out here because its value already went into _FOID.
                fields.AddRange(names.Where(n => n != foidField).Select(n => new KeyValuePair<string, string>(n, Text(feature.Attributes[n]))));
                yield return JFLLine(fields);
            }
        }

        /// <summary>
        /// Records whose _FOID matches a feature of the existing shapefile update its fields and shape;
        /// the others are added. A new shapefile takes its fields from the records.
        /// </summary>
        private static void JFLsIntoShapefile(List<Dictionary<string, string>> records, string sShapefile)
        {
            var features = File.Exists(sShapefile) ? Shapefile.ReadAllFeatures(sShapefile).ToList() : new List<Feature>();
            // An existing shapefile keeps its own fields; for a new one, keys pass through
            // FieldName, so "_FOID" becomes "FOID" and "DescriptionText" becomes "Descriptio".
            string[] fields = features.Count > 0 ? features[0].Attributes.GetNames()
                : records.SelectMany(r => r.Keys).Where(k => k != "_CLASS" && k != "_GEOM").Select(FieldName).Distinct(StringComparer.OrdinalIgnoreCase).ToArray();
            string foidField = FoidField(fields);

            // keys runs parallel to features by index, and IndexOf below finds the first feature
            // with a given key.
            var keys = features.Select((ft, i) => foidField != null ? Text(ft.Attributes[foidField]) : (i + 1).ToString()).ToList();
            foreach (var record in records)
            {
                string f;
                string foid = record.TryGetValue("_FOID", out f) ? f : "";
                int index = keys.IndexOf(foid);
                // A new feature starts with every field set to an empty string and no geometry.
                var feature = index >= 0 ? features[index] : new Feature(null, new AttributesTable(fields.ToDictionary(n => n, n => (object)"")));
                foreach (var name in fields)
                {
                    // The FOID field is filled from _FOID; other fields take the first key whose
                    // shortened name matches, so keys that shorten alike fill one field.
                    string key = name == foidField ? "_FOID" : record.Keys.FirstOrDefault(k => FieldName(k).Equals(name, StringComparison.OrdinalIgnoreCase));
                    if (key != null && record.ContainsKey(key))
                    {
                        feature.Attributes[name] = As(feature.Attributes[name], record[key]);
                    }
                }
                string geom;
                Geometry g = record.TryGetValue("_GEOM", out geom) ? FromWKT(geom) : null;
                if (g != null)
                {
                    feature.Geometry = g;
                }
                // A record that matches nothing is added only when it brings a geometry; a matched
                // feature keeps its old shape when the record has no usable _GEOM.
                if (index < 0 && feature.Geometry != null) { features.Add(feature); keys.Add(foid); }
            }
            Shapefile.WriteAllFeatures(features, sShapefile);
        }

        private static string FoidField(string[] names)
        {
            return names.FirstOrDefault(n => n.Equals("FOID", StringComparison.OrdinalIgnoreCase));
        }

        private static string FieldName(string key)
        {
            // Leading underscores are dropped and names cut to 10 characters, the dBase field name
            // limit.
            key = key.TrimStart('_');
            return key.Length > 10 ? key.Substring(0, 10) : key;
        }

        private static string Text(object value)
        {
            return Convert.ToString(value, CultureInfo.InvariantCulture) ?? "";
        }

        /// <summary>The text as the type the field already holds (a shapefile field keeps its type).</summary>
        private static object As(object current, string text)
        {
            if (current == null || current is string)
            {
                return text;
            }
            // Text that does not convert leaves the old value, so "abc" sent to a numeric field
            // keeps the number already there.
            try { return Convert.ChangeType(text, current.GetType(), CultureInfo.InvariantCulture); }
            catch (Exception) { return current; }
        }

        /// <summary>The pelrito form: POINT(x y z), LINESTRING(x y z,...), POLYGON(x y z,...) (outer ring).</summary>
        internal static string ToWKT(Geometry geometry)
        {
            if (geometry == null || geometry.IsEmpty)
            {
                return "";
            }
            Geometry part = geometry.GetGeometryN(0);
            Polygon p = part as Polygon;
            // Only the first part is written, so other parts of a multi-part geometry and a
            // polygon's holes are lost.
            var coordinates = p != null ? p.ExteriorRing.Coordinates : part.Coordinates;
            string type = part is Point ? "POINT" : part is Polygon ? "POLYGON" : "LINESTRING";
            // Z is written only when present; the "R" format prints each double so it parses back
            // to the same value.
            return type + "(" + string.Join(",", coordinates.Select(c => Number(c.X) + " " + Number(c.Y) + (double.IsNaN(c.Z) ? "" : " " + Number(c.Z)))) + ")";
        }

        private static string Number(double d)
        {
            return d.ToString("R", CultureInfo.InvariantCulture);
        }

        /// <summary>Reads the pelrito form and the usual WKT of a point, line or polygon (rings joined).</summary>
        internal static Geometry FromWKT(string wkt)
        {
            int open = wkt.IndexOf('(');
            if (open < 0)
            {
                return null;
            }
            // All parentheses go and the text splits on commas, so polygon rings are joined into
            // one list; "POINT(1 2)" gives CoordinateZ(1, 2, NaN). Non-numeric text makes
            // double.Parse throw.
            var coordinates = wkt.Substring(open).Replace("(", "").Replace(")", "").Split(',')
                .Select(c => c.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries).Select(n => double.Parse(n, CultureInfo.InvariantCulture)).ToArray())
                .Where(n => n.Length >= 2)
                .Select(n => (Coordinate)new CoordinateZ(n[0], n[1], n.Length > 2 ? n[2] : double.NaN)).ToList();
            if (coordinates.Count == 0)
            {
                return null;
            }
            var factory = GeometryFactory.Default;
            string type = wkt.Substring(0, open).Trim().ToUpper();
            if (type.StartsWith("POINT"))
            {
                return factory.CreatePoint(coordinates[0]);
            }
            if (type.StartsWith("POLY"))
            {
                // The ring is closed when its last point differs from its first in 2D, since
                // CreatePolygon needs a closed ring.
                if (!coordinates[0].Equals2D(coordinates[coordinates.Count - 1]))
                {
                    coordinates.Add(coordinates[0].Copy());
                }
                return factory.CreatePolygon(coordinates.ToArray());
            }
            // Every other type name, such as LINESTRING or MULTIPOINT, becomes a line string.
            return factory.CreateLineString(coordinates.ToArray());
        }
    }
}
