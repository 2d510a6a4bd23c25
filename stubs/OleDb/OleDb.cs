// Stand-in for System.Data.OleDb with the Access (ACE/Jet) provider, which Mono does not have (its OleDb types throw
// NotImplementedException). Only the types and members that MdbConvertAssister calls; the work is handed on to SQLite
// through Mono.Data.Sqlite (Debian's Mono). The Access file is a SQLite file. The Access SQL is changed only where
// the project's own SQL needs it: SELECT TOP n, string joins with +",", StrComp and Str, positional ? parameters and
// Access's 32-bit integers (Long, COUNT).
using System.Collections.Generic;
using System.Data.Common;
using System.Globalization;
using System.IO;
using System.Text.RegularExpressions;
using Mono.Data.Sqlite;

namespace System.Data.OleDb
{
    public class OleDbConnection
    {
        internal SqliteConnection m_Sqlite;

        static OleDbConnection()
        {
            SqliteFunction.RegisterFunction(typeof(StrCompFunction));
            SqliteFunction.RegisterFunction(typeof(StrFunction));
        }

        public string ConnectionString { get; set; }

        public void Open()
        {
            DbConnectionStringBuilder parts = new DbConnectionStringBuilder { ConnectionString = ConnectionString };
            object provider, path;
            parts.TryGetValue("Provider", out provider);
            if (!Regex.IsMatch(Convert.ToString(provider), @"^Microsoft\.(ACE|Jet)\.OLEDB\.", RegexOptions.IgnoreCase))
            {
                throw new InvalidOperationException("The '" + provider + "' provider is not registered on the local machine.");
            }
            parts.TryGetValue("Data Source", out path);
            if (!File.Exists(Convert.ToString(path)))
            {
                throw new FileNotFoundException("Could not find file '" + path + "'.");
            }
            m_Sqlite = new SqliteConnection(new SqliteConnectionStringBuilder { DataSource = (string)path, FailIfMissing = true }.ToString());
            m_Sqlite.Open();
        }

        public OleDbTransaction BeginTransaction()
        {
            return new OleDbTransaction { m_Sqlite = m_Sqlite.BeginTransaction() };
        }

        public void Close()
        {
            if (m_Sqlite != null)
            {
                m_Sqlite.Close();
            }
        }
    }

    public class OleDbTransaction
    {
        internal SqliteTransaction m_Sqlite;

        public void Commit()
        {
            m_Sqlite.Commit();
        }

        public void Rollback()
        {
            m_Sqlite.Rollback();
        }
    }

    public class OleDbParameter
    {
        internal object m_Value;

        public OleDbParameter(string name, object value)
        {
            m_Value = value;
        }
    }

    public class OleDbParameterCollection
    {
        internal List<OleDbParameter> m_List = new List<OleDbParameter>();

        public OleDbParameter Add(OleDbParameter parameter)
        {
            m_List.Add(parameter);
            return parameter;
        }

        public void Clear()
        {
            m_List.Clear();
        }
    }

    public class OleDbCommand
    {
        public OleDbCommand()
        {
            Parameters = new OleDbParameterCollection();
        }

        public OleDbCommand(string commandText, OleDbConnection connection) : this()
        {
            CommandText = commandText;
            Connection = connection;
        }

        public string CommandText { get; set; }
        public OleDbConnection Connection { get; set; }
        public OleDbTransaction Transaction { get; set; }
        public OleDbParameterCollection Parameters { get; private set; }

        // Access SQL to SQLite: "SELECT TOP n ..." ends in "LIMIT n", and text joined with +","+ is joined with ||.
        internal SqliteCommand ToSqlite()
        {
            string sql = CommandText.Replace("+\",\"+", "||','||");
            Match top = Regex.Match(sql, @"^\s*SELECT\s+TOP\s+(\d+)\s+(.*)$", RegexOptions.IgnoreCase | RegexOptions.Singleline);
            if (top.Success)
            {
                sql = "SELECT " + top.Groups[2].Value + " LIMIT " + top.Groups[1].Value;
            }
            SqliteCommand command = new SqliteCommand(sql, Connection.m_Sqlite);
            if (Transaction != null)
            {
                command.Transaction = Transaction.m_Sqlite;
            }
            // OLE DB binds ? by position: the names are dropped.
            foreach (OleDbParameter parameter in Parameters.m_List)
            {
                command.Parameters.Add(new SqliteParameter { Value = parameter.m_Value });
            }
            return command;
        }

        public int ExecuteNonQuery()
        {
            using (SqliteCommand command = ToSqlite())
            {
                return command.ExecuteNonQuery();
            }
        }

        public OleDbDataReader ExecuteReader()
        {
            return new OleDbDataReader { m_Sqlite = ToSqlite().ExecuteReader() };
        }

        public object ExecuteScalar()
        {
            using (SqliteCommand command = ToSqlite())
            {
                object value = command.ExecuteScalar();
                return value is long ? Convert.ToInt32(value) : value;
            }
        }

        public void Dispose()
        {
        }
    }

    // Access has no 64-bit integer: SQLite's integers are read as Int32, as ACE reads a Long field or a COUNT.
    public class OleDbDataReader
    {
        internal SqliteDataReader m_Sqlite;

        public int FieldCount { get { return m_Sqlite.FieldCount; } }

        public Type GetFieldType(int i)
        {
            Type type = m_Sqlite.GetFieldType(i);
            return type == typeof(long) ? typeof(int) : type;
        }

        public string GetName(int i) { return m_Sqlite.GetName(i); }
        public bool Read() { return m_Sqlite.Read(); }
        public bool IsDBNull(int i) { return m_Sqlite.IsDBNull(i); }
        public int GetInt32(int i) { return Convert.ToInt32(m_Sqlite.GetValue(i)); }
        public string GetString(int i) { return m_Sqlite.GetString(i); }
        public double GetDouble(int i) { return Convert.ToDouble(m_Sqlite.GetValue(i)); }
        public void Close() { m_Sqlite.Close(); }
    }

    public class OleDbDataAdapter
    {
        private OleDbCommand m_Command;

        public OleDbDataAdapter(OleDbCommand command)
        {
            m_Command = command;
        }

        public int Fill(DataTable table)
        {
            using (SqliteDataReader reader = m_Command.ToSqlite().ExecuteReader())
            {
                table.Load(reader);
            }
            return table.Rows.Count;
        }
    }

    // StrComp(a, b, compare): -1, 0 or 1; compare 0 is binary, 1 is text (case-insensitive); Null if a or b is Null.
    [SqliteFunction(Name = "StrComp", Arguments = 3, FuncType = FunctionType.Scalar)]
    internal class StrCompFunction : SqliteFunction
    {
        public override object Invoke(object[] args)
        {
            if (args[0] is DBNull || args[1] is DBNull)
            {
                return DBNull.Value;
            }
            StringComparison mode = Convert.ToInt32(args[2]) == 0 ? StringComparison.Ordinal : StringComparison.CurrentCultureIgnoreCase;
            return Math.Sign(string.Compare(Convert.ToString(args[0]), Convert.ToString(args[1]), mode));
        }
    }

    // Str(number): the number as text, with a leading space where it has no minus sign.
    [SqliteFunction(Name = "Str", Arguments = 1, FuncType = FunctionType.Scalar)]
    internal class StrFunction : SqliteFunction
    {
        public override object Invoke(object[] args)
        {
            if (args[0] is DBNull)
            {
                return DBNull.Value;
            }
            string text = Convert.ToString(args[0], CultureInfo.InvariantCulture);
            return text.StartsWith("-") ? text : " " + text;
        }
    }
}
