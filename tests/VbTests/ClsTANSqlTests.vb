Imports System.Data.SqlClient
Imports NSDLTANAccount

Public Class ClsTANSqlTests
    <Fact>
    Public Sub FillDataGridAndCmbInfoFillReadSqlServer()
        StartSqlServer()
        Dim login As String = "user id=sa;Password=Sql#Pwd1;data source=127.0.0.1," & SqlPort & ";initial catalog="
        Using master As New SqlConnection(login & "master")
            master.Open()
            Call New SqlCommand("create database TANSQL", master).ExecuteNonQuery()
        End Using
        Using con As New SqlConnection(login & "TANSQL")
            con.Open()
            For Each statement As String In ChallanTables
                Call New SqlCommand(statement.Replace("#", "'").Replace("Text(", "Varchar(").Replace("number", "numeric"), con).ExecuteNonQuery()
            Next
        End Using
        Dim tan As New ClsTAN
        Dim ds As DataSet = tan.FillDataGrid("select Challan, amtpaid from challan order by Challan", "SQL~TANSQL~127.0.0.1," & SqlPort & "~SQL~sa~Sql#Pwd1~2024-2025")
        Assert.Equal({"1", "2", "3"}, ds.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString()))
        Assert.Equal("2024-2025", tan.strFinYr)
        Dim b As TextBox() = Enumerable.Range(0, 9).Select(Function(i) New TextBox).ToArray()
        tan.procCmbInfoFill(New ComboBox With {.Text = "1"}, "Y", b(0), b(1), b(2), b(3), b(4), b(5), b(6), b(7), b(8))
        Assert.Equal({"0510308", "3000", "AAAPA1234A", "1000", "BBBPB2345B", "1500", "CCCPC3456C", "500"},
                     b.Where(Function(x, i) i <> 2).Select(Function(x) x.Text))
    End Sub
End Class
