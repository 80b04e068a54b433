// Stand-in for SQL Server (not the real thing): a small TDS 7.x server on 127.0.0.1 that logs
// in with SQL authentication and runs each statement on one SQLite file per database.
// Usage: SqlServer.exe <port> <data dir> <user> <password>
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using Mono.Data.Sqlite;

namespace SqlServerStandIn
{
    internal static class Program
    {
        public static string DataDir;
        public static string User;
        public static string Password;
        private static readonly object logLock = new object();

        private static void Main(string[] args)
        {
            int port = int.Parse(args[0]);
            DataDir = Path.GetFullPath(args[1]);
            User = args[2];
            Password = args[3];
            Directory.CreateDirectory(DataDir);
            if (DbPath("master") == null)
            {
                File.Create(Path.Combine(DataDir, "master.db")).Dispose();
            }
            SqliteFunction.RegisterFunction(typeof(LenFunction));
            SqliteFunction.RegisterFunction(typeof(GetDateFunction));
            var listener = new TcpListener(IPAddress.Loopback, port);
            listener.Start();
            Log("listening on 127.0.0.1:" + port + ", data in " + DataDir);
            int id = 0;
            while (true)
            {
                TcpClient client = listener.AcceptTcpClient();
                var session = new Session(client, ++id);
                new Thread(session.Run) { IsBackground = true }.Start();
            }
        }

        public static void Log(string line)
        {
            lock (logLock)
            {
                Console.WriteLine(line.Replace("\r", " ").Replace("\n", " "));
                Console.Out.Flush();
            }
        }

        // The file of a database, its name matched without regard to case; null when there is none.
        public static string DbPath(string name)
        {
            if (name.Length == 0 || name.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 || name.StartsWith("."))
            {
                return null;
            }
            return Directory.GetFiles(DataDir, "*.db").FirstOrDefault(f =>
                string.Equals(Path.GetFileNameWithoutExtension(f), name, StringComparison.OrdinalIgnoreCase));
        }
    }

    // T-SQL len(): length without trailing blanks.
    [SqliteFunction(Name = "len", Arguments = 1, FuncType = FunctionType.Scalar)]
    internal class LenFunction : SqliteFunction
    {
        public override object Invoke(object[] args)
        {
            if (args[0] == null || args[0] is DBNull)
            {
                return DBNull.Value;
            }
            return (long)Convert.ToString(args[0], System.Globalization.CultureInfo.InvariantCulture).TrimEnd(' ').Length;
        }
    }

    [SqliteFunction(Name = "getdate", Arguments = 0, FuncType = FunctionType.Scalar)]
    internal class GetDateFunction : SqliteFunction
    {
        public override object Invoke(object[] args)
        {
            return DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss");
        }
    }
}
