using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using Devart.Data.MySql;

namespace ToolKit
{
    /// <summary>What AlterTable does with one column.</summary>
    public enum ESQLAlterAction
    {
        ADD,
        MODIFY,
        DROP
    }

    /// <summary>
    /// One column change for mysql.AlterTable. For ADD the definition is the column type and
    /// options ("INT NULL DEFAULT 0 AFTER `x`"); for MODIFY it is the whole column definition,
    /// name included ("`flexTime` INT NULL DEFAULT '0'"); DROP needs no definition.
    /// </summary>
    public class TableField
    {
        public string Name;
        public ESQLAlterAction Action;
        public string Definition;

        public TableField(string name, ESQLAlterAction action, string definition)
        {
            this.Name = name;
            this.Action = action;
            this.Definition = definition;
        }
    }

    /// <summary>
    /// Database helpers. Values bind by position to the @names of the SQL in the order they first
    /// appear (a name used twice takes one value); null goes as DBNull, an enum as its number, and
    /// a single List&lt;object&gt; argument is taken as the whole value list. A closed connection is
    /// opened and left open for its owner to dispose. Execute and Execute_ReturnInsert write a
    /// failure to the console and return false / 0; the reading helpers and AlterTable throw.
    /// </summary>
    public static partial class mysql
    {
        public static string ConnectionString { get; set; }

        /// <summary>
        /// A new connection on ConnectionString, opened (ready for a transaction) unless
        /// <paramref name="transaction"/> is false, which leaves it closed for the helpers to open.
        /// </summary>
        public static MySqlConnection NewCN(bool transaction = true)
        {
            return NewCN(ConnectionString, transaction);
        }

        public static MySqlConnection NewCN(string connectionString, bool open)
        {
            MySqlConnection cn = new MySqlConnection(connectionString);
            if (open)
            {
                try { cn.Open(); }
                catch { cn.Dispose(); throw; }
            }
            return cn;
        }

        #region Execute

        public static bool Execute(string sql, MySqlConnection cn, params object[] args)
        {
            try
            {
                using (MySqlCommand cmd = Command(cn, sql, args))
                {
                    cmd.ExecuteNonQuery();
                }
                return true;
            }
            catch (Exception ex)
            {
                Console.WriteLine(string.Format("Ex[mysql.Execute]: {0} [{1}]", ex.Message, sql));
                return false;
            }
        }

        public static bool Execute(MySqlConnection cn, string sql, params object[] args)
        {
            return Execute(sql, cn, args);
        }

        public static bool Execute(string sql, params object[] args)
        {
            try
            {
                using (MySqlConnection cn = NewCN())
                {
                    return Execute(sql, cn, args);
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine(string.Format("Ex[mysql.Execute]: {0} [{1}]", ex.Message, sql));
                return false;
            }
        }

        /// <summary>Runs an INSERT and returns the key it generated, 0 on failure.</summary>
        public static int Execute_ReturnInsert(string sql, MySqlConnection cn, params object[] args)
        {
            try
            {
                using (MySqlCommand cmd = Command(cn, sql, args))
                {
                    cmd.ExecuteNonQuery();
                    return (int)cmd.InsertId;
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine(string.Format("Ex[mysql.Execute_ReturnInsert]: {0} [{1}]", ex.Message, sql));
                return 0;
            }
        }

        public static int Execute_ReturnInsert(MySqlConnection cn, string sql, params object[] args)
        {
            return Execute_ReturnInsert(sql, cn, args);
        }

        public static int Execute_ReturnInsert(string sql, params object[] args)
        {
            try
            {
                using (MySqlConnection cn = NewCN())
                {
                    return Execute_ReturnInsert(sql, cn, args);
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine(string.Format("Ex[mysql.Execute_ReturnInsert]: {0} [{1}]", ex.Message, sql));
                return 0;
            }
        }

        #endregion

        #region Read

        public static DataTable FillDT(string sql, MySqlConnection cn, params object[] args)
        {
            DataTable dt = new DataTable();
            using (MySqlCommand cmd = Command(cn, sql, args))
            {
                new MySqlDataAdapter(cmd).Fill(dt);
            }
            return dt;
        }

        public static DataTable FillDT(MySqlConnection cn, string sql, params object[] args)
        {
            return FillDT(sql, cn, args);
        }

        public static DataTable FillDT(string sql, params object[] args)
        {
            using (MySqlConnection cn = NewCN())
            {
                return FillDT(sql, cn, args);
            }
        }

        /// <summary>The first row of the result, or null when there is none.</summary>
        public static DataRow FillDR(string sql, MySqlConnection cn, params object[] args)
        {
            DataTable dt = FillDT(sql, cn, args);
            return dt.Rows.Count > 0 ? dt.Rows[0] : null;
        }

        public static DataRow FillDR(MySqlConnection cn, string sql, params object[] args)
        {
            return FillDR(sql, cn, args);
        }

        /// <summary>The first column of the first row: null when there is no row, DBNull for NULL.</summary>
        public static object Scalar(string sql, MySqlConnection cn, params object[] args)
        {
            using (MySqlCommand cmd = Command(cn, sql, args))
            {
                return cmd.ExecuteScalar();
            }
        }

        public static object Scalar(MySqlConnection cn, string sql, params object[] args)
        {
            return Scalar(sql, cn, args);
        }

        public static object Scalar(string sql, params object[] args)
        {
            using (MySqlConnection cn = NewCN())
            {
                return Scalar(sql, cn, args);
            }
        }

        /// <summary>
        /// Scalar converted to T (a COUNT, which comes back as a long, can be read as int);
        /// no row or NULL gives default(T).
        /// </summary>
        public static T Scalar<T>(MySqlConnection cn, string sql, params object[] args)
        {
            object value = Scalar(sql, cn, args);
            if (value == null || value is DBNull) return default(T);
            if (value is T) return (T)value;
            Type target = Nullable.GetUnderlyingType(typeof(T)) ?? typeof(T);
            return (T)Convert.ChangeType(value, target, CultureInfo.InvariantCulture);
        }

        public static T Scalar<T>(string sql, params object[] args)
        {
            using (MySqlConnection cn = NewCN())
            {
                return Scalar<T>(cn, sql, args);
            }
        }

        /// <summary>A reader on cn; the caller closes it before using cn again.</summary>
        public static MySqlDataReader Reader(string sql, MySqlConnection cn, params object[] args)
        {
            return Reader(sql, cn, CommandBehavior.Default, args);
        }

        public static MySqlDataReader Reader(string sql, MySqlConnection cn, CommandBehavior behavior, params object[] args)
        {
            return Command(cn, sql, args).ExecuteReader(behavior);
        }

        #endregion

        #region Schema

        public static bool ColumnExists(MySqlConnection cn, string table, string column)
        {
            return Scalar<long>(cn, "SELECT COUNT(*) FROM information_schema.COLUMNS WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = @table AND COLUMN_NAME = @column", table, column) > 0;
        }

        /// <summary>
        /// Applies the changes one column at a time. An ADD whose column already exists and a DROP
        /// whose column is already gone are skipped, so a partly applied upgrade can run again.
        /// </summary>
        public static void AlterTable(MySqlConnection cn, string table, TableField[] fields)
        {
            foreach (TableField field in fields)
            {
                string sql;
                switch (field.Action)
                {
                    case ESQLAlterAction.ADD:
                        if (ColumnExists(cn, table, field.Name)) continue;
                        sql = string.Format("ALTER TABLE {0} ADD COLUMN {1} {2}", Quote(table), Quote(field.Name), field.Definition);
                        break;
                    case ESQLAlterAction.MODIFY:
                        sql = string.Format("ALTER TABLE {0} MODIFY COLUMN {1}", Quote(table), field.Definition);
                        break;
                    default:
                        if (!ColumnExists(cn, table, field.Name)) continue;
                        sql = string.Format("ALTER TABLE {0} DROP COLUMN {1}", Quote(table), Quote(field.Name));
                        break;
                }
                using (MySqlCommand cmd = Command(cn, sql, null))
                {
                    cmd.ExecuteNonQuery();
                }
            }
        }

        static string Quote(string identifier)
        {
            return "`" + identifier.Replace("`", "``") + "`";
        }

        #endregion

        #region Parameters

        /// <summary>Binds args to the @names of cmd.CommandText (see the class summary).</summary>
        public static void AssignSQLParameters(ref MySqlCommand cmd, params object[] args)
        {
            if (args == null) return;
            if (args.Length == 1 && args[0] is List<object> list) args = list.ToArray();

            List<string> names = ParameterNames(cmd.CommandText);
            for (int i = 0; i < names.Count && i < args.Length; i++)
            {
                object value = args[i];
                if (value == null)
                    value = DBNull.Value;
                else if (value is Enum)
                    value = Convert.ChangeType(value, Enum.GetUnderlyingType(value.GetType()));
                cmd.Parameters.AddWithValue(names[i], value);
            }
        }

        static MySqlCommand Command(MySqlConnection cn, string sql, object[] args)
        {
            if (cn.State != ConnectionState.Open) cn.Open();
            MySqlCommand cmd = cn.CreateCommand();
            cmd.CommandText = sql;
            AssignSQLParameters(ref cmd, args);
            return cmd;
        }

        /// <summary>
        /// The distinct @names in order of first appearance, skipping quoted text, comments and
        /// @@system variables. Names compare without regard to case, as the server does.
        /// </summary>
        static List<string> ParameterNames(string sql)
        {
            List<string> names = new List<string>();
            int i = 0;
            while (i < sql.Length)
            {
                char c = sql[i];
                if (c == '\'' || c == '"' || c == '`')
                {
                    i++;
                    while (i < sql.Length)
                    {
                        if (sql[i] == '\\' && c != '`') { i += 2; continue; }
                        if (sql[i] == c)
                        {
                            if (i + 1 < sql.Length && sql[i + 1] == c) { i += 2; continue; }
                            break;
                        }
                        i++;
                    }
                    i++;
                }
                else if (c == '#' || (c == '-' && i + 2 < sql.Length && sql[i + 1] == '-' && char.IsWhiteSpace(sql[i + 2])))
                {
                    while (i < sql.Length && sql[i] != '\n') i++;
                }
                else if (c == '/' && i + 1 < sql.Length && sql[i + 1] == '*')
                {
                    int end = sql.IndexOf("*/", i + 2, StringComparison.Ordinal);
                    i = end < 0 ? sql.Length : end + 2;
                }
                else if (c == '@')
                {
                    int start = ++i;
                    bool system = i < sql.Length && sql[i] == '@';
                    if (system) start = ++i;
                    while (i < sql.Length && (char.IsLetterOrDigit(sql[i]) || sql[i] == '_' || sql[i] == '$')) i++;
                    if (!system && i > start)
                    {
                        string name = "@" + sql.Substring(start, i - start);
                        if (!names.Exists(n => string.Equals(n, name, StringComparison.OrdinalIgnoreCase)))
                            names.Add(name);
                    }
                }
                else
                {
                    i++;
                }
            }
            return names;
        }

        #endregion
    }

    public static partial class extensions
    {
        /// <summary>True when the reader exists and has a row to read.</summary>
        public static bool IsValid(this MySqlDataReader dr)
        {
            return dr != null && dr.HasRows;
        }
    }
}
