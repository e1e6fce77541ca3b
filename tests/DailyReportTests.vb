''' <summary>
''' Checks the daily sales report form against seeded sales: which bills are listed, the total, the
''' red return rows, search, the item grid, reprint, selection mode, the delete button, paging,
''' dragging and closing. Each test calls Seed and then opens a new frmDailyReport, reading its
''' controls by field name. CanDeleteTransactions and IsReturnReceipt are module-wide, so a value
''' one test sets is still set in later tests.
''' </summary>
Public Class DailyReportTests

    ''' <summary>
    ''' Besides two plain bills, it adds three bills the default view must treat apart: a return
    ''' with a −5 total, one dated 40 days back and one whose remarks are VAT_HIDDEN. The product id
    ''' is returned for tests that add more sales.
    ''' </summary>
    Private Function Seed() As Integer
        ResetDb()
        Dim p = AddProduct("Milk", "M1", "111", 10)
        Dim c = CInt(Exec("INSERT INTO customers (name, phone) VALUES ('Ahmed', '050 123 4567')"))
        AddSale("INV-1", c, "CASH", Line(p, 2, 5D, "PCS"))
        AddSale("INV-2", 0, "CARD", Line(p, 1, 5.5D, "PCS"))
        Dim ret = AddSale("RET-3", c, "CASH", Line(p, -1, 5D, "PCS"))
        Exec("UPDATE sales_header SET is_return=1, grand_total=-5 WHERE invoice_id=" & ret)
        Dim old = AddSale("INV-OLD", c, "CASH", Line(p, 1, 99D, "PCS"))
        Exec("UPDATE sales_header SET invoice_date = NOW() - INTERVAL 40 DAY WHERE invoice_id=" & old)
        Dim hidden = AddSale("INV-H", c, "CASH", Line(p, 1, 77D, "PCS"))
        Exec("UPDATE sales_header SET remarks='VAT_HIDDEN' WHERE invoice_id=" & hidden)
        Return p
    End Function

    <Fact>
    Public Sub ListsBillsInRange_SearchTotalReturnsInRed_AndItemsOfSelectedBill()
        Seed()
        Dim f As New frmDailyReport()
        f.Show()
        Dim grid = GetField(Of DataGridView)(f, "gridReport")
        ' Only RET-3, INV-2 and INV-1 are listed, newest entry first, so the 40-day-old bill and
        ' the VAT_HIDDEN bill are left out.
        Assert.Equal({"RET-3", "INV-2", "INV-1"}, grid.Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells("Invoice No").Value)).ToArray())
        ' The return is netted: 2 × 5 + 1 × 5.50 − 5 = 10.50.
        Assert.Equal("AED 10.50", GetField(Of Label)(f, "lblTotalSales").Text)
        Assert.Equal(Color.IndianRed, grid.Rows(0).DefaultCellStyle.ForeColor)
        Assert.NotEqual(Color.IndianRed, grid.Rows(1).DefaultCellStyle.ForeColor)

        ' Padding and lower case still match the customer Ahmed, leaving INV-1 and RET-3, because
        ' INV-2 has no customer.
        GetField(Of TextBox)(f, "txtSearch").Text = " ahmed "
        Assert.Equal(2, grid.Rows.Count)
        grid.ClearSelection()
        ' Row 1 of the filtered list is INV-1, whose single line is Milk, quantity 2.
        grid.Rows(1).Selected = True
        Dim items = GetField(Of DataGridView)(f, "gridItems")
        Assert.Equal("Milk", items.Rows(0).Cells("Product Name").Value)
        Assert.Equal(2D, Convert.ToDecimal(items.Rows(0).Cells("Qty").Value))
        f.Close()
    End Sub

    <Fact>
    Public Sub ReprintPrintsTheSelectedBill_AReturnAsAReturn()
        Seed()
        Dim f As New frmDailyReport()
        f.Show()
        Dim grid = GetField(Of DataGridView)(f, "gridReport")
        Dim reprint = GetField(Of Button)(f, "btnReprint")
        grid.ClearSelection()
        ' Row 2 of the full list is INV-1; its receipt numbers the item 1 and shows the line total
        ' 2 × 5 = 10.00.
        grid.Rows(2).Selected = True
        Dim text = Printed(Sub() reprint.PerformClick())
        Assert.Contains("TAX INVOICE", text)
        Assert.Contains("INV-1", text)
        Assert.Contains("Ahmed", text)
        Assert.Contains("1. Milk", text)
        Assert.Contains("10.00", text)

        grid.ClearSelection()
        grid.Rows(0).Selected = True
        text = Printed(Sub() reprint.PerformClick())
        Assert.Contains("SALES RETURN", text)
        Assert.Contains("RET-3", text)
        ' After a return is printed the flag must be False again, so the next ordinary receipt is
        ' titled TAX INVOICE.
        Assert.False(IsReturnReceipt)

        grid.ClearSelection()
        Using d As New Dialogs()
            reprint.PerformClick()
            Assert.Contains("select a bill to reprint", d.Seen.Single())
        End Using
        f.Close()
    End Sub

    <Fact>
    Public Sub SelectionMode_DoubleClickHandsBackTheBill()
        Seed()
        Dim f As New frmDailyReport With {.IsSelectionMode = True}
        f.Show()
        Dim grid = GetField(Of DataGridView)(f, "gridReport")
        ' In selection mode EDIT is shown and the delete action hidden; double-clicking row 1
        ' (INV-2) closes with OK and hands back INV-2's invoice_id.
        Assert.True(GetField(Of Button)(f, "btnEdit").Visible)
        Assert.False(GetField(Of Button)(f, "btnAction").Visible)
        grid.ClearSelection()
        grid.Rows(1).Selected = True
        CallPrivate(f, "Grid_DblClick", grid, New DataGridViewCellEventArgs(0, 1))
        Assert.Equal(DialogResult.OK, f.DialogResult)
        Assert.Equal(CInt(Scalar("SELECT invoice_id FROM sales_header WHERE invoice_no='INV-2'")), f.SelectedInvoiceID)
    End Sub

    <Fact>
    Public Sub DeleteAsksForPosHistory_PagingDraggingAndClose()
        Dim p = Seed()
        ' Forty more bills give the ▼ button rows to scroll to.
        For i = 1 To 40
            AddSale("INV-P" & i, 0, "CASH", Line(p, 1, 1D, "PCS"))
        Next
        Dim plain As New frmDailyReport()
        plain.Show()
        Assert.False(GetField(Of Button)(plain, "btnAction").Visible)
        plain.Close()

        CanDeleteTransactions = True
        Dim f As New frmDailyReport()
        f.Show()
        Dim del = GetField(Of Button)(f, "btnAction")
        Assert.True(del.Visible)
        Assert.False(del.Bounds.IntersectsWith(GetField(Of Button)(f, "btnReprint").Bounds))
        Using d As New Dialogs()
            del.PerformClick()
            Assert.Contains("Use POS 'History'", d.Seen.Single())
        End Using

        Dim grid = GetField(Of DataGridView)(f, "gridReport")
        Dim down = FindAll(Of Button)(grid.Parent).First(Function(b) b.Text = "▼")
        Dim up = FindAll(Of Button)(grid.Parent).First(Function(b) b.Text = "▲")
        ' The row shown at the top of the grid, as drawn.
        Dim shownTop = Function() grid.HitTest(5, grid.ColumnHeadersHeight + 5).RowIndex
        ' HitTest reads the row actually drawn at the top, which must move past 0 together with
        ' FirstDisplayedScrollingRowIndex and return to 0 after ▲.
        down.PerformClick()
        Assert.True(shownTop() > 0)
        Assert.Equal(grid.FirstDisplayedScrollingRowIndex, shownTop())
        up.PerformClick()
        Assert.Equal(0, shownTop())

        ' Dragging the title from (5, 5) to (45, 25) moves the form by (40, 20): 10 + 40 = 50 and
        ' 10 + 20 = 30.
        f.WindowState = FormWindowState.Normal
        f.Location = New Point(10, 10)
        Dim title = FindAll(Of Label)(f).First(Function(l) l.Text = "Daily Sales Report")
        CallPrivate(title, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
        CallPrivate(title, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, 45, 25, 0))
        CallPrivate(title, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 45, 25, 0))
        Assert.Equal(New Point(50, 30), f.Location)

        FindButton(f, "✖").PerformClick()
        Assert.True(f.IsDisposed)
    End Sub

End Class
