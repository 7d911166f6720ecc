// Stand-in for Devart.Data.MySql (Devart dotConnect for MySQL, commercial, not served).
// Only the members the project's code (and ToolKit.mysql) calls; every call is handed on to
// MySqlConnector. As with the original, a command picks up the transaction that is open on its
// connection, and TINYINT(1) columns read as bool (MySqlConnector's default).
using System;
using System.Data;
using System.Data.Common;
using System.Globalization;

namespace Devart.Data.MySql
{
    public class MySqlConnection : IDisposable
    {
        internal readonly MySqlConnector.MySqlConnection inner;
        internal MySqlTransaction activeTransaction;
        readonly MySqlConnector.MySqlConnectionStringBuilder settings;

        public MySqlConnection(string connectionString)
        {
            settings = Translate(connectionString);
            inner = new MySqlConnector.MySqlConnection(settings.ConnectionString);
        }

        /// <summary>
        /// Keeps the keys MySqlConnector knows (server, host, port, user, user id, password,
        /// database, default command timeout, ...) and drops Devart-only ones such as Unicode.
        /// </summary>
        static MySqlConnector.MySqlConnectionStringBuilder Translate(string connectionString)
        {
            var given = new DbConnectionStringBuilder { ConnectionString = connectionString ?? "" };
            var result = new MySqlConnector.MySqlConnectionStringBuilder();
            foreach (string key in given.Keys)
            {
                try { result[key] = given[key]; }
                catch (ArgumentException) { }
            }
            return result;
        }

        public ConnectionState State => inner.State;

        /// <summary>Seconds to wait while connecting; a new value counts from the next Open.</summary>
        public int ConnectionTimeout
        {
            get => (int)settings.ConnectionTimeout;
            set => settings.ConnectionTimeout = (uint)value;
        }

        public void Open()
        {
            inner.ConnectionString = settings.ConnectionString;
            inner.Open();
        }

        public void Close()
        {
            activeTransaction = null;
            inner.Close();
        }

        public MySqlTransaction BeginTransaction()
        {
            activeTransaction = new MySqlTransaction(this, inner.BeginTransaction());
            return activeTransaction;
        }

        public MySqlCommand CreateCommand() => new MySqlCommand(this);

        public void Dispose()
        {
            activeTransaction = null;
            inner.Dispose();
        }
    }

    public class MySqlTransaction : IDisposable
    {
        readonly MySqlConnection connection;
        internal readonly MySqlConnector.MySqlTransaction inner;

        internal MySqlTransaction(MySqlConnection connection, MySqlConnector.MySqlTransaction inner)
        {
            this.connection = connection;
            this.inner = inner;
        }

        public void Commit()
        {
            inner.Commit();
            Ended();
        }

        public void Rollback()
        {
            inner.Rollback();
            Ended();
        }

        public void Dispose()
        {
            inner.Dispose();
            Ended();
        }

        void Ended()
        {
            if (connection.activeTransaction == this) connection.activeTransaction = null;
        }
    }

    public class MySqlCommand : IDisposable
    {
        readonly MySqlConnection connection;
        internal readonly MySqlConnector.MySqlCommand inner;

        internal MySqlCommand(MySqlConnection connection)
        {
            this.connection = connection;
            inner = connection.inner.CreateCommand();
            Parameters = new MySqlParameterCollection(inner.Parameters);
        }

        public string CommandText
        {
            get => inner.CommandText;
            set => inner.CommandText = value;
        }

        /// <summary>When left null, the transaction open on the connection is used.</summary>
        public MySqlTransaction Transaction { get; set; }

        public MySqlParameterCollection Parameters { get; }

        /// <summary>The auto-increment key the last INSERT generated.</summary>
        public long InsertId => inner.LastInsertedId;

        /// <summary>MySqlConnector needs the open transaction set on each command.</summary>
        internal void Attach() => inner.Transaction = (Transaction ?? connection.activeTransaction)?.inner;

        public int ExecuteNonQuery()
        {
            Attach();
            return inner.ExecuteNonQuery();
        }

        public object ExecuteScalar()
        {
            Attach();
            return inner.ExecuteScalar();
        }

        public MySqlDataReader ExecuteReader(CommandBehavior behavior)
        {
            Attach();
            return new MySqlDataReader(inner.ExecuteReader(behavior));
        }

        public void Dispose() => inner.Dispose();
    }

    public class MySqlParameterCollection
    {
        readonly MySqlConnector.MySqlParameterCollection inner;

        internal MySqlParameterCollection(MySqlConnector.MySqlParameterCollection inner) => this.inner = inner;

        public void AddWithValue(string parameterName, object value) => inner.AddWithValue(parameterName, value);
    }

    public class MySqlDataAdapter
    {
        readonly MySqlCommand selectCommand;

        public MySqlDataAdapter(MySqlCommand selectCommand) => this.selectCommand = selectCommand;

        public int Fill(DataTable dataTable)
        {
            selectCommand.Attach();
            using (var adapter = new MySqlConnector.MySqlDataAdapter(selectCommand.inner))
                return adapter.Fill(dataTable);
        }
    }

    public class MySqlDataReader : IDisposable
    {
        readonly MySqlConnector.MySqlDataReader inner;

        internal MySqlDataReader(MySqlConnector.MySqlDataReader inner) => this.inner = inner;

        public object this[string name] => inner[name];
        public object this[int ordinal] => inner[ordinal];

        public bool HasRows => inner.HasRows;

        public bool Read() => inner.Read();

        // The typed getters by column name convert the stored value, so an INT read as Int64 or a
        // number read as a string works as well.
        public int GetInt32(string name) => Convert.ToInt32(inner[name], CultureInfo.InvariantCulture);
        public long GetInt64(string name) => Convert.ToInt64(inner[name], CultureInfo.InvariantCulture);
        public bool GetBoolean(string name) => Convert.ToBoolean(inner[name], CultureInfo.InvariantCulture);
        public DateTime GetDateTime(string name) => Convert.ToDateTime(inner[name], CultureInfo.InvariantCulture);
        public string GetString(string name) => Convert.ToString(inner[name], CultureInfo.InvariantCulture);

        public void Close() => inner.Close();

        public void Dispose() => inner.Dispose();
    }
}
