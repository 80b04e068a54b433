/*
 * Runs the PAN validator program end to end. Each test fills the PanList table of the database in
 * the test folder and invokes the program's private static Main through reflection with a flag
 * argument. It then reads back the Status each PAN was given. The portal server is started first.
 */
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using Stubs.Jet;
using Xunit;

namespace CsTests
{
    public class PanValidatorTests
    {
        /// <summary>
        /// The file has a .dll name but Run opens it as a Jet database in the test's startup
        /// folder.
        /// </summary>
        static readonly string Db = Path.Combine(Application.StartupPath, "Interop.VPStatus.dll");

        /// <summary>Runs 005's Main with the flag over a PanList of the given PANs; their Status after.</summary>
        static string[] Run(string flag, params string[] pans)
        {
            var con = new JetConnection("data source=" + Db);
            con.Open();
            // Emptying PanList first keeps rows from an earlier test out of the statuses read
            // back.
            new JetCommand("delete from PanList", con).ExecuteNonQuery();
            foreach (string pan in pans)
            {
                var insert = new JetCommand("insert into PanList(PAN) values(?)", con);
                insert.Parameters.AddWithValue("@PAN", pan);
                insert.ExecuteNonQuery();
            }
            // The connection is closed before Main runs, so the program opens the database file on
            // its own; it is reopened afterwards to read the results.
            con.Close();
            // Main is looked up as a non-public static method and given a one-element string array
            // holding the flag, the same shape as a command line.
            typeof(vbPANValidatorWeb.frmWebBrowser).Assembly.GetType("vbPANValidatorWeb.Program")
                .GetMethod("Main", BindingFlags.Static | BindingFlags.NonPublic).Invoke(null, new object[] { new[] { flag } });
            con.Open();
            var status = new string[pans.Length];
            for (int i = 0; i < pans.Length; i++)
            {
                // One select per PAN in the order given, so status[i] lines up with pans[i].
                var select = new JetCommand<JetDataReader>("select Status from PanList where PAN = ?", con);
                select.Parameters.AddWithValue("@PAN", pans[i]);
                var reader = select.ExecuteReader();
                reader.Read();
                status[i] = reader[0].ToString();
                reader.Close();
            }
            con.Close();
            return status;
        }

        [Fact]
        public void EachPanGetsThePortalsVerdict()
        {
            Stands.StartPortal();
            Assert.Equal(new[] { "Valid", "Invalid", "Invalid" }, Run("N", "AAAPA1234A", "AAACA1234A", "AAAPA12345"));
        }

        [Fact]
        public void FlagYWithTheInternetCheckFailingMarksEveryPanInvalid()
        {
            Stands.StartPortal();
            Assert.Equal(new[] { "Invalid" }, Run("Y", "AAAPA1234A"));
        }
    }
}
