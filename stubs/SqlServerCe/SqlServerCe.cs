// Stand-in for SQL Server Compact (System.Data.SqlServerCe), which is not to be had on these
// machines. Only the members the parts call are here. The .sdf file is kept as a SQLite database
// through Mono.Data.Sqlite; the parts' SQL is taken as written, with the few SQL Server Compact
// forms SQLite lacks (IDENTITY, bracketed type names, PATINDEX) mapped, and values come back typed
// as SQL Server Compact types them (int and count(*) as Int32, float as Double, bit as Boolean).
using System.Collections.Generic;
using System.IO;
using System.Text.RegularExpressions;
using Mono.Data.Sqlite;

namespace System.Data.SqlServerCe
{
    [Flags]
    public enum ResultSetOptions { None = 0, Updatable = 2, Scrollable = 4 }

    public class SqlCeConnection : IDisposable
    {
        internal SqliteConnection Inner;

        public SqlCeConnection() { }
        public SqlCeConnection(string connectionString) { ConnectionString = connectionString; }

        public string ConnectionString { get; set; }

        public ConnectionState State
        {
            get { return Inner == null ? ConnectionState.Closed : Inner.State; }
        }

        /// <summary>
        /// The file named by "Data Source", as written: Mono's File.Exists and File.Delete and
        /// Mono.Data.Sqlite each take its full path once, so all of them reach the same file.
        /// </summary>
        internal static string FileOf(string connectionString)
        {
            foreach (string part in connectionString.Split(';'))
            {
                int eq = part.IndexOf('=');
                if (eq > 0 && part.Substring(0, eq).Trim().Equals("Data Source", StringComparison.OrdinalIgnoreCase))
                {
                    return part.Substring(eq + 1).Trim();
                }
            }
            throw new ArgumentException("The connection string names no Data Source.");
        }

        static SqlCeConnection() { SqliteFunction.RegisterFunction(typeof(PatIndex)); }

        internal static SqliteConnection OpenFile(string path)
        {
            SqliteConnection cn = new SqliteConnection("Data Source=" + path);
            cn.Open();
            using (SqliteCommand cmd = cn.CreateCommand())
            {
                cmd.CommandText = "PRAGMA synchronous = OFF; PRAGMA journal_mode = MEMORY; PRAGMA busy_timeout = 5000;";
                cmd.ExecuteNonQuery();
            }
            return cn;
        }

        public void Open()
        {
            string path = FileOf(ConnectionString);
            // As in SQL Server Compact, a file that does not exist is not created by Open.
            if (!File.Exists(path))
                throw new SqlCeException("The database file cannot be found. [ Data Source = " + path + " ]");
            Inner = OpenFile(path);
        }

        public void Close()
        {
            if (Inner != null) Inner.Close();
            Inner = null;
        }

        public void Dispose() { Close(); }

        public SqlCeCommand CreateCommand()
        {
            SqlCeCommand cmd = new SqlCeCommand();
            cmd.Connection = this;
            return cmd;
        }
    }

    public class SqlCeException : Exception
    {
        public SqlCeException(string message) : base(message) { }
    }

    public class SqlCeEngine : IDisposable
    {
        private readonly string connectionString;

        public SqlCeEngine(string connectionString) { this.connectionString = connectionString; }

        public void CreateDatabase()
        {
            string path = SqlCeConnection.FileOf(connectionString);
            if (File.Exists(path))
                throw new SqlCeException("The database file already exists. [ Data Source = " + path + " ]");
            SqlCeConnection.OpenFile(path).Close();
        }

        /// <summary>A file written by this stand-in is already current, so it is left as it is.</summary>
        public void Upgrade()
        {
            // This stub only checks that the connection string names a Data Source and leaves the
            // file as it is, while SQL Server Compact's Upgrade rewrites a database file from an
            // older format to the current one.
            SqlCeConnection.FileOf(connectionString);
        }

        public void Dispose() { }
    }

    public class SqlCeParameter
    {
        public SqlCeParameter(string name, object value) { ParameterName = name; Value = value; }
        public string ParameterName { get; set; }
        public object Value { get; set; }
    }

    public class SqlCeParameterCollection : List<SqlCeParameter>
    {
        public SqlCeParameter AddWithValue(string name, object value)
        {
            SqlCeParameter p = new SqlCeParameter(name, value);
            Add(p);
            return p;
        }

        /// <summary>
        /// The type is dropped and the parameter starts with a null value, while SQL Server Compact
        /// sets the parameter's SqlDbType from this argument.
        /// </summary>
        public SqlCeParameter Add(string name, SqlDbType type) { return AddWithValue(name, null); }

        /// <summary>
        /// Type and size are both ignored here, whereas SQL Server Compact applies them to the new
        /// parameter.
        /// </summary>
        public SqlCeParameter Add(string name, SqlDbType type, int size) { return AddWithValue(name, null); }
    }

    public class SqlCeCommand : IDisposable
    {
        private readonly SqlCeParameterCollection parameters = new SqlCeParameterCollection();

        public SqlCeCommand() { CommandType = CommandType.Text; }
        public SqlCeCommand(string commandText, SqlCeConnection connection) : this()
        {
            CommandText = commandText;
            Connection = connection;
        }

        public SqlCeConnection Connection { get; set; }
        public string CommandText { get; set; }
        public CommandType CommandType { get; set; }
        public SqlCeParameterCollection Parameters { get { return parameters; } }

        /// <summary>The SQL Server Compact forms that SQLite spells otherwise.</summary>
        private static string ToSqlite(string sql)
        {
            sql = Regex.Replace(sql, @"\bint\s+IDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)\s+PRIMARY\s+KEY", "INTEGER PRIMARY KEY AUTOINCREMENT", RegexOptions.IgnoreCase);
            return Regex.Replace(sql, @"\[(int|bigint|float|bit|binary|nvarchar|nchar)\]", "$1", RegexOptions.IgnoreCase);
        }

        private SqliteCommand Prepare()
        {
            if (Connection == null || Connection.Inner == null)
                throw new InvalidOperationException("ExecuteReader requires an open and available Connection.");
            if (string.IsNullOrEmpty(CommandText))
                throw new InvalidOperationException("The command text was not set.");
            SqliteCommand cmd = Connection.Inner.CreateCommand();
            cmd.CommandText = CommandType == CommandType.TableDirect ? "SELECT * FROM [" + CommandText + "]" : ToSqlite(CommandText);
            foreach (SqlCeParameter p in parameters)
                cmd.Parameters.Add(new SqliteParameter(p.ParameterName, p.Value == DBNull.Value ? null : p.Value));
            return cmd;
        }

        public int ExecuteNonQuery()
        {
            using (SqliteCommand cmd = Prepare())
                return cmd.ExecuteNonQuery();
        }

        public SqlCeDataReader ExecuteReader() { return ExecuteReader(CommandBehavior.Default); }

        /// <summary>
        /// The behavior argument is ignored, so CommandBehavior.CloseConnection does not close the
        /// connection when the reader is closed, as it would in SQL Server Compact.
        /// </summary>
        public SqlCeDataReader ExecuteReader(CommandBehavior behavior)
        {
            using (SqliteCommand cmd = Prepare())
            using (SqliteDataReader reader = cmd.ExecuteReader())
                return new SqlCeDataReader(reader);
        }

        public object ExecuteScalar()
        {
            SqlCeDataReader reader = ExecuteReader();
            return reader.Read() ? reader[0] : null;
        }

        /// <summary>
        /// The options are not honoured here: CommandText is taken as a table name, and Insert on
        /// the result is allowed whatever options are passed.
        /// </summary>
        public SqlCeResultSet ExecuteResultSet(ResultSetOptions options)
        {
            using (SqlCeDataReader reader = ExecuteReader())
                return new SqlCeResultSet(Connection, CommandText, reader.Names);
        }

        public void Dispose() { }
    }

    /// <summary>
    /// Rows are read in full when the command runs, so no statement stays open on the file and a
    /// reader left open does not lock it.
    /// </summary>
    public class SqlCeDataReader : IDisposable
    {
        internal readonly string[] Names;
        internal readonly Type[] Types;
        private readonly List<object[]> rows = new List<object[]>();
        private int current = -1;

        internal SqlCeDataReader(SqliteDataReader reader)
        {
            Names = new string[reader.FieldCount];
            Types = new Type[reader.FieldCount];
            for (int i = 0; i < reader.FieldCount; i++)
            {
                Names[i] = reader.GetName(i);
                Types[i] = reader.GetFieldType(i);
                if (Types[i] == typeof(long) && !IsBigint(reader, i)) Types[i] = typeof(int);
            }
            while (reader.Read())
            {
                object[] values = new object[reader.FieldCount];
                for (int i = 0; i < values.Length; i++)
                {
                    object v = reader.GetValue(i);
                    // INTEGER keys and expressions such as count(*) come back Int64 from SQLite.
                    if (v is long && !IsBigint(reader, i)) v = Convert.ToInt32(v);
                    if (v != null && v != DBNull.Value && Types[i] == typeof(object)) Types[i] = v.GetType();
                    values[i] = v ?? DBNull.Value;
                }
                rows.Add(values);
            }
        }

        private static bool IsBigint(SqliteDataReader reader, int i)
        {
            return string.Equals(reader.GetDataTypeName(i), "bigint", StringComparison.OrdinalIgnoreCase);
        }

        public bool Read() { return ++current < rows.Count; }

        public object this[int i] { get { return rows[current][i]; } }

        public object this[string name] { get { return rows[current][GetOrdinal(name)]; } }

        private int GetOrdinal(string name)
        {
            for (int i = 0; i < Names.Length; i++)
                if (string.Equals(Names[i], name, StringComparison.OrdinalIgnoreCase)) return i;
            throw new IndexOutOfRangeException(name);
        }

        public string GetString(int i) { return (string)this[i]; }

        public int GetInt32(int i) { return (int)this[i]; }

        public void Close() { }

        public void Dispose() { }

        /// <summary>Adds the rows to table, adding the columns it lacks, as DataAdapter.Fill does.</summary>
        internal void FillInto(DataTable table)
        {
            int[] map = new int[Names.Length];
            for (int i = 0; i < Names.Length; i++)
            {
                if (!table.Columns.Contains(Names[i]))
                    table.Columns.Add(Names[i], Types[i] ?? typeof(string));
                map[i] = table.Columns.IndexOf(Names[i]);
            }
            table.BeginLoadData();
            foreach (object[] values in rows)
            {
                DataRow row = table.NewRow();
                for (int i = 0; i < values.Length; i++) row[map[i]] = values[i];
                table.Rows.Add(row);
            }
            table.EndLoadData();
        }
    }

    public class SqlCeDataAdapter
    {
        public SqlCeCommand SelectCommand { get; set; }

        public int Fill(DataTable dataTable)
        {
            SqlCeDataReader reader = SelectCommand.ExecuteReader();
            reader.FillInto(dataTable);
            return dataTable.Rows.Count;
        }
    }

    public class SqlCeUpdatableRecord
    {
        internal readonly object[] Values;

        internal SqlCeUpdatableRecord(int fieldCount) { Values = new object[fieldCount]; }

        public int FieldCount { get { return Values.Length; } }

        public object this[int ordinal]
        {
            get { return Values[ordinal]; }
            set { Values[ordinal] = value; }
        }
    }

    public class SqlCeResultSet : IDisposable
    {
        private readonly SqlCeConnection connection;
        private readonly string table;
        private readonly string[] columns;

        internal SqlCeResultSet(SqlCeConnection connection, string table, string[] columns)
        {
            this.connection = connection;
            this.table = table;
            this.columns = columns;
        }

        public SqlCeUpdatableRecord CreateRecord() { return new SqlCeUpdatableRecord(columns.Length); }

        /// <summary>Inserts the fields that were set; the identity column is numbered by the engine.</summary>
        public void Insert(SqlCeUpdatableRecord record)
        {
            List<string> names = new List<string>();
            List<string> values = new List<string>();
            SqliteCommand cmd = connection.Inner.CreateCommand();
            for (int i = 0; i < columns.Length; i++)
            {
                if (record.Values[i] == null) continue;
                names.Add("[" + columns[i] + "]");
                values.Add("@p" + i);
                cmd.Parameters.Add(new SqliteParameter("@p" + i, record.Values[i] == DBNull.Value ? null : record.Values[i]));
            }
            cmd.CommandText = "INSERT INTO [" + table + "] (" + string.Join(", ", names.ToArray()) + ") VALUES (" + string.Join(", ", values.ToArray()) + ")";
            cmd.ExecuteNonQuery();
            cmd.Dispose();
        }

        public void Close() { }

        public void Dispose() { }
    }

    /// <summary>PATINDEX('%pattern%', text): 1-based place of the first match, 0 when none.</summary>
    [SqliteFunction(Name = "PATINDEX", Arguments = 2, FuncType = FunctionType.Scalar)]
    internal class PatIndex : SqliteFunction
    {
        public override object Invoke(object[] args)
        {
            if (args[0] == null || args[1] == null || args[0] is DBNull || args[1] is DBNull) return null;
            string pattern = args[0].ToString();
            string regex = Regex.Escape(pattern.Trim('%')).Replace("%", ".*").Replace("_", ".");
            if (!pattern.StartsWith("%")) regex = "^" + regex;
            if (!pattern.EndsWith("%")) regex += "$";
            Match m = Regex.Match(args[1].ToString(), regex, RegexOptions.IgnoreCase | RegexOptions.Singleline);
            return m.Success ? m.Index + 1 : 0;
        }
    }
}
