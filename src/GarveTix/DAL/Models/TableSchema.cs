using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Globalization;
using System.Linq;
using Newtonsoft.Json.Linq;

namespace DAL.Models
{
    /// <summary>
    /// A table's name and columns (name to data type), and the T-SQL made from them.
    /// </summary>
    public class TableSchema
    {
        public string Schema { get; set; } = "";
        public string Name { get; set; }
        public Dictionary<string, string> Columns { get; } = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

        private static readonly string[] Generated = { "id", "created", "modified" };

        /// <summary>
        /// CREATE TABLE named by featclass: an identity id and an NVARCHAR(MAX) column per other key.
        /// </summary>
        public string ColumnAsCreateTable(Dictionary<string, object> dict)
        {
            var columns = dict.Keys.Where(k => !Generated.Contains(k, StringComparer.OrdinalIgnoreCase)).Select(k => "[" + k + "] NVARCHAR(MAX)");
            return "CREATE TABLE " + SQLServerHandler.TableName("", dict["featclass"].ToString()) + " ([id] INT IDENTITY(1,1) PRIMARY KEY, " + string.Join(", ", columns) + ")";
        }

        public string AddTimestampToColumn(string schema, string table, string column)
        {
            return "ALTER TABLE " + SQLServerHandler.TableName(schema, table) + " ADD [" + column + "] DATETIME DEFAULT GETDATE()";
        }

        public DbCommand ColumnsAsInsert(Dictionary<string, object> dict)
        {
            DbCommand cmd = SQLServerHandler.Factory.CreateCommand();
            var names = Values(cmd, dict);
            cmd.CommandText = LastUpdate() + "INSERT INTO " + SQLServerHandler.TableName(Schema, Name) + " (" + string.Join(", ", names.Select(n => "[" + n + "]")) +
                ") VALUES (" + string.Join(", ", names.Select((n, i) => "@p" + i)) + "); SELECT SCOPE_IDENTITY()";
            return cmd;
        }

        public DbCommand ColumnsAsUpdate(Dictionary<string, object> dict)
        {
            DbCommand cmd = SQLServerHandler.Factory.CreateCommand();
            var names = Values(cmd, dict);
            SQLServerHandler.AddParameter(cmd, "@id", Convert.ToInt32(dict["id"]));
            cmd.CommandText = LastUpdate() + "UPDATE " + SQLServerHandler.TableName(Schema, Name) + " SET " + string.Join(", ", names.Select((n, i) => "[" + n + "] = @p" + i)) +
                " WHERE [id] = @id; SELECT @id";
            return cmd;
        }

        private string LastUpdate()
        {
            return "UPDATE " + SQLServerHandler.TableName(Schema, Name + "_LastUpdate") + " SET [LastUpdate] = GETDATE(); ";
        }

        /// <summary>
        /// Adds a parameter per dict value whose key is a column of the table, other than id, and
        /// returns those column names in parameter order.
        /// </summary>
        private List<string> Values(DbCommand cmd, Dictionary<string, object> dict)
        {
            var names = new List<string>();
            foreach (var pair in dict)
            {
                string type;
                if (pair.Key.Equals("id", StringComparison.OrdinalIgnoreCase) || !Columns.TryGetValue(pair.Key, out type)) continue;
                object value = pair.Value is JValue ? ((JValue)pair.Value).Value : pair.Value?.ToString();
                bool isDate = type.StartsWith("date", StringComparison.OrdinalIgnoreCase) || type.StartsWith("timestamp", StringComparison.OrdinalIgnoreCase);
                if (value != null && !isDate) value = Convert.ToString(value, CultureInfo.InvariantCulture);
                SQLServerHandler.AddParameter(cmd, "@p" + names.Count, value ?? DBNull.Value);
                names.Add(pair.Key);
            }
            return names;
        }
    }
}
