/*
 * Stores and reads rows in a PostgreSQL/PostGIS database through Npgsql. It covers time-stamped
 * readings with six scale values, and asset features held in kglobal.tblasset, tblasset_line and
 * tblasset_area. Most methods build an NpgsqlConnection from the shared connectionString, run one
 * or a few statements, and close the connection again in their finally block, so calls share no
 * open connection or transaction. Schema, table and column names are placed into the SQL text,
 * because parameters can carry only values; values mostly travel as parameters. Some methods call
 * each other. InsertAsset chains FindFoid, ExecuteInsert, ExecuteUpdate and GetFieldValue.
 * AddJsonAttribute and SetIsDeleted first ask FindFoidInTable which of the three asset tables
 * holds a foid.
 */
#pragma warning disable IDE1006

using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json.Serialization;
using Npgsql;
using NpgsqlTypes;
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Data;
using System.Linq;
using System.Text.RegularExpressions;

namespace Postgres
{
    /// <summary>
    /// Error handling differs from method to method, and callers must match it. Some methods
    /// rethrow, some return false, and the readers return null or "" when the query fails. A false
    /// or null result therefore means failure only for the methods that catch. The others report
    /// failure by throwing.
    /// </summary>
    public class PostgresHandler
    {
        /// <summary>
        /// Read from the appSettings key "postgres" once, when the handler is created. Npgsql pools
        /// physical connections by connection string by default, so opening and closing a
        /// connection on every call reuses pooled sessions rather than reconnecting each time.
        /// </summary>
        private readonly string connectionString = ConfigurationManager.AppSettings["postgres"];

        /// <summary>
        /// Inserts readings into renlevio.{type}, where type becomes the table name. ScaleData must
        /// be enumerable. Each element must expose public properties named DateTime, Millisecond
        /// and Scale1 to Scale6.
        /// </summary>
        public void AddScalesData(dynamic ScaleData, dynamic type)
        {
            using (NpgsqlConnection conn = new NpgsqlConnection(connectionString))
            {
                try
                {
                    conn.Open();

                    // Each element becomes its own INSERT, with no transaction around the loop. If
                    // one row fails, the rows already inserted stay in the table and the exception
                    // is rethrown.
                    foreach (var data in ScaleData)
                    {
                        // The properties are read by reflection. If a property is missing,
                        // GetProperty returns null and the GetValue call throws. The cast also
                        // requires the DateTime property to hold a DateTime.
                        DateTime dateTime = (DateTime)data.GetType().GetProperty("DateTime").GetValue(data, null);
                        dynamic millisecond = data.GetType().GetProperty("Millisecond").GetValue(data, null);
                        dynamic scale1 = data.GetType().GetProperty("Scale1").GetValue(data, null);
                        dynamic scale2 = data.GetType().GetProperty("Scale2").GetValue(data, null);
                        dynamic scale3 = data.GetType().GetProperty("Scale3").GetValue(data, null);
                        dynamic scale4 = data.GetType().GetProperty("Scale4").GetValue(data, null);
                        dynamic scale5 = data.GetType().GetProperty("Scale5").GetValue(data, null);
                        dynamic scale6 = data.GetType().GetProperty("Scale6").GetValue(data, null);

                        // The date and time are split into two text columns, formatted as
                        // yyyy/MM/dd and HH:mm:ss. The format drops fractions of a second, so a
                        // reading at 14:05:09 plus 250 ms is stored as '14:05:09' with 250 in the
                        // millisecond column. The scale values are written into the text through
                        // their string forms.
                        string sql = string.Format($@"insert into renlevio.{type} (date, time, millisecond, scale1, scale2, scale3, scale4, scale5, scale6) values ('{ dateTime.ToString("yyyy/MM/dd") }','{ dateTime.ToString("HH:mm:ss") }',{ millisecond },{ scale1 },{ scale2 },{ scale3 },{ scale4 },{ scale5 },{ scale6 })");
                        NpgsqlCommand command = new NpgsqlCommand(sql, conn);
                        command.ExecuteNonQuery();
                    }

                    // Closing here and again in finally is harmless: finally sees the Closed state
                    // and skips its own Close.
                    conn.Close();
                }
                catch (Exception e) { throw e; }
                finally { if (conn.State == ConnectionState.Open) conn.Close(); }
            }
        }

        /// <summary>
        /// Returns every row of renlevio.{type} whose text date and time, joined with a space and
        /// cast to timestamp, are strictly later than datetime. The millisecond column is not part
        /// of the comparison. Passing 14:05:09 therefore excludes a row stored at '14:05:09' with
        /// millisecond 500.
        /// </summary>
        public DataTable GetScalesData(dynamic type, DateTime datetime)
        {
            using (NpgsqlConnection conn = new NpgsqlConnection(connectionString))
            {
                try
                {
                    conn.Open();

                    string sql = string.Format($@"select * from renlevio.{type} where CAST(date || ' ' || time AS timestamp) > @datetime");
                    NpgsqlCommand command = new NpgsqlCommand(sql, conn);
                    // A DateTime value makes AddWithValue send a timestamp parameter, so the
                    // comparison is made between timestamps, not between strings.
                    command.Parameters.AddWithValue("datetime", datetime);
                    NpgsqlDataReader reader = command.ExecuteReader();

                    DataTable dt = new DataTable();
                    // DataTable.Load reads the whole reader into the table. Any failure, including
                    // a missing table or a date/time pair that does not cast, makes the method
                    // return null.
                    dt.Load(reader);

                    return dt;
                }
                catch (Exception) { return null; }
                finally { if (conn.State == ConnectionState.Open) conn.Close(); }
            }
        }

        /// <summary>
        /// Returns the date and time of the row with the highest id, which is the newest row by
        /// insertion order, not by its date. The result is null when the query or the parse fails.
        /// </summary>
        public DateTime? GetLastTimeStamp(dynamic type)
        {
            // new DateTime() is DateTime.MinValue. That value is returned when the table has no
            // rows, so an empty table (MinValue) can be told apart from an error (null).
            DateTime timeStamp = new DateTime();
            using (NpgsqlConnection conn = new NpgsqlConnection(connectionString))
            {
                try
                {
                    conn.Open();

                    string sql = string.Format($@"select date || ' ' || time as datetime from renlevio.{type} order by id desc limit 1");
                    NpgsqlCommand command = new NpgsqlCommand(sql, conn);
                    NpgsqlDataReader reader = command.ExecuteReader();

                    // Because of limit 1, this loop runs at most once.
                    while (reader.Read())
                    {
                        // The text "yyyy/MM/dd HH:mm:ss" built by the SQL is parsed back with
                        // DateTime.Parse, using the current culture's rules.
                        timeStamp = DateTime.Parse(reader["datetime"].ToString());
                    }

                    conn.Close();

                    return timeStamp;
                }
                catch (Exception) { return null; }
                finally { if (conn.State == ConnectionState.Open) conn.Close(); }
            }
        }

        /// <summary>
        /// Runs sql, which is usually an INSERT ... RETURNING key, and returns the first column of
        /// the first result row as an int. InsertAsset uses it to create a stub row and learn its
        /// key.
        /// </summary>
        public int ExecuteInsert(string sql, params NpgsqlParameter[] parameters)
        {
            using (NpgsqlConnection conn = new NpgsqlConnection(connectionString))
            {
                try
                {
                    conn.Open();
                    NpgsqlCommand cmd = new NpgsqlCommand(sql, conn);
                    // AddRange takes the params array as given; calling with no parameters passes
                    // an empty array.
                    cmd.Parameters.AddRange(parameters);
                    var id = cmd.ExecuteScalar();

                    // ExecuteScalar returns null when the statement produces no row, which is
                    // mapped to 0. Otherwise the value must be a boxed int, so the returned key
                    // column has to be an integer column for the cast to succeed.
                    return id == null ? 0 : (int)id;
                }
                catch (Exception e)
                {
                    throw e;
                }
                finally { if (conn.State == ConnectionState.Open) conn.Close(); }
            }
        }

        /// <summary>
        /// Sets one column of the row matched by company and foid in {schema}.{table}. The dataType
        /// argument decides whether the new value is merged as JSON or assigned directly.
        /// </summary>
        public bool UpdateColumn(string schema, string table, string company, string foid, string dataType, string column, string newValue, int timeOut = 240)
        {
            using (NpgsqlConnection conn = new NpgsqlConnection(connectionString))
            {
                try
                {
                    conn.Open();
                    string sql = "";
                    // dataType is compared in lower case, so "JSON" and "json" take the same
                    // branch.
                    switch (dataType.ToLower())
                    {
                        case "json":
                            // The new value is built from the row's json column, not from
                            // {column}. That column is passed through kglobal.lowerjsonkeys, cast
                            // to jsonb, and concatenated with @value. With jsonb ||, the right
                            // side wins on a duplicate top-level key: {"a":1,"b":2} || {"b":3}
                            // gives {"a":1,"b":3}.
                            sql = $@"update {schema}.{table} set {column}=kglobal.lowerjsonkeys(json)::jsonb || @value::jsonb  where company = @company and foid=@foid";
                            break;
                        case "int":
                            // The "int" branch and the default branch build the same statement.
                            // Conversion is left to the target column's type reading the untyped
                            // parameter.
                            sql = $@"update {schema}.{table} set {column}=@value where company = @company and foid=@foid";
                            break;
                        default:
                            sql = $@"update {schema}.{table} set {column}=@value where company = @company and foid=@foid";
                            break;
                    }

                    NpgsqlCommand cmd = new NpgsqlCommand(sql, conn);
                    cmd.Parameters.AddWithValue("company", company);
                    cmd.Parameters.AddWithValue("foid", foid);
                    // The value is sent untyped, so the column's type (or ::jsonb) reads it as it read a literal.
                    cmd.Parameters.Add(new NpgsqlParameter("value", NpgsqlDbType.Unknown) { Value = dataType.ToLower() == "json" ? newValue.AsJson() : newValue });
                    // ExecuteScalar on an UPDATE yields no row, and its result is discarded. The
                    // method returns true when the statement runs and throws otherwise.
                    cmd.ExecuteScalar();
                    return true;
                }
                catch (Exception e)
                {
                    throw e;
                }
                finally { if (conn.State == ConnectionState.Open) conn.Close(); }
            }
        }

        /// <summary>
        /// Runs arbitrary SQL with a command timeout of timeOut seconds, 240 by default. It returns
        /// true on success, and exceptions propagate, so it never returns false.
        /// </summary>
        public bool Execute(string sql, int timeOut = 240)
        {
            using (NpgsqlConnection conn = new NpgsqlConnection(connectionString))
            {
                try
                {
                    conn.Open();
                    NpgsqlCommand cmd = new NpgsqlCommand(sql, conn);
                    cmd.CommandTimeout = timeOut;
                    cmd.ExecuteScalar();
                    return true;
                }
                catch (Exception e)
                {
                    throw e;
                }
                finally { if (conn.State == ConnectionState.Open) conn.Close(); }
            }
        }

        /// <summary>
        /// Unlike Execute, this method catches every exception and returns false. InsertAsset
        /// depends on that bool to report whether its column updates succeeded.
        /// </summary>
        public bool ExecuteUpdate(string sql, params NpgsqlParameter[] parameters)
        {
            using (NpgsqlConnection conn = new NpgsqlConnection(connectionString))
            {
                try
                {
                    conn.Open();
                    NpgsqlCommand cmd = new NpgsqlCommand(sql, conn);
                    cmd.Parameters.AddRange(parameters);
                    cmd.ExecuteScalar();
                    return true;
                }
                catch (Exception)
                {
                    return false;
                }
                finally { if (conn.State == ConnectionState.Open) conn.Close(); }
            }
        }

        /// <summary>
        /// Reads one field as a string. All four arguments go into the SQL text, including
        /// primaryKey. A numeric key works as is, for example "42" gives "where gid = 42", while a
        /// text key has to arrive already quoted.
        /// </summary>
        public string GetFieldValue(string table, string primaryKeyField, string primaryKey, string field)
        {
            using (NpgsqlConnection conn = new NpgsqlConnection(connectionString))
            {
                try
                {
                    conn.Open();
                    string sql = string.Format($@"select {field} from {table} where {primaryKeyField} = {primaryKey}");
                    NpgsqlCommand cmd = new NpgsqlCommand(sql, conn);
                    // There are three outcomes: the value when a row is found, null when no row
                    // matches (the cast of a null scalar gives null), and "" when the query fails
                    // or the field is not a string column.
                    return (string)cmd.ExecuteScalar();
                }
                catch (Exception)
                {
                    return "";
                }
                finally { if (conn.State == ConnectionState.Open) conn.Close(); }
            }
        }

        /// <summary>
        /// Returns the gid of a row in {schema}.{table} whose primaryKeyField equals value, or 0
        /// when there is none. The returned column is gid whatever primaryKeyField names.
        /// </summary>
        public int FindFoid(string schema, string table, string primaryKeyField, string value)
        {
            using (NpgsqlConnection conn = new NpgsqlConnection(connectionString))
            {
                try
                {
                    conn.Open();
                    // When several rows match, the highest gid wins. For example, a foid stored in
                    // rows with gid 7 and gid 12 returns 12.
                    string sql = $@"select gid from {schema}.{table} where {primaryKeyField} = @value order by gid desc limit 1";
                    NpgsqlCommand cmd = new NpgsqlCommand(sql, conn);
                    // The value is sent untyped, so PostgreSQL converts it to the type of
                    // primaryKeyField. A text value such as "105" can therefore match an integer
                    // column.
                    cmd.Parameters.Add(new NpgsqlParameter("value", NpgsqlDbType.Unknown) { Value = value });
                    var gid = cmd.ExecuteScalar();
                    // 0 stands for "not found". InsertAsset relies on that to decide whether to
                    // insert a stub row first.
                    return gid == null ? 0 : (int)gid;
                }
                catch (Exception e)
                {
                    throw e;
                }
                finally { if (conn.State == ConnectionState.Open) conn.Close(); }
            }
        }

        /// <summary>
        /// Counts the soft-deleted rows in {schema}.{table}. Failures are rethrown.
        /// </summary>
        public long GetIsDeletedCount(string schema, string table)
        {
            using (NpgsqlConnection conn = new NpgsqlConnection(connectionString))
            {
                try
                {
                    conn.Open();
                    // The unquoted IsDeleted folds to the column isdeleted, because PostgreSQL
                    // lower-cases unquoted identifiers.
                    string sql = string.Format($@"select count(*) from {schema}.{table} where IsDeleted = true");
                    NpgsqlCommand cmd = new NpgsqlCommand(sql, conn);
                    var result = cmd.ExecuteScalar();
                    // count(*) returns bigint, which Npgsql gives back as a long, hence the long
                    // cast.
                    return result == null ? 0 : (long)result;
                }
                catch (Exception e)
                {
                    throw e;
                }
                finally { if (conn.State == ConnectionState.Open) conn.Close(); }
            }
        }

        /// <summary>
        /// Returns the table's column names as one comma-separated string. The created and modified
        /// columns are left out, and sequence-backed key columns are included only when
        /// ShowPrimaryKey is true.
        /// </summary>
        public string GetTableDefinition(string schema, string table, bool ShowPrimaryKey)
        {
            using (NpgsqlConnection conn = new NpgsqlConnection(connectionString))
            {
                try
                {
                    conn.Open();
                    // Schema and table are bound as parameters here because they are compared as
                    // values in information_schema. There is no ORDER BY, so the column order is
                    // whatever the catalog returns.
                    string sql = "select column_name, data_type, column_default from INFORMATION_SCHEMA.COLUMNS where table_schema = @schema and table_name = @table";
                    NpgsqlCommand cmd = new NpgsqlCommand(sql, conn);
                    cmd.Parameters.AddWithValue("schema", schema);
                    cmd.Parameters.AddWithValue("table", table);
                    NpgsqlDataReader dr = cmd.ExecuteReader();
                    string columns = "";
                    while (dr.Read())
                    {
                        // Column 0 is column_name and column 2 is column_default. The comparison
                        // is exact, so a column named "Created" would still be listed.
                        if (dr[0].ToString() != "created" && dr[0].ToString() != "modified")
                        {
                            // A default containing nextval marks a column fed by a sequence, such
                            // as a serial id.
                            if (dr[2].ToString().Contains("nextval"))
                            {
                                if (ShowPrimaryKey) columns += dr[0] + ",";
                            }
                            else
                                columns += dr[0] + ",";
                        }

                    }
                    // Example: columns id (default nextval), name, created and modified give
                    // "name" when ShowPrimaryKey is false and "id,name" when it is true. A missing
                    // table gives "", the same as an error.
                    columns = columns.TrimEnd(',');
                    return columns;
                }
                catch (Exception)
                {
                    return "";
                }
                finally { if (conn.State == ConnectionState.Open) conn.Close(); }
            }
        }

        /// <summary>
        /// Looks up company and foid in all three asset tables at once and returns gid, foid,
        /// featclass, plus a "table" column naming the table that held the row. The result is null
        /// on any failure.
        /// </summary>
        public DataTable FindFoidInTable(string company, string foid)
        {
            using (NpgsqlConnection conn = new NpgsqlConnection(connectionString))
            {
                try
                {
                    conn.Open();
                    // be careful as it's possible to have the same foid in more than one table
                    string sql = $@"select gid,foid,featclass,'tblasset' as table from kglobal.tblasset where company = @company and foid = @foid " +
                                    @"union select gid,foid,featclass,'tblasset_line' as table from kglobal.tblasset_line where company = @company and foid = @foid " +
                                    @"union select gid,foid,featclass,'tblasset_area' as table from kglobal.tblasset_area where company = @company and foid = @foid";
                    // UNION also removes identical result rows. Rows from different tables always
                    // differ in their "table" column, so all matches across tables remain, and
                    // callers that read Rows[0] take whichever row comes first.
                    NpgsqlCommand cmd = new NpgsqlCommand(sql, conn);
                    cmd.Parameters.AddWithValue("company", company);
                    cmd.Parameters.AddWithValue("foid", foid);
                    NpgsqlDataAdapter da = new NpgsqlDataAdapter(cmd);

                    DataTable dt = new DataTable();
                    // Fill uses the already open connection and leaves it open, so the finally
                    // block still closes it.
                    da.Fill(dt);
                    NpgsqlDataReader dr = cmd.ExecuteReader();
                    return dt;
                }
                catch (Exception)
                {
                    return null;
                }
                finally { if (conn.State == ConnectionState.Open) conn.Close(); }
            }
        }

        /// <summary>
        /// Lists GL-cables line features of one company and project, with the to_endpoint_id value
        /// taken from each row's json by kglobal.jsonvalue. The result is null on failure.
        /// </summary>
        public DataTable GetGLCables(string company, string project)
        {
            using (NpgsqlConnection conn = new NpgsqlConnection(connectionString))
            {
                try
                {
                    conn.Open();
                    string sql = $@"select foid, kglobal.jsonvalue(json,'to_endpoint_id') as to_endpoint_id from kglobal.tblasset_line where company = @company and featclass = 'GL-cables' and project = @project";
                    NpgsqlCommand cmd = new NpgsqlCommand(sql, conn);
                    cmd.Parameters.AddWithValue("company", company);
                    cmd.Parameters.AddWithValue("project", project);
                    NpgsqlDataAdapter da = new NpgsqlDataAdapter(cmd);

                    DataTable dt = new DataTable();
                    da.Fill(dt);
                    NpgsqlDataReader dr = cmd.ExecuteReader();
                    return dt;
                }
                catch (Exception)
                {
                    return null;
                }
                finally { if (conn.State == ConnectionState.Open) conn.Close(); }
            }
        }

        /// <summary>
        /// Returns the worksid stored in the json of a GL-cabinets point whose json id equals
        /// toEndpointId. This is the kind of id that GetGLCables reports as a cable's
        /// to_endpoint_id.
        /// </summary>
        public string GetCabinetWorksId(string company, string toEndpointId)
        {
            // An empty id returns "" before any connection is opened. A null id still goes on to
            // the query.
            if (toEndpointId == "")
                return "";

            using (NpgsqlConnection conn = new NpgsqlConnection(connectionString))
            {
                try
                {
                    conn.Open();
                    // Both the worksid and the id are pulled out of the json text with
                    // kglobal.jsonvalue, so the match is made on the value that function returns.
                    string sql = $@"select kglobal.jsonvalue(json, 'worksid') as worksid from kglobal.tblasset where company = @company and featclass = 'GL-cabinets' and kglobal.jsonvalue(json, 'id') = @toendpointid";
                    NpgsqlCommand cmd = new NpgsqlCommand(sql, conn);
                    cmd.Parameters.AddWithValue("company", company);
                    cmd.Parameters.AddWithValue("toendpointid", toEndpointId);
                    NpgsqlDataAdapter da = new NpgsqlDataAdapter(cmd);

                    DataTable dt = new DataTable();
                    da.Fill(dt);
                    NpgsqlDataReader dr = cmd.ExecuteReader();
                    if (dt != null && dt.Rows.Count > 0)
                    {
                        // When several cabinets share the id, the first row returned is used. No
                        // match and any error both give "".
                        return dt.Rows[0]["worksid"].ToString();
                    }
                    return "";
                }
                catch (Exception)
                {
                    return "";
                }
                finally { if (conn.State == ConnectionState.Open) conn.Close(); }
            }
        }

        /// <summary>
        /// Writes worksId into the json of a GL-cables row, using kglobal.jsonaddkey. The update is
        /// restricted to that feature class, so other rows with the same foid are not touched.
        /// </summary>
        public bool UpdateCableWorksId(string company, string foid, string worksId)
        {
            using (NpgsqlConnection conn = new NpgsqlConnection(connectionString))
            {
                try
                {
                    conn.Open();
                    string sql = $@"update kglobal.tblasset_line set json = kglobal.jsonaddkey(json, 'worksid', @worksId) where company = @company and featclass = 'GL-cables' and foid = @foid";
                    NpgsqlCommand cmd = new NpgsqlCommand(sql, conn);
                    cmd.Parameters.AddWithValue("company", company);
                    // Npgsql accepts parameter names with or without the leading @, so "@foid"
                    // binds to the same placeholder as "foid".
                    cmd.Parameters.AddWithValue("@foid", foid);
                    cmd.Parameters.AddWithValue("@worksId", worksId);
                    cmd.ExecuteNonQuery();

                    return true;
                }
                catch (Exception)
                {
                    return false;
                }
                finally { if (conn.State == ConnectionState.Open) conn.Close(); }
            }
        }

        /// <summary>
        /// Replaces the inspectjson column of a row in kglobal.{table}. The bare throw rethrows the
        /// original exception, and the bool result is true whenever no exception occurs.
        /// </summary>
        public bool UpdateInspectJson(string table, string company, string foid, string inspectJson)
        {
            using (NpgsqlConnection conn = new NpgsqlConnection(connectionString))
            {
                try
                {
                    conn.Open();
                    string sql = $@"update kglobal.{table} set inspectjson = @inspectjson where company = @company and foid = @foid";
                    NpgsqlCommand cmd = new NpgsqlCommand(sql, conn);
                    cmd.Parameters.AddWithValue("inspectjson", inspectJson);
                    cmd.Parameters.AddWithValue("company", company);
                    cmd.Parameters.AddWithValue("foid", foid);
                    cmd.ExecuteNonQuery();

                    return true;
                }
                catch (Exception)
                {
                    throw;
                }
                finally { if (conn.State == ConnectionState.Open) conn.Close(); }
            }
        }

        /// <summary>
        /// Replaces the geometry of line rows matched by company and foid. The WKT text in geom is
        /// parsed with SRID 4326. Bad WKT or any other failure returns false.
        /// </summary>
        public bool UpdateLineGeom(string company, string foid, string geom)
        {
            using (NpgsqlConnection conn = new NpgsqlConnection(connectionString))
            {
                try
                {
                    conn.Open();
                    string sql = $@"update kglobal.tblasset_line set geom = ST_GeomFromText(@geom, 4326) where company = @company and foid = @foid";
                    NpgsqlCommand cmd = new NpgsqlCommand(sql, conn);
                    cmd.Parameters.AddWithValue("@company", company);
                    cmd.Parameters.AddWithValue("@foid", foid);
                    cmd.Parameters.AddWithValue("@geom", geom);
                    cmd.ExecuteNonQuery();

                    return true;
                }
                catch (Exception)
                {
                    return false;
                }
                finally { if (conn.State == ConnectionState.Open) conn.Close(); }
            }
        }

        /// <summary>
        /// Inserts one line feature from explicit values for the nineteen listed columns. geom is
        /// WKT text, and the timestamps are passed as given by the caller.
        /// </summary>
        public bool InsertLineGeom(
            string foid,
            string featclass,
            string geom,
            string fielduser,
            DateTime lastedit,
            string json,
            string company,
            string jobName,
            string inspectjson,
            int syncstatus,
            bool allowdeletion,
            DateTime kcapdate,
            DateTime created,
            DateTime modified,
            string project,
            bool editable,
            bool deletable,
            bool isdeleted,
            string lastinspectionid)
        {
            using (NpgsqlConnection conn = new NpgsqlConnection(connectionString))
            {
                try
                {
                    conn.Open();
                    // Only geom is converted in SQL, through ST_GeomFromText with SRID 4326. No
                    // key is returned, so a caller needing the new gid has to look it up
                    // afterwards, for example with FindFoid.
                    string sql = $@"insert into kglobal.tblasset_line (foid, featclass, geom, fielduser, lastedit, json, company, jobName, inspectjson, syncstatus, allowdeletion, kcapdate, created, modified, project, editable, deletable, isdeleted, lastinspectionid) values (@foid, @featclass, ST_GeomFromText(@geom, 4326), @fielduser, @lastedit, @json, @company, @jobName, @inspectjson, @syncstatus, @allowdeletion, @kcapdate, @created, @modified, @project, @editable, @deletable, @isdeleted, @lastinspectionid)";
                    NpgsqlCommand cmd = new NpgsqlCommand(sql, conn);
                    cmd.Parameters.AddWithValue("@foid", foid);
                    cmd.Parameters.AddWithValue("@featclass", featclass);
                    cmd.Parameters.AddWithValue("@geom", geom);
                    cmd.Parameters.AddWithValue("@fielduser", fielduser);
                    cmd.Parameters.AddWithValue("@lastedit", lastedit);
                    cmd.Parameters.AddWithValue("@json", json);
                    cmd.Parameters.AddWithValue("@company", company);
                    cmd.Parameters.AddWithValue("@jobName", jobName);
                    cmd.Parameters.AddWithValue("@inspectjson", inspectjson);
                    cmd.Parameters.AddWithValue("@syncstatus", syncstatus);
                    cmd.Parameters.AddWithValue("@allowdeletion", allowdeletion);
                    cmd.Parameters.AddWithValue("@kcapdate", kcapdate);
                    cmd.Parameters.AddWithValue("@created", created);
                    cmd.Parameters.AddWithValue("@modified", modified);
                    cmd.Parameters.AddWithValue("@project", project);
                    cmd.Parameters.AddWithValue("@editable", editable);
                    cmd.Parameters.AddWithValue("@deletable", deletable);
                    cmd.Parameters.AddWithValue("@isdeleted", isdeleted);
                    cmd.Parameters.AddWithValue("@lastinspectionid", lastinspectionid);
                    cmd.ExecuteNonQuery();

                    return true;
                }
                catch (Exception)
                {
                    return false;
                }
                finally { if (conn.State == ConnectionState.Open) conn.Close(); }
            }
        }

        /// <summary>
        /// Cuts the line with the given foid at the point nearest to (lat, lng). It returns the two
        /// halves as WKT in p1 and p2, followed by all of the row's original columns.
        /// </summary>
        public DataTable SplitLinearAsset(string company, string foid, decimal lat, decimal lng)
        {
            using (NpgsqlConnection conn = new NpgsqlConnection(connectionString))
            {
                try
                {
                    conn.Open();

                    // ST_LineLocatePoint gives the fraction (0 to 1) of the line's length where
                    // the point projects. ST_LineSubstring then takes 0 up to that fraction for
                    // p1, and from it to 1 for p2. For a point 30% of the way along, p1 is the
                    // first 30% and p2 the remaining 70%. A point past either end gives one empty
                    // half.
                    string sql = $@"SELECT st_astext(ST_LineSubstring(ST_SetSRID(geom, 4326), 0, ST_LineLocatePoint(ST_SetSRID(geom, 4326), ST_SetSRID(ST_MakePoint(@lng, @lat), 4326)))) as p1, st_astext(ST_LineSubstring(ST_SetSRID(geom, 4326), ST_LineLocatePoint(ST_SetSRID(geom, 4326), ST_SetSRID(ST_MakePoint(@lng, @lat), 4326)), 1)) as p2, * FROM kglobal.tblasset_line WHERE foid = @foid";
                    NpgsqlCommand cmd = new NpgsqlCommand(sql, conn);
                    cmd.Parameters.AddWithValue("@company", company);
                    cmd.Parameters.AddWithValue("@foid", foid);
                    // ST_MakePoint takes x before y, so lng is passed first in the SQL even though
                    // lat is added first here.
                    cmd.Parameters.AddWithValue("@lat", lat);
                    cmd.Parameters.AddWithValue("@lng", lng);
                    NpgsqlDataAdapter da = new NpgsqlDataAdapter(cmd);

                    DataTable dt = new DataTable();
                    da.Fill(dt);
                    NpgsqlDataReader dr = cmd.ExecuteReader();

                    return dt;
                }
                catch (Exception)
                {
                    return null;
                }
                finally { if (conn.State == ConnectionState.Open) conn.Close(); }
            }
        }

        /// <summary>
        /// Lists JM-WorksPackage area features for one company and project. Each row has the
        /// WorksID value from json, the raw geom, and the same shape as WKT in polygon.
        /// </summary>
        public DataTable GetWorkPackagesByProject(string company, string project)
        {
            using (NpgsqlConnection conn = new NpgsqlConnection(connectionString))
            {
                try
                {
                    conn.Open();

                    string sql = $@"select foid, project, kglobal.jsonvalue(json, 'WorksID') as WorksId, geom, ST_AsText(geom) as polygon from kglobal.tblasset_area where company = @company and featclass = @featclass and project = @project";
                    NpgsqlCommand cmd = new NpgsqlCommand(sql, conn);
                    cmd.Parameters.AddWithValue("company", company);
                    cmd.Parameters.AddWithValue("featclass", "JM-WorksPackage");
                    cmd.Parameters.AddWithValue("project", project);
                    // Npgsql 4 reads no PostGIS type: the columns come back as text (geom as its hex form).
                    cmd.AllResultTypesAreUnknown = true;
                    NpgsqlDataAdapter da = new NpgsqlDataAdapter(cmd);

                    DataTable dt = new DataTable();
                    da.Fill(dt);
                    NpgsqlDataReader dr = cmd.ExecuteReader();

                    return dt;
                }
                catch (Exception)
                {
                    return null;
                }
                finally { if (conn.State == ConnectionState.Open) conn.Close(); }
            }
        }

        /// <summary>
        /// Has the same query as GetWorkPackages, but leaves AllResultTypesAreUnknown unset. The
        /// geom column is therefore read with Npgsql's normal type mapping instead of as text.
        /// </summary>
        public DataTable GetWorkPackagesByJobname(string company)
        {
            using (NpgsqlConnection conn = new NpgsqlConnection(connectionString))
            {
                try
                {
                    conn.Open();

                    string sql = $@"select foid, jobname, kglobal.jsonvalue(json, 'WorksID') as WorksId, geom, ST_AsText(geom) as polygon from kglobal.tblasset_area where company = @company and featclass = @featclass";
                    NpgsqlCommand cmd = new NpgsqlCommand(sql, conn);
                    cmd.Parameters.AddWithValue("company", company);
                    cmd.Parameters.AddWithValue("featclass", "JM-WorksPackage");
                    NpgsqlDataAdapter da = new NpgsqlDataAdapter(cmd);

                    DataTable dt = new DataTable();
                    da.Fill(dt);
                    NpgsqlDataReader dr = cmd.ExecuteReader();

                    return dt;
                }
                catch (Exception)
                {
                    return null;
                }
                finally { if (conn.State == ConnectionState.Open) conn.Close(); }
            }
        }

        /// <summary>
        /// Lists every JM-WorksPackage area of one company, whatever its project, with jobname
        /// instead of project.
        /// </summary>
        public DataTable GetWorkPackages(string company)
        {
            using (NpgsqlConnection conn = new NpgsqlConnection(connectionString))
            {
                try
                {
                    conn.Open();

                    string sql = $@"select foid, jobname, kglobal.jsonvalue(json, 'WorksID') as WorksId, geom, ST_AsText(geom) as polygon from kglobal.tblasset_area where company = @company and featclass = @featclass" ;
                    NpgsqlCommand cmd = new NpgsqlCommand(sql, conn);
                    cmd.Parameters.AddWithValue("company", company);
                    cmd.Parameters.AddWithValue("featclass", "JM-WorksPackage");
                    // Npgsql 4 reads no PostGIS type: the columns come back as text (geom as its hex form).
                    cmd.AllResultTypesAreUnknown = true;
                    NpgsqlDataAdapter da = new NpgsqlDataAdapter(cmd);

                    DataTable dt = new DataTable();
                    da.Fill(dt);
                    NpgsqlDataReader dr = cmd.ExecuteReader();

                    return dt;
                }
                catch (Exception)
                {
                    return null;
                }
                finally { if (conn.State == ConnectionState.Open) conn.Close(); }
            }
        }

        /// <summary>
        /// Lists JM-DayShift area features with the ShiftNum value from json, the full json text,
        /// geom, and its WKT.
        /// </summary>
        public DataTable GetDayShifts(string company)
        {
            using (NpgsqlConnection conn = new NpgsqlConnection(connectionString))
            {
                try
                {
                    conn.Open();

                    string sql = $@"select foid, kglobal.jsonvalue(json, 'ShiftNum') as ShiftNum, json, geom, ST_AsText(geom) as polygon from kglobal.tblasset_area where company = @company and featclass = @featclass ";
                    NpgsqlCommand cmd = new NpgsqlCommand(sql, conn);
                    cmd.Parameters.AddWithValue("company", company);
                    cmd.Parameters.AddWithValue("featclass", "JM-DayShift");
                    // Npgsql 4 reads no PostGIS type: the columns come back as text (geom as its hex form).
                    cmd.AllResultTypesAreUnknown = true;
                    NpgsqlDataAdapter da = new NpgsqlDataAdapter(cmd);

                    DataTable dt = new DataTable();
                    da.Fill(dt);
                    NpgsqlDataReader dr = cmd.ExecuteReader();

                    return dt;
                }
                catch (Exception)
                {
                    return null;
                }
                finally { if (conn.State == ConnectionState.Open) conn.Close(); }
            }
        }

        /// <summary>
        /// Hard-deletes the line pieces created by a split, meaning rows whose foid starts with
        /// foid followed by ¬.
        /// </summary>
        public bool DeleteSplitLinesByFoid(string company, string foid)
        {
            using (NpgsqlConnection conn = new NpgsqlConnection(connectionString))
            {
                try
                {
                    conn.Open();

                    string sql = $@"delete from kglobal.tblasset_line Where company=@company and foid like @foid";
                    NpgsqlCommand cmd = new NpgsqlCommand(sql, conn);
                    cmd.Parameters.AddWithValue("company", company);
                    // For foid "GL-12", the pattern "GL-12¬%" matches "GL-12¬1" and "GL-12¬2" but
                    // not "GL-12" itself or "GL-123". Any % or _ inside foid also acts as a LIKE
                    // wildcard.
                    cmd.Parameters.AddWithValue("foid", foid + "¬%");
                    cmd.ExecuteNonQuery();

                    return true;
                }
                catch (Exception)
                {
                    return false;
                }
                finally { if (conn.State == ConnectionState.Open) conn.Close(); }
            }
        }

        /// <summary>
        /// Removes the row from tblasset_line only, and deletes it rather than flagging it. Rows
        /// with the same foid in tblasset or tblasset_area are left alone.
        /// </summary>
        public bool DeleteAssetByFoid(string company, string foid)
        {
            using (NpgsqlConnection conn = new NpgsqlConnection(connectionString))
            {
                try
                {
                    conn.Open();

                    string sql = $@"delete from kglobal.tblasset_line Where company=@company and foid=@foid";
                    NpgsqlCommand cmd = new NpgsqlCommand(sql, conn);
                    cmd.Parameters.AddWithValue("company", company);
                    cmd.Parameters.AddWithValue("foid", foid);
                    cmd.ExecuteNonQuery();

                    return true;
                }
                catch (Exception e)
                {
                    throw e;
                }
                finally { if (conn.State == ConnectionState.Open) conn.Close(); }
            }
        }

        /// <summary>
        /// Soft-deletes the line by setting isdeleted, so the row remains and can still be read for
        /// copying, as AddSplitLine does.
        /// </summary>
        public bool MarkAsSplit(string company, string foid)
        {
            using (NpgsqlConnection conn = new NpgsqlConnection(connectionString))
            {
                try
                {
                    conn.Open();

                    string sql = $@"update kglobal.tblasset_line set isdeleted = true Where company=@company and foid=@foid";
                    NpgsqlCommand cmd = new NpgsqlCommand(sql, conn);
                    cmd.Parameters.AddWithValue("company", company);
                    cmd.Parameters.AddWithValue("foid", foid);
                    cmd.ExecuteNonQuery();

                    return true;
                }
                catch (Exception e)
                {
                    throw e;
                }
                finally { if (conn.State == ConnectionState.Open) conn.Close(); }
            }
        }

        /// <summary>
        /// Creates one piece of a split line by copying the source row (company, foid) with a new
        /// foid and geometry. When the source row is missing, nothing is inserted and true is still
        /// returned.
        /// </summary>
        public bool AddSplitLine(string company, string foid, string newFoid, string geom)
        {
            using (NpgsqlConnection conn = new NpgsqlConnection(connectionString))
            {
                try
                {
                    conn.Open();

                    // The new foid and the copied featclass have every "CE-" replaced by "GL-", so
                    // "CE-12¬1" becomes "GL-12¬1". The geometry is read from WKT with SRID 27700.
                    // allowdeletion, editable and deletable are forced to true, and every other
                    // column is copied.
                    string sql = $@"insert into kglobal.tblasset_line (foid, featclass, geom, fielduser, lastedit, json, company, jobName, inspectjson, syncstatus, allowdeletion, kcapdate, created, modified, project, editable, deletable, isdeleted, lastinspectionid)
                                            Select  replace(@newfoid,'CE-', 'GL-'), replace(featclass,'CE-', 'GL-'), st_setsrid(st_geomfromtext(@geom), 27700), fielduser, lastedit, json, company, jobname, inspectjson, syncstatus, true, kcapdate, created, modified, 
                                            project, true, true, isdeleted, lastinspectionid From kglobal.tblasset_line Where company=@company and foid=@foid";
                    NpgsqlCommand cmd = new NpgsqlCommand(sql, conn);
                    cmd.Parameters.AddWithValue("company", company);
                    cmd.Parameters.AddWithValue("foid", foid);
                    cmd.Parameters.AddWithValue("newfoid", newFoid);
                    cmd.Parameters.AddWithValue("geom", geom);
                    cmd.ExecuteNonQuery();

                    return true;
                }
                catch (Exception e)
                {
                    throw e;
                }
                finally { if (conn.State == ConnectionState.Open) conn.Close(); }
            }
        }

        /// <summary>
        /// Runs any query and returns its result set as a DataTable. A statement with no result set
        /// gives an empty table. Exceptions propagate.
        /// </summary>
        public DataTable SQLExecute(string sql)
        {
            using (NpgsqlConnection conn = new NpgsqlConnection(connectionString))
            {
                try
                {
                    conn.Open();
                    NpgsqlCommand cmd = new NpgsqlCommand(sql, conn);
                    NpgsqlDataAdapter da = new NpgsqlDataAdapter(cmd);

                    DataTable dt = new DataTable();
                    da.Fill(dt);

                    return dt;
                }
                catch (Exception e)
                {
                    throw e;
                }
                finally { if (conn.State == ConnectionState.Open) conn.Close(); }
            }
        }

        /// <summary>
        /// Returns GL- line features of a company and project that intersect the polygon, excluding
        /// GL-cables. Each row carries the WKT of its pieces, cut by the polygon, in splitlines.
        /// </summary>
        public DataTable SplitLineAssetbyPolygon(string company, string project, string polygon)
        {
            using (NpgsqlConnection conn = new NpgsqlConnection(connectionString))
            {
                try
                {
                    conn.Open();
                    // Both shapes are set to SRID 27700 before ST_Split and st_intersects. The
                    // like 'LINESTRING%' test keeps out multi-lines and other types. ST_Split by a
                    // polygon cuts at its boundary, so a line passing right through gives a
                    // GEOMETRYCOLLECTION of three pieces: outside, inside, outside.
                    string sql = $@"SELECT *, ST_AsText(ST_Split(st_setsrid(lines.geom, 27700), st_setsrid(ST_GeomFromText(@polygon), 27700))) as splitlines
                                           from kglobal.tblasset_line as lines where company=@company and project=@project and ST_AsText(geom) like ('LINESTRING%') and st_intersects(st_setsrid(geom, 27700), st_setsrid(ST_GeomFromText(@polygon), 27700)) and featclass like 'GL-%' and featclass != 'GL-cables'";
                    NpgsqlCommand cmd = new NpgsqlCommand(sql, conn);
                    cmd.Parameters.AddWithValue("company", company);
                    cmd.Parameters.AddWithValue("polygon", polygon);
                    cmd.Parameters.AddWithValue("project", project);
                    NpgsqlDataAdapter da = new NpgsqlDataAdapter(cmd);

                    DataTable dt = new DataTable();
                    da.Fill(dt);
                    NpgsqlDataReader dr = cmd.ExecuteReader();
                    return dt;
                }
                catch (Exception e)
                {
                    throw e;
                }
                finally { if (conn.State == ConnectionState.Open) conn.Close(); }
            }
        }
        /// <summary>
        /// Returns CE- line features of a company that intersect the WKT polygon. The stored geom
        /// is used as it is, so its SRID has to be 4326 for st_intersects to accept the pair.
        /// </summary>
        public DataTable GetLineAssetsInPolygon(string company, string polygon)
        {
            using (NpgsqlConnection conn = new NpgsqlConnection(connectionString))
            {
                try
                {
                    conn.Open();
                    string sql = $@"select * from kglobal.tblasset_line Where company = @company and featclass like 'CE-%' and st_intersects(geom,  st_setsrid(ST_GeomFromText(@polygon), 4326))";
                    NpgsqlCommand cmd = new NpgsqlCommand(sql, conn);
                    cmd.Parameters.AddWithValue("company", company);
                    cmd.Parameters.AddWithValue("polygon", polygon);
                    NpgsqlDataAdapter da = new NpgsqlDataAdapter(cmd);

                    DataTable dt = new DataTable();
                    da.Fill(dt);
                    NpgsqlDataReader dr = cmd.ExecuteReader();
                    return dt;
                }
                catch (Exception e)
                {
                    throw e;
                }
                finally { if (conn.State == ConnectionState.Open) conn.Close(); }
            }
        }

        /// <summary>
        /// Merges {attribute: value} into the json of GL- features in kglobal.{table} whose
        /// geometry lies within the polygon text. The geometry is turned into WKT and both sides
        /// reach ST_Within without an SRID being set.
        /// </summary>
        public bool AddAttributeByPolygon1(string table, string company, string polygon, string attribute, string value)
        {
            using (NpgsqlConnection conn = new NpgsqlConnection(connectionString))
            {
                try
                {
                    conn.Open();

                    // json is cast to jsonb, concatenated with a one-key object and cast back to
                    // text, so an existing key is overwritten. {"a":1,"WorksID":"X"} with
                    // attribute WorksID and value "Y" becomes {"a":1,"WorksID":"Y"}.
                    string sql = $@"Update kglobal.{table} Set json = (json::JSONB || jsonb_build_object(@attribute, @worksid))::text Where company = @company and featclass like 'GL-%' and ST_Within(ST_AsText(geom), @polygon)";
                    NpgsqlCommand cmd = new NpgsqlCommand(sql, conn);
                    cmd.Parameters.AddWithValue("company", company);
                    cmd.Parameters.AddWithValue("polygon", polygon);
                    cmd.Parameters.AddWithValue("attribute", attribute);
                    cmd.Parameters.AddWithValue("worksid", value);
                    cmd.ExecuteScalar();

                    return true;
                }
                catch (Exception e)
                {
                    throw e;
                }
                finally { if (conn.State == ConnectionState.Open) conn.Close(); }
            }
        }

        /// <summary>
        /// Same merge as AddAttributeInsidePolygon, but the polygon arrives as a PostgisPolygon
        /// object sent as a geometry parameter. Both shapes are stamped with SRID 4326, and only
        /// features entirely inside the polygon are updated.
        /// </summary>
        public bool AddAttributeInsidePolygonGeom(string table, string company, PostgisPolygon polygon, string attribute, string value)
        {
            using (NpgsqlConnection conn = new NpgsqlConnection(connectionString))
            {
                try
                {
                    conn.Open();
                    string sql = $@"Update kglobal.{table} Set json = (json::JSONB || jsonb_build_object(@attribute, @worksid))::text Where company = @company and featclass like 'GL-%' and ST_Within(st_setsrid(geom, 4326),st_setsrid(@polygon, 4326))";
                    NpgsqlCommand cmd = new NpgsqlCommand(sql, conn);
                    // The timeout is in seconds and allows 240 s for an update that may touch many
                    // rows.
                    cmd.CommandTimeout = 240;
                    cmd.Parameters.AddWithValue("company", company);
                    cmd.Parameters.AddWithValue("polygon", polygon);
                    cmd.Parameters.AddWithValue("attribute", attribute);
                    cmd.Parameters.AddWithValue("worksid", value);
                    cmd.ExecuteScalar();

                    return true;
                }
                catch (Exception e)
                {
                    throw e;
                }
                finally { if (conn.State == ConnectionState.Open) conn.Close(); }
            }
        }

        /// <summary>
        /// Merges the attribute into the json of GL- features lying entirely within the polygon,
        /// which is given as WKT text and parsed with SRID 4326.
        /// </summary>
        public bool AddAttributeInsidePolygon(string table, string company, string polygon, string attribute, string value)
        {
            using (NpgsqlConnection conn = new NpgsqlConnection(connectionString))
            {
                try
                {
                    conn.Open();
                    string sql = $@"Update kglobal.{table} Set json = (json::JSONB || jsonb_build_object(@attribute, @worksid))::text Where company = @company and featclass like 'GL-%' and ST_Within(st_setsrid(geom, 4326),st_setsrid(ST_GeomFromText(@polygon), 4326))";
                    NpgsqlCommand cmd = new NpgsqlCommand(sql, conn);
                    cmd.CommandTimeout = 240;
                    cmd.Parameters.AddWithValue("company", company);
                    cmd.Parameters.AddWithValue("polygon", polygon);
                    cmd.Parameters.AddWithValue("attribute", attribute);
                    cmd.Parameters.AddWithValue("worksid", value);
                    cmd.ExecuteScalar();

                    return true;
                }
                catch (Exception e)
                {
                    throw e;
                }
                finally { if (conn.State == ConnectionState.Open) conn.Close(); }
            }
        }

        /// <summary>
        /// Tags a GL- line when its midpoint falls inside the polygon, even if parts of the line
        /// lie outside. Only LINESTRING rows qualify.
        /// </summary>
        public bool AddAttributeMiddleInsidePolygon(string table, string company, string polygon, string attribute, string value)
        {
            using (NpgsqlConnection conn = new NpgsqlConnection(connectionString))
            {
                try
                {
                    conn.Open();
                    // ST_Line_Interpolate_Point(geom, 0.50) is the point halfway along the line's
                    // length. A line from (0 0) to (10 0) tests (5 0), so it is tagged if (5 0) is
                    // inside the polygon.
                    string sql = $@"Update kglobal.{table} Set json = (json::JSONB || jsonb_build_object(@attribute, @worksid))::text Where company = @company and featclass like 'GL-%' and ST_Within(st_setsrid(ST_Line_Interpolate_Point(geom, 0.50), 4326),st_setsrid(ST_GeomFromText(@polygon), 4326)) and ST_AsText(geom) like ('LINESTRING%')";
                    NpgsqlCommand cmd = new NpgsqlCommand(sql, conn);
                    cmd.CommandTimeout = 240;
                    cmd.Parameters.AddWithValue("company", company);
                    cmd.Parameters.AddWithValue("polygon", polygon);
                    cmd.Parameters.AddWithValue("attribute", attribute);
                    cmd.Parameters.AddWithValue("worksid", value);
                    cmd.ExecuteScalar();

                    return true;
                }
                catch (Exception e)
                {
                    throw e;
                }
                finally { if (conn.State == ConnectionState.Open) conn.Close(); }
            }
        }

        /// <summary>
        /// Tags GL- features that ST_Crosses reports against the polygon. For a line, that means
        /// part of it lies inside and part outside. Lines wholly inside are not matched here, but
        /// they are matched by AddAttributeInsidePolygon.
        /// </summary>
        public bool AddAttributeCrossesPolygon(string table, string company, string polygon, string attribute, string value)
        {
            using (NpgsqlConnection conn = new NpgsqlConnection(connectionString))
            {
                try
                {
                    conn.Open();
                    string sql = $@"Update kglobal.{table} Set json = (json::JSONB || jsonb_build_object(@attribute, @worksid))::text Where company = @company and featclass like 'GL-%'  and ST_Crosses(st_setsrid(geom, 4326),st_setsrid(@polygon, 4326))";
                    NpgsqlCommand cmd = new NpgsqlCommand(sql, conn);
                    cmd.CommandTimeout = 240;
                    cmd.Parameters.AddWithValue("company", company);
                    cmd.Parameters.AddWithValue("polygon", polygon);
                    cmd.Parameters.AddWithValue("attribute", attribute);
                    cmd.Parameters.AddWithValue("worksid", value);
                    cmd.ExecuteScalar();

                    return true;
                }
                catch (Exception e)
                {
                    throw e;
                }
                finally { if (conn.State == ConnectionState.Open) conn.Close(); }
            }
        }

        /// <summary>
        /// Sets one attribute of the asset with this company and foid, first finding which of the
        /// three asset tables holds it. The result is false on any failure.
        /// </summary>
        public bool AddJsonAttribute(string company, string foid, string attribute, string value)
        {
            using (NpgsqlConnection conn = new NpgsqlConnection(connectionString))
            {
                try
                {
                    conn.Open();
                    // FindFoidInTable opens its own second connection while this one is already
                    // open.
                    DataTable found = FindFoidInTable(company, foid);

                    // When the lookup returns null or no rows, reading Rows[0] throws, and the
                    // catch turns that into false.
                    dynamic Table = found.Rows[0]["table"];
                    string sql = string.Format($@"update kglobal.{Table} set json = kglobal.jsonaddkey(json, @attribute, @value) where company = @company and foid = @foid");
                    string[] columns = new string[] { "jobname", "project", "foid", "featclass", "color" };

                    // Five attribute names map to real columns and are written to the column
                    // instead of the json. "Project" updates the project column, while "WorksID"
                    // goes into the json through kglobal.jsonaddkey.
                    if (columns.Any(x => x == attribute.ToLower()))
                    {
                        sql = string.Format($@"update kglobal.{Table} set {attribute.ToLower()} = @value where company = @company and foid = @foid");
                    }

                    NpgsqlCommand cmd = new NpgsqlCommand(sql, conn);
                    cmd.Parameters.AddWithValue("company", company);
                    cmd.Parameters.AddWithValue("foid", foid);
                    cmd.Parameters.AddWithValue("attribute", attribute);
                    cmd.Parameters.AddWithValue("value", value);
                    // ExecuteReader runs the update; the result is true once the statement has
                    // been sent without error.
                    NpgsqlDataReader dr = cmd.ExecuteReader();

                    return true;
                }
                catch (Exception)
                {
                    return false;
                }
                finally { if (conn.State == ConnectionState.Open) conn.Close(); }
            }
        }

        /// <summary>
        /// Saves the given json text into the json column of {Schema}.{Table} for the row matched
        /// by Company and Foid. Top-level project and jobname keys are also copied into their own
        /// columns. Bad JSON or a failing statement returns false.
        /// </summary>
        public bool UpdateAsset(string Schema, string Table, string Company, string Foid, string DigitiserJson)
        {
            using (NpgsqlConnection conn = new NpgsqlConnection(connectionString))
            {
                try
                {
                    conn.Open();

                    // Parsing the text first lets the code check for keys. Invalid JSON throws
                    // here and ends up as false.
                    JToken json = JsonConvert.DeserializeObject<JToken>(DigitiserJson);
                    
                    NpgsqlCommand command = new NpgsqlCommand();
                    command.Connection = conn;

                    List<String> UpdateFields = new List<string>();

                    if (json["project"] != null)
                    {
                        var projectValue = json["project"];
                        UpdateFields.Add(" project = @project ");
                        command.Parameters.AddWithValue("project", projectValue.ToString());
                        // The regex strips a ,"project":"..." pair from the text before it is
                        // stored, so the project value is kept in the column instead.
                        // {"a":"1","project":"P"} is stored as {"a":"1"}. The match needs the
                        // leading comma, a string value and no spaces.
                        DigitiserJson = Regex.Replace(DigitiserJson, @",\""project\"":\""[^\""]*\""", "");
                    }

                    if (json["jobname"] != null)
                    {
                        var jobnameValue = json["jobname"];
                        UpdateFields.Add(" jobname = @jobname ");
                        // Unlike project, jobname is copied to its column but also left in the
                        // stored json.
                        command.Parameters.AddWithValue("jobname", jobnameValue.ToString());
                    }

                    string sql = "";
                    if (UpdateFields.Count > 0)
                        sql = string.Format($@"update {Schema}.{Table} set {string.Join(", ", UpdateFields)}, json = @json where company=@company and foid=@foid");
                    else
                        sql = string.Format($@"update {Schema}.{Table} set json = @json where company=@company and foid=@foid");

                    command.CommandText = sql;
                    command.Parameters.AddWithValue("company", Company);
                    command.Parameters.AddWithValue("foid", Foid);
                    command.Parameters.AddWithValue("json", DigitiserJson);
                    command.ExecuteNonQuery();
                    conn.Close();

                    return true;
                }
                catch (Exception)
                {
                    return false;
                }
                finally { if (conn.State == ConnectionState.Open) conn.Close(); }
            }
        }

        /// <summary>
        /// Creates or updates an asset from a dictionary. It needs the keys postgresschema,
        /// postgrestable, postgresfoidfield, postgresprimarykey and data, and data needs foid and
        /// featclass. A missing key throws, because this method has no catch.
        /// </summary>
        public bool InsertAsset(Dictionary<string, object> AssetData)
        {
            Dictionary<string, object> data = (Dictionary<string, object>)AssetData["data"];
            // Looks for an existing row by foid first, so calling again with the same foid updates
            // that row instead of adding another.
            int assetGid = this.FindFoid(AssetData["postgresschema"].ToString(), AssetData["postgrestable"].ToString(), AssetData["postgresfoidfield"].ToString(), data["foid"].ToString());

            if (assetGid == 0)
            {
                // Inserts a stub row holding just the foid and returns its new primary key. All
                // other columns are then filled by updates against that key.
                string sql = $@"insert into {AssetData["postgresschema"].ToString()}.{AssetData["postgrestable"].ToString()} ({AssetData["postgresfoidfield"].ToString()}) values (@foid) returning {AssetData["postgresprimarykey"].ToString()}";
                assetGid = this.ExecuteInsert(sql, new NpgsqlParameter("foid", NpgsqlDbType.Unknown) { Value = data["foid"].ToString() });
            }

            // Any table whose name contains "tblasset" gets a single update covering the listed
            // columns. Other tables get one update per key.
            if (AssetData["postgrestable"].ToString().Contains("tblasset"))
            {
                // Contains compares keys exactly, so a key such as "Json" is skipped even though
                // the switch below lower-cases it.
                string[] tableColumns = new string[] { "color", "foid", "featclass", "geom", "fielduser", "lastedit", "json", "company", "jobname", "inspectjson", "syncstatus", "allowdeletion", "kcapdate", "created", "modified", "project", "editable", "deletable", "deleted", "isdeleted", "lastinspectionid" };
                string columns = $@"update {AssetData["postgresschema"].ToString()}.{AssetData["postgrestable"].ToString()} set ";
                List<NpgsqlParameter> values = new List<NpgsqlParameter>();

                foreach (var item in data)
                {
                    if (tableColumns.Contains(item.Key))
                    {
                        switch (item.Key.ToLower())
                        {
                            case "geom":
                                // The geom value goes into the SQL text unchanged, so it must
                                // already be a valid SQL expression, for example
                                // ST_GeomFromText('POINT(1 2)', 4326).
                                columns += item.Key + "=" + item.Value?.ToString() + ",";
                                break;
                            case "date":
                                DateTime date = DateTime.Parse(item.Value.ToString());
                                columns += item.Key + "='" + date.ToString("dd/MMM/yyyy") + "',";
                                break;
                            case "lastedit":
                                DateTime lastEdit = DateTime.Parse(item.Value.ToString());
                                // lastedit is written as a quoted literal such as '01/Jan/...
                                // 14:05:09' in dd/MMM/yyyy HH:mm:ss form. Its month name follows
                                // the current culture.
                                columns += item.Key + "='" + lastEdit.ToString("dd/MMM/yyyy HH:mm:ss") + "',";
                                break;
                            default:
                                columns += item.Key + "=@" + item.Key + ",";
                                // Each remaining key becomes a named placeholder sent untyped, so
                                // the column's type converts the text. A null value is sent as "".
                                values.Add(new NpgsqlParameter(item.Key, NpgsqlDbType.Unknown) { Value = item.Value?.ToString() ?? "" });
                                break;
                        }
                    }
                }

                columns = columns.TrimEnd(',');
                // The key from the stub insert or from FindFoid becomes the WHERE value. When no
                // key of data is in the list, the statement ends with "set  where", the database
                // rejects it, ExecuteUpdate returns false, and so does this method.
                columns += $" where {AssetData["postgresprimarykey"].ToString()} = {assetGid}";
                bool executed = this.ExecuteUpdate(columns, values.ToArray());
                if (!executed)
                {
                    return false;
                }
            }
            else
            {
                // Every key is written, with no column list to filter it, one UPDATE per key.
                foreach (var item in data)
                {
                    string columns = "";
                    switch (item.Key.ToLower())
                    {
                        case "geom":
                            columns = $@"update {AssetData["postgresschema"].ToString()}.{AssetData["postgrestable"].ToString()} set {item.Key} = {item.Value} where {AssetData["postgresprimarykey"].ToString()} = {assetGid} ";
                            break;
                        case "date":
                        // date and lastedit are both written here in date-only dd/MMM/yyyy form,
                        // so lastedit loses its time of day in this branch.
                        case "lastedit":
                            DateTime date = DateTime.Parse(item.Value.ToString());
                            columns = $@"update {AssetData["postgresschema"].ToString()}.{AssetData["postgrestable"].ToString()} set {item.Key} = '{date.ToString("dd/MMM/yyyy")}' where {AssetData["postgresprimarykey"].ToString()} = {assetGid} ";
                            break;
                        default:
                            columns = $@"update {AssetData["postgresschema"].ToString()}.{AssetData["postgrestable"].ToString()} set {item.Key} = @value where {AssetData["postgresprimarykey"].ToString()} = {assetGid} ";
                            break;
                    }

                    // The bool from each ExecuteUpdate is not checked, so a failing column does
                    // not change the true returned at the end.
                    this.ExecuteUpdate(columns, new NpgsqlParameter("value", NpgsqlDbType.Unknown) { Value = item.Value?.ToString() ?? "" });
                }
            }

            // An es_inspection asset is linked back to its source row. This needs sourceinspection
            // in AssetData and, whenever sourceinspection is not empty, needsxyupdating as well.
            if (data["featclass"].ToString().ToLower() == "es_inspection")
            {
                if (AssetData.ContainsKey("sourceinspection"))
                {
                    if (AssetData["sourceinspection"].ToString() != "")
                    {
                        // sourceinspection is "table,field,target". "tblline,lineref,inspid" finds
                        // the newest row of schema.tblline whose lineref equals data["lineref"],
                        // and writes this asset's id into its inspid column.
                        string[] sourceInspection = AssetData["sourceinspection"].ToString().Split(',');
                        // Returns 0 when no source row matches. The update below then targets gid
                        // = 0.
                        int lineGid = FindFoid(AssetData["postgresschema"].ToString(), sourceInspection[0], sourceInspection[1], data[sourceInspection[1]].ToString());
                        // Need to find the record, 
                        string lineId = GetFieldValue(AssetData["postgresschema"].ToString() + "." + AssetData["postgrestable"].ToString(), "gid", assetGid.ToString(), "id");
                        // lineId is placed in quotes in the SQL text. A null lineId, which is what
                        // GetFieldValue gives for no match, becomes ''.
                        string columns = $@"update {AssetData["postgresschema"].ToString()}.{sourceInspection[0]} set {sourceInspection[2]} = '{lineId}' where gid = {lineGid} ";
                        bool executed = this.ExecuteUpdate(columns);

                        // if tagged with xyfixed, then need to update xy of source inspection
                        string needXY = AssetData["needsxyupdating"].ToString();
                        // Any non-empty needsxyupdating value copies data["x"] and data["y"] into
                        // the source row's x and y.
                        if (needXY != "")
                        {
                            columns = $@"update {AssetData["postgresschema"].ToString()}.{sourceInspection[0]} set x=@x, y=@y where gid = {lineGid} ";
                            // &= makes executed false if either the link update or the x/y update
                            // failed.
                            executed &= this.ExecuteUpdate(columns, new NpgsqlParameter("x", NpgsqlDbType.Unknown) { Value = data["x"].ToString() }, new NpgsqlParameter("y", NpgsqlDbType.Unknown) { Value = data["y"].ToString() });
                        }
                        if (!executed)
                        {
                            return false;
                        }

                    }
                }
            }
            return true;
        }

        /// <summary>
        /// Deletes, from all three asset tables, the rows of one company and project whose
        /// featclass starts with LayerId.
        /// </summary>
        public bool DeleteLayerByProject(string Company, string Project, string LayerId)
        {
            using (NpgsqlConnection conn = new NpgsqlConnection(connectionString))
            {
                try
                {
                    conn.Open();
                    string[] DeleteFromTables = new string[] { "tblasset", "tblasset_line", "tblasset_area" };

                    // The deletes run one after another on one connection with no transaction. If
                    // a later table fails, the earlier tables' deletes remain, and the method
                    // returns false.
                    foreach (string DeleteFromTable in DeleteFromTables)
                    {

                        string sql = $@"delete from kglobal.{DeleteFromTable} Where company = @company and featclass like @featclass and project = @project";
                        NpgsqlCommand cmd = new NpgsqlCommand(sql, conn);
                        cmd.Parameters.AddWithValue("company", Company);
                        // LayerId becomes a prefix pattern: "GL-" matches "GL-poles" and
                        // "GL-cables". Any % or _ inside LayerId also acts as a wildcard.
                        cmd.Parameters.AddWithValue("featclass", $"{LayerId}%");
                        cmd.Parameters.AddWithValue("project", Project);
                        cmd.ExecuteNonQuery();
                    }

                    return true;
                }
                catch (Exception)
                {
                    return false;
                }
                finally { if (conn.State == ConnectionState.Open) conn.Close(); }
            }
        }

        /// <summary>
        /// Copies every row of a layer, within one company and project, into a new layer in the
        /// same table, for each of the three asset tables. Failures are rethrown after any earlier
        /// tables have already been copied.
        /// </summary>
        public bool DuplicateLayerByProject(string Company, string Project, string LayerId, string NewLayerId)
        {
            using (NpgsqlConnection conn = new NpgsqlConnection(connectionString))
            {
                try
                {
                    conn.Open();
                    string[] DuplicateTables = new string[] { "tblasset", "tblasset_line", "tblasset_area" };

                    foreach (string DuplicateTable in DuplicateTables)
                    {
                        // The new foid is NewLayerId plus the old foid with every LayerId removed,
                        // so with "AB" to "CD", "AB-17" becomes "CD-17". featclass and jobname
                        // have each LayerId replaced, so "AB-poles" becomes "CD-poles". The copies
                        // get allowdeletion, editable and deletable set to true.
                        string sql = $@"insert into kglobal.{DuplicateTable} (foid, featclass, geom, fielduser, lastedit, json, company, jobName, inspectjson, syncstatus, allowdeletion, kcapdate, created, modified, project, editable, deletable, isdeleted, lastinspectionid)
                                            Select @newlayerid || replace(foid, @layerid,'') as foid, replace(featclass, @layerid, @newlayerid) as featclass, geom, fielduser, lastedit, json, company, replace(jobname, @layerid, @newlayerid) as jobname, inspectjson, syncstatus, true, kcapdate, created, modified, 
                                            project, true, true, isdeleted, lastinspectionid From kglobal.{DuplicateTable} Where company = @company and featclass like @featclass and project = @project";
                        NpgsqlCommand cmd = new NpgsqlCommand(sql, conn);
                        cmd.Parameters.AddWithValue("company", Company);
                        cmd.Parameters.AddWithValue("featclass", $"{LayerId}%");
                        cmd.Parameters.AddWithValue("project", Project);
                        cmd.Parameters.AddWithValue("layerid", LayerId);
                        cmd.Parameters.AddWithValue("newlayerid", NewLayerId);
                        cmd.ExecuteNonQuery();
                    }

                    return true;
                }
                catch (Exception e)
                {
                    throw e;
                }
                finally { if (conn.State == ConnectionState.Open) conn.Close(); }
            }
        }

        /// <summary>
        /// Same delete as DeleteLayerByProject, but the rows are selected by jobname instead of
        /// project.
        /// </summary>
        public bool DeleteLayerByJobName(string Company, string JobName, string LayerId)
        {
            using (NpgsqlConnection conn = new NpgsqlConnection(connectionString))
            {
                try
                {
                    conn.Open();
                    string[] DeleteFromTables = new string[] { "tblasset", "tblasset_line", "tblasset_area" };

                    foreach (string DeleteFromTable in DeleteFromTables)
                    {
                        string sql = $@"delete from kglobal.{DeleteFromTable} Where company = @company and featclass like @featclass and jobname = @jobname";
                        NpgsqlCommand cmd = new NpgsqlCommand(sql, conn);
                        cmd.Parameters.AddWithValue("company", Company);
                        cmd.Parameters.AddWithValue("featclass", $"{LayerId}%");
                        cmd.Parameters.AddWithValue("jobname", JobName);
                        cmd.ExecuteNonQuery();
                    }

                    return true;
                }
                catch (Exception)
                {
                    return false;
                }
                finally { if (conn.State == ConnectionState.Open) conn.Close(); }
            }
        }

        /// <summary>
        /// Same copy as DuplicateLayerByProject, filtered by the old jobname. The copies' jobname
        /// has LayerId replaced as well, so jobname "AB-job" gives "CD-job" on the new rows.
        /// </summary>
        public bool DuplicateLayerByJobName(string Company, string JobName, string LayerId, string NewLayerId)
        {
            using (NpgsqlConnection conn = new NpgsqlConnection(connectionString))
            {
                try
                {
                    conn.Open();
                    string[] DuplicateTables = new string[] { "tblasset", "tblasset_line", "tblasset_area" };

                    foreach (string DuplicateTable in DuplicateTables)
                    {
                        string sql = $@"insert into kglobal.{DuplicateTable} (foid, featclass, geom, fielduser, lastedit, json, company, jobName, inspectjson, syncstatus, allowdeletion, kcapdate, created, modified, project, editable, deletable, isdeleted, lastinspectionid)
                                            Select @newlayerid || replace(foid, @layerid,'') as foid, replace(featclass, @layerid, @newlayerid) as featclass, geom, fielduser, lastedit, json, company, replace(jobname, @layerid, @newlayerid) as jobname, inspectjson, syncstatus, true, kcapdate, created, modified, 
                                            project, true, true, isdeleted, lastinspectionid From kglobal.{DuplicateTable} Where company = @company and featclass like @featclass and jobname = @jobname";
                        NpgsqlCommand cmd = new NpgsqlCommand(sql, conn);
                        cmd.Parameters.AddWithValue("company", Company);
                        cmd.Parameters.AddWithValue("featclass", $"{LayerId}%");
                        cmd.Parameters.AddWithValue("jobname", JobName);
                        cmd.Parameters.AddWithValue("layerid", LayerId);
                        cmd.Parameters.AddWithValue("newlayerid", NewLayerId);
                        cmd.ExecuteNonQuery();
                    }

                    return true;
                }
                catch (Exception e)
                {
                    throw e;
                }
                finally { if (conn.State == ConnectionState.Open) conn.Close(); }
            }
        }

        /// <summary>
        /// Soft-deletes every row of {schema}.{table} for one company and jobname. The timeout is
        /// 6000 seconds, because the update may span a whole job.
        /// </summary>
        public bool SetIsDeletedByJobName(string schema, string table, string company, string jobname)
        {
            using (NpgsqlConnection conn = new NpgsqlConnection(connectionString))
            {
                try
                {
                    conn.Open();
                    string sql = $@"update {schema}.{table} set isdeleted = true where company = @company and jobname = @jobname";
                    NpgsqlCommand cmd = new NpgsqlCommand(sql, conn);
                    cmd.CommandTimeout = 6000;
                    cmd.Parameters.AddWithValue("company", company);
                    cmd.Parameters.AddWithValue("jobname", jobname);
                    cmd.ExecuteNonQuery();

                    return true;
                }
                catch (Exception e)
                {
                    throw e;
                }
                finally { if (conn.State == ConnectionState.Open) conn.Close(); }
            }
        }

        /// <summary>
        /// Soft-deletes the asset with this company and foid in whichever of the three tables
        /// FindFoidInTable reports first. When no row is found, nothing is updated and true is
        /// returned. When the lookup itself failed and returned null, reading Rows throws and the
        /// exception is rethrown.
        /// </summary>
        public bool SetIsDeleted(string company, string foid)
        {
            using (NpgsqlConnection conn = new NpgsqlConnection(connectionString))
            {
                try
                {
                    conn.Open();
                    DataTable found = FindFoidInTable(company, foid);
                    if (found.Rows.Count > 0)
                    {
                        dynamic Table = found.Rows[0]["table"];
                        string sql = $@"update kglobal.{Table} set isdeleted = true where company = @company and foid = @foid";
                        NpgsqlCommand cmd = new NpgsqlCommand(sql, conn);
                        cmd.CommandTimeout = 6000;
                        cmd.Parameters.AddWithValue("company", company);
                        cmd.Parameters.AddWithValue("foid", foid);
                        cmd.ExecuteNonQuery();
                    }
                    return true;
                }
                catch (Exception e)
                {
                    throw e;
                }
                finally { if (conn.State == ConnectionState.Open) conn.Close(); }
            }
        }
    }
}
