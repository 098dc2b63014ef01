/*
 * Wraps SQL Server access for table column metadata, a per-table last-updated timestamp, name and
 * id lookups, raw SQL execution and a company-filtered CSV export. Every method builds its own
 * SqlConnection from ConnectionString, opens it, runs one command and closes the connection in
 * finally, so calls share no state beyond that property, which must be set first. Only
 * SqlException is caught and dropped; the method then returns the default it set before the try
 * (false, 0, null, a new TableSchema or a default DateTime), while other exceptions reach the
 * caller. OutputToCSV exports rows flagged assigned = 1 for a company, and UpdateSched clears that
 * flag for the same company.
 */
using DAL.Extensions;
using DAL.Models;
using Newtonsoft.Json;
using System;
using System.Data;
using System.Data.SqlClient;

namespace DAL
{
    public class SQLServerHandler
    {
        /// <summary>
        /// Each method reads this when it creates its connection, so it has to hold a valid SQL
        /// Server connection string before any call.
        /// </summary>
        public string ConnectionString { get; set; }

        public TableSchema GetTableDefinition(string schema, string table)
        {
            SqlConnection cn = new SqlConnection(this.ConnectionString);
            TableSchema returnValue = new TableSchema();

            // On a SqlException the columns gathered so far stay in returnValue, so the result can
            // be empty or partial.
            try
            {
                cn.Open();
                // The table name goes into the query text as given, so it must already be a name
                // SQL Server can resolve, such as Parcels or dbo.Parcels.
                using (SqlCommand cm = new SqlCommand()
                {
                    Connection = cn,
                    CommandText = $"SELECT * FROM {table}"
                })
                {
                    // KeyInfo makes the reader fill in column and key metadata; GetSchemaTable
                    // then yields one row per result column, read here for ColumnName and
                    // DataType.
                    using (var rd = cm.ExecuteReader(CommandBehavior.KeyInfo))
                    {
                        foreach (DataRow row in rd.GetSchemaTable().Rows)
                        {
                            // A column named geom is recorded as System.String in place of its
                            // reported type; any other column keeps its CLR type name, e.g. an int
                            // column gives System.Int32.
                            if (row["ColumnName"].ToString() == "geom")
                            {
                                returnValue.Columns.Add(new ColumnDefinition()
                                {
                                    ColumnName = row["ColumnName"].ToString(),
                                    DataType = "System.String"
                                });
                            }
                            else
                            {
                                returnValue.Columns.Add(new ColumnDefinition()
                                {
                                    ColumnName = row["ColumnName"].ToString(),
                                    DataType = row["DataType"].ToString()
                                });
                            }
                        }

                        rd.Close();
                    }
                }
            }
            catch (SqlException)
            {
            }
            finally
            {
                if (cn.State != System.Data.ConnectionState.Closed)
                {
                    cn.Close();
                }
            }

            return returnValue;
        }

        public bool CreateLastUpdateTable(string schema, string table)
        {
            SqlConnection cn = new SqlConnection(this.ConnectionString);
            bool returnValue = false;

            try
            {
                cn.Open();
                // The table goes into dbo, and each ] in the name is doubled so it stays inside
                // the bracketed identifier; table Parcels gives [dbo].[Parcels_LastUpdated], and a
                // null table gives [dbo].[_LastUpdated] because the null-conditional result
                // interpolates as empty.
                using (SqlCommand cm = new SqlCommand()
                {
                    Connection = cn,
                    CommandText = $"CREATE TABLE [dbo].[{table?.Replace("]", "]]")}_LastUpdated]([Id][int] IDENTITY(1, 1) NOT NULL,[LastUpdated] [datetime] NOT NULL);"
                })
                {
                    cm.ExecuteScalar();
                    // True only means the CREATE ran; if the table already exists SQL Server
                    // raises an error, which is caught, so the method returns false.
                    returnValue = true;
                }
            }
            catch (SqlException)
            {
            }
            finally
            {
                if (cn.State != System.Data.ConnectionState.Closed)
                {
                    cn.Close();
                }
            }

            return returnValue;
        }

        public DateTime GetLastUpdated(string schema, string table)
        {
            SqlConnection cn = new SqlConnection(this.ConnectionString);
            DateTime returnValue = new DateTime();

            try
            {
                cn.Open();
                // The Id = 1 filter picks the row whose identity value is 1, the first row
                // inserted into a table laid out like the one CreateLastUpdateTable makes.
                using (SqlCommand cm = new SqlCommand()
                {
                    Connection = cn,
                    CommandText = $"SELECT LastUpdated FROM {table} WHERE Id = 1"
                })
                {
                    // ExecuteScalar returns the first row's LastUpdated.
                    var result = cm.ExecuteScalar();

                    // A missing row gives null and keeps the default DateTime (DateTime.MinValue);
                    // a NULL column comes back as DBNull, whose empty text fails TryParse, which
                    // also leaves the default.
                    if (result != null)
                    {
                        DateTime.TryParse(result.ToString(), out returnValue);
                    }
                }
            }
            catch (SqlException)
            {
            }
            finally
            {
                if (cn.State != System.Data.ConnectionState.Closed)
                {
                    cn.Close();
                }
            }

            return returnValue;
        }

        public bool CheckTableExists(string schema, string table)
        {
            SqlConnection cn = new SqlConnection(this.ConnectionString);
            bool returnVal = true;

            try
            {
                cn.Open();
                using (SqlCommand cm = new SqlCommand()
                {
                    Connection = cn,
                    CommandText = "SELECT * FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME = @table"
                })
                {
                    // The match is on TABLE_NAME only, so a table with this name in any schema
                    // counts; a null table is sent as an empty string rather than a null parameter
                    // value.
                    cm.Parameters.AddWithValue("@table", (object)table ?? string.Empty);
                    var result = cm.ExecuteScalar();
                    // ExecuteScalar gives the first column of the first row, or null when no row
                    // matches.
                    if (result == null)
                    {
                        returnVal = false;
                    }
                }
            }
            catch (SqlException)
            {
            }
            finally
            {
                if (cn.State != System.Data.ConnectionState.Closed)
                {
                    cn.Close();
                }
            }

            return returnVal;
        }

        public bool ExecuteSQLReturnBool(string sql)
        {
            SqlConnection cn = new SqlConnection(this.ConnectionString);
            bool returnValue = false;

            try
            {
                cn.Open();
                using (SqlCommand cm = new SqlCommand()
                {
                    Connection = cn,
                    CommandText = sql
                })
                {
                    cm.ExecuteScalar();
                    // True means only that the statement ran without a SqlException; whatever it
                    // returned is discarded.
                    returnValue = true;
                }
            }
            catch (SqlException)
            {
            }
            finally
            {
                if (cn.State != System.Data.ConnectionState.Closed)
                {
                    cn.Close();
                }
            }

            return returnValue;
        }

        public int ExecuteSQLReturnId(string sql)
        {
            SqlConnection cn = new SqlConnection(this.ConnectionString);
            int returnValue = 0;

            try
            {
                cn.Open();
                using (SqlCommand cm = new SqlCommand()
                {
                    Connection = cn,
                    CommandText = sql
                })
                {
                    // The first column of the first row is read as text and parsed, so a scalar 42
                    // from any numeric type gives 42; null, DBNull or text that is not a whole
                    // number, such as 42.5, leaves 0, the same value returned after a
                    // SqlException.
                    var result = cm.ExecuteScalar();

                    if (result != null)
                    {
                        int.TryParse(result.ToString(), out returnValue);
                    }
                }
            }
            catch (SqlException)
            {
            }
            finally
            {
                if (cn.State != System.Data.ConnectionState.Closed)
                {
                    cn.Close();
                }
            }

            return returnValue;
        }

        public string ExecuteSQLReturnJson(string sql)
        {
            SqlConnection cn = new SqlConnection(this.ConnectionString);
            // Null survives only a SqlException, so callers can tell a failed query (null) from
            // one with no rows (empty string).
            string returnValue = null;

            try
            {
                cn.Open();
                using (SqlCommand cm = new SqlCommand()
                {
                    Connection = cn,
                    CommandText = sql
                })
                using (var rd = cm.ExecuteReader())
                {
                    // The rows come back as a JSON array of objects, one property per column; no rows give "".
                    DataTable rows = new DataTable();
                    // Load reads the whole result into memory before it is serialized.
                    rows.Load(rd);
                    returnValue = rows.Rows.Count > 0 ? JsonConvert.SerializeObject(rows) : "";
                }
            }
            catch (SqlException)
            {
            }
            finally
            {
                if (cn.State != System.Data.ConnectionState.Closed)
                {
                    cn.Close();
                }
            }

            return returnValue;
        }

        public int FindFoid(string schema, string table, string company, string foid)
        {
            SqlConnection cn = new SqlConnection(this.ConnectionString);
            int returnValue = 0;

            try
            {
                cn.Open();
                // The table name is interpolated as given, while company and foid are sent as
                // parameters, with null sent as an empty string.
                using (SqlCommand cm = new SqlCommand()
                {
                    Connection = cn,
                    CommandText = $"SELECT id FROM {table} where company = @company and foid = @foid"
                })
                {
                    cm.Parameters.AddWithValue("@company", (object)company ?? string.Empty);
                    cm.Parameters.AddWithValue("@foid", (object)foid ?? string.Empty);
                    var result = cm.ExecuteScalar();
                    if(result != null)
                    {
                        // The unboxing cast needs id to come back as a SQL int; a NULL id (DBNull)
                        // or another numeric type throws InvalidCastException, which the
                        // SqlException handler does not catch. When no row matches, 0 is returned.
                        returnValue = (int)result;
                    }
                }
            }
            catch (SqlException)
            {
            }
            finally
            {
                if (cn.State != System.Data.ConnectionState.Closed)
                {
                    cn.Close();
                }
            }

            return returnValue;
        }

        public bool OutputToCSV(string schema, string table, string company, string file)
        {
            SqlConnection cn = new SqlConnection(this.ConnectionString);
            bool returnValue = false;

            try
            {
                cn.Open();
                SqlCommand cm = new SqlCommand();
                cm.Connection = cn;
                // Only rows of this company with assigned = 1 are exported, the same flag that
                // UpdateSched resets to 0.
                cm.CommandText = $"SELECT * FROM {table} where company = @company and assigned = 1";
                cm.Parameters.AddWithValue("@company", (object)company ?? string.Empty);

                using (var sdr = cm.ExecuteReader())
                {
                    // HasRows becomes the result, so false means no matching rows or a
                    // SqlException, and in either case ToCSV is not called.
                    returnValue = sdr.HasRows;
                    if (returnValue)
                    {
                        // The reader is handed over still positioned before its first row,
                        // together with true, a comma separator and the target file path.
                        sdr.ToCSV(true, ",", file);
                        sdr.Close();
                    }
                }
            }
            catch (SqlException)
            {
            }
            finally
            {
                if (cn.State != System.Data.ConnectionState.Closed)
                {
                    cn.Close();
                }
            }

            return returnValue;
        }

        public int UpdateSched(string schema, string table, string company)
        {
            SqlConnection cn = new SqlConnection(this.ConnectionString);
            int returnValue = 0;

            try
            {
                cn.Open();
                // Clears assigned for every row of the company, so those rows drop out of the next
                // OutputToCSV export until the flag is set to 1 again.
                using (SqlCommand cm = new SqlCommand()
                {
                    Connection = cn,
                    CommandText = $"update {table} set assigned = 0 where company = @company"
                })
                {
                    cm.Parameters.AddWithValue("@company", (object)company ?? string.Empty);
                    // ExecuteScalar runs the UPDATE; its result is ignored.
                    cm.ExecuteScalar();
                }
            }
            catch (SqlException)
            {
            }
            finally
            {
                if (cn.State != System.Data.ConnectionState.Closed)
                {
                    cn.Close();
                }
            }

            return returnValue;
        }
    }

}
