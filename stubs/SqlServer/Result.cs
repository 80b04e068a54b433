// Stand-in for SQL Server (not the real thing): turns a SQLite result into COLMETADATA and ROW
// tokens, each column typed from its declared type or else its first non-null value.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;
using Mono.Data.Sqlite;

namespace SqlServerStandIn
{
    internal partial class Session
    {
        private void WriteResult(SqliteDataReader reader, byte token)
        {
            int n = reader.FieldCount;
            var rows = new List<object[]>();
            while (reader.Read())
            {
                var row = new object[n];
                for (int i = 0; i < n; i++)
                {
                    try
                    {
                        row[i] = reader.IsDBNull(i) ? null : reader.GetValue(i);
                    }
                    catch (FormatException)
                    {
                        row[i] = reader.GetString(i);
                    }
                }
                rows.Add(row);
            }
            var kinds = new char[n];
            var longText = new bool[n];
            w.Write((byte)0x81);
            w.Write((ushort)n);
            for (int i = 0; i < n; i++)
            {
                // Every column is sent as bigint, float, datetime, bit or nvarchar and marked
                // nullable, chosen from SQLite's declared type and the fetched data. SQL Server
                // reports the column's real type and flags.
                kinds[i] = ChooseKind(reader.GetDataTypeName(i), rows, i);
                w.Write(0);
                w.Write((ushort)1);
                switch (kinds[i])
                {
                    case 'I': w.Write(new byte[] { 0x26, 8 }); break;
                    case 'F': w.Write(new byte[] { 0x6D, 8 }); break;
                    case 'D': w.Write(new byte[] { 0x6F, 8 }); break;
                    case 'B': w.Write(new byte[] { 0x68, 1 }); break;
                    default:
                        // A text column becomes nvarchar(max) here only when some fetched value
                        // exceeds 4000 characters, and nvarchar(4000) otherwise. In SQL Server the
                        // column's definition decides this.
                        longText[i] = rows.Exists(r => r[i] != null && ((string)r[i]).Length > 4000);
                        w.Write((byte)0xE7);
                        w.Write((ushort)(longText[i] ? 0xFFFF : 8000));
                        w.Write(collation);
                        break;
                }
                BVarChar(reader.GetName(i) ?? "");
            }
            foreach (object[] row in rows)
            {
                w.Write((byte)0xD1);
                for (int i = 0; i < n; i++)
                {
                    WriteValue(kinds[i], longText[i], row[i]);
                }
            }
            Done(token, 0x11, 0xC1, rows.Count);
        }

        // I integer, F float, D datetime, B bit, S text; the values are converted in place.
        private static char ChooseKind(string declared, List<object[]> rows, int col)
        {
            string d = (declared ?? "").ToUpperInvariant();
            string order;
            if (d.Contains("INT"))
            {
                order = "IFS";
            }
            else if (d.Contains("CHAR") || d.Contains("TEXT") || d.Contains("CLOB"))
            {
                order = "S";
            }
            else if (d.Contains("DATE") || d.Contains("TIME"))
            {
                order = "DS";
            }
            else if (d.Contains("BIT") || d.Contains("BOOL"))
            {
                order = "BIS";
            }
            else if (d.Length > 0)
            {
                order = "FS";
            }
            else
            {
                object first = rows.ConvertAll(r => r[col]).Find(v => v != null);
                order = first is long || first is int ? "IFS" : first is double || first is decimal ? "FS" : "S";
            }
            foreach (char kind in order)
            {
                var converted = new object[rows.Count];
                int i = 0;
                for (; i < rows.Count; i++)
                {
                    if (rows[i][col] != null && (converted[i] = Coerce(kind, rows[i][col])) == null)
                    {
                        break;
                    }
                }
                if (i == rows.Count)
                {
                    for (i = 0; i < rows.Count; i++)
                    {
                        rows[i][col] = converted[i];
                    }
                    return kind;
                }
            }
            return 'S';
        }

        // The value as the kind wants it, or null when it does not fit.
        private static object Coerce(char kind, object v)
        {
            string s = v as string;
            bool number = v is long || v is int || v is short || v is double || v is decimal || v is float;
            switch (kind)
            {
                case 'I':
                    long l;
                    if (number && Convert.ToDecimal(v) == Math.Round(Convert.ToDecimal(v)))
                    {
                        return Convert.ToInt64(v);
                    }
                    return s != null && long.TryParse(s.Trim(), NumberStyles.Integer, inv, out l) ? (object)l : null;
                case 'F':
                    double f;
                    if (number)
                    {
                        return Convert.ToDouble(v);
                    }
                    return s != null && double.TryParse(s.Trim(), NumberStyles.Float, inv, out f) ? (object)f : null;
                case 'D':
                    DateTime t;
                    if (v is DateTime)
                    {
                        return v;
                    }
                    return s != null && DateTime.TryParse(s, inv, DateTimeStyles.None, out t) ? (object)t : null;
                case 'B':
                    return v is bool ? v : v is long && ((long)v == 0 || (long)v == 1) ? (object)((long)v == 1) : null;
                default:
                    if (v is DateTime)
                    {
                        return ((DateTime)v).ToString("yyyy-MM-dd HH:mm:ss", inv);
                    }
                    return Convert.ToString(v, inv);
            }
        }

        private void WriteValue(char kind, bool longText, object v)
        {
            if (kind != 'S')
            {
                if (v == null)
                {
                    w.Write((byte)0);
                }
                else if (kind == 'I')
                {
                    w.Write((byte)8);
                    w.Write((long)v);
                }
                else if (kind == 'F')
                {
                    w.Write((byte)8);
                    w.Write((double)v);
                }
                else if (kind == 'B')
                {
                    w.Write((byte)1);
                    w.Write((bool)v ? (byte)1 : (byte)0);
                }
                else
                {
                    var t = (DateTime)v;
                    w.Write((byte)8);
                    w.Write((t.Date - baseDate).Days);
                    w.Write((uint)Math.Round(t.TimeOfDay.Ticks / 10000 * 0.3));
                }
                return;
            }
            byte[] bytes = v == null ? null : Encoding.Unicode.GetBytes((string)v);
            if (!longText)
            {
                w.Write((ushort)(bytes == null ? 0xFFFF : bytes.Length));
            }
            else if (bytes == null)
            {
                w.Write(ulong.MaxValue);
            }
            else
            {
                w.Write((ulong)bytes.Length);
                if (bytes.Length > 0)
                {
                    w.Write(bytes.Length);
                }
            }
            if (bytes != null)
            {
                w.Write(bytes);
                if (longText)
                {
                    w.Write(0);
                }
            }
        }
    }
}
