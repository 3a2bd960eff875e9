// Stand-in for the Microsoft Jet OLE DB provider (the local Access database), which can't be had
// off Windows. It holds only the System.Data.OleDb members that SyncNios4V2 and TriggerNios4 call
// and hands the work on to SQLite (Microsoft.Data.Sqlite): "Data Source=" names the database file,
// and an empty file is an empty database. Jet's ways are kept where the library depends on them:
// Fill gives each column the .NET type Jet gives its declared type, and parameters bind by position
// (`?` and `@name` markers alike).
using System.Collections.Generic;
using System.Data.Common;
using System.Globalization;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;

namespace System.Data.OleDb
{
    public static class OleDbSchemaGuid
    {
        public static readonly Guid Tables = new Guid("c8b52229-5cf3-11ce-ade5-00aa0044773d");
        public static readonly Guid Columns = new Guid("c8b52214-5cf3-11ce-ade5-00aa0044773d");
    }

    public class OleDbConnection
    {
        private string _connectionString = "";
        internal SqliteConnection Sqlite;

        public string ConnectionString
        {
            get => _connectionString;
            // Setting the string while connected only drops the SQLite link in this stub; the real
            // OleDbConnection throws InvalidOperationException while the connection is open.
            set { _connectionString = value; Sqlite = null; }
        }

        public string Provider => Part("Provider");

        private string Part(string key)
        {
            var parts = new DbConnectionStringBuilder { ConnectionString = _connectionString };
            return parts.TryGetValue(key, out object value) ? value.ToString() : "";
        }

        /// <summary>
        /// Ignores Provider and opens Data Source as a SQLite file, where the real connection loads
        /// the named OLE DB provider.
        /// </summary>
        public void Open()
        {
            // Jet opens an existing file only.
            Sqlite = new SqliteConnection(new SqliteConnectionStringBuilder { DataSource = Part("Data Source"), Mode = SqliteOpenMode.ReadWrite }.ToString());
            Sqlite.Open();
        }

        public OleDbCommand CreateCommand() => new OleDbCommand("", this);

        public DataTable GetOleDbSchemaTable(Guid schema, object[] restrictions)
        {
            // Restrictions: catalog, schema, table name (for Columns), table type.
            var command = new OleDbCommand(schema == OleDbSchemaGuid.Columns
                ? "SELECT m.name AS TABLE_NAME, c.name AS COLUMN_NAME FROM sqlite_master m JOIN pragma_table_info(m.name) c " +
                  "WHERE m.type='table' AND m.name NOT LIKE 'sqlite%' AND (? IS NULL OR m.name = ? COLLATE NOCASE) ORDER BY m.name, c.cid"
                : "SELECT name AS TABLE_NAME FROM sqlite_master WHERE type='table' AND name NOT LIKE 'sqlite%' ORDER BY name", this);
            // Only the table-name restriction is applied, and the rows carry only TABLE_NAME and
            // COLUMN_NAME. The real provider also honours the other restrictions and returns
            // catalog, schema and type columns.
            var table = restrictions?.Length > 2 ? restrictions[2] : null;
            command.Parameters.Add(new OleDbParameter("?", table));
            command.Parameters.Add(new OleDbParameter("?", table));
            var result = new DataTable();
            new OleDbDataAdapter(command).Fill(result);
            return result;
        }
    }

    public class OleDbParameter
    {
        public OleDbParameter(string name, object value) { ParameterName = name; Value = value; }
        public string ParameterName { get; set; }
        public object Value { get; set; }
    }

    public class OleDbParameterCollection : List<OleDbParameter>
    {
        public new OleDbParameter Add(OleDbParameter parameter) { base.Add(parameter); return parameter; }
    }

    public class OleDbCommand : IDisposable
    {
        // A parameter marker outside quotes and brackets: `?` or `@name`.
        private static readonly Regex Tokens = new Regex(@"'(?:[^']|'')*'|""[^""]*""|\[[^\]]*\]|\?|@\w+");

        public OleDbCommand() { }
        public OleDbCommand(string commandText, OleDbConnection connection) { CommandText = commandText; Connection = connection; }

        public string CommandText { get; set; } = "";
        public OleDbConnection Connection { get; set; }
        public CommandType CommandType { get; set; } = CommandType.Text;
        public OleDbParameterCollection Parameters { get; } = new OleDbParameterCollection();

        internal SqliteCommand ToSqlite()
        {
            if (Connection?.Sqlite == null) throw new InvalidOperationException("The connection is not open.");
            var sql = CommandText;
            // Jet's MEMO is text; SQLite would give that name numeric affinity and turn "007" into 7.
            if (Regex.IsMatch(sql, @"^\s*(CREATE|ALTER)\s+TABLE\b", RegexOptions.IgnoreCase))
                sql = Regex.Replace(sql, @"\bMEMO\b", "TEXT");
            var command = Connection.Sqlite.CreateCommand();
            int position = 0;
            command.CommandText = Tokens.Replace(sql, m =>
            {
                if (m.Value[0] != '?' && m.Value[0] != '@') return m.Value;
                position++;
                if (position > Parameters.Count) throw new InvalidOperationException("No value given for one or more required parameters.");
                command.Parameters.AddWithValue("?" + position, Parameters[position - 1].Value ?? DBNull.Value);
                return "?" + position;
            });
            return command;
        }

        public int ExecuteNonQuery()
        {
            using var command = ToSqlite();
            return command.ExecuteNonQuery();
        }

        /// <summary>
        /// Does nothing in this stub; the real OleDbCommand releases its resources here.
        /// </summary>
        public void Dispose() { }
    }

    public class OleDbDataAdapter
    {
        private readonly OleDbCommand _select;
        public OleDbDataAdapter(OleDbCommand selectCommand) { _select = selectCommand; }
        /// <summary>
        /// Stored but never read: Fill adds missing columns whatever its value, while the real
        /// adapter follows it.
        /// </summary>
        public MissingSchemaAction MissingSchemaAction { get; set; } = MissingSchemaAction.Add;

        public int Fill(DataTable table)
        {
            using var command = _select.ToSqlite();
            using var reader = command.ExecuteReader();
            var types = new Type[reader.FieldCount];
            for (int i = 0; i < reader.FieldCount; i++)
            {
                types[i] = JetType(reader.GetDataTypeName(i));
                if (!table.Columns.Contains(reader.GetName(i))) table.Columns.Add(reader.GetName(i), types[i]);
            }
            int count = 0;
            table.BeginLoadData();
            while (reader.Read())
            {
                var row = table.NewRow();
                for (int i = 0; i < reader.FieldCount; i++)
                    row[reader.GetName(i)] = reader.IsDBNull(i) ? DBNull.Value : Convert(reader.GetValue(i), types[i]);
                table.Rows.Add(row);
                count++;
            }
            table.EndLoadData();
            table.AcceptChanges();
            return count;
        }

        private static Type JetType(string declared)
        {
            switch (declared.ToUpperInvariant())
            {
                case "VARCHAR": case "CHAR": case "TEXT": case "MEMO": return typeof(string);
                case "DOUBLE": case "REAL": return typeof(double);
                case "SINGLE": return typeof(float);
                case "INTEGER": return typeof(int);
                case "BIT": case "YESNO": return typeof(bool);
                case "DATETIME": return typeof(DateTime);
                case "OLEOBJECT": case "BLOB": return typeof(byte[]);
                default: return typeof(object);
            }
        }

        private static object Convert(object value, Type type)
        {
            if (type == typeof(object) || type.IsInstanceOfType(value)) return value;
            if (type == typeof(DateTime)) return DateTime.Parse((string)value, CultureInfo.InvariantCulture);
            if (type == typeof(byte[])) return Encoding.UTF8.GetBytes(value.ToString());
            return System.Convert.ChangeType(value, type, CultureInfo.InvariantCulture);
        }
    }
}
