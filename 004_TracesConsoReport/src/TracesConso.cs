/*
 * Reads database connection details from a '~'-separated command-line argument and lists the
 * quarter and form number of each return in the database. For each of these it writes one
 * challan's deposit details and up to three deductee rows into a fresh copy of an Excel template.
 * Form1_Load drives it all at load time: OpenConn sets a connection, then each listed row flows
 * through ChallanTrace, proCmbChallanSrno, ChallanDetailsfind and ExportToExcel, each building the
 * query for the next step. The fields strDBType, strExportedFileName, ArrOpenConn, the static
 * AppName and the connections are set in Form1_Load and read by every later step, so they must be
 * filled before the first query.
 */
using System;
using System.Data;
using System.Diagnostics;
using System.IO;

using Excel = Microsoft.Office.Interop.Excel;
using System.Data.SqlClient;
using System.Data.OleDb;
using System.Windows.Forms;

namespace TracesConsoReport
{
    public partial class TracesConso : Form
    {       
        /// <summary>
        /// Application name from field [8] of the argument; the value "saltds" switches the Access
        /// queries to the challan, Deduction and Employee table layout.
        /// </summary>
        public static string AppName = "";
        /// <summary>
        /// The argument split on '~'; ChallanTrace reads field [0] from it to choose the query
        /// dialect.
        /// </summary>
        public string[] ArrOpenConn;
        /// <summary>
        /// OpenConn creates only one of ConAccess and conSQL, according to the database type;
        /// DsConn picks which one to use.
        /// </summary>
        public OleDbConnection ConAccess;
        public SqlConnection conSQL;
        /// <summary>
        /// Raw command-line argument, split again in Form1_Load to feed OpenConn.
        /// </summary>
        string strOpConn = "";
        /// <summary>
        /// Database type from field [0]; DsConn and the query builders compare it in upper case
        /// against "SQL" and "ACCESS".
        /// </summary>
        string strDBType = "";
        string strFinYear = "";
        string strTan = "";
        /// <summary>
        /// Name of the copied workbook in the startup folder; set in Form1_Load before any
        /// ExportToExcel call opens it.
        /// </summary>
        string strExportedFileName = "";
        /// <summary>
        /// "Y" when the database name contains "TCSD", else "N"; only the exported file name
        /// depends on it.
        /// </summary>
        string strTcsDb = "";
        public TracesConso()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Doubles every single quote so a value can sit inside a quoted SQL literal, and turns
        /// null into an empty string. Example: ab'c becomes ab''c.
        /// </summary>
        private static string EscapeSql(string value)
        {
            return value == null ? "" : value.Replace("'", "''");
        }

        /// <summary>
        /// Runs the whole export at load time, then closes the form. Every error is caught here and
        /// shown to the user before the form closes.
        /// </summary>
        private void Form1_Load(object sender, EventArgs e)
        {
          
            // The wait form is shown only when an argument is present, and it is closed on both
            // the success and the error path.
            MessageForm frm = new MessageForm();
            try
            {
                // Without an argument there is nothing to connect to, so the user is told and the
                // form closes before any work.
                if (Environment.GetCommandLineArgs().Length > 1)
                {
                    frm.Show();
                    strOpConn = Environment.GetCommandLineArgs()[1];
                    ArrOpenConn = Environment.GetCommandLineArgs()[1].Split(new Char[] { '~' });
                }
                else
                {
                    MessageBox.Show("Please run through other utility.", "TracesConsoReport", MessageBoxButtons.OK, MessageBoxIcon.Information);
                    // Close does not stop this method, so the return is what ends the run here.
                    this.Close(); return;
                }
                // The argument is '~'-separated: [0] database type, [1] database name, [2] server,
                // [3] authentication, [4] user id, [5] password, [6] financial year, [7] TAN, [8]
                // application name. With fewer than nine fields this line throws and the catch
                // shows the error and closes the form.
                AppName = ArrOpenConn[8];
                strDBType = ArrOpenConn[0];
                strFinYear = ArrOpenConn[6];
                strTan = ArrOpenConn[7];
                // Example: a database name such as X_TCSD gives strTcsDb "Y" and an export name
                // ending in "_TCS_TracesConso.xls".
                if (ArrOpenConn[1].Contains("TCSD"))
                {
                    strTcsDb = "Y";
                }
                else
                {
                    strTcsDb = "N";
                }
                // Same split as ArrOpenConn; fields [0] to [5] are the connection settings
                // OpenConn needs.
                string[] arr = strOpConn.Split(new char[] { '~' });
                OpenConn(arr[0], arr[1], arr[2], arr[3], arr[4], arr[5]);
                string strQuery;
                // Only the first two columns, quarter and form number, are read later; the rest of
                // the select list is not used in this file.
                strQuery = @"Select Quarter,FormNo as 'Form Number',RRRNo as 'PRN / Token Number',RRRDate as 'PRN / Token Date',iif(len(RRRNo)=15,'<<Click Here>>','-') as SendRequest,'' as 'Last Requested Date','' as 'Last Requested Number' from eTdsTotals";
                // This check is case-sensitive, so only exactly "SQL" switches to the etdsFile
                // query.
                if (arr[0] == "SQL")
                {
                    strQuery = @"Select [Quarter],FormNo as 'Form Number',PRNNo as 'PRN / Token Number',RDate as 'PRN / Token Date',case when len( eTdsFile.PRNNo )=15 then '<<Click Here>>' else '-' end as SendRequest,'' as 'Last Requested Date','' as 'Last Requested Number' from etdsFile";
                }

                // The template is checked before Excel processes are touched or any file is
                // written, so a missing template stops the run with nothing changed.
                if (!File.Exists(Application.StartupPath + "\\\\" + "TemplateTracesConso.xls"))
                {
                    MessageBox.Show("TemplateTracesConso.xls file not found.", "TracesConsoReport", MessageBoxButtons.OK, MessageBoxIcon.Information);
                    this.Close(); return;
                }
                // May ask to close every running Excel process; declining lets the export go on.
                KillEXCEL();
                DataSet ds = new DataSet();

                // One row per return; each row later leads to one ExportToExcel call.
                ds = DsConn(strDBType, strQuery);
                if (strTcsDb == "Y")
                {
                    strExportedFileName = strTan + "_" + strFinYear + "_TCS_TracesConso.xls";
                }
                else
                {
                    strExportedFileName = strTan + "_" + strFinYear + "_TracesConso.xls";
                }

                // Any earlier export with this name is replaced by a fresh template copy, so every
                // row of this run writes into that one copy, and a row repeating an earlier
                // quarter and form overwrites the same cells.
                if (File.Exists(Application.StartupPath + "\\\\" + strExportedFileName))
                {
                    File.Delete(Application.StartupPath + "\\\\" + strExportedFileName);
                }
                File.Copy(Application.StartupPath + "\\\\" + "TemplateTracesConso.xls", Application.StartupPath + "\\\\" + strExportedFileName);


                // With no rows the template copy stays unchanged and the success message is still
                // shown.
                if (ds.Tables[0].Rows.Count > 0)
                {
                    for (int i = 0; i < ds.Tables[0].Rows.Count; i++)
                    {
                        // Column 0 is the quarter and column 1 the form number of the row.
                        ChallanTrace(ds.Tables[0].Rows[i][0].ToString(), ds.Tables[0].Rows[i][1].ToString());
                    }

                }

            }
            catch (Exception ex)
            {
                // Exceptions from every step above, including rethrows from the query and Excel
                // methods, end here; the return skips the success messages.
                frm.Close();
                MessageBox.Show(ex.Message, "TracesConsoReport", MessageBoxButtons.OK, MessageBoxIcon.Error);
                this.Close();
                return;
            }
            frm.Close();            
            MessageBox.Show("Records are exported sucessfully.", "TracesConsoReport", MessageBoxButtons.OK, MessageBoxIcon.Information);           
            lblMessage.Visible = true;
            // Shows the full path of the exported workbook.
            lblMessage.Text = Application.StartupPath + "\\\\" + strExportedFileName;
            DialogResult dlt;
            dlt = MessageBox.Show("Do you want to open exported excel file?", "TracesConsoReport", MessageBoxButtons.YesNo);
            if (dlt == DialogResult.Yes)
            {
                if (File.Exists(Application.StartupPath + "\\\\" + strExportedFileName))
                {
                    // Opens the file with the program the system associates with .xls files.
                    Process.Start(Application.StartupPath + "\\\\" + strExportedFileName);
                }
            }

            // This is the form passed to Application.Run, so closing it ends the application.
            this.Close();
        }
        /// <summary>
        /// Builds, but does not open, a connection; data adapters open and close it on each Fill.
        /// The type is compared case-sensitively, so any value other than "ACCESS" or "SQL" leaves
        /// both connections unset.
        /// </summary>
        public void OpenConn(string strDataBaseType, string StrDbName, string StrSvrName, string StrAuthentication, string StrSQLUserId, string StrSQLPwd)
        {
            try
            {
                if (strDataBaseType == "ACCESS")
                {
                    // The Access file is looked up by name in the startup folder, with field [5]
                    // as the database password.
                    ConAccess = new OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;data source=" + System.Windows.Forms.Application.StartupPath + @"\" + StrDbName + ";;Persist Security Info=False;Jet OLEDB:Database Password=" + StrSQLPwd + "");
                }
                if (strDataBaseType == "SQL")
                {
                    // Windows authentication adds integrated security=SSPI, and SqlClient then
                    // ignores the user id and password still in the string.
                    if (StrAuthentication == "Windows")
                    {
                        conSQL = new SqlConnection("user id=" + StrSQLUserId + ";" + "Password=" + StrSQLPwd + ";integrated security=SSPI;initial catalog=" + StrDbName + ";data source=" + StrSvrName + ";");
                    }
                    else
                    {
                        conSQL = new SqlConnection("user id=" + StrSQLUserId + ";" + "Password=" + StrSQLPwd + ";initial catalog=" + StrDbName + ";data source=" + StrSvrName + ";");
                    }
                }

            }
            catch (Exception ex)
            {
                throw;
            }
        }
        /// <summary>
        /// Runs a select and returns what it read in a new DataSet, the first result set being
        /// Tables[0]. The type is upper-cased, and anything other than SQL goes to the Access
        /// connection.
        /// </summary>
        public DataSet DsConn(string strDataBaseType, string strQuery)
        {
            try
            {
                DataSet ds = new DataSet();
                if (strDataBaseType.ToUpper() == "SQL")
                {
                    SqlDataAdapter da = new SqlDataAdapter(strQuery, conSQL);                 
                    da.Fill(ds);
                    // Disposing the adapter leaves the shared connection in place for later calls.
                    da.Dispose();
                }
                else
                {
                    OleDbDataAdapter da = new OleDbDataAdapter(strQuery, ConAccess);
                    da.Fill(ds);
                    da.Dispose();
                }
                return ds;
            }
            catch (Exception ex)
            {
                throw;
            }
        }
        
        /// <summary>
        /// Chooses the query that lists candidate challan keys for one quarter and form number,
        /// then hands it on. The last matching assignment wins: the base query is for Access,
        /// "saltds" replaces it, and any database type other than ACCESS replaces either.
        /// </summary>
        public void ChallanTrace(string strQuarter, string formNo)
        {
            try
            {
                string strQuery = "";
                // The clause (challan.Quarter = q or q = 'Y') lets a quarter of "Y" match every
                // quarter.
                strQuery = "select ChallanSrNo from (select distinct challan.Challan as ChallanSrNo,(tran.period) as challan From challan,tran,formverification where challan.period=tran.period and challan.period is not null and (challan.Quarter ='" + EscapeSql(strQuarter) + "' or '" + EscapeSql(strQuarter) + "' ='Y') and formverification.tdscode= tran.tdscd and formverification.formno='" + EscapeSql(formNo) + "' group by challan.Challan,tran.period )";

                if (AppName == "saltds")
                {
                    // This variant has no form number filter, so every form number gets the same
                    // challans.
                    strQuery = "select ChallanSrNo from (select distinct challan.ScrollNo as ChallanSrNo,(Deduction.ChallanNo) as challan From challan,Deduction  where challan.ChallanNo=Deduction.ChallanNo and challan.ChallanNo is not null and (challan.Quarter ='" + EscapeSql(strQuarter) + "' or '" + EscapeSql(strQuarter) + "' ='Y') group by challan.ScrollNo,Deduction.ChallanNo)";
                }

                // Checks the raw field [0], unlike proCmbChallanSrno, which upper-cases strDBType.
                if (ArrOpenConn[0] != "ACCESS")
                {
                    // SQL Server needs the alias "a" on the derived table.
                    strQuery = "select ChallanSrNo from (select distinct challan.ChallanNo as ChallanSrNo,(Transactions.ChallanNo) as challan From challan,Transactions,tdscode  where challan.ChallanNo=Transactions.ChallanNo and challan.ChallanNo is not null and (challan.Quarter ='" + EscapeSql(strQuarter) + "' or '" + EscapeSql(strQuarter) + "' ='Y')  and tdscode.tdscode= Transactions.tdscode and tdscode.eformno='" + EscapeSql(formNo) + "' group by challan.ChallanNo,Transactions.ChallanNo )a";

                }
                proCmbChallanSrno(strQuery, AppName, strQuarter, formNo);
            }
            catch
            {
                throw;
            }
        }
        /// <summary>
        /// Picks the challan with the most transaction rows among the listed keys, then calls
        /// ChallanDetailsfind with it. If the list query or the count query returns nothing, the
        /// key is empty, but ChallanDetailsfind still runs. The AppName parameter hides the static
        /// field; ChallanTrace fills it from that field.
        /// </summary>
        public void proCmbChallanSrno(string strSQL, string AppName = "", string strQuarter = "", string formNo = "")
        {
            string strGetMaxChallan;
            string challanno = "";
            string chnNo = "";
            DataSet ds = new DataSet();
            DataSet ds2 = new DataSet();
            int i = 0;

            ds = DsConn(strDBType, strSQL);
            if (ds.Tables[0].Rows.Count > 0)
            {
                // Builds a quoted, comma-separated IN list, skipping blank keys. Example: keys
                // "5", " ", "7" give '5','7'.
                for (i = 0; i <= ds.Tables[0].Rows.Count - 1; ++i)
                {
                    if (ds.Tables[0].Rows[i][0].ToString().Trim() != "")
                    {
                        if (challanno == "")
                        {
                            challanno = "'" + EscapeSql(ds.Tables[0].Rows[i][0].ToString()) + "'";
                        }
                        else
                        {
                            challanno = challanno + ",'" + EscapeSql(ds.Tables[0].Rows[i][0].ToString()) + "'";
                        }
                    }
                }
                // With only blank keys the IN list holds one empty key, so the lookup still runs.
                if (challanno == "")
                {
                    challanno = "''";
                }
                // Counts rows per listed challan and keeps the top one; with ties only the first
                // returned row is read.
                if (strDBType.ToUpper() == "ACCESS")
                {
                    strGetMaxChallan = "Select top 1 Challan1 from (select count(*)  as count1 ,challan as Challan1 from TRAN where challan IN  (" + challanno + ")  group by challan) order by count1  desc";
                     if (AppName == "saltds")
                        {
                            // This variant ignores the IN list and derives the keys again by
                            // quarter, ordering by the count of Deduction rows per scroll number.
                            strGetMaxChallan = "select top 1  ChallanSrNo from (select distinct challan.ScrollNo as ChallanSrNo,count(Deduction.ChallanNo) as challan From challan,Deduction  where challan.ChallanNo=Deduction.ChallanNo and challan.ChallanNo is not null and (challan.Quarter ='" + EscapeSql(strQuarter) + "' or '" + EscapeSql(strQuarter) + "' ='Y') group by challan.ScrollNo,Deduction.ChallanNo) order by challan desc";
                        }
                }

                else
                {
                    strGetMaxChallan = "Select top 1 Challan1 from (select count(*)  as count1 ,ChallanNo as Challan1 from [Transactions] where ChallanNo IN  (" + challanno + ")  group by ChallanNo) a order by count1  desc";
                }

                ds2 = DsConn(strDBType, strGetMaxChallan);
                if (ds2.Tables[0].Rows.Count > 0)
                {
                    // Only the first column of the first row is used.
                    chnNo = ds2.Tables[0].Rows[0][0].ToString();
                }
                else
                {
                    chnNo = "";
                }
            }
            else
            {
                chnNo = "";
            }

            ChallanDetailsfind(chnNo, strQuarter, formNo, AppName);
        }
        /// <summary>
        /// Fetches the deposit details and deductee rows of one challan for the quarter, keeping
        /// only challans of amount 3 or more, and passes them to ExportToExcel. The aliases
        /// BSRCode, DateofDeposit, ChallanSrNo, ChallanAmt, CDRecordNo, pan1 and tdsamt are what
        /// ExportToExcel reads, so every query variant must keep them.
        /// </summary>
        public void ChallanDetailsfind(string ChallanSerialNumber, string strQuarter = "", string formNo = "", string AppName = "")
        {
            string strQuery = "";
            DataSet dsExport = new DataSet();
            if (strDBType.ToUpper() == "ACCESS")
            {
                strQuery = "select distinct challan.Challan as ChallanSrNo,(tran.period) as challan,BSRCode,challan.chlndt as DateofDeposit,challan.amtpaid as ChallanAmt,payee.pan1,tran.tdsamt,Challan.CDSrNo as CDRecordNo ,tran.tdscd as form,FormVerification.formno as formNo  From challan,tran,payee,FormVerification  where tran.Challan ='" + EscapeSql(ChallanSerialNumber) + "' and challan.period=tran.period and tran.glcd = payee.glcd and challan.period is not null and challan.amtpaid >=3 and  (challan.Quarter ='" + EscapeSql(strQuarter) + "' or '" + EscapeSql(strQuarter) + "' ='Y')  and FormVerification.tdscode=tran.tdscd and FormVerification.formno='" + EscapeSql(formNo) + "'";

                if (AppName == "saltds")
                {
                    strQuery = "select distinct challan.ScrollNo as ChallanSrNo,(Deduction.ChallanNo) as challan,BSRCode,challan.PayDate as DateofDeposit,challan.chlnamt as ChallanAmt,Employee.pan as pan1,Deduction.tdsamt as tdsamt,Deduction.CDSrNo as CDRecordNo  From challan,Deduction,Employee  where challan.ScrollNo ='" + EscapeSql(ChallanSerialNumber) + "' and challan.ChallanNo=Deduction.ChallanNo and Deduction.Ecode = Employee.Ecode and challan.ChallanNo is not null and challan.chlnamt >=3 and  (challan.Quarter ='" + EscapeSql(strQuarter) + "' or '" + EscapeSql(strQuarter) + "' ='Y')";
                }
            }
            else
            {
                // Here ChallanSrNo is the bank challan number, while the challan key itself comes
                // back as ChallanSrNo1.
                strQuery = "select distinct challan.ChallanNo as ChallanSrNo1,(Transactions.ChallanNo) as challan,BSRCode,challan.ChallanDate as DateofDeposit,challan.TotalTaxDeposited as ChallanAmt,DeducteeMaster.pan as pan1,Transactions.totaltds as tdsamt,challan.eTdsLineNo as CDRecordNo,challan.BankChlnNo as ChallanSrNo  From challan,Transactions,DeducteeMaster  where challan.ChallanNo ='" + EscapeSql(ChallanSerialNumber) + "' and challan.ChallanNo=Transactions.ChallanNo and Transactions.Deducteecode = DeducteeMaster.Deducteecode and challan.ChallanNo is not null and challan.TotalTaxDeposited >= 3 and  (challan.Quarter ='" + EscapeSql(strQuarter) + "' or '" + EscapeSql(strQuarter) + "' ='Y')";
            }
            // An empty result still reaches ExportToExcel, which then writes no cells but still
            // saves.
            dsExport = DsConn(strDBType, strQuery);
            ExportToExcel(dsExport, strQuarter,formNo,AppName);
        }
        /// <summary>
        /// Opens the exported copy in a new Excel instance, writes one challan block into the sheet
        /// for the form number, saves, writes TracesConsoExported.xls and quits Excel. It runs once
        /// per listed row, so the file is opened and saved again each time.
        /// </summary>
        public void ExportToExcel(DataSet dsExport, string strQuarter = "", string formNo = "",string AppName = "")
        {
            // excel app
            var excelApp = new Excel.Application();

            try
            {
                // open workbook and get worksheet
                excelApp.DisplayAlerts = false;
                // Alerts are off, so the later save and close go ahead without prompts.
                Excel.Workbook workbook = excelApp.Workbooks.Open(Application.StartupPath + "\\\\" + strExportedFileName);
                int sheetno = 0;
                // Example: "27Q" selects worksheet 2; any other form number gives index 0.
                if (formNo=="26Q") { sheetno= 1;}
                else if (formNo == "27Q") { sheetno = 2;  }
                else if (formNo == "24Q") { sheetno = 3;  }
                else if (formNo == "27EQ") { sheetno = 4; }
                else { sheetno = 0; }
                Excel.Worksheet ws = (Excel.Worksheet)workbook.Worksheets[sheetno];
                // Each quarter has a fixed block: challan details in columns A to E of one row,
                // then deductee PAN and tax amount in columns A and B of three rows starting four
                // rows lower (Q1: 6 and 10-12, Q2: 18 and 22-24, Q3: 29 and 33-35, Q4: 40 and
                // 44-46). Any other quarter value writes nothing.
                if (strQuarter == "Q1")
                {
                    if (dsExport.Tables[0].Rows.Count >= 1)
                    {
                        ws.Cells[6, "A"] = dsExport.Tables[0].Rows[0]["BSRCode"].ToString();
                        ws.Cells[6, "B"] = dsExport.Tables[0].Rows[0]["DateofDeposit"].ToString();
                        ws.Cells[6, "C"] = dsExport.Tables[0].Rows[0]["ChallanSrNo"].ToString();
                        ws.Cells[6, "D"] = dsExport.Tables[0].Rows[0]["ChallanAmt"].ToString();
                        ws.Cells[6, "E"] = dsExport.Tables[0].Rows[0]["CDRecordNo"].ToString();

                        // Lookup by column name falls back to a case-insensitive match, so "Pan1"
                        // finds the pan1 alias.
                        ws.Cells[10, "A"] = dsExport.Tables[0].Rows[0]["Pan1"].ToString();
                        ws.Cells[10, "B"] = dsExport.Tables[0].Rows[0]["tdsamt"].ToString();


                    }
                    // Rows beyond the third are not written, and cells for missing rows keep the
                    // template's contents.
                    if (dsExport.Tables[0].Rows.Count >= 2)
                    {
                        ws.Cells[11, "A"] = dsExport.Tables[0].Rows[1]["Pan1"].ToString();
                        ws.Cells[11, "B"] = dsExport.Tables[0].Rows[1]["tdsamt"].ToString();

                    }
                    if (dsExport.Tables[0].Rows.Count >= 3)
                    {
                        ws.Cells[12, "A"] = dsExport.Tables[0].Rows[2]["Pan1"].ToString();
                        ws.Cells[12, "B"] = dsExport.Tables[0].Rows[2]["tdsamt"].ToString();

                    }
                }
                else if (strQuarter == "Q2")
                {
                    if (dsExport.Tables[0].Rows.Count >= 1)
                    {
                        ws.Cells[18, "A"] = dsExport.Tables[0].Rows[0]["BSRCode"].ToString();
                        ws.Cells[18, "B"] = dsExport.Tables[0].Rows[0]["DateofDeposit"].ToString();
                        ws.Cells[18, "C"] = dsExport.Tables[0].Rows[0]["ChallanSrNo"].ToString();
                        ws.Cells[18, "D"] = dsExport.Tables[0].Rows[0]["ChallanAmt"].ToString();
                        ws.Cells[18, "E"] = dsExport.Tables[0].Rows[0]["CDRecordNo"].ToString();

                        ws.Cells[22, "A"] = dsExport.Tables[0].Rows[0]["Pan1"].ToString();
                        ws.Cells[22, "B"] = dsExport.Tables[0].Rows[0]["tdsamt"].ToString();
                    }
                    if (dsExport.Tables[0].Rows.Count >= 2)
                    {
                        ws.Cells[23, "A"] = dsExport.Tables[0].Rows[1]["Pan1"].ToString();
                        ws.Cells[23, "B"] = dsExport.Tables[0].Rows[1]["tdsamt"].ToString();

                    }
                    if (dsExport.Tables[0].Rows.Count >= 3)
                    {
                        ws.Cells[24, "A"] = dsExport.Tables[0].Rows[2]["Pan1"].ToString();
                        ws.Cells[24, "B"] = dsExport.Tables[0].Rows[2]["tdsamt"].ToString();

                    }
                }
                else if (strQuarter == "Q3")
                {
                    if (dsExport.Tables[0].Rows.Count >= 1)
                    {
                        ws.Cells[29, "A"] = dsExport.Tables[0].Rows[0]["BSRCode"].ToString();
                        ws.Cells[29, "B"] = dsExport.Tables[0].Rows[0]["DateofDeposit"].ToString();
                        ws.Cells[29, "C"] = dsExport.Tables[0].Rows[0]["ChallanSrNo"].ToString();
                        ws.Cells[29, "D"] = dsExport.Tables[0].Rows[0]["ChallanAmt"].ToString();
                        ws.Cells[29, "E"] = dsExport.Tables[0].Rows[0]["CDRecordNo"].ToString();

                        ws.Cells[33, "A"] = dsExport.Tables[0].Rows[0]["Pan1"].ToString();
                        ws.Cells[33, "B"] = dsExport.Tables[0].Rows[0]["tdsamt"].ToString();
                    }
                    if (dsExport.Tables[0].Rows.Count >= 2)
                    {
                        ws.Cells[34, "A"] = dsExport.Tables[0].Rows[1]["Pan1"].ToString();
                        ws.Cells[34, "B"] = dsExport.Tables[0].Rows[1]["tdsamt"].ToString();

                    }
                    if (dsExport.Tables[0].Rows.Count >= 3)
                    {
                        ws.Cells[35, "A"] = dsExport.Tables[0].Rows[2]["Pan1"].ToString();
                        ws.Cells[35, "B"] = dsExport.Tables[0].Rows[2]["tdsamt"].ToString();

                    }
                }
                else if (strQuarter == "Q4")
                {
                    if (dsExport.Tables[0].Rows.Count >= 1)
                    {
                        ws.Cells[40, "A"] = dsExport.Tables[0].Rows[0]["BSRCode"].ToString();
                        ws.Cells[40, "B"] = dsExport.Tables[0].Rows[0]["DateofDeposit"].ToString();
                        ws.Cells[40, "C"] = dsExport.Tables[0].Rows[0]["ChallanSrNo"].ToString();
                        ws.Cells[40, "D"] = dsExport.Tables[0].Rows[0]["ChallanAmt"].ToString();
                        ws.Cells[40, "E"] = dsExport.Tables[0].Rows[0]["CDRecordNo"].ToString();

                        ws.Cells[44, "A"] = dsExport.Tables[0].Rows[0]["Pan1"].ToString();
                        ws.Cells[44, "B"] = dsExport.Tables[0].Rows[0]["tdsamt"].ToString();
                    }
                    if (dsExport.Tables[0].Rows.Count >= 2)
                    {
                        ws.Cells[45, "A"] = dsExport.Tables[0].Rows[1]["Pan1"].ToString();
                        ws.Cells[45, "B"] = dsExport.Tables[0].Rows[1]["tdsamt"].ToString();

                    }
                    if (dsExport.Tables[0].Rows.Count >= 3)
                    {
                        ws.Cells[46, "A"] = dsExport.Tables[0].Rows[2]["Pan1"].ToString();
                        ws.Cells[46, "B"] = dsExport.Tables[0].Rows[2]["tdsamt"].ToString();

                    }
                }

                // save and close workbook
                workbook.Save();

                // cmdOpen_Click looks for this same file name. After Save there are no changes for
                // Close to save, so the copy is written first.
                workbook.SaveCopyAs(Application.StartupPath + "\\\\" + "TracesConsoExported.xls");
                workbook.Close(true, Application.StartupPath + "\\\\" + "TracesConsoExported.xls");
            }
            catch
            {
                throw;
            }
            finally
            {
                // Release unmannaged resources
                if (excelApp != null)
                {
                    // Quit runs on both the success and the error path, ending the instance this
                    // call started.
                    excelApp.Quit();
                }
            }
        }

        private void cmdClose_Click(object sender, EventArgs e)
        {
            this.Close();
        }

        /// <summary>
        /// Opens the fixed-name copy made by the latest ExportToExcel, not the file named by
        /// strExportedFileName.
        /// </summary>
        private void cmdOpen_Click(object sender, EventArgs e)
        {
            string strFileName;
            strFileName = Application.StartupPath + "\\\\" + "TracesConsoExported.xls";
            if (File.Exists(strFileName))
            {
                Process.Start(strFileName);
            }
            else
                MessageBox.Show("No File is found.", "Traces Conso", MessageBoxButtons.OK, MessageBoxIcon.Information);
        }
        /// <summary>
        /// Finds running Excel processes and, after a yes from the user, kills each one; on no it
        /// returns and the export goes on with them still running.
        /// </summary>
        public void KillEXCEL()
        {
            Process[] AllProcesses;
            Process myProc = new Process();
            bool AppFound = false;
            // Process names are matched without the .exe extension.
            AllProcesses = Process.GetProcessesByName("Excel");

            if (AllProcesses.Length > 0)

           {
                DialogResult dLt;
                dLt = MessageBox.Show("Excell Application is Running. Do you want to Close all Excel Applications?", "Traces Conso", MessageBoxButtons.YesNo);
                if (dLt == DialogResult.Yes)
                {
                    for(int i = 0; i <= (AllProcesses.Length - 1); ++i)

                        {
                            myProc = AllProcesses[i];

                            // Trying to kill the process

                            if (!AppFound)
                            {
                                AppFound = true;
                            }
                            // Kill throws if the process has already exited or access is denied.
                            // The exception propagates to Form1_Load, whose catch shows it and closes
                            // the form.
                            myProc.Kill();
                        }
                }
                else
                { return; }
                    
            }

        }
    }
}
