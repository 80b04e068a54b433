// Stand-in for SQL Server (not the real thing): runs batches and sp_executesql calls on SQLite,
// after the few T-SQL to SQLite rewrites the callers need, and writes the results as TDS rows.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using Mono.Data.Sqlite;

namespace SqlServerStandIn
{
    internal partial class Session
    {
        private void Rpc(byte[] m)
        {
            int p = Headers(m) + 2;
            int nameLen = BitConverter.ToUInt16(m, p - 2);
            string proc = nameLen == 0xFFFF ? BitConverter.ToUInt16(m, p).ToString() : Encoding.Unicode.GetString(m, p, nameLen * 2);
            p += (nameLen == 0xFFFF ? 2 : nameLen * 2) + 2;
            var args = new List<KeyValuePair<string, object>>();
            bool ok = false;
            try
            {
                while (p < m.Length && m[p] < 0x80)
                {
                    string name = Encoding.Unicode.GetString(m, p + 1, m[p] * 2);
                    p += 1 + m[p] * 2 + 1;
                    args.Add(new KeyValuePair<string, object>(name, ReadValue(m, ref p)));
                }
                // Only sp_executesql, whether named or sent as procedure id 10, is run here, and
                // any other procedure gives error 2812. SQL Server instead runs any stored
                // procedure that exists.
                if (proc != "10" && !proc.EndsWith("sp_executesql", StringComparison.OrdinalIgnoreCase))
                {
                    throw new SqlError(2812, 16, "Could not find stored procedure '" + proc + "'.");
                }
                string sql = Convert.ToString(args[0].Value);
                // The second argument, the parameter declaration list, is skipped. Values keep the
                // type they arrived with, whereas SQL Server would take their types from that
                // list.
                var pars = args.Skip(2).ToList();
                Log("rpc " + proc + ": " + sql + (pars.Count > 0 ? " | " : "") + string.Join(", ", pars.Select(a => a.Key + "=" + Shorten(a.Value))));
                ok = Execute(sql, pars, true);
            }
            catch (SqlError e)
            {
                Log("rpc " + proc + " error: " + e.Message);
                Error(e);
            }
            w.Write((byte)0x79);
            w.Write(ok ? 0 : 1);
            Done(0xFE, (ushort)(ok ? 0 : 2), 0xE0, 0);
        }

        private static object ReadValue(byte[] m, ref int p)
        {
            byte t = m[p++];
            int len;
            switch (t)
            {
                case 0x1F: return null;
                case 0x30: len = 1; break;
                case 0x32: len = 1; t = 0x68; break;
                case 0x34: len = 2; break;
                case 0x38: len = 4; break;
                case 0x7F: len = 8; break;
                case 0x3B: len = 4; t = 0x6D; break;
                case 0x3E: len = 8; t = 0x6D; break;
                case 0x3D: len = 8; t = 0x6F; break;
                case 0x26: case 0x68: case 0x6D: case 0x6F:
                    p++;
                    len = m[p++];
                    break;
                case 0x6A: case 0x6C:
                    p += 3;
                    len = m[p++];
                    break;
                case 0xE7: case 0xEF: case 0xA7: case 0xAF:
                    return ReadChars(m, ref p, t);
                default:
                    // Types outside this switch, such as binary or uniqueidentifier, are refused
                    // here, though SQL Server accepts them as parameters.
                    throw new SqlError(50000, 16, "Parameter type 0x" + t.ToString("X2") + " is not supported here.");
            }
            int at = p;
            p += len;
            if (len == 0)
            {
                return null;
            }
            switch (t)
            {
                case 0x68: return m[at] != 0;
                case 0x6D: return len == 4 ? BitConverter.ToSingle(m, at) : BitConverter.ToDouble(m, at);
                case 0x6F:
                    return baseDate.AddDays(BitConverter.ToInt32(m, at)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(m, at + 4) / 0.3));
                case 0x6A: case 0x6C:
                    var parts = new int[3];
                    for (int i = 0; i < 12 && i < len - 1; i++)
                    {
                        parts[i / 4] |= m[at + 1 + i] << (8 * (i % 4));
                    }
                    return new decimal(parts[0], parts[1], parts[2], m[at] == 0, m[p - len - 2]);
                default:
                    return len == 1 ? m[at] : len == 2 ? BitConverter.ToInt16(m, at) : len == 4 ? BitConverter.ToInt32(m, at) : (object)BitConverter.ToInt64(m, at);
            }
        }

        // Character values, with their TYPE_INFO; max-length ones come as PLP chunks.
        private static object ReadChars(byte[] m, ref int p, byte t)
        {
            int maxLen = BitConverter.ToUInt16(m, p);
            p += 7;
            var data = new MemoryStream();
            if (maxLen == 0xFFFF)
            {
                ulong total = BitConverter.ToUInt64(m, p);
                p += 8;
                if (total == ulong.MaxValue)
                {
                    return null;
                }
                for (int n; (n = BitConverter.ToInt32(m, p)) != 0; p += n)
                {
                    p += 4;
                    data.Write(m, p, n);
                }
                p += 4;
            }
            else
            {
                int len = BitConverter.ToUInt16(m, p);
                p += 2;
                if (len == 0xFFFF)
                {
                    return null;
                }
                data.Write(m, p, len);
                p += len;
            }
            // Non-Unicode text is always decoded as Latin-1, and the collation bytes skipped above
            // are ignored. SQL Server uses the code page of the sent collation.
            return (t == 0xE7 || t == 0xEF ? Encoding.Unicode : Encoding.GetEncoding(28591)).GetString(data.ToArray());
        }

        // Runs each statement of a batch; false when one of them failed.
        private bool Execute(string sql, List<KeyValuePair<string, object>> pars, bool inProc)
        {
            byte token = (byte)(inProc ? 0xFF : 0xFD);
            bool ok = true;
            foreach (string statement in Split(sql))
            {
                try
                {
                    Run(statement.Trim(), pars, token);
                }
                catch (Exception e)
                {
                    Match exists = Regex.Match(e.Message, @"table (\w+) already exists");
                    // Apart from an existing table, every SQLite failure is reported as error
                    // 50000 with SQLite's own message, not with the number SQL Server would give.
                    var err = e as SqlError ?? (exists.Success ? new SqlError(2714, 16, "There is already an object named '" + exists.Groups[1].Value + "' in the database.")
                        : new SqlError(50000, 16, Regex.Replace(e.Message, @"^SQLite error\s+|\s+", m => m.Index == 0 ? "" : " ").Trim()));
                    Log("error " + err.Number + ": " + err.Message);
                    Error(err);
                    Done(token, 0x03, 0, 0);
                    ok = false;
                }
            }
            if (lastDoneStatus < 0)
            {
                Done(token, 0, 0, 0);
            }
            if (!inProc)
            {
                byte[] all = outBuf.GetBuffer();
                all[lastDoneStatus] &= 0xFE;
            }
            return ok;
        }

        private void Run(string statement, List<KeyValuePair<string, object>> pars, byte token)
        {
            Match create = Regex.Match(statement, @"^create\s+database\s+\[?(\w+)\]?$", RegexOptions.IgnoreCase);
            if (create.Success)
            {
                string name = create.Groups[1].Value;
                if (Program.DbPath(name) != null)
                {
                    throw new SqlError(1801, 16, "Database '" + name + "' already exists. Choose a different database name.");
                }
                File.Create(Path.Combine(Program.DataDir, name + ".db")).Dispose();
                Done(token, 1, 0, 0);
                return;
            }
            // SET options are acknowledged and dropped, so they have no effect on later
            // statements, unlike in SQL Server.
            if (Regex.IsMatch(statement, @"^set\s", RegexOptions.IgnoreCase))
            {
                Done(token, 1, 0, 0);
                return;
            }
            using (var cmd = new SqliteCommand(Rewrite(statement), db))
            {
                foreach (var par in pars)
                {
                    cmd.Parameters.Add(new SqliteParameter(par.Key, ToSqlite(par.Value)));
                }
                using (SqliteDataReader reader = cmd.ExecuteReader())
                {
                    if (reader.FieldCount > 0)
                    {
                        WriteResult(reader, token);
                    }
                    else if (Regex.IsMatch(statement, @"^(insert|update|delete)\s", RegexOptions.IgnoreCase))
                    {
                        Done(token, 0x11, 0xC3, reader.RecordsAffected);
                    }
                    else
                    {
                        Done(token, 1, 0, 0);
                    }
                }
            }
        }

        private static string Shorten(object v)
        {
            string s = v == null ? "NULL" : Convert.ToString(ToSqlite(v), inv);
            return s.Length > 100 ? s.Substring(0, 100) + "..." : s;
        }

        private static object ToSqlite(object v)
        {
            if (v == null)
            {
                return DBNull.Value;
            }
            if (v is DateTime)
            {
                return ((DateTime)v).ToString("yyyy-MM-dd HH:mm:ss", inv);
            }
            if (v is bool)
            {
                return (bool)v ? 1L : 0L;
            }
            return v is decimal || v is float ? Convert.ToDouble(v) : v;
        }

        // Splits on semicolons outside quotes and brackets, and drops the N of N'...' literals.
        private static IEnumerable<string> Split(string sql)
        {
            var sb = new StringBuilder();
            var parts = new List<string>();
            char quote = '\0';
            for (int i = 0; i < sql.Length; i++)
            {
                char c = sql[i];
                if (quote != '\0')
                {
                    if (c == quote)
                    {
                        quote = '\0';
                    }
                }
                else if (c == '\'' || c == '"')
                {
                    quote = c;
                }
                else if (c == '[')
                {
                    quote = ']';
                }
                else if (c == ';')
                {
                    parts.Add(sb.ToString());
                    sb.Clear();
                    continue;
                }
                else if ((c == 'N' || c == 'n') && i + 1 < sql.Length && sql[i + 1] == '\'' && (i == 0 || !char.IsLetterOrDigit(sql[i - 1]) && sql[i - 1] != '_'))
                {
                    continue;
                }
                sb.Append(c);
            }
            parts.Add(sb.ToString());
            return parts.Where(x => x.Trim().Length > 0);
        }

        // "select [distinct] top n ..." becomes "... LIMIT n"; "(max)" sizes are dropped.
        private static string Rewrite(string s)
        {
            s = Regex.Replace(s, @"\(\s*max\s*\)", "", RegexOptions.IgnoreCase);
            Match top = Regex.Match(s, @"^(select\s+(?:distinct\s+)?)top\s*\(?\s*(\d+)\s*\)?\s", RegexOptions.IgnoreCase);
            if (top.Success)
            {
                s = top.Groups[1].Value + s.Substring(top.Length) + " LIMIT " + top.Groups[2].Value;
            }
            return s;
        }
    }
}
