// Stand-in for SQL Server (not the real thing): one client connection, reading TDS requests
// (prelogin, login, SQL batch, sp_executesql RPC, attention) and answering with TDS tokens.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Net.Sockets;
using System.Text;
using Mono.Data.Sqlite;

namespace SqlServerStandIn
{
    internal class SqlError : Exception
    {
        public readonly int Number;
        public readonly byte Class;

        public SqlError(int number, byte cls, string message) : base(message)
        {
            Number = number;
            Class = cls;
        }
    }

    internal partial class Session
    {
        private static readonly byte[] collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };
        private static readonly DateTime baseDate = new DateTime(1900, 1, 1);
        private static readonly CultureInfo inv = CultureInfo.InvariantCulture;
        private readonly TcpClient client;
        private readonly NetworkStream net;
        private readonly int id;
        private readonly MemoryStream outBuf = new MemoryStream();
        private readonly BinaryWriter w;
        private int packetSize = 4096;
        private long lastDoneStatus = -1;
        private string dbName = "master";
        private SqliteConnection db;

        public Session(TcpClient client, int id)
        {
            this.client = client;
            this.id = id;
            net = client.GetStream();
            w = new BinaryWriter(outBuf, Encoding.Unicode);
        }

        public void Run()
        {
            try
            {
                byte type;
                byte[] msg;
                while ((msg = ReadMessage(out type)) != null)
                {
                    if (type == 0x12)
                    {
                        PreLogin();
                    }
                    else if (type == 0x10)
                    {
                        if (!Login(msg))
                        {
                            break;
                        }
                    }
                    else if (type == 0x01 && db != null)
                    {
                        string sql = Encoding.Unicode.GetString(msg, Headers(msg), msg.Length - Headers(msg));
                        Log("batch: " + sql);
                        Execute(sql, new List<KeyValuePair<string, object>>(), false);
                    }
                    else if (type == 0x03 && db != null)
                    {
                        Rpc(msg);
                    }
                    else if (type == 0x06)
                    {
                        // Attention is answered with a DONE carrying the attention bit. Each
                        // request has finished before the next is read, so nothing is cancelled,
                        // unlike SQL Server, which stops the running request.
                        Done(0xFD, 0x20, 0, 0);
                    }
                    else
                    {
                        // Other request types, such as transaction manager or bulk load requests,
                        // are refused here, whereas SQL Server handles them.
                        Error(new SqlError(50000, 16, "Request type " + type + " is not supported here."));
                        Done(0xFD, 0x02, 0, 0);
                    }
                    Send();
                }
            }
            catch (Exception e)
            {
                if (!(e is IOException || e is SocketException || e is ObjectDisposedException))
                {
                    Log("error: " + e);
                }
            }
            finally
            {
                if (db != null)
                {
                    db.Dispose();
                }
                client.Close();
            }
        }

        private void Log(string text)
        {
            Program.Log("[" + id + "] [" + dbName + "] " + text);
        }

        private byte[] ReadMessage(out byte type)
        {
            var body = new MemoryStream();
            type = 0;
            while (true)
            {
                byte[] head = ReadExact(8);
                if (head == null)
                {
                    return null;
                }
                type = head[0];
                byte[] part = ReadExact((head[2] << 8 | head[3]) - 8);
                if (part == null)
                {
                    return null;
                }
                body.Write(part, 0, part.Length);
                if ((head[1] & 0x01) != 0)
                {
                    return body.ToArray();
                }
            }
        }

        private byte[] ReadExact(int count)
        {
            var buf = new byte[count];
            for (int got = 0, n; got < count; got += n)
            {
                if ((n = net.Read(buf, got, count - got)) <= 0)
                {
                    return null;
                }
            }
            return buf;
        }

        // Writes the tokens gathered in outBuf as one tabular-result message.
        private void Send()
        {
            byte[] data = outBuf.ToArray();
            outBuf.SetLength(0);
            lastDoneStatus = -1;
            int chunk = packetSize - 8;
            byte packetId = 1;
            for (int pos = 0; pos == 0 || pos < data.Length; pos += chunk)
            {
                int len = Math.Min(chunk, data.Length - pos);
                bool last = pos + len >= data.Length;
                var packet = new byte[len + 8];
                packet[0] = 0x04;
                packet[1] = (byte)(last ? 0x01 : 0x00);
                packet[2] = (byte)((len + 8) >> 8);
                packet[3] = (byte)(len + 8);
                // Every session reports SPID 51 in its packet headers, where SQL Server gives each
                // connection its own.
                packet[5] = 51;
                packet[6] = packetId++;
                Buffer.BlockCopy(data, pos, packet, 8, len);
                net.Write(packet, 0, packet.Length);
                if (last)
                {
                    break;
                }
            }
        }

        private void PreLogin()
        {
            // VERSION 12.0.2000, ENCRYPTION 2 (not supported, so no TLS), INSTOPT 0, MARS 0.
            w.Write(new byte[] { 0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, 0xFF, 12, 0, 7, 0xD0, 0, 0, 2, 0, 0 });
        }

        private bool Login(byte[] m)
        {
            Func<int, string> field = at => Encoding.Unicode.GetString(m, BitConverter.ToUInt16(m, at), BitConverter.ToUInt16(m, at + 2) * 2);
            packetSize = Math.Max(512, Math.Min(32767, BitConverter.ToInt32(m, 8)));
            string user = field(40);
            var pwd = new byte[BitConverter.ToUInt16(m, 46) * 2];
            for (int i = 0; i < pwd.Length; i++)
            {
                int b = m[BitConverter.ToUInt16(m, 44) + i] ^ 0xA5;
                pwd[i] = (byte)((b << 4 | b >> 4) & 0xFF);
            }
            string catalog = field(68);
            if (catalog.Length == 0)
            {
                catalog = "master";
            }
            Log("login user=" + user + " database=" + catalog);
            string path = Program.DbPath(catalog);
            SqlError fail = null;
            // Only the single user and password from the command line are accepted, unlike SQL
            // Server's many logins. The user name ignores case, while the password must match
            // exactly.
            if (!string.Equals(user, Program.User, StringComparison.OrdinalIgnoreCase) || Encoding.Unicode.GetString(pwd) != Program.Password)
            {
                fail = new SqlError(18456, 14, "Login failed for user '" + user + "'.");
            }
            else if (path == null)
            {
                fail = new SqlError(4060, 11, "Cannot open database \"" + catalog + "\" requested by the login. The login failed.");
            }
            if (fail != null)
            {
                Log("login failed: " + fail.Message);
                Error(fail);
                Done(0xFD, 0x02, 0, 0);
                Send();
                return false;
            }
            db = new SqliteConnection("Data Source=" + path);
            db.Open();
            dbName = catalog;
            EnvChange(1, catalog, "master");
            w.Write((byte)0xE3);
            w.Write((ushort)8);
            w.Write(new byte[] { 7, 5 });
            w.Write(collation);
            w.Write((byte)0);
            EnvChange(2, "us_english", "");
            EnvChange(4, packetSize.ToString(inv), "4096");
            const string name = "SQL stand-in";
            w.Write((byte)0xAD);
            w.Write((ushort)(1 + 4 + 1 + name.Length * 2 + 4));
            w.Write((byte)1);
            w.Write(new[] { m[7], m[6], m[5], m[4] });
            BVarChar(name);
            w.Write(new byte[] { 12, 0, 7, 0xD0 });
            Done(0xFD, 0, 0, 0);
            return true;
        }

        // Offset past ALL_HEADERS (TDS 7.2 and later).
        private static int Headers(byte[] m)
        {
            return m.Length >= 4 ? BitConverter.ToInt32(m, 0) : 0;
        }

        private void BVarChar(string s)
        {
            w.Write((byte)s.Length);
            w.Write(Encoding.Unicode.GetBytes(s));
        }

        private void EnvChange(byte type, string newValue, string oldValue)
        {
            w.Write((byte)0xE3);
            w.Write((ushort)(3 + (newValue.Length + oldValue.Length) * 2));
            w.Write(type);
            BVarChar(newValue);
            BVarChar(oldValue);
        }

        private void Error(SqlError e)
        {
            string msg = e.Message;
            const string server = "127.0.0.1";
            w.Write((byte)0xAA);
            w.Write((ushort)(4 + 1 + 1 + 2 + msg.Length * 2 + 1 + server.Length * 2 + 1 + 4));
            w.Write(e.Number);
            w.Write((byte)1);
            w.Write(e.Class);
            w.Write((ushort)msg.Length);
            w.Write(Encoding.Unicode.GetBytes(msg));
            BVarChar(server);
            BVarChar("");
            // The line number is always 1 and the procedure name empty, where SQL Server reports
            // the line of the failing statement.
            w.Write(1);
        }

        // DONE (FD), DONEPROC (FE) or DONEINPROC (FF); 0x01 in status means more results follow.
        private void Done(byte token, ushort status, ushort curCmd, long count)
        {
            w.Write(token);
            lastDoneStatus = outBuf.Position;
            w.Write(status);
            w.Write(curCmd);
            w.Write(count);
        }
    }
}
