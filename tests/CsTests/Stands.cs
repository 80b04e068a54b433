/*
 * Helpers shared by the test classes. They start the server programs under stubs/ under Mono and
 * wait until their ports accept connections, build Access databases through Jet and SQL Server
 * databases through SqlClient, copy a part's built program into a fresh folder, and run it until a
 * window with a given title appears. Started servers are kept in static fields, so later calls
 * reuse them, and each is killed when the test AppDomain unloads.
 */
using System;
using System.Data.SqlClient;
using System.Diagnostics;
using System.IO;
using System.Net.Sockets;
using System.Threading;
using System.Windows.Forms;
using Stubs.Jet;

namespace CsTests
{
    /// <summary>
    /// Test helpers: start the stand-in servers of stubs/ on the ports that CsTests.dll.config names,
    /// make Access databases, and run a part's program as its user does.
    /// </summary>
    static class Stands
    {
        /// <summary>
        /// SqlPort is also built into the connection strings of MakeSqlDb and of the callers'
        /// program arguments.
        /// </summary>
        public const int PortalPort = 18089, SqlPort = 11433;
        /// <summary>
        /// Four levels up from the startup folder, e.g. tests/CsTests/bin/Debug up to the folder
        /// that holds stubs/ and the parts' folders.
        /// </summary>
        public static readonly string Root = Path.GetFullPath(Path.Combine(Application.StartupPath, "..", "..", "..", ".."));
        static Process portal, sqlServer;

        public static void StartPortal()
        {
            // A second call returns at once, leaving the first server and its accounts file in
            // place.
            if (portal != null)
                return;
            string accounts = Path.Combine(Application.StartupPath, "accounts.txt");
            // The accounts file is written before the portal starts, and its path is passed after
            // the port as the program's arguments.
            File.WriteAllText(accounts, "MUMA12345B,tanuser,tanpwd\n");
            portal = Start("Portal", PortalPort, PortalPort + " " + accounts);
        }

        public static void StartSqlServer()
        {
            if (sqlServer != null)
                return;
            string data = Path.Combine(Application.StartupPath, "sqldata");
            // The data folder is wiped and recreated so the server starts with no databases left
            // from an earlier run.
            if (Directory.Exists(data))
                Directory.Delete(data, true);
            Directory.CreateDirectory(data);
            sqlServer = Start("SqlServer", SqlPort, SqlPort + " " + data + " sa Sql#Pwd1");
        }

        static Process Start(string name, int port, string args)
        {
            // The server's Debug build at Root/stubs/<name>/bin/Debug/<name>.exe, run through mono
            // with the arguments after the exe path.
            string exe = Path.Combine(Root, "stubs", name, "bin", "Debug", name + ".exe");
            var p = Process.Start(new ProcessStartInfo("mono", exe + " " + args) { UseShellExecute = false, RedirectStandardOutput = true });
            // Output is redirected and read asynchronously with no handler, which keeps draining
            // the pipe so the server cannot stall on a full buffer.
            p.BeginOutputReadLine();
            // Killing on DomainUnload keeps the servers from outliving the test run.
            AppDomain.CurrentDomain.DomainUnload += (s, e) => { if (!p.HasExited) p.Kill(); };
            // Polls up to 100 times, 200 ms apart, about 20 seconds, until a TCP connection
            // succeeds; the probe connection is closed at once and the process returned.
            for (int i = 0; i < 100; i++)
            {
                try
                {
                    using (new TcpClient("127.0.0.1", port))
                        return p;
                }
                catch (SocketException)
                {
                    Thread.Sleep(200);
                }
            }
            // Reached only when no connection succeeded; the process keeps running until the
            // unload handler kills it.
            throw new Exception(name + " did not start");
        }

        /// <summary>Makes an empty Access database and runs the statements in it.</summary>
        public static void MakeAccessDb(string file, params string[] statements)
        {
            // A zero-byte file replaces anything already at that path; the Jet connection then
            // opens it and runs the statements in order, and with none the file stays empty.
            File.WriteAllBytes(file, new byte[0]);
            var con = new JetConnection("data source=" + file);
            con.Open();
            foreach (string statement in statements)
                new JetCommand(statement, con).ExecuteNonQuery();
            con.Close();
        }

        /// <summary>Makes a database on the SQL Server stand-in and runs the statements in it.</summary>
        public static void MakeSqlDb(string name, params string[] statements)
        {
            StartSqlServer();
            // The catalog is appended: master for create database, then the new database for the
            // statements.
            string login = "user id=sa;Password=Sql#Pwd1;data source=127.0.0.1," + SqlPort + ";initial catalog=";
            using (var master = new SqlConnection(login + "master"))
            {
                master.Open();
                // The name goes straight into the SQL and nothing is dropped first, so each name
                // can be created once per server run.
                new SqlCommand("create database " + name, master).ExecuteNonQuery();
            }
            using (var con = new SqlConnection(login + name))
            {
                con.Open();
                foreach (string statement in statements)
                    new SqlCommand(statement, con).ExecuteNonQuery();
            }
        }

        /// <summary>A fresh folder holding a copy of the part's built program.</summary>
        public static string CopyProgram(string part, string name)
        {
            // The folder is deleted and rebuilt, so files from an earlier run, such as exported
            // workbooks, do not carry over.
            string dir = Path.Combine(Application.StartupPath, "run", name);
            if (Directory.Exists(dir))
                Directory.Delete(dir, true);
            Directory.CreateDirectory(dir);
            // Only the top-level files of <part>/src/bin/Debug are copied, not subfolders.
            foreach (string file in Directory.GetFiles(Path.Combine(Root, part, "src", "bin", "Debug")))
                File.Copy(file, Path.Combine(dir, Path.GetFileName(file)));
            return dir;
        }

        /// <summary>
        /// Starts the program under Mono, waits until it shows a message box titled caption, then
        /// ends it; false when no such box shows within a minute.
        /// </summary>
        public static bool RunUntilMessage(string exe, string args, string caption)
        {
            // The exe path is quoted here, but args go on as given, so callers quote their own.
            var p = Process.Start(new ProcessStartInfo("mono", "\"" + exe + "\" " + args) { UseShellExecute = false });
            try
            {
                // Up to 300 tries, 200 ms apart, about a minute; stops early and returns false if
                // the program exits by itself.
                for (int i = 0; i < 300 && !p.HasExited; i++)
                {
                    // xdotool matches window titles as a regular expression; the ^ and $ anchors
                    // require the whole title to equal the caption. Any output, that is, at least
                    // one window id, counts as found.
                    var search = Process.Start(new ProcessStartInfo("xdotool", "search --name \"^" + caption + "$\"") { UseShellExecute = false, RedirectStandardOutput = true });
                    string found = search.StandardOutput.ReadToEnd();
                    search.WaitForExit();
                    if (found.Trim() != "")
                        return true;
                    Thread.Sleep(200);
                }
                return false;
            }
            finally
            {
                // The program is killed whether or not the box appeared, and is waited for before
                // the caller goes on to read its output files.
                if (!p.HasExited)
                    p.Kill();
                p.WaitForExit();
            }
        }
    }
}
