// Stand-in for SQL Server (System.Data.SqlClient), which is not to be had on these machines.
// Compiled into the parts that read the source database, where it wins over System.Data's types.
// Every command goes unchanged to a local PostgreSQL server through Npgsql; stubs/sqlserver/ holds
// the script that creates the source catalog there. "Initial Catalog" names the database; the
// server's address and port come from SQLSERVER_STANDIN_HOST and SQLSERVER_STANDIN_PORT
// (127.0.0.1 and 55432 when unset), whatever machine the "Data Source" names.
using System.Collections.Generic;
using Npgsql;

namespace System.Data.SqlClient
{
    public class SqlConnection : IDisposable
    {
        internal readonly NpgsqlConnection Inner;

        public SqlConnection(string connectionString)
        {
            string catalog = "TPGE";
            foreach (string part in connectionString.Split(';'))
            {
                int eq = part.IndexOf('=');
                if (eq > 0 && part.Substring(0, eq).Trim().Equals("Initial Catalog", StringComparison.OrdinalIgnoreCase))
                    catalog = part.Substring(eq + 1).Trim();
            }
            string host = Environment.GetEnvironmentVariable("SQLSERVER_STANDIN_HOST");
            string port = Environment.GetEnvironmentVariable("SQLSERVER_STANDIN_PORT");
            Inner = new NpgsqlConnection("Host=" + (string.IsNullOrEmpty(host) ? "127.0.0.1" : host)
                + ";Port=" + (string.IsNullOrEmpty(port) ? "55432" : port)
                + ";Username=postgres;Database=" + catalog + ";Pooling=false");
        }

        public void Open() { Inner.Open(); }

        public void Close() { Inner.Close(); }

        public void Dispose() { Inner.Dispose(); }
    }

    public class SqlParameter
    {
        public SqlParameter(string parameterName, object value)
        {
            ParameterName = parameterName;
            Value = value;
        }

        public string ParameterName { get; set; }
        public object Value { get; set; }
    }

    public class SqlParameterCollection : List<SqlParameter>
    {
        public SqlParameter AddWithValue(string parameterName, object value)
        {
            SqlParameter p = new SqlParameter(parameterName, value);
            Add(p);
            return p;
        }
    }

    public class SqlCommand : IDisposable
    {
        private readonly SqlParameterCollection parameters = new SqlParameterCollection();

        public SqlCommand() { CommandType = CommandType.Text; }

        public SqlCommand(string commandText, SqlConnection connection) : this()
        {
            CommandText = commandText;
            Connection = connection;
        }

        public SqlConnection Connection { get; set; }
        public string CommandText { get; set; }
        public CommandType CommandType { get; set; }
        public SqlParameterCollection Parameters { get { return parameters; } }

        /// <summary>A stored procedure is called as the set-returning function of that name.</summary>
        internal NpgsqlCommand ToNpgsql()
        {
            string text = CommandText;
            if (CommandType == CommandType.StoredProcedure)
                text = "SELECT * FROM " + CommandText + "(" + string.Join(", ", parameters.ConvertAll(p => p.ParameterName).ToArray()) + ")";
            NpgsqlCommand cmd = new NpgsqlCommand(text, Connection.Inner);
            foreach (SqlParameter p in parameters)
                cmd.Parameters.AddWithValue(p.ParameterName.TrimStart('@'), p.Value ?? DBNull.Value);
            return cmd;
        }

        public SqlDataReader ExecuteReader() { return new SqlDataReader(ToNpgsql().ExecuteReader()); }

        public object ExecuteScalar() { return ToNpgsql().ExecuteScalar(); }

        public void Dispose() { }
    }

    public class SqlDataReader : IDisposable
    {
        private readonly NpgsqlDataReader inner;

        internal SqlDataReader(NpgsqlDataReader inner) { this.inner = inner; }

        public bool HasRows { get { return inner.HasRows; } }

        public bool Read() { return inner.Read(); }

        public object this[int i] { get { return inner[i]; } }

        public object this[string name] { get { return inner[name]; } }

        public void Close() { inner.Close(); }

        public void Dispose() { inner.Dispose(); }
    }

    public class SqlDataAdapter
    {
        public SqlCommand SelectCommand { get; set; }

        public int Fill(DataTable dataTable)
        {
            return new NpgsqlDataAdapter(SelectCommand.ToNpgsql()).Fill(dataTable);
        }
    }
}
