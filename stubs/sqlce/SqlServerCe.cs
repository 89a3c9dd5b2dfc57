// Stand-in for System.Data.SqlServerCe (SQL Server Compact), handing on to SQLite through
// Mono.Data.Sqlite. The database file named by "Data Source" may be a path or a file: URI; the
// password is not passed on, since the system's SQLite has no encryption. The journal is SQLite's
// WAL, so that, as in SQL Server Compact, one connection writes while another holds a reader open.
// Only the members that the program calls are here.
using System;
using System.Collections.Generic;
using System.Data;
using System.Text.RegularExpressions;
using Mono.Data.Sqlite;

namespace System.Data.SqlServerCe
{
    public class SqlCeConnection
    {
        internal readonly SqliteConnection Sqlite;

        public SqlCeConnection(string connectionString)
        {
            var builder = new Common.DbConnectionStringBuilder { ConnectionString = connectionString };
            string path = (string)builder["Data Source"];
            if (path.StartsWith("file:", StringComparison.OrdinalIgnoreCase)) path = "/" + Uri.UnescapeDataString(path.Substring(5)).TrimStart('/');
            Sqlite = new SqliteConnection("Data Source=" + path + ";Version=3;Journal Mode=Wal");
        }

        public ConnectionState State { get { return Sqlite.State; } }
        public void Open() { Sqlite.Open(); }
        public void Close() { Sqlite.Close(); }
    }

    public class SqlCeParameter
    {
        public SqlCeParameter(string parameterName, object value) { ParameterName = parameterName; Value = value; }
        public string ParameterName { get; set; }
        public object Value { get; set; }
    }

    public class SqlCeParameterCollection : List<SqlCeParameter>
    {
        public SqlCeParameter Add(string parameterName, object value) { return AddWithValue(parameterName, value); }
        public new SqlCeParameter Add(SqlCeParameter parameter) { base.Add(parameter); return parameter; }
        public SqlCeParameter AddWithValue(string parameterName, object value) { return Add(new SqlCeParameter(parameterName, value)); }
    }

    public class SqlCeCommand
    {
        public SqlCeCommand() { Parameters = new SqlCeParameterCollection(); }
        public SqlCeCommand(string commandText, SqlCeConnection connection) : this() { CommandText = commandText; Connection = connection; }

        public SqlCeConnection Connection { get; set; }
        public string CommandText { get; set; }
        public SqlCeParameterCollection Parameters { get; private set; }

        /// <summary>Binds only the parameters that the SQL names; others are left out, as SQL Server Compact ignores them.</summary>
        internal SqliteCommand ToSqlite()
        {
            var command = new SqliteCommand(CommandText, Connection.Sqlite);
            foreach (var parameter in Parameters)
                if (Regex.IsMatch(CommandText, Regex.Escape(parameter.ParameterName) + @"\b"))
                    command.Parameters.AddWithValue(parameter.ParameterName, parameter.Value ?? DBNull.Value);
            return command;
        }

        public int ExecuteNonQuery() { using (var command = ToSqlite()) return command.ExecuteNonQuery(); }

        public SqlCeDataReader ExecuteReader() { return new SqlCeDataReader(ToSqlite().ExecuteReader()); }
    }

    public class SqlCeDataReader
    {
        private readonly SqliteDataReader reader;
        internal SqlCeDataReader(SqliteDataReader reader) { this.reader = reader; }

        public object this[string name] { get { return reader[name]; } }
        public bool IsClosed { get { return reader.IsClosed; } }
        public bool Read() { return reader.Read(); }
        public void Close() { reader.Close(); }
    }

    public class SqlCeDataAdapter
    {
        public SqlCeDataAdapter(string selectCommandText, SqlCeConnection connection)
        {
            SelectCommand = new SqlCeCommand(selectCommandText, connection);
        }

        public SqlCeCommand SelectCommand { get; set; }

        /// <summary>
        /// Adds the rows of SelectCommand to the named table, opening and closing the connection when
        /// it was closed. The table is added once the query runs, so a query that fails adds none.
        /// </summary>
        public int Fill(DataSet dataSet, string srcTable)
        {
            var connection = SelectCommand.Connection;
            bool wasClosed = connection.State == ConnectionState.Closed;
            if (wasClosed) connection.Open();
            try
            {
                int count = 0;
                using (var command = SelectCommand.ToSqlite())
                using (var reader = command.ExecuteReader())
                {
                    var table = dataSet.Tables[srcTable] ?? dataSet.Tables.Add(srcTable);
                    for (int i = 0; i < reader.FieldCount; i++)
                        if (!table.Columns.Contains(reader.GetName(i))) table.Columns.Add(reader.GetName(i), typeof(object));
                    while (reader.Read())
                    {
                        var row = table.NewRow();
                        for (int i = 0; i < reader.FieldCount; i++) row[reader.GetName(i)] = reader.GetValue(i);
                        table.Rows.Add(row);
                        count++;
                    }
                }
                return count;
            }
            finally
            {
                if (wasClosed) connection.Close();
            }
        }
    }
}
