''' <summary>
''' Checks the purchase history form: listing, search, return marks, selection mode, voiding, and
''' editing through each editor a row can open. Seed builds a credit purchase GF-100 with one ledger
''' row, a quick cash purchase OC-7 with its purchase and payment ledger rows, and a return PR-1
''' pointing back at GF-100. EditRow signs in, selects a row and presses EDIT; Amount then reads
''' that row's total from the refreshed grid, so the edit tests check the list and the database
''' together.
''' </summary>
Public Class PurchaseHistoryTests

    Private Function Seed(ByRef prod As Integer, ByRef supp As Integer) As Integer
        ResetDb()
        prod = AddProduct("Sugar", "SG", "301", 20)
        supp = CInt(Exec("INSERT INTO suppliers (company_name, balance) VALUES ('Gulf Foods', 500)"))
        Dim other = CInt(Exec("INSERT INTO suppliers (company_name) VALUES ('Other Co')"))
        Dim salt = AddProduct("Salt", "ST", "302", 5)
        ' GF-100's lines come to 300 + 21 = 321, the amount the ledger row below credits to the
        ' supplier.
        Dim pid = AddPurchase("GF-100", supp, "CREDIT", "", Line(prod, 10, 300D), Line(salt, 2, 21D))
        Exec($"INSERT INTO supplier_ledger (supp_id, txn_date, description, debit, credit, balance, purchase_id) VALUES ({supp}, NOW(), 'Purchase (CREDIT) Inv GF-100', 0, 321, 500, {pid})")
        Dim quick = AddPurchase("OC-7", other, "CASH", "QUICK PURCHASE", Line(prod, 1, 21D))
        Exec($"INSERT INTO supplier_ledger (supp_id, txn_date, description, debit, credit, balance, purchase_id) VALUES ({other}, NOW(), 'Purchase (CASH) Inv OC-7', 0, 21, 21, {quick}), ({other}, NOW(), 'CASH Payment Inv OC-7', 21, 0, 0, {quick})")
        ' return_ref holds GF-100's purchase_id, linking the return to it.
        Dim ret = AddPurchase("PR-1", supp, "CREDIT", "", Line(prod, -2, -60D))
        Exec($"UPDATE purchase_header SET is_return=1, return_ref='{pid}' WHERE purchase_id={ret}")
        Return pid
    End Function

    <Fact>
    Public Sub ListsPurchases_SearchTotalAndReturnMark()
        Seed(0, 0)
        Dim f As New frmPurchaseHistory()
        f.Show()
        Dim grid = GetField(Of DataGridView)(f, "gridHistory")
        Assert.Equal(3, grid.Rows.Count)
        ' The total nets all three: 321 + 21 − 60 = 282, and only the return's supplier name
        ' carries the [RETURN] mark.
        Assert.Equal("282.00", GetField(Of Label)(f, "lblTotalValue").Text)
        Assert.Single(grid.Rows.Cast(Of DataGridViewRow), Function(r) CStr(r.Cells("company_name").Value) = "[RETURN] Gulf Foods")

        GetField(Of TextBox)(f, "txtSearch").Text = "OC-7"
        Assert.Equal(1, grid.Rows.Count)
        Assert.Equal("21.00", GetField(Of Label)(f, "lblTotalValue").Text)
        ' Search covers invoice numbers and, in any case, supplier names: gulf finds GF-100 and
        ' PR-1.
        GetField(Of TextBox)(f, "txtSearch").Text = "gulf"
        Assert.Equal(2, grid.Rows.Count)
        f.Close()
    End Sub

    <Fact>
    Public Sub SelectionMode_DoubleClickHandsBackThePurchase()
        Dim pid = Seed(0, 0)
        Dim f As New frmPurchaseHistory With {.IsSelectionMode = True}
        f.Show()
        ' In selection mode the delete button is hidden, and double-clicking hands back both the
        ' id and the invoice number.
        Assert.False(GetField(Of Button)(f, "btnDelete").Visible)
        Dim grid = GetField(Of DataGridView)(f, "gridHistory")
        Dim idx = grid.Rows.Cast(Of DataGridViewRow).First(Function(r) CStr(r.Cells("supp_inv_no").Value) = "GF-100").Index
        CallPrivate(f, "Grid_DoubleClick", grid, New DataGridViewCellEventArgs(0, idx))
        Assert.Equal(DialogResult.OK, f.DialogResult)
        Assert.Equal(pid, f.SelectedPurchaseID)
        Assert.Equal("GF-100", f.SelectedInvoiceNo)
    End Sub

    <Fact>
    Public Sub VoidCreditPurchase_ReversesStockBalanceAndLedger()
        Dim prod, supp As Integer
        Dim pid = Seed(prod, supp)
        ' The void runs with a user signed in by PIN 1234.
        Assert.True(SignIn("1234"))
        Dim f As New frmPurchaseHistory()
        f.Show()
        Dim grid = GetField(Of DataGridView)(f, "gridHistory")
        grid.ClearSelection()
        grid.Rows.Cast(Of DataGridViewRow).First(Function(r) CStr(r.Cells("supp_inv_no").Value) = "GF-100").Selected = True
        ' The two Yes replies answer the confirmations and OK the last message, whose text must
        ' report success.
        Using d As New Dialogs(Reply(DialogResult.Yes), Reply(DialogResult.Yes), Reply(DialogResult.OK))
            f.DeletePurchase(Nothing, Nothing)
            Assert.Contains("Voided Successfully", d.Seen(2))
        End Using
        ' Voiding undoes GF-100: Sugar stock 20 − 10 = 10, supplier balance 500 − 321 = 179, a
        ' reversal ledger row debiting 321, and the header and its detail rows deleted, leaving
        ' two rows listed.
        Assert.Equal(10D, Dec($"SELECT stock_qty FROM products WHERE prod_id={prod}"))
        Assert.Equal(179D, Dec($"SELECT balance FROM suppliers WHERE supp_id={supp}"))
        Assert.Equal(179D, Dec($"SELECT balance FROM supplier_ledger WHERE description='Voided Purchase Reversal (GF-100)' AND debit=321"))
        Assert.Equal(0L, Scalar($"SELECT COUNT(*) FROM purchase_details WHERE purchase_id={pid}"))
        Assert.Equal(0L, Scalar($"SELECT COUNT(*) FROM purchase_header WHERE purchase_id={pid}"))
        Assert.Equal(2, grid.Rows.Count)
        f.Close()
    End Sub

    ' Opens EDIT on the row with that invoice number; the editor is answered by edit.
    Private Function EditRow(invNo As String, edit As Action(Of Form)) As frmPurchaseHistory
        Assert.True(SignIn("1234"))
        Dim f As New frmPurchaseHistory()
        f.Show()
        Dim grid = GetField(Of DataGridView)(f, "gridHistory")
        grid.ClearSelection()
        grid.Rows.Cast(Of DataGridViewRow).First(Function(r) CStr(r.Cells("supp_inv_no").Value) = invNo).Selected = True
        Using d As New Dialogs(edit)
            FindButton(f, "EDIT").PerformClick()
        End Using
        Return f
    End Function

    ''' <summary>
    ''' Reads grand_total from the grid row with that invoice number, so it sees what the list shows
    ''' after the editor closes.
    ''' </summary>
    Private Function Amount(f As frmPurchaseHistory, invNo As String) As Decimal
        Return Convert.ToDecimal(GetField(Of DataGridView)(f, "gridHistory").Rows.Cast(Of DataGridViewRow).First(Function(r) CStr(r.Cells("supp_inv_no").Value) = invNo).Cells("grand_total").Value)
    End Function

    <Fact>
    Public Sub EditCreditPurchase_RewritesLinesStockHeaderAndSupplierLedger()
        Dim prod, supp As Integer
        Dim pid = Seed(prod, supp)
        ' Sets Sugar to 12 at 25, zeroes Salt's line and renames the invoice.
        Dim edit As Action(Of Form) = Sub(h)
                                          Assert.IsType(Of frmPurchase)(h)
                                          Dim g = FindAll(Of DataGridView)(h).First()
                                          g.Rows(0).Cells("colQty").Value = 12
                                          g.Rows(0).Cells("colCost").Value = 25
                                          g.Rows(1).Cells("colQty").Value = 0
                                          FindAll(Of TextBox)(h).First().Text = "GF-100A"
                                          FindButton(h, "SAVE").PerformClick()
                                      End Sub
        Dim f = EditRow("GF-100", edit)
        ' 12 × 25 = 300 plus 15 VAT gives 315; the zero-quantity Salt line is dropped, leaving one
        ' detail row.
        Assert.Equal(315D, Amount(f, "GF-100A"))
        Assert.Equal(315D, Dec($"SELECT grand_total FROM purchase_header WHERE purchase_id={pid}"))
        Assert.Equal(300D, Dec($"SELECT total_amount_excl_vat FROM purchase_header WHERE purchase_id={pid}"))
        Assert.Equal(1L, Scalar($"SELECT COUNT(*) FROM purchase_details WHERE purchase_id={pid}"))
        Assert.Equal(15D, Dec($"SELECT vat_amt FROM purchase_details WHERE purchase_id={pid} AND qty=12 AND cost_price=25"))
        ' Stock moves by the difference: Sugar 20 + (12 − 10) = 22, Salt 5 − 2 = 3.
        Assert.Equal(22D, Dec($"SELECT stock_qty FROM products WHERE prod_id={prod}"))
        Assert.Equal(3D, Dec("SELECT stock_qty FROM products WHERE item_name='Salt'"))
        ' The total fell 321 − 315 = 6, so the supplier is debited 6: 500 − 6 = 494, also the new
        ' ledger row's balance.
        Assert.Equal(494D, Dec($"SELECT balance FROM suppliers WHERE supp_id={supp}"))
        Assert.Equal(494D, Dec($"SELECT balance FROM supplier_ledger WHERE purchase_id={pid} AND debit=6 AND credit=0"))
        f.Close()
    End Sub

    <Fact>
    Public Sub EditQuickCashPurchase_LedgerRowsTakeTheNewTotal()
        Seed(0, 0)
        Dim edit As Action(Of Form) = Sub(h)
                                          Assert.IsType(Of frmQuickPurchase)(h)
                                          FindAll(Of DataGridView)(h).First().Rows(0).Cells("colQty").Value = 2
                                          FindButton(h, "SAVE").PerformClick()
                                      End Sub
        Dim f = EditRow("OC-7", edit)
        ' Doubling the single 21 line gives 42, and both the purchase and the payment ledger rows
        ' take that amount.
        Assert.Equal(42D, Amount(f, "OC-7"))
        Assert.Equal(42D, Dec("SELECT credit FROM supplier_ledger WHERE description='Purchase (CASH) Inv OC-7' AND debit=0"))
        Assert.Equal(42D, Dec("SELECT debit FROM supplier_ledger WHERE description='CASH Payment Inv OC-7' AND credit=0"))
        f.Close()
    End Sub

    <Fact>
    Public Sub EditReturn_HistoryShowsTheNewAmount()
        Seed(0, 0)
        Dim edit As Action(Of Form) = Sub(h)
                                          Assert.IsType(Of frmPurchaseReturn)(h)
                                          GetField(Of DataGridView)(h, "gridItems").Rows(0).Cells("colReturnQty").Value = 3
                                          GetField(Of Button)(h, "btnProcess").PerformClick()
                                      End Sub
        Dim f = EditRow("PR-1", edit)
        ' The return was −60 for 2, −30 each, so 3 gives −90.
        Assert.Equal(-90D, Amount(f, "PR-1"))
        f.Close()
    End Sub

End Class
