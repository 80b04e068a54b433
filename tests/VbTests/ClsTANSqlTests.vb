Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Threading
Imports NSDLTANAccount

Public Class ClsTANSqlTests
    <Fact>
    Public Sub FillDataGridAndCmbInfoFillReadSqlServer()
        ' The Access table script is reused for SQL Server by turning # date quotes into ', Text(
        ' into Varchar( and number into numeric.
        MakeSqlDb("TANSQL", ChallanTables.Select(Function(s) s.Replace("#", "'").Replace("Text(", "Varchar(").Replace("number", "numeric")).ToArray())
        Dim tan As New ClsTAN
        ' The SQL form of the connection string carries the database, server with port and login.
        ' Its last field is the financial year, which FillDataGrid stores in strFinYr.
        Dim ds As DataSet = tan.FillDataGrid("select Challan, amtpaid from challan order by Challan", "SQL~TANSQL~127.0.0.1," & SqlPort & "~SQL~sa~Sql#Pwd1~2024-2025")
        Assert.Equal({"1", "2", "3"}, ds.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString()))
        Assert.Equal("2024-2025", tan.strFinYr)
        Dim b As TextBox() = Enumerable.Range(0, 9).Select(Function(i) New TextBox).ToArray()
        ' Quarter "Y" with challan 1 fills the same values as Q1 does on Access. b(2), the date
        ' box, is left out of the comparison.
        tan.procCmbInfoFill(New ComboBox With {.Text = "1"}, "Y", b(0), b(1), b(2), b(3), b(4), b(5), b(6), b(7), b(8))
        Assert.Equal({"0510308", "3000", "AAAPA1234A", "1000", "BBBPB2345B", "1500", "CCCPC3456C", "500"},
                     b.Where(Function(x, i) i <> 2).Select(Function(x) x.Text))
    End Sub

    <Fact>
    Public Sub SubmitRecordsTheRequestOnSqlServerWithTodaysDateUnderAnIndianLocale()
        StartPortal()
        AnswerDialogs()
        ' The database starts with no tables, so procCreateTable is called twice, as on Access.
        MakeSqlDb("TANREQ")
        Dim conn As String = "SQL~TANREQ~127.0.0.1," & SqlPort & "~SQL~sa~Sql#Pwd1~2024-2025"
        Dim tan As New ClsTAN
        tan.procCreateTable(conn)
        tan.procCreateTable(conn)
        tan.FillDataGrid("select * from RequestDetail", conn)
        Dim culture As CultureInfo = Thread.CurrentThread.CurrentCulture
        ' The Indian culture puts the day before the month, and procSubmit's date handling runs
        ' under it. The previous culture is put back in Finally so other tests keep theirs.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-IN")
        Try
            tan.procSubmit(Box(Stands.Tan), Box(UserId), Box(Pwd), New Label, New Form, Box("123456789012345"), Box("26Q"), Box("Q1"), Box("0510308"), "00011",
                           Box("07/04/2024"), Box("3000"), Box("AAAPA1234A"), Box(""), Box(""), Box("1000"), Box(""), Box(""), "Request for Conso File", "&menu=conso", "2024-2025", 1)
        Finally
            Thread.CurrentThread.CurrentCulture = culture
        End Try
        ' The messages are joined with line feeds, and Multiline lets ^ and $ match the single
        ' reference message among them.
        Dim number As String = Regex.Match(String.Join(vbLf, Shown), "^Request for Conso File (\d+)$", RegexOptions.Multiline).Groups(1).Value
        Dim rows As DataRowCollection = tan.FillDataGrid("select RequestType, FormNo, Quarter, RequestNo1, RequestDt from RequestDetail", conn).Tables(0).Rows
        Assert.Equal(1, rows.Count)
        Assert.Equal({"1", "26Q", "Q1", number}, rows(0).ItemArray.Take(4).Select(Function(v) v.ToString()))
        Assert.NotEqual("", number)
        ' RequestDt holds the day of submission, not the challan date passed in the box, and only
        ' its date part is compared.
        Assert.Equal(Date.Today, CDate(rows(0)(4)).Date)
    End Sub
End Class
