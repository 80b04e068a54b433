/*
 * Reads every PAN from the PanList table of a password-protected Jet database and checks each one
 * with frmWebBrowser.IsPanVaild, passing on the single command-line argument. Each "PAN,result"
 * pair is kept in a Hashtable under its row index, and after the reader closes, each result is
 * written back to that PAN's Status column. Errors are printed to the console, and the finally
 * block closes both connections.
 */
using System;
using System.Collections;
using System.Windows.Forms;
using System.Data.OleDb;
using Microsoft.CSharp;

namespace vbPANValidatorWeb
{
    static class Program
    {
        static OleDbConnection conRead = null;
        static OleDbConnection conInsert = null;
        static string isCheckInternetConnection =null;
        [STAThread]
        static void Main(string[] args)
        {
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            try
            {
                // Exactly one argument is required; otherwise Main returns without touching the
                // database.
                if (args.Length != 1)
                    return;
                isCheckInternetConnection = args[0];
                Hashtable hs = new Hashtable();
                frmWebBrowser frm = new frmWebBrowser();
                string sConnect = "Provider=Microsoft.Jet.OLEDB.4.0;data source=" + Application.StartupPath + "\\Interop.VPStatus.dll; Jet Oledb:Database Password=YOUR_DB_PASSWORD";
                conRead = new OleDbConnection(sConnect);
                conInsert = new OleDbConnection(sConnect);
                conRead.Open();
                OleDbCommand oCommand = new OleDbCommand("select * from PanList", conRead);
                OleDbDataReader oReader = oCommand.ExecuteReader();
                if (oReader.HasRows)
                {
                    // Keys run 0, 1, 2, … in read order, so the later loop over 0..Count-1 finds
                    // every entry.
                    int i = 0;
                    while (oReader.Read())
                    {
                        hs.Add(i, oReader["PAN"].ToString() + "," + frm.IsPanVaild(oReader["PAN"].ToString(),  isCheckInternetConnection));
                        i = i + 1;
                    }
                    // OleDb allows no other command on a connection while a data reader is open on
                    // it, so the updates must wait until the reader closes.
                    oReader.Close();
                    oCommand.Dispose();
                    string updateQuery;
                    OleDbCommand oUpdateCommand;
                    string[] sTemp;
                    for (int j = 0; j <= hs.Count - 1; j++)
                    {
                        // Splitting on ',' gives PAN in sTemp[0] and the result in sTemp[1], as
                        // long as neither value contains a comma.
                        sTemp = Convert.ToString(hs[j]).Split(',');
                        // OleDb binds '?' markers by position, so parameters must be added as
                        // Status, then PAN.
                        updateQuery = "Update PANList set Status = ? where PAN = ?";
                        oUpdateCommand = new OleDbCommand(updateQuery, conRead);
                        oUpdateCommand.Parameters.AddWithValue("@Status", sTemp[1]);
                        oUpdateCommand.Parameters.AddWithValue("@PAN", sTemp[0]);
                        oUpdateCommand.ExecuteNonQuery();
                        oUpdateCommand.Dispose();
                    }
                }
                conRead.Close();
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex);
            }
            finally
            {
                // With any other argument count, or when the form could not be made, Main left the
                // try before the connections were created.
                if (args.Length == 1)
                {
                    conRead?.Close();
                    conInsert?.Close();
                }
            }
        }
    }
}
