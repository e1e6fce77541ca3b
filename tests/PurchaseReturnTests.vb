''' <summary>
''' Drives the purchase return screen through its private controls against a freshly seeded test
''' database, then checks the screen's text and the rows the database holds. Seed builds one
''' supplier owing 200 and a set of bills that each meet one of the screen's refusals. It also
''' builds ML-1, whose ten Flour units cost 5.25 each and of which one was already returned, leaving
''' nine returnable. ProcessTwo returns two units of ML-1 and hands back the new return's id for the
''' credit, cash and edit tests to check. Each Dialogs queue answers the confirmations and alerts in
''' the order they open.
''' </summary>
Public Class PurchaseReturnTests

    ''' <summary>
    ''' Ids of the two products, the supplier and bill ML-1 from the latest Seed; the tests use them
    ''' in SQL and grid lookups.
    ''' </summary>
    Private prod, other, supp, pid As Integer

    Private Sub Seed(payType As String)
        ResetDb()
        prod = AddProduct("Flour", "FL", "401", 10)
        other = AddProduct("Yeast", "YS", "402", 10)
        supp = CInt(Exec("INSERT INTO suppliers (company_name, balance) VALUES ('Mill LLC', 200)"))
        ' Ten units for a 52.5 total, so each unit is 5.25 including VAT; the ML-1 totals checked
        ' below are multiples of it.
        pid = AddPurchase("ML-1", supp, payType, "", Line(prod, 10, 52.5D))
        AddPurchase("ML-2", supp, payType, "", Line(other, 4, 8D), Line(prod, 6, 30D))
        ' A stored one-unit return, linked to ML-1's id by is_return and return_ref, which leaves
        ' nine units returnable on ML-1.
        Dim ret = AddPurchase("PR-OLD", supp, payType, "", Line(prod, -1, -5.25D))
        Exec($"UPDATE purchase_header SET is_return=1, return_ref='{pid}' WHERE purchase_id={ret}")
        ' Differs from a plain bill only in its remarks, and the screen refuses it as voided.
        Dim voided = AddPurchase("ML-V", supp, payType, "VOID by admin", Line(prod, 1, 5D))
        Dim full = AddPurchase("ML-F", supp, payType, "", Line(prod, 2, 10D))
        ' Returns both units of ML-F, so nothing is left and FIND answers with the ALL items
        ' refusal.
        Dim fullRet = AddPurchase("PR-F", supp, payType, "", Line(prod, -2, -10D))
        Exec($"UPDATE purchase_header SET is_return=1, return_ref='{full}' WHERE purchase_id={fullRet}")
    End Sub

    <Fact>
    Public Sub FindByNumberOrPicker_WithRefusals()
        Seed("CREDIT")
        Dim f As New frmPurchaseReturn()
        f.Show()
        Dim grid = GetField(Of DataGridView)(f, "gridItems")
        ' Each refused number yields exactly one message; Single fails if the screen shows none or
        ' several.
        Assert.Contains("already a Return Invoice", FindInvoice(f, "PR-OLD").Single())
        Assert.Contains("voided", FindInvoice(f, "ML-V").Single())
        Assert.Contains("Not Found", FindInvoice(f, "NOPE").Single())
        Assert.Contains("ALL items", FindInvoice(f, "ML-F").Single())

        ' No message means ML-1 loaded: one Flour row with 10 bought less 1 returned, priced 5.25,
        ' and the total starts at the full 9 × 5.25 = 47.25.
        Assert.Empty(FindInvoice(f, "ML-1"))
        Assert.Equal(9D, Convert.ToDecimal(grid.Rows(0).Cells("colSoldQty").Value))
        Assert.Equal("5.25", grid.Rows(0).Cells("colPrice").Value)
        Assert.Equal("Return Total: AED 47.25", GetField(Of Label)(f, "lblReturnTotal").Text)
        ' A refused number after a load leaves no rows to be processed against it.
        Assert.Contains("Not Found", FindInvoice(f, "NOPE").Single())
        Assert.Equal(0, grid.Rows.Count)

        Dim pick As Action(Of Form) = Sub(h)
                                          Dim hg = GetField(Of DataGridView)(h, "gridHistory")
                                          Dim idx = hg.Rows.Cast(Of DataGridViewRow).First(Function(r) CStr(r.Cells("supp_inv_no").Value) = "ML-1").Index
                                          CallPrivate(h, "Grid_DoubleClick", hg, New DataGridViewCellEventArgs(0, idx))
                                      End Sub
        ' An empty number makes FIND open the purchase history dialog instead of searching; pick
        ' double-clicks the ML-1 row there, which fills the number box and loads the bill.
        GetField(Of TextBox)(f, "txtInvoiceNo").Text = ""
        Using d As New Dialogs(pick)
            GetField(Of Button)(f, "btnFind").PerformClick()
        End Using
        Assert.Equal("ML-1", GetField(Of TextBox)(f, "txtInvoiceNo").Text)
        Assert.Equal(1, grid.Rows.Count)
        f.Close()
    End Sub

    ''' <summary>
    ''' Returns two Flour units of ML-1 on a new screen: the first dialog is the confirmation, the
    ''' second the success message. The query then takes the largest return id, which is the return
    ''' just written.
    ''' </summary>
    Private Function ProcessTwo() As Integer
        Dim f As New frmPurchaseReturn()
        f.Show()
        FindInvoice(f, "ML-1")
        Dim grid = GetField(Of DataGridView)(f, "gridItems")
        grid.Rows(0).Cells("colReturnQty").Value = 2
        Using d As New Dialogs(Reply(DialogResult.Yes), Reply(DialogResult.OK))
            GetField(Of Button)(f, "btnProcess").PerformClick()
            Assert.Contains("Return Processed Successfully", d.Seen(1))
        End Using
        ' A completed return closes and disposes the screen.
        Assert.True(f.IsDisposed)
        Return CInt(Scalar("SELECT MAX(purchase_id) FROM purchase_header WHERE is_return=1"))
    End Function

    <Fact>
    Public Sub ProcessCreditReturn_WritesDebitNoteStockBalanceLedgerAndLog()
        Seed("CREDIT")
        ' The activity log row is checked against this user id.
        CurrentUserID = 1
        ' Reading the cached stock before and after shows the return refreshes the cache, not only
        ' the products table.
        Assert.Equal(10D, GetSafeDec(GetProductCache().Select("prod_id=" & prod)(0)("Stock")))
        Dim ret = ProcessTwo()
        Assert.Equal(8D, GetSafeDec(GetProductCache().Select("prod_id=" & prod)(0)("Stock")))
        ' 2 × 5.25 = 10.5, stored negative on the header and on the detail line.
        Assert.Equal(-10.5D, Dec($"SELECT grand_total FROM purchase_header WHERE purchase_id={ret} AND is_return=1 AND return_ref='{pid}'"))
        Assert.Equal(-2D, Dec($"SELECT qty FROM purchase_details WHERE purchase_id={ret}"))
        Assert.Equal(-10.5D, Dec($"SELECT total_amt FROM purchase_details WHERE purchase_id={ret}"))
        Assert.Equal(8D, Dec($"SELECT stock_qty FROM products WHERE prod_id={prod}"))
        ' A credit return lowers what is owed the supplier: 200 − 10.5 = 189.5, and the ledger's
        ' debit row carries that running balance.
        Assert.Equal(189.5D, Dec($"SELECT balance FROM suppliers WHERE supp_id={supp}"))
        Assert.Equal(189.5D, Dec($"SELECT balance FROM supplier_ledger WHERE purchase_id={ret} AND debit=10.5 AND description='Purchase Return (CREDIT) Ref: {pid}'"))
        Assert.Equal(1L, Scalar("SELECT COUNT(*) FROM activity_log WHERE action='PURCHASE RETURN' AND user_id=1"))
    End Sub

    <Fact>
    Public Sub ProcessCashReturn_WritesPairedLedgerRowsAndKeepsBalance()
        Seed("CASH")
        Dim ret = ProcessTwo()
        ' A cash return leaves the balance at 200: the ledger gets a debit down to 189.5 and a
        ' refund credit back up to 200.
        Assert.Equal(200D, Dec($"SELECT balance FROM suppliers WHERE supp_id={supp}"))
        Assert.Equal(189.5D, Dec($"SELECT balance FROM supplier_ledger WHERE purchase_id={ret} AND debit=10.5"))
        Assert.Equal(200D, Dec($"SELECT balance FROM supplier_ledger WHERE purchase_id={ret} AND credit=10.5 AND description='CASH Refund Received'"))
    End Sub

    <Fact>
    Public Sub EditReturn_UpdateRewritesIt()
        Seed("CREDIT")
        Dim ret = ProcessTwo()
        ' A credit return stored in other letter case is still reversed on the balance.
        Exec($"UPDATE purchase_header SET payment_type='Credit' WHERE purchase_id={ret}")
        ' Setting EditPurchaseID before Show opens the stored return for editing, with its
        ' quantity of 2 loaded.
        Dim f As New frmPurchaseReturn With {.EditPurchaseID = ret}
        f.Show()
        Dim grid = GetField(Of DataGridView)(f, "gridItems")
        Assert.Contains("UPDATE RETURN", GetField(Of Button)(f, "btnProcess").Text)
        Assert.Equal(2D, Convert.ToDecimal(grid.Rows(0).Cells("colReturnQty").Value))
        grid.Rows(0).Cells("colReturnQty").Value = 3
        Using d As New Dialogs(Reply(DialogResult.Yes), Reply(DialogResult.OK))
            GetField(Of Button)(f, "btnProcess").PerformClick()
        End Using
        ' The edit replaces the old return rather than adding to it: 3 × 5.25 = 15.75, stock 10 −
        ' 3 = 7, balance 200 − 15.75 = 184.25, and still one ledger row for the return.
        Assert.Equal(-15.75D, Dec($"SELECT grand_total FROM purchase_header WHERE purchase_id={ret}"))
        Assert.Equal(-3D, Dec($"SELECT qty FROM purchase_details WHERE purchase_id={ret}"))
        Assert.Equal(7D, Dec($"SELECT stock_qty FROM products WHERE prod_id={prod}"))
        Assert.Equal(184.25D, Dec($"SELECT balance FROM suppliers WHERE supp_id={supp}"))
        Assert.Equal(1L, Scalar($"SELECT COUNT(*) FROM supplier_ledger WHERE purchase_id={ret}"))
    End Sub

    ' Presses the number pad's keys, e.g. "1", "5", "OK".
    Private Function Pad(ParamArray keys() As String) As Action(Of Form)
        ' Keys are found by exact button text, so each must match a pad button.
        Return Sub(f)
                   Assert.IsType(Of frmNumPad)(f)
                   For Each k In keys
                       FindAll(Of Button)(f).First(Function(b) b.Text = k).PerformClick()
                   Next
               End Sub
    End Function

    <Fact>
    Public Sub NumberPadValueLandsInReturnQty_ClampedToReturnable()
        Seed("CREDIT")
        Dim f As New frmPurchaseReturn()
        f.Show()
        FindInvoice(f, "ML-1")
        Dim grid = GetField(Of DataGridView)(f, "gridItems")
        ' A click on the first row's return quantity cell is what opens the number pad.
        Dim qtyCell = New DataGridViewCellEventArgs(grid.Columns("colReturnQty").Index, 0)
        Using d As New Dialogs(Pad("4", ".", "5", "OK"))
            CallPrivate(f, "Grid_CellClick", grid, qtyCell)
        End Using
        ' 4.5 × 5.25 = 23.625, shown rounded to 23.63.
        Assert.Equal(4.5D, GetSafeDec(grid.Rows(0).Cells("colReturnQty").Value))
        Assert.Equal("Return Total: AED 23.63", GetField(Of Label)(f, "lblReturnTotal").Text)
        ' 15 exceeds the nine returnable units; the second dialog is the alert, and the cell is
        ' clamped to 9.
        Using d As New Dialogs(Pad("1", "5", "OK"), Reply(DialogResult.OK))
            CallPrivate(f, "Grid_CellClick", grid, qtyCell)
            Assert.Contains("Cannot return more than purchased quantity", d.Seen(1))
        End Using
        Assert.Equal(9D, GetSafeDec(grid.Rows(0).Cells("colReturnQty").Value))

        ' A second click on the cell begins the grid's own edit before the pad opens. On the pad,
        ' 3 then Enter with the first key focused is OK, and leaving the cell keeps the value.
        grid.CurrentCell = grid.Rows(0).Cells("colReturnQty")
        grid.BeginEdit(True)
        Dim typed As Action(Of Form) = Sub(h)
                                           Pad("3")(h)
                                           PressKey(h, Keys.Enter)
                                           ' Closes the pad only if Enter left it open.
                                           If h.Visible Then h.Close()
                                       End Sub
        Using d As New Dialogs(typed)
            CallPrivate(f, "Grid_CellClick", grid, qtyCell)
        End Using
        ' Ending the grid's edit must keep the pad's value, not the one the edit began with; 3 ×
        ' 5.25 = 15.75.
        grid.EndEdit()
        Assert.Equal(3D, GetSafeDec(grid.Rows(0).Cells("colReturnQty").Value))
        Assert.Equal("Return Total: AED 15.75", GetField(Of Label)(f, "lblReturnTotal").Text)
        f.Close()
    End Sub

    <Fact>
    Public Sub ScanBarcode_PickBill_LoadsWithProductTickedAndPadOpen()
        Seed("CREDIT")
        Dim f As New frmPurchaseReturn()
        f.Show()
        ' The scan opens a bill picker for the scanned product; this selects the ML-2 row and
        ' confirms it.
        Dim pickBill As Action(Of Form) = Sub(h)
                                              Dim hg = GetField(Of DataGridView)(h, "gridInvoices")
                                              hg.ClearSelection()
                                              hg.Rows.Cast(Of DataGridViewRow).First(Function(r) CStr(r.Cells("Invoice No").Value) = "ML-2").Selected = True
                                              FindButton(h, "SELECT").PerformClick()
                                          End Sub
        Dim scan = GetField(Of TextBox)(f, "txtBarcodeScan")
        ' Yeast's barcode from Seed.
        scan.Text = "402"
        ' After the bill is picked, the pad opens for the scanned product's quantity and gets 3.
        Using d As New Dialogs(pickBill, Pad("3", "OK"))
            PressEnter(f, "BarcodeScan_KeyDown", scan)
            Assert.Contains("Yeast (PURCHASE History)", d.Seen(0))
        End Using
        Assert.Equal("ML-2", GetField(Of TextBox)(f, "txtInvoiceNo").Text)
        Dim grid = GetField(Of DataGridView)(f, "gridItems")
        Dim yeast = grid.Rows.Cast(Of DataGridViewRow).Single(Function(r) CInt(r.Cells("colID").Value) = other)
        Dim flour = grid.Rows.Cast(Of DataGridViewRow).Single(Function(r) CInt(r.Cells("colID").Value) = prod)
        Assert.True(CBool(yeast.Cells("colSelect").Value))
        Assert.Equal(3D, GetSafeDec(yeast.Cells("colReturnQty").Value))
        Assert.False(CBool(flour.Cells("colSelect").Value))
        ' Only Yeast counts: ML-2 has 4 for 8, so 2 each, and 3 × 2 = 6.00; Flour on the same bill
        ' stays unticked.
        Assert.Equal("Return Total: AED 6.00", GetField(Of Label)(f, "lblReturnTotal").Text)
        f.Close()
    End Sub

End Class
