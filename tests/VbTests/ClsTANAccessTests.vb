Imports NSDLTANAccount

''' <summary>
''' Each test builds its own Access file beside the program and reaches it through ClsTAN with a
''' tilde-separated connection string. {0} takes the file name, the first field selects Access, and
''' the last field is the financial year.
''' </summary>
Public Class ClsTANAccessTests
    Private Const Conn As String = "ACCESS~{0}~~~~~2024-2025"

    ''' <summary>
    ''' The boxes start as "old" so that a box a call leaves alone can be told apart from one it
    ''' clears to "".
    ''' </summary>
    Private Shared Function Boxes() As TextBox()
        Return Enumerable.Range(0, 9).Select(Function(i) New TextBox With {.Text = "old"}).ToArray()
    End Function

    ''' <summary>
    ''' The combo's Text picks the challan. The nine boxes are filled in this order, as the asserts
    ''' below show: BSR code, amount paid, challan date, then three PAN and TDS-amount pairs.
    ''' </summary>
    Private Shared Sub Fill(tan As ClsTAN, challan As String, quarter As String, b As TextBox())
        tan.procCmbInfoFill(New ComboBox With {.Text = challan}, quarter, b(0), b(1), b(2), b(3), b(4), b(5), b(6), b(7), b(8))
    End Sub

    <Fact>
    Public Sub CmbInfoFillPutsUpToThreeDeducteesAndClearsTheRest()
        ' In ChallanTables, challan 1 (Q1, period P1) has three tran rows (G1 1000, G2 1500, G3
        ' 500), challan 2 (Q2) has one row of 2, and challan 3 (Q3) has one row (G2 500).
        MakeAccessDb("info.mdb", ChallanTables)
        Dim tan As New ClsTAN
        ' procCmbInfoFill takes no connection, so it depends on state that this FillDataGrid call
        ' leaves in the same ClsTAN instance.
        tan.FillDataGrid("select * from challan", String.Format(Conn, "info.mdb"))
        Dim b As TextBox() = Boxes()
        ' Challan 1 asked for in its own quarter Q1 fills all nine boxes. The PANs come from
        ' joining tran.glcd to payee, giving 1000, 1500 and 500 against three PANs.
        Fill(tan, "1", "Q1", b)
        Assert.Equal({"0510308", "3000"}, {b(0).Text, b(1).Text})
        Assert.Equal(New Date(2024, 4, 7), CDate(b(2).Text))
        Assert.Equal({"AAAPA1234A", "1000", "BBBPB2345B", "1500", "CCCPC3456C", "500"}, b.Skip(3).Select(Function(x) x.Text))
        ' Quarter "Y" still finds challan 3, which is stored under Q3. Its single deductee lands
        ' in the first pair, and the two unused pairs are blanked rather than left as they were.
        Fill(tan, "3", "Y", b)
        Assert.Equal({"BBBPB2345B", "500", "", "", "", ""}, b.Skip(3).Select(Function(x) x.Text))
        ' Challan 3 is stored under Q3, so asking for Q1 matches nothing, and every box ends
        ' empty, including the BSR code, amount and date.
        Fill(tan, "3", "Q1", b)
        Assert.All(b, Sub(x) Assert.Equal("", x.Text))
        ' Challan 2 is asked for in its own quarter Q2, yet the BSR box still ends empty, so a
        ' matching quarter alone does not make the header fill.
        Fill(tan, "2", "Q2", b)
        Assert.Equal("", b(0).Text)
    End Sub

    <Fact>
    Public Sub ChallanSrnoListsTheFirstColumn()
        MakeAccessDb("srno.mdb", ChallanTables)
        Dim tan As New ClsTAN
        ' As with procCmbInfoFill, the instance is loaded with FillDataGrid before the combo is
        ' filled.
        tan.FillDataGrid("select Challan from challan", String.Format(Conn, "srno.mdb"))
        Dim combo As New ComboBox
        combo.Items.Add("stale")
        ' The amounts are 3000, 2 and 500, so amtpaid >= 3 keeps challans 1 and 3. The asserted
        ' list also shows that the "stale" item is removed before filling.
        tan.proCmbChallanSrno(combo, "select Challan from challan where amtpaid >= 3 order by Challan")
        Assert.Equal({"1", "3"}, combo.Items.Cast(Of String))
    End Sub

    <Fact>
    Public Sub CreateTableMakesRequestDetailThenAddsRequestNo1()
        ' No statements are run, so the file starts without tables and the first procCreateTable
        ' has to create RequestDetail itself.
        MakeAccessDb("create.mdb")
        Dim tan As New ClsTAN
        tan.procCreateTable(String.Format(Conn, "create.mdb"))
        Dim ds As DataSet = tan.FillDataGrid("select * from RequestDetail", String.Format(Conn, "create.mdb"))
        Assert.Equal(5, ds.Tables(0).Columns.Count)
        ' A second call on the same file, once RequestDetail exists, adds a sixth column named
        ' RequestNo1. The submit tests rely on this two-call order.
        tan.procCreateTable(String.Format(Conn, "create.mdb"))
        ds = tan.FillDataGrid("select * from RequestDetail", String.Format(Conn, "create.mdb"))
        Assert.Equal("RequestNo1", ds.Tables(0).Columns(5).ColumnName)
    End Sub

    <Fact>
    Public Sub GetPRNAndSetTanNoReadTheStatementAndParameterTables()
        ' etdstotals holds one statement row per quarter and form number. Parameter holds the TAN
        ' that procSetTanNo is expected to return.
        MakeAccessDb("prn.mdb", "create table etdstotals(Quarter Text(2), FormNo Text(5), RRRNo Text(15))",
                     "insert into etdstotals values('Q1', '26Q', '111111111111111')",
                     "insert into etdstotals values('Q2', '24Q', '222222222222222')",
                     "create table Parameter(Tan Text(10))", "insert into Parameter values('MUMA12345B')")
        Dim tan As New ClsTAN
        ' GetPRN must match both the form number and the quarter: 24Q with Q2 gives that row's RRR
        ' number.
        Assert.Equal("222222222222222", tan.GetPRN(String.Format(Conn, "prn.mdb"), "24Q", "Q2"))
        ' 24Q with Q1 matches no row, because Q1 belongs to 26Q. The result is an empty string,
        ' not an error.
        Assert.Equal("", tan.GetPRN(String.Format(Conn, "prn.mdb"), "24Q", "Q1"))
        ' procSetTanNo gets only "ACCESS" and no file name, yet it returns the TAN inserted into
        ' prn.mdb above, through state the same instance keeps.
        Assert.Equal("MUMA12345B", tan.procSetTanNo("ACCESS"))
    End Sub
End Class
