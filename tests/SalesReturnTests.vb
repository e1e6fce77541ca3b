''' <summary>
''' Tests the sales return screen on a seeded database: bills that meet each refusal, one customer
''' owing 100, and INV-1 with three Milk at 5 and two Bread at 2, of which one Milk is already
''' returned. The tests find bills by typed number, picker or scanned product, tick and size rows,
''' then process, print and share returns. They check the header, details, stock, customer balance,
''' ledger, activity log, receipt text, saved image and cached product stock. Each Dialogs queue
''' lists the answers for the dialogs a step opens, in order.
''' </summary>
Public Class SalesReturnTests

    ''' <summary>
    ''' Ids of the two products and the customer from the latest Seed.
    ''' </summary>
    Private milk, bread, cust As Integer

    Private Sub Seed()
        ResetDb()
        milk = AddProduct("Milk", "M1", "111", 10)
        bread = AddProduct("Bread", "B1", "222", 10)
        cust = CInt(Exec("INSERT INTO customers (name, phone, current_balance) VALUES ('Ahmed', '050 123 4567', 100)"))
        AddSale("INV-1", cust, "CREDIT", Line(milk, 3, 5D, "PCS"), Line(bread, 2, 2D, "PCS"))
        ' One Milk returned against INV-1; here return_ref holds the invoice number, where
        ' purchase returns hold the id.
        Dim ret = AddSale("RET-X", cust, "CREDIT", Line(milk, -1, 5D, "PCS"))
        Exec("UPDATE sales_header SET is_return=1, return_ref='INV-1' WHERE invoice_id=" & ret)
        Dim del = AddSale("INV-D", cust, "CASH", Line(milk, 1, 5D, "PCS"))
        ' Only the remarks mark this sale, and the screen then refuses it as deleted.
        Exec("UPDATE sales_header SET remarks='DELETED by admin' WHERE invoice_id=" & del)
        AddSale("INV-F", cust, "CASH", Line(milk, 1, 5D, "PCS"))
        ' INV-F's one Milk is fully returned, so FIND answers ALL items.
        Dim fullRet = AddSale("RET-F", cust, "CASH", Line(milk, -1, 5D, "PCS"))
        Exec("UPDATE sales_header SET is_return=1, return_ref='INV-F' WHERE invoice_id=" & fullRet)
    End Sub

    <Fact>
    Public Sub FindByTypedNumberOrPicker_WithRefusals()
        Seed()
        Dim f As New frmSalesReturn()
        f.Show()
        Dim grid = GetField(Of DataGridView)(f, "gridItems")
        Assert.Contains("already a Return Invoice", FindInvoice(f, "RET-X").Single())
        Assert.Contains("deleted", FindInvoice(f, "INV-D").Single())
        Assert.Contains("Not Found", FindInvoice(f, "INV-404").Single())
        Assert.Contains("ALL items", FindInvoice(f, "INV-F").Single())

        ' Spaces and lower case still find INV-1. Milk shows 3 sold less 1 returned = 2, and the
        ' total starts at 2 × 5 + 2 × 2 = 14.
        Assert.Empty(FindInvoice(f, " inv-1 "))
        Assert.Equal(2, grid.Rows.Count)
        Assert.Equal(2D, Convert.ToDecimal(grid.Rows(0).Cells("colSoldQty").Value))
        Assert.Equal("Return Total: AED 14.00", GetField(Of Label)(f, "lblReturnTotal").Text)

        ' Clearing the rows first makes the count afterwards prove the picker reloaded the bill.
        grid.Rows.Clear()
        ' An empty number makes FIND open the sales report; selecting INV-1 there and pressing its
        ' edit button brings the bill back to this screen.
        Dim pick As Action(Of Form) = Sub(h)
                                          Dim hg = GetField(Of DataGridView)(h, "gridReport")
                                          hg.ClearSelection()
                                          hg.Rows.Cast(Of DataGridViewRow).First(Function(r) CStr(r.Cells("Invoice No").Value) = "INV-1").Selected = True
                                          GetField(Of Button)(h, "btnEdit").PerformClick()
                                      End Sub
        GetField(Of TextBox)(f, "txtInvoiceNo").Text = ""
        Using d As New Dialogs(pick)
            GetField(Of Button)(f, "btnFind").PerformClick()
        End Using
        Assert.Equal("INV-1", GetField(Of TextBox)(f, "txtInvoiceNo").Text)
        Assert.Equal(2, grid.Rows.Count)
        f.Close()
    End Sub

    <Fact>
    Public Sub TickRowClickAndTypedQty_ClampedWithAlert()
        Seed()
        Dim f As New frmSalesReturn()
        f.Show()
        FindInvoice(f, "INV-1")
        Dim grid = GetField(Of DataGridView)(f, "gridItems")
        Dim total = GetField(Of Label)(f, "lblReturnTotal")

        ' The tick is changed first, as the grid would, before the content-click handler recounts;
        ' only Milk's 10 is left.
        grid.Rows(1).Cells("colSelect").Value = False
        CallPrivate(f, "Grid_CellContentClick", grid, New DataGridViewCellEventArgs(grid.Columns("colSelect").Index, 1))
        Assert.Equal("Return Total: AED 10.00", total.Text)

        ' A click on a row's name cell toggles its tick, here taking Milk off and leaving 0.00.
        CallPrivate(f, "Grid_CellClick", grid, New DataGridViewCellEventArgs(grid.Columns("colName").Index, 0))
        Assert.False(CBool(grid.Rows(0).Cells("colSelect").Value))
        Assert.Equal("Return Total: AED 0.00", total.Text)

        ' A typed 9 exceeds Bread's two sold units. UpdateReturnTotal, called directly with no
        ' sender or args, alerts once, sets 2 back and ticks the row, so the total is 2 × 2 = 4.
        grid.Rows(1).Cells("colReturnQty").Value = "9"
        Using d As New Dialogs()
            CallPrivate(f, "UpdateReturnTotal", Nothing, Nothing)
            Assert.Contains("cannot exceed", d.Seen.Single())
        End Using
        Assert.Equal(2D, GetSafeDec(grid.Rows(1).Cells("colReturnQty").Value))
        Assert.True(CBool(grid.Rows(1).Cells("colSelect").Value))
        Assert.Equal("Return Total: AED 4.00", total.Text)
        f.Close()
    End Sub

    <Fact>
    Public Sub ProcessCreditReturn_CreditNoteStockTimesPackBalanceLedgerLogAndReceipt()
        Seed()
        ' A BOX of Bread counts as 12 units, so a returned pack moves stock by the multiplier.
        Exec($"INSERT INTO product_packaging (prod_id, pack_name, qty_multiplier) VALUES ({bread}, 'BOX', 12)")
        ' AddSale writes rows directly, so this sale leaves Bread's stock at 10.
        Dim inv = AddSale("INV-B", cust, "CREDIT", Line(bread, 2, 30D, "BOX"))
        ' The activity log row is checked against the user this sign-in sets.
        Assert.True(SignIn("1234"))
        Dim f As New frmSalesReturn()
        f.Show()
        FindInvoice(f, " inv-b ")
        Dim grid = GetField(Of DataGridView)(f, "gridItems")
        grid.Rows(0).Cells("colReturnQty").Value = 1
        Dim text As String = Nothing
        Using d As New Dialogs(Reply(DialogResult.Yes), Reply(DialogResult.OK))
            ' Printed clears the PDF folder, presses PROCESS and returns the text of the receipt
            ' the PDF printer writes.
            text = Printed(Sub() GetField(Of Button)(f, "btnProcess").PerformClick())
            Assert.Contains("Processed Successfully", d.Seen(1))
        End Using

        Dim retId = CInt(Scalar("SELECT MAX(invoice_id) FROM sales_header WHERE is_return=1"))
        ' The return number is RET- plus its own id, and return_ref holds the stored INV-B though
        ' it was typed padded and in lower case.
        Assert.Equal("RET-" & retId, Scalar($"SELECT invoice_no FROM sales_header WHERE invoice_id={retId} AND return_ref='INV-B'"))
        Assert.Equal(-30D, Dec($"SELECT grand_total FROM sales_header WHERE invoice_id={retId}"))
        Assert.Equal(-1D, Dec($"SELECT qty FROM sales_details WHERE invoice_id={retId} AND unit_name='BOX'"))
        ' One BOX back: 10 + 1 × 12 = 22; balance 100 − 30 = 70, and the ledger's credit row
        ' carries it under the return number.
        Assert.Equal(22D, Dec($"SELECT stock_qty FROM products WHERE prod_id={bread}"))
        Assert.Equal(70D, Dec($"SELECT current_balance FROM customers WHERE cust_id={cust}"))
        Assert.Equal(70D, Dec($"SELECT balance FROM customer_ledger WHERE cust_id={cust} AND reference_no='RET-{retId}' AND credit=30"))
        Assert.Equal(1L, Scalar("SELECT COUNT(*) FROM activity_log WHERE action='SALES_RETURN' AND user_id=1"))

        Assert.Contains("SALES RETURN", text)
        Assert.Contains("RET-" & retId, text)
        Assert.Contains("1. Bread", text)
        Assert.Matches("TOTAL\s+AED 30.00", text)
        Assert.Contains("SALES RETURN FOR INVOICE: INV-B", text)
        ' The receipt mode flag is cleared again after printing.
        Assert.False(IsReturnReceipt)
        Assert.True(f.IsDisposed)

        ' A print failure after the commit leaves the return recorded once, and neither button
        ' records it again.
        f = New frmSalesReturn()
        f.Show()
        FindInvoice(f, "INV-B")
        WithoutPrinter(Sub()
                           Using d As New Dialogs(Reply(DialogResult.Yes), Reply(DialogResult.OK))
                               GetField(Of Button)(f, "btnProcess").PerformClick()
                               Assert.Contains("Error Processing Return", d.Seen(1))
                           End Using
                       End Sub)
        Using d As New Dialogs(Reply(DialogResult.Yes), Reply(DialogResult.OK))
            ' SHARE after the failure opens no dialog and writes nothing.
            FindButton(f, "SHARE").PerformClick()
            Assert.Empty(d.Seen)
        End Using
        ' Two returns against INV-B: the first one and the one committed before the failed print.
        Assert.Equal(2L, Scalar("SELECT COUNT(*) FROM sales_header WHERE return_ref='INV-B'"))
        Assert.False(GetField(Of Button)(f, "btnProcess").Enabled)
        f.Close()
    End Sub

    <Fact>
    Public Sub ScanThroughProductList_PickBill_LoadsWithProductTicked()
        Seed()
        Dim f As New frmSalesReturn()
        f.Show()
        ' With the scan box empty, Enter opens a product list; brea filters it to Bread alone,
        ' which is picked.
        Dim pickProduct As Action(Of Form) = Sub(h)
                                                 FindAll(Of TextBox)(h).First().Text = "brea"
                                                 Assert.Equal(1, FindAll(Of DataGridView)(h).First().Rows.Count)
                                                 FindButton(h, "SELECT").PerformClick()
                                             End Sub
        ' The bill picker is confirmed on its default row, which is INV-1.
        Dim pickBill As Action(Of Form) = Sub(h) FindButton(h, "SELECT").PerformClick()
        Dim scan = GetField(Of TextBox)(f, "txtBarcodeScan")
        Using d As New Dialogs(pickProduct, pickBill)
            PressEnter(f, "BarcodeScan_KeyDown", scan)
            Assert.Contains("Bread (SALES History)", d.Seen(1))
        End Using
        Assert.Equal("INV-1", GetField(Of TextBox)(f, "txtInvoiceNo").Text)
        Dim grid = GetField(Of DataGridView)(f, "gridItems")
        ' Bread, the second row, is ticked with its full 2 units, 2 × 2 = 4.00; Milk is left
        ' unticked.
        Assert.True(CBool(grid.Rows(1).Cells("colSelect").Value))
        Assert.Equal(bread, CInt(grid.Rows(1).Cells("colID").Value))
        Assert.False(CBool(grid.Rows(0).Cells("colSelect").Value))
        Assert.Equal("Return Total: AED 4.00", GetField(Of Label)(f, "lblReturnTotal").Text)
        f.Close()
    End Sub

    <Fact>
    Public Sub ProcessAndShare_SavesPng_OpensWaitFormWithPhone_AndRefreshesProductCache()
        Seed()
        ' The phone is stored with spaces and without a leading 0; share turns it into 971
        ' followed by its nine digits.
        Dim shopper = CInt(Exec("INSERT INTO customers (name, phone) VALUES ('Sara', '50 765 4321')"))
        AddSale("INV-S", shopper, "CASH", Line(milk, 2, 5D, "PCS"))
        Dim noPhone = CInt(Exec("INSERT INTO customers (name) VALUES ('Omar')"))
        AddSale("INV-N", noPhone, "CASH", Line(milk, 1, 5D, "PCS"))
        Assert.True(SignIn("1234"))
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), "belbetor-" & Guid.NewGuid().ToString("N"))
        ' Bills go to a new temp folder, with a subfolder per customer name.
        Global.BelbeTor.My.MySettings.Default("BillSaveFolder") = folder
        Global.BelbeTor.My.MySettings.Default("SaveBillsLocally") = True
        Assert.Equal(10D, GetSafeDec(GetProductCache().Select("prod_id=" & milk)(0)("Stock")))

        Dim wait As frmWhatsAppWait = Nothing
        Dim answerWait As Action(Of Form) = Sub(h)
                                                wait = CType(h, frmWhatsAppWait)
                                                FindButton(h, "DONE").PerformClick()
                                            End Sub
        Dim f As New frmSalesReturn()
        f.Show()
        FindInvoice(f, "INV-S")
        Clipboard.Clear()
        ' SHARE confirms, commits the return, saves and copies the bill image, then opens the wait
        ' form, kept here to read its phone and link.
        Using d As New Dialogs(Reply(DialogResult.Yes), answerWait, Reply(DialogResult.OK))
            FindButton(f, "SHARE").PerformClick()
        End Using
        Dim retNo = CStr(Scalar("SELECT invoice_no FROM sales_header WHERE return_ref='INV-S'"))
        Assert.True(IO.File.Exists(IO.Path.Combine(folder, "Sara", retNo & ".png")))
        Assert.True(Clipboard.ContainsImage())
        Assert.Equal("971507654321", wait.TargetPhone)
        ' The link is the WhatsApp Web send address for that phone with the text appended.
        Assert.StartsWith("https://web.whatsapp.com/send?phone=971507654321&text=", wait.TargetUrl)
        ' Two Milk returned: the cached stock goes 10 → 12 with no reload by the test.
        Assert.Equal(12D, GetSafeDec(GetProductCache().Select("prod_id=" & milk)(0)("Stock")))

        Global.BelbeTor.My.MySettings.Default("SaveBillsLocally") = False
        f = New frmSalesReturn()
        f.Show()
        FindInvoice(f, "INV-N")
        ' A customer with no phone makes share stop, with that message as the second dialog.
        Using d As New Dialogs(Reply(DialogResult.Yes), Reply(DialogResult.OK), Reply(DialogResult.OK))
            FindButton(f, "SHARE").PerformClick()
            Assert.Equal("Customer does not have a valid phone number recorded.", d.Seen(1))
        End Using

        ' A share stopped before the commit leaves no share for the next plain PROCESS RETURN.
        f = New frmSalesReturn()
        f.Show()
        FindInvoice(f, "INV-1")
        Dim grid = GetField(Of DataGridView)(f, "gridItems")
        ' All quantities at zero make SHARE refuse before any confirmation.
        For Each r As DataGridViewRow In grid.Rows
            r.Cells("colReturnQty").Value = 0
        Next
        Using d As New Dialogs()
            FindButton(f, "SHARE").PerformClick()
            Assert.Contains("No items selected", d.Seen.Single())
        End Using
        grid.Rows(0).Cells("colReturnQty").Value = 1
        ' Only the confirmation and success appear, so nothing of the refused share carried over
        ' to this PROCESS RETURN.
        Using d As New Dialogs(Reply(DialogResult.Yes), Reply(DialogResult.OK))
            GetField(Of Button)(f, "btnProcess").PerformClick()
            Assert.Equal(2, d.Seen.Count)
        End Using
    End Sub

End Class
