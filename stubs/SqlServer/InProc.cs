// Stand-in for SQL Server 2017's in-process API for CLR routines (not SQL Server's own): called members
// only. The context connection is the host's open PostgreSQL connection inside the host's transaction.
using System.Data;
using System.Data.SqlTypes;
using Npgsql;

namespace System.Data.SqlClient
{
    // Only "context connection=true": the host's connection, open already.
    public class SqlConnection
    {
        public SqlConnection(string connectionString) { }

        public void Open() { }

        public void Close() { }
    }

    public class SqlParameterCollection : List<(string Name, object Value)>
    {
        public void AddWithValue(string name, object value) => Add((name, value));
    }

    public class SqlCommand : IDisposable
    {
        /// <summary>
        /// The connection argument is ignored. Every command runs on the host's PostgreSQL
        /// connection and transaction, whereas the real SqlCommand uses the connection it is given.
        /// </summary>
        public SqlCommand(string commandText, SqlConnection connection) => CommandText = commandText;

        public string CommandText { get; set; }
        public SqlParameterCollection Parameters { get; } = new();

        public int ExecuteNonQuery() => Run(c => c.ExecuteNonQuery());

        public SqlDataReader ExecuteReader() => Run(c => new SqlDataReader(c.ExecuteReader()));

        public void Dispose() { }

        // Each command runs under a savepoint, and a failing one is undone alone, as SQL Server undoes a
        // failing statement alone.
        T Run<T>(Func<NpgsqlCommand, T> run)
        {
            Host.PgTransaction.Save("command");
            try
            {
                using var command = new NpgsqlCommand(CommandText, Host.Pg, Host.PgTransaction);
                foreach (var (name, value) in Parameters)
                    command.Parameters.AddWithValue(name.TrimStart('@'), Host.Plain(value));
                var result = run(command);
                Host.PgTransaction.Release("command");
                return result;
            }
            catch
            {
                Host.PgTransaction.Rollback("command");
                throw;
            }
        }
    }

    public class SqlDataReader
    {
        readonly string[] names;
        readonly List<object[]> rows = new();
        int row = -1;

        /// <summary>
        /// The real SqlDataReader fetches rows as Read is called. This one reads all rows at
        /// construction and closes the PostgreSQL reader.
        /// </summary>
        internal SqlDataReader(NpgsqlDataReader reader)
        {
            using (reader)
            {
                names = Enumerable.Range(0, reader.FieldCount).Select(reader.GetName).ToArray();
                while (reader.Read())
                {
                    var values = new object[reader.FieldCount];
                    reader.GetValues(values);
                    rows.Add(values);
                }
            }
        }

        public bool Read() => ++row < rows.Count;
        public string GetName(int i) => names[i];
        public string GetString(int i) => (string)rows[row][i];
        public int GetInt32(int i) => (int)rows[row][i];
        public void Close() { }
    }
}

namespace Microsoft.SqlServer.Server
{
    public static class SqlContext
    {
        public static SqlPipe Pipe { get; internal set; }
        public static SqlTriggerContext TriggerContext { get; internal set; }
    }

    // Prints what a routine sends: rows under their column names, and messages.
    public class SqlPipe(TextWriter output)
    {
        public void Send(string message) => output.WriteLine(message);
        public void SendResultsStart(SqlDataRecord record) => output.WriteLine(string.Join("\t", record.MetaData.Select(m => m.Name)));
        public void SendResultsRow(SqlDataRecord record) => output.WriteLine(string.Join("\t", record.Values.Select(Host.Text)));
        public void SendResultsEnd() { }
    }

    public enum TriggerAction { Insert = 1, Update = 2, Delete = 3 }

    public class SqlTriggerContext(TriggerAction action, bool[] updatedColumns)
    {
        public TriggerAction TriggerAction { get; } = action;
        public int ColumnCount => updatedColumns.Length;
        public bool IsUpdatedColumn(int column) => updatedColumns[column];
    }

    public class SqlMetaData
    {
        /// <summary>
        /// Only the name is kept. The type and length, which the real SqlMetaData holds, are
        /// ignored.
        /// </summary>
        public SqlMetaData(string name, SqlDbType dbType, long maxLength = 0) => Name = name;

        public string Name { get; }
    }

    public class SqlDataRecord(params SqlMetaData[] metaData)
    {
        internal SqlMetaData[] MetaData { get; } = metaData;
        internal object[] Values { get; } = new object[metaData.Length];

        public void SetValue(int ordinal, object value) => Values[ordinal] = value;
    }

    [AttributeUsage(AttributeTargets.Method)]
    public class SqlProcedureAttribute : Attribute { }

    [AttributeUsage(AttributeTargets.Method)]
    public class SqlTriggerAttribute : Attribute
    {
        public string Name { get; set; }
        public string Target { get; set; }
        public string Event { get; set; }
    }
}
