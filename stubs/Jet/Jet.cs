// Stand-in for the Access (Jet) engine behind System.Data.OleDb: runs the Jet SQL the parts send
// on a SQLite file through Mono.Data.Sqlite. Not the real Jet engine.
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Globalization;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;
using Mono.Data.Sqlite;

namespace Stubs.Jet
{
    public class JetException : DbException
    {
        public JetException(string message) : base(message)
        {
        }
    }

    public class JetConnection
    {
        private readonly string path = "";
        internal SqliteConnection Inner;

        /// <summary>
        /// Only the Data Source key is read; Provider and every other key are ignored, while
        /// OleDbConnection refuses a string without a Provider.
        /// </summary>
        public JetConnection(string connectionString)
        {
            foreach (string part in connectionString.Split(';'))
            {
                int eq = part.IndexOf('=');
                if (eq > 0 && part.Substring(0, eq).Trim().Equals("data source", StringComparison.OrdinalIgnoreCase))
                {
                    path = Regex.Replace(part.Substring(eq + 1).Trim().Replace('\\', '/'), "/{2,}", "/");
                }
            }
        }

        public ConnectionState State => Inner == null ? ConnectionState.Closed : ConnectionState.Open;

        public void Open()
        {
            if (Inner != null)
            {
                throw new InvalidOperationException("The connection was not closed. The connection's current state is open.");
            }
            if (!File.Exists(path))
            {
                throw new JetException("Could not find file '" + path + "'.");
            }
            Inner = new SqliteConnection("Data Source=" + path);
            try
            {
                Inner.Open();
            }
            catch (SqliteException)
            {
                Inner = null;
                throw new JetException("Unrecognized database format '" + path + "'.");
            }
        }

        public void Close()
        {
            Inner?.Close();
            Inner = null;
        }
    }

    public class JetParameters
    {
        internal readonly List<object> Values = new List<object>();

        public object AddWithValue(string name, object value)
        {
            Values.Add(value);
            return value;
        }
    }

    public class JetCommand
    {
        private static readonly Regex Top = new Regex(@"\bselect\s+(?:distinct\s+)?(top\s+(\d+)\s+)", RegexOptions.IgnoreCase);
        /// <summary>
        /// Pairs of a SQLite message pattern and the Jet wording that replaces it; a message
        /// matching none is passed on as SQLite wrote it.
        /// </summary>
        private static readonly string[] Errors =
        {
            @"table (\S+) already exists", "Table '$1' already exists.",
            @"no such table: (\S+)", "The database engine cannot find the input table or query '$1'. Make sure it exists and that its name is spelled correctly.",
            @"no such column: .*", "No value given for one or more required parameters.",
            @"duplicate column name: (\S+)", "Field '$1' already exists.",
            @".*syntax error.*", "Syntax error in SQL statement.",
        };

        private readonly string sql;
        private readonly JetConnection connection;

        public JetCommand(string sql, JetConnection connection)
        {
            this.sql = sql;
            this.connection = connection;
        }

        public JetParameters Parameters { get; } = new JetParameters();

        public int ExecuteNonQuery()
        {
            using (SqliteCommand c = Prepare("ExecuteNonQuery"))
            {
                return Run(() => c.ExecuteNonQuery());
            }
        }

        public void Dispose()
        {
        }

        internal SqliteDataReader Reader(string method)
        {
            SqliteCommand c = Prepare(method);
            return Run(() => c.ExecuteReader());
        }

        private static T Run<T>(Func<T> action)
        {
            try
            {
                return action();
            }
            catch (SqliteException e)
            {
                string[] lines = e.Message.Trim().Split('\n');
                string message = lines[lines.Length - 1].Trim();
                for (int i = 0; i < Errors.Length; i += 2)
                {
                    Match m = Regex.Match(message, Errors[i], RegexOptions.IgnoreCase);
                    if (m.Success)
                    {
                        throw new JetException(m.Result(Errors[i + 1]));
                    }
                }
                throw new JetException(message);
            }
        }

        private SqliteCommand Prepare(string method)
        {
            if (connection.Inner == null)
            {
                throw new InvalidOperationException(method + " requires an open and available Connection. The connection's current state is closed.");
            }
            SqliteCommand c = connection.Inner.CreateCommand();
            c.CommandText = Translate(sql, out int count);
            if (count > Parameters.Values.Count)
            {
                throw new JetException("No value given for one or more required parameters.");
            }
            for (int i = 0; i < count; i++)
            {
                c.Parameters.AddWithValue("@p" + i, Parameters.Values[i] ?? DBNull.Value);
            }
            return c;
        }

        // Jet SQL to SQLite: #date# literals, positional ? and @name placeholders, len, top n.
        private static string Translate(string sql, out int count)
        {
            StringBuilder sb = new StringBuilder();
            count = 0;
            for (int i = 0; i < sql.Length; i++)
            {
                char ch = sql[i];
                int end = i + 1;
                if (ch == '\'' || ch == '"' || ch == '[' || ch == '#')
                {
                    end = sql.IndexOf(ch == '[' ? ']' : ch, i + 1);
                    if (end < 0)
                    {
                        throw new JetException("Syntax error in query expression '" + sql.Substring(i) + "'.");
                    }
                    end++;
                    if (ch == '#')
                    {
                        string text = sql.Substring(i + 1, end - i - 2);
                        if (!DateTime.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.None, out DateTime d)
                            && !DateTime.TryParse(text, CultureInfo.CurrentCulture, DateTimeStyles.None, out d))
                        {
                            throw new JetException("Syntax error in date in query expression '#" + text + "#'.");
                        }
                        // A #date# literal becomes a quoted text value, so SQLite compares it as a
                        // string, unlike Jet's Date/Time values; it only orders correctly against
                        // dates stored in this same text form.
                        sb.Append(d.ToString("\\'yyyy-MM-dd HH:mm:ss\\'", CultureInfo.InvariantCulture));
                    }
                    else
                    {
                        sb.Append(sql, i, end - i);
                    }
                }
                else if (ch == '?' || ch == '@' || char.IsLetter(ch) || ch == '_')
                {
                    while (ch != '?' && end < sql.Length && (char.IsLetterOrDigit(sql[end]) || sql[end] == '_'))
                    {
                        end++;
                    }
                    string word = sql.Substring(i, end - i);
                    // Of Jet's functions only len is renamed; any other name is passed to SQLite
                    // as written.
                    sb.Append(ch == '?' || ch == '@' ? "@p" + count++ : word.Equals("len", StringComparison.OrdinalIgnoreCase) ? "length" : word);
                }
                else
                {
                    sb.Append(ch);
                }
                i = end - 1;
            }
            string s = sb.ToString();
            for (MatchCollection ms = Top.Matches(s); ms.Count > 0; ms = Top.Matches(s))
            {
                Match m = ms[ms.Count - 1];
                s = s.Remove(m.Groups[1].Index, m.Groups[1].Length);
                int depth = 0, k = m.Index;
                for (; k < s.Length; k++)
                {
                    if (s[k] == '\'')
                    {
                        int q = s.IndexOf('\'', k + 1);
                        k = q < 0 ? s.Length - 1 : q;
                    }
                    else if (s[k] == '(')
                    {
                        depth++;
                    }
                    else if (s[k] == ')' && depth-- == 0)
                    {
                        break;
                    }
                }
                // TOP n becomes LIMIT n, which cuts at exactly n rows; Jet's TOP also returns
                // every row tied with the last one under the ORDER BY.
                s = s.Insert(k, " LIMIT " + m.Groups[2].Value);
            }
            return s;
        }
    }

    public class JetCommand<TReader> : JetCommand where TReader : JetDataReader, new()
    {
        public JetCommand(string sql, JetConnection connection) : base(sql, connection)
        {
        }

        public TReader ExecuteReader()
        {
            TReader r = new TReader();
            r.Inner = Reader("ExecuteReader");
            return r;
        }
    }

    public class JetDataReader
    {
        internal SqliteDataReader Inner;
        private bool onRow;

        public bool HasRows => Inner.HasRows;

        public object this[string name] => Row()[name];

        public object this[int index] => Row()[index];

        public bool Read() => onRow = Inner.Read();

        public void Close() => Inner.Close();

        private SqliteDataReader Row()
        {
            if (!onRow)
            {
                throw new InvalidOperationException("No data exists for the row/column.");
            }
            return Inner;
        }
    }

    public class JetDataAdapter
    {
        private readonly JetConnection connection;

        public JetDataAdapter(string sql, JetConnection connection)
        {
            this.connection = connection;
            SelectCommand = new JetCommand(sql, connection);
        }

        public JetCommand SelectCommand { get; }

        // Opens and closes the connection itself when it is closed; column types follow the values
        // (mixed whole and fractional numbers give Double).
        public int Fill(DataSet dataSet)
        {
            bool opened = connection.State == ConnectionState.Closed;
            if (opened)
            {
                connection.Open();
            }
            try
            {
                using (SqliteDataReader r = SelectCommand.Reader("Fill"))
                {
                    List<object[]> rows = new List<object[]>();
                    while (r.Read())
                    {
                        object[] values = new object[r.FieldCount];
                        r.GetValues(values);
                        rows.Add(values);
                    }
                    // Always adds a new table named Table, so filling a DataSet that already holds
                    // one throws DuplicateNameException, while DbDataAdapter.Fill adds the rows to
                    // the existing table.
                    DataTable t = dataSet.Tables.Add("Table");
                    for (int i = 0; i < r.FieldCount; i++)
                    {
                        Type type = null;
                        foreach (object[] values in rows)
                        {
                            Type vt = values[i].GetType();
                            type = vt == typeof(DBNull) ? type : type == null || type == vt ? vt
                                : type.IsPrimitive && vt.IsPrimitive ? typeof(double) : typeof(object);
                        }
                        string name = r.GetName(i);
                        while (t.Columns.Contains(name))
                        {
                            name += "1";
                        }
                        t.Columns.Add(name, type ?? typeof(string));
                    }
                    foreach (object[] values in rows)
                    {
                        t.Rows.Add(values);
                    }
                    return rows.Count;
                }
            }
            finally
            {
                if (opened)
                {
                    connection.Close();
                }
            }
        }

        public void Dispose()
        {
        }
    }
}
