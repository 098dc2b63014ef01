/*
 * Checks the T-SQL text that TableSchema builds from a feature's values. The CREATE TABLE
 * statement is built from the feature alone. INSERT and UPDATE are built from the table's defined
 * columns, with each value written as a literal of that column's type, and names and strings
 * escaped.
 */
using System;
using System.Collections.Generic;
using DAL.Models;
using Newtonsoft.Json.Linq;
using Xunit;

namespace GarveTix.Tests
{
    /// <summary>The T-SQL that ProcessNewDataIntoDatabase runs for a feature's columns.</summary>
    public class TableSchemaTests
    {
        /// <summary>
        /// The featclass contains "]" and the foid contains a quote, so both escaping rules are
        /// exercised; extra is a value the table defines no column for.
        /// </summary>
        private static Dictionary<string, object> Feature()
        {
            return new Dictionary<string, object>
            {
                ["featclass"] = new JValue("Pole]s"), ["foid"] = new JValue("O'Brien"), ["height"] = new JValue(12L),
                ["ok"] = new JValue(true), ["modified"] = new JValue(new DateTime(2026, 12, 1, 10, 0, 0, 123)), ["extra"] = new JValue("x")
            };
        }

        /// <summary>
        /// Column FOID is upper case while the feature key is foid, so matching ignores case; the
        /// table has no featclass or extra column.
        /// </summary>
        private static readonly TableSchema Table = new TableSchema
        {
            Columns =
            {
                new ColumnDefinition { ColumnName = "id", DataType = "System.Int32" }, new ColumnDefinition { ColumnName = "FOID", DataType = "System.String" },
                new ColumnDefinition { ColumnName = "height", DataType = "System.Int64" }, new ColumnDefinition { ColumnName = "ok", DataType = "System.Boolean" },
                new ColumnDefinition { ColumnName = "modified", DataType = "System.DateTime" }
            }
        };

        [Fact]
        public void CreateTableTakesTheFeaturesColumnsAndLeavesTheOwnColumnsToTheTable()
        {
            // The identity id comes first. "]" in the table name is doubled, and modified is left
            // out of the created columns.
            Assert.Equal("CREATE TABLE [dbo].[Pole]]s]([id] [int] IDENTITY(1, 1) NOT NULL, [featclass] [nvarchar](max) NULL, [foid] [nvarchar](max) NULL, [height] [bigint] NULL, [ok] [bit] NULL, [extra] [nvarchar](max) NULL);",
                new TableSchema().ColumnAsCreateTable(Feature()));
            Assert.Equal("ALTER TABLE [dbo].[Pole] ADD [created] [datetime] NOT NULL DEFAULT (GETDATE());", new TableSchema().AddTimestampToColumn("", "Pole", "created"));
        }

        [Fact]
        public void InsertAndUpdateWriteTheTablesColumnsAsLiteralsOfTheirType()
        {
            // id is not inserted. Strings become N'' literals with the quote doubled, true becomes
            // 1, and the time is written in ISO form with milliseconds.
            Assert.Equal("INSERT INTO [dbo].[Pole]]s] ([FOID], [height], [ok], [modified]) VALUES (N'O''Brien', 12, 1, '2026-12-01T10:00:00.123'); SELECT CAST(SCOPE_IDENTITY() AS int);",
                Table.ColumnsAsInsert(Feature()));
            var update = Feature();
            // The id value goes into the WHERE clause, not into SET.
            update.Add("id", 7);
            Assert.Equal("UPDATE [dbo].[Pole]]s] SET [FOID] = N'O''Brien', [height] = 12, [ok] = 1, [modified] = '2026-12-01T10:00:00.123' WHERE [id] = 7;",
                Table.ColumnsAsUpdate(update));
        }
    }
}
