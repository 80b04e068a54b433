Imports NSDLTANAccount

Public Class ClsTANFormTests
    <Fact>
    Public Sub EncryptShiftsAndReversesAndDecryptUndoesIt()
        ' Encrypt reverses the string and moves each character up 30 code points. "CBA" becomes
        ' "ABC", then 'A' 65 becomes '_' 95, 'B' becomes '`' and 'C' becomes 'a'.
        Dim tan As New ClsTAN
        Assert.Equal("_`a", tan.Encrypt("CBA"))
        ' Decrypt undoes both steps, so a round trip through letters, a symbol and digits gives
        ' back the input.
        Assert.Equal("Pass@123", tan.Decrypt(tan.Encrypt("Pass@123")))
    End Sub

    <Fact>
    Public Sub SendDetTakesTheCurrentRowAndTheFinancialYear()
        Dim tan As New ClsTAN
        ' The year is not in the grid: procSendDet copies strFinYr into the fourth box.
        tan.strFinYr = "2024-2025"
        Dim grid As New DataGridView With {.ColumnCount = 3}
        grid.Rows.Add("Q1", "24Q", "111111111111111")
        grid.Rows.Add("Q3", "26Q", "222222222222222")
        Dim form As New Form
        form.Controls.Add(grid)
        ' The form is shown and the current cell is moved to row 1 so that procSendDet reads the
        ' second row; reading the first row would give Q1 and 24Q instead.
        form.Show()
        grid.CurrentCell = grid.Rows(1).Cells(0)
        Dim prn As New TextBox, formNo As New TextBox, quarter As New TextBox, finYr As New TextBox
        ' Grid columns 0, 1 and 2 hold the quarter, form number and PRN. procSendDet routes them
        ' to the prn, formNo and quarter boxes as asserted below.
        tan.procSendDet(grid, prn, formNo, quarter, finYr)
        form.Close()
        Assert.Equal({"222222222222222", "26Q", "Q3", "2024-2025"}, {prn.Text, formNo.Text, quarter.Text, finYr.Text})
    End Sub

    <Fact>
    Public Sub ClearEmptiesAllNineBoxes()
        Dim boxes = Enumerable.Range(0, 9).Select(Function(i) New TextBox With {.Text = "x" & i}).ToArray()
        ' procClear takes exactly nine boxes and blanks each one, whatever it held.
        Call New ClsTAN().procClear(boxes(0), boxes(1), boxes(2), boxes(3), boxes(4), boxes(5), boxes(6), boxes(7), boxes(8))
        Assert.All(boxes, Sub(b) Assert.Equal("", b.Text))
    End Sub

    <Fact>
    Public Sub TabLockDisablesGreysAndUnlockRestoresOnlyThatPage()
        Dim tabs As New TabControl
        Dim page As New TabPage With {.Name = "tabRequest"}, other As New TabPage With {.Name = "tabOther"}
        Dim box As New TextBox, button As New Button, otherBox As New TextBox
        page.Controls.AddRange({box, button})
        other.Controls.Add(otherBox)
        tabs.TabPages.AddRange({page, other})
        Dim tan As New ClsTAN
        ' Only controls on the page named tabRequest are touched: they are disabled and turned
        ' dark grey, while the box on tabOther stays enabled.
        tan.procTabLock(tabs, "tabRequest", False)
        Assert.False(box.Enabled Or button.Enabled)
        Assert.Equal(Color.DarkGray, box.ForeColor)
        Assert.True(otherBox.Enabled)
        ' Unlocking enables the page's controls again and sets their ForeColor to black, rather
        ' than restoring any earlier colour.
        tan.procTabLock(tabs, "tabRequest", True)
        Assert.True(box.Enabled And button.Enabled)
        Assert.Equal(Color.Black, button.ForeColor)
    End Sub
End Class
