/*
 * Runs the TracesConsoReport program end to end. Each test copies the built program into its own
 * folder and builds the source database in Access or on the SQL server. It runs the exe with one
 * tilde-separated argument until a message box titled TracesConsoReport appears, then opens the
 * written .xls with NPOI and checks blocks of cells. AssertBlock reads a block as a header row
 * plus three deductee rows starting four rows below it. The last test checks that no workbook is
 * written when the argument, the tables or the template are missing.
 */
using System;
using System.IO;
using NPOI.HSSF.UserModel;
using NPOI.SS.UserModel;
using Xunit;

namespace CsTests
{
    public class TracesConsoTests
    {
        const string Caption = "TracesConsoReport";

        /// <summary>
        /// Rows are one-based as in Excel and columns zero-based, so Cell(sheet, 6, 0) reads NPOI
        /// row 5, column A. A missing row or cell reads as an empty string, which lets blank blocks
        /// be compared with empty strings.
        /// </summary>
        static string Cell(ISheet sheet, int row, int col) => sheet.GetRow(row - 1)?.GetCell(col)?.ToString() ?? "";

        /// <summary>Header row: BSR code, challan serial, amount, CD record no. and the deposit date.</summary>
        static void AssertBlock(ISheet sheet, int header, string[] head, string date, params string[] deductees)
        {
            // Columns A, C, D and E of the header are compared as text; column B holds the date
            // and is checked separately.
            Assert.Equal(head, new[] { Cell(sheet, header, 0), Cell(sheet, header, 2), Cell(sheet, header, 3), Cell(sheet, header, 4) });
            if (date != null)
                Assert.Equal(DateTime.Parse(date), DateTime.Parse(Cell(sheet, header, 1)));
            for (int i = 0; i < 3; i++)
            {
                // deductees holds PAN, amount pairs taken in order, and rows without a pair must
                // be blank. Example: two pairs with header 6 fill rows 10 and 11 and leave row 12
                // empty.
                string[] expected = i * 2 < deductees.Length ? new[] { deductees[i * 2], deductees[i * 2 + 1] } : new[] { "", "" };
                Assert.Equal(expected, new[] { Cell(sheet, header + 4 + i, 0), Cell(sheet, header + 4 + i, 1) });
            }
        }

        static HSSFWorkbook Open(string file)
        {
            using (var stream = File.OpenRead(file))
                return new HSSFWorkbook(stream);
        }

        [Fact]
        public void AccessExportFillsEachQuarterBlockOfItsFormSheet()
        {
            string dir = Stands.CopyProgram("004_TracesConsoReport", "access");
            // Two Q1 challans map to form 26Q through tdscode 94C, and one Q4 challan maps to 24Q
            // through 92B. The payee table maps each glcd to the PAN expected in the sheet.
            Stands.MakeAccessDb(Path.Combine(dir, "TDS.mdb"),
                "create table eTdsTotals(Quarter Text(2), FormNo Text(5), RRRNo Text(15), RRRDate Datetime)",
                "create table challan(Challan Text(10), period Text(10), Quarter Text(2), BSRCode Text(7), chlndt Datetime, amtpaid number, CDSrNo number)",
                "create table tran(challan Text(10), period Text(10), tdscd Text(5), glcd Text(10), tdsamt number)",
                "create table formverification(tdscode Text(5), formno Text(5))",
                "create table payee(glcd Text(10), pan1 Text(10))",
                "insert into eTdsTotals values('Q1', '26Q', '123456789012345', #07/15/2024#)",
                "insert into eTdsTotals values('Q4', '24Q', '223456789012345', #05/15/2025#)",
                "insert into formverification values('94C', '26Q')", "insert into formverification values('92B', '24Q')",
                "insert into challan values('1', 'P1', 'Q1', '0510308', #04/07/2024#, 3000, 1)",
                "insert into challan values('2', 'P2', 'Q1', '0510309', #05/07/2024#, 100, 2)",
                "insert into challan values('3', 'P4', 'Q4', '0510310', #01/07/2025#, 5000, 1)",
                "insert into tran values('1', 'P1', '94C', 'G1', 1000)", "insert into tran values('1', 'P1', '94C', 'G2', 2000)",
                "insert into tran values('2', 'P2', '94C', 'G3', 100)", "insert into tran values('3', 'P4', '92B', 'G1', 5000)",
                "insert into payee values('G1', 'AAAPA1234A')", "insert into payee values('G2', 'BBBPB2345B')",
                "insert into payee values('G3', 'CCCPC3456C')");
            // The argument is one quoted string split on tildes: ACCESS, the database file, four
            // empty fields, the year, MUMA12345B and the kind tds. The test only waits for the
            // box, whatever its text says.
            Assert.True(Stands.RunUntilMessage(Path.Combine(dir, "TracesConsoReport.exe"), "\"ACCESS~TDS.mdb~~~~~2024-25~MUMA12345B~tds\"", Caption));
            var book = Open(Path.Combine(dir, "MUMA12345B_2024-25_TracesConso.xls"));
            // On the 26Q sheet, the block with its header at row 6 holds challan 1 and its two
            // tran rows; challan 2's placement is not checked here.
            AssertBlock(book.GetSheet("26Q"), 6, new[] { "0510308", "1", "3000", "1" }, "2024-04-07", "AAAPA1234A", "1000", "BBBPB2345B", "2000");
            // The Q4 challan lands in the block at row 40 of the 24Q sheet while that sheet's
            // row-6 block stays blank, so each quarter has its own block position.
            AssertBlock(book.GetSheet("24Q"), 40, new[] { "0510310", "3", "5000", "1" }, "2025-01-07", "AAAPA1234A", "5000");
            AssertBlock(book.GetSheet("24Q"), 6, new[] { "", "", "", "" }, null);
        }

        [Fact]
        public void SaltdsExportTakesTheScrollWithMostDeductions()
        {
            string dir = Stands.CopyProgram("004_TracesConsoReport", "saltds");
            Stands.MakeAccessDb(Path.Combine(dir, "SAL.mdb"),
                "create table eTdsTotals(Quarter Text(2), FormNo Text(5), RRRNo Text(15), RRRDate Datetime)",
                "create table challan(ScrollNo Text(10), ChallanNo Text(10), Quarter Text(2), BSRCode Text(7), PayDate Datetime, chlnamt number)",
                "create table Deduction(ChallanNo Text(10), Ecode Text(10), tdsamt number, CDSrNo number)",
                "create table Employee(Ecode Text(10), pan Text(10))",
                "insert into eTdsTotals values('Q1', '24Q', '123456789012345', #07/15/2024#)",
                "insert into challan values('S1', 'C1', 'Q1', '0510308', #04/07/2024#, 9000)",
                "insert into challan values('S2', 'C2', 'Q1', '0510309', #05/07/2024#, 500)",
                "insert into Deduction values('C1', 'E1', 4000, 1)", "insert into Deduction values('C1', 'E2', 5000, 2)",
                "insert into Deduction values('C2', 'E1', 500, 1)",
                "insert into Employee values('E1', 'AAAPA1234A')", "insert into Employee values('E2', 'BBBPB2345B')");
            Assert.True(Stands.RunUntilMessage(Path.Combine(dir, "TracesConsoReport.exe"), "\"ACCESS~SAL.mdb~~~~~2024-25~MUMA12345B~saltds\"", Caption));
            var book = Open(Path.Combine(dir, "MUMA12345B_2024-25_TracesConso.xls"));
            // Of the two Q1 challans, S1 with two deductions is the one shown at row 6. Its scroll
            // number fills the serial column and its 9000 the amount column.
            AssertBlock(book.GetSheet("24Q"), 6, new[] { "0510308", "S1", "9000", "1" }, "2024-04-07", "AAAPA1234A", "4000", "BBBPB2345B", "5000");
        }

        [Fact]
        public void SqlServerExportOfATcsDatabaseWritesTheTcsWorkbook()
        {
            string dir = Stands.CopyProgram("004_TracesConsoReport", "sql");
            // Form 27Q, quarter Q2. The challan's BankChlnNo and eTdsLineNo are expected in the
            // serial and CD columns.
            Stands.MakeSqlDb("TCSD2425",
                "create table etdsFile([Quarter] Varchar(2), FormNo Varchar(5), PRNNo Varchar(15), RDate Datetime)",
                "create table challan(ChallanNo Varchar(10), [Quarter] Varchar(2), BSRCode Varchar(7), ChallanDate Datetime, TotalTaxDeposited numeric, eTdsLineNo numeric, BankChlnNo Varchar(10))",
                "create table Transactions(ChallanNo Varchar(10), tdscode Varchar(5), Deducteecode Varchar(10), totaltds numeric)",
                "create table tdscode(tdscode Varchar(5), eformno Varchar(5))",
                "create table DeducteeMaster(Deducteecode Varchar(10), pan Varchar(10))",
                "insert into etdsFile values('Q2', '27Q', '323456789012345', '2024-10-15')",
                "insert into tdscode values('195', '27Q')",
                "insert into challan values('C1', 'Q2', '0510308', '2024-07-07', 4000, 7, '00011')",
                "insert into challan values('C2', 'Q2', '0510309', '2024-08-07', 900, 8, '00012')",
                "insert into Transactions values('C1', '195', 'D1', 1500)", "insert into Transactions values('C1', '195', 'D2', 2500)",
                "insert into Transactions values('C2', '195', 'D2', 900)",
                "insert into DeducteeMaster values('D1', 'AAAPA1234A')", "insert into DeducteeMaster values('D2', 'BBBPB2345B')");
            // Same tilde layout as the Access runs, but with the server, the word SQL and the
            // login pair in the fields left empty there.
            Assert.True(Stands.RunUntilMessage(Path.Combine(dir, "TracesConsoReport.exe"), "\"SQL~TCSD2425~127.0.0.1," + Stands.SqlPort + "~SQL~sa~Sql#Pwd1~2024-25~MUMA12345B~tcs\"", Caption));
            // The tcs kind writes a workbook whose name carries _TCS_.
            var book = Open(Path.Combine(dir, "MUMA12345B_2024-25_TCS_TracesConso.xls"));
            // On the 27Q sheet the Q2 block has its header at row 18.
            AssertBlock(book.GetSheet("27Q"), 18, new[] { "0510308", "00011", "4000", "7" }, "2024-07-07", "AAAPA1234A", "1500", "BBBPB2345B", "2500");
        }

        [Fact]
        public void WithoutTemplateOrArgumentOrOnAFailureItOnlyTellsTheUser()
        {
            string dir = Stands.CopyProgram("004_TracesConsoReport", "refused");
            Stands.MakeAccessDb(Path.Combine(dir, "TDS.mdb"), "create table eTdsTotals(Quarter Text(2), FormNo Text(5), RRRNo Text(15), RRRDate Datetime)");
            // First run: no argument at all.
            Assert.True(Stands.RunUntilMessage(Path.Combine(dir, "TracesConsoReport.exe"), "", Caption));
            // EMPTY.mdb holds no tables.
            Stands.MakeAccessDb(Path.Combine(dir, "EMPTY.mdb"));
            Assert.True(Stands.RunUntilMessage(Path.Combine(dir, "TracesConsoReport.exe"), "\"ACCESS~EMPTY.mdb~~~~~2024-25~MUMA12345B~tds\"", Caption));
            // The template copied with the program is deleted, so the third run has a readable
            // database but no template.
            File.Delete(Path.Combine(dir, "TemplateTracesConso.xls"));
            Assert.True(Stands.RunUntilMessage(Path.Combine(dir, "TracesConsoReport.exe"), "\"ACCESS~TDS.mdb~~~~~2024-25~MUMA12345B~tds\"", Caption));
            // None of the three runs may leave an .xls behind; with the template already gone, any
            // file here would be an export.
            Assert.Empty(Directory.GetFiles(dir, "*.xls"));
        }
    }
}
