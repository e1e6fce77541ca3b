Public Class PurchaseHistoryTests

    Private Function Seed(ByRef prod As Integer, ByRef supp As Integer) As Integer
        ResetDb()
        prod = AddProduct("Sugar", "SG", "301", 20)
        supp = CInt(Exec("INSERT INTO suppliers (company_name, balance) VALUES ('Gulf Foods', 500)"))
        Dim other = CInt(Exec("INSERT INTO suppliers (company_name) VALUES ('Other Co')"))
        Dim pid = AddPurchase("GF-100", supp, "CREDIT", "", Line(prod, 10, 300D))
        Exec($"INSERT INTO supplier_ledger (supp_id, txn_date, description, debit, credit, balance, purchase_id) VALUES ({supp}, NOW(), 'Purchase (CREDIT) Inv GF-100', 0, 300, 500, {pid})")
        AddPurchase("OC-7", other, "CASH", "QUICK PURCHASE", Line(prod, 1, 21D))
        Dim ret = AddPurchase("PR-1", supp, "CREDIT", "", Line(prod, -2, -60D))
        Exec($"UPDATE purchase_header SET is_return=1, return_ref='{pid}' WHERE purchase_id={ret}")
        Return pid
    End Function

    <Fact>
    Public Sub J7_ListsPurchases_SearchTotalAndReturnMark()
        Seed(0, 0)
        Dim f As New frmPurchaseHistory()
        f.Show()
        Dim grid = GetField(Of DataGridView)(f, "gridHistory")
        Assert.Equal(3, grid.Rows.Count)
        Assert.Equal("261.00", GetField(Of Label)(f, "lblTotalValue").Text)
        Assert.Single(grid.Rows.Cast(Of DataGridViewRow), Function(r) CStr(r.Cells("company_name").Value) = "[RETURN] Gulf Foods")

        GetField(Of TextBox)(f, "txtSearch").Text = "OC-7"
        Assert.Equal(1, grid.Rows.Count)
        Assert.Equal("21.00", GetField(Of Label)(f, "lblTotalValue").Text)
        GetField(Of TextBox)(f, "txtSearch").Text = "gulf"
        Assert.Equal(2, grid.Rows.Count)
        f.Close()
    End Sub

    <Fact>
    Public Sub J8_SelectionMode_DoubleClickHandsBackThePurchase()
        Dim pid = Seed(0, 0)
        Dim f As New frmPurchaseHistory With {.IsSelectionMode = True}
        f.Show()
        Assert.False(GetField(Of Button)(f, "btnDelete").Visible)
        Dim grid = GetField(Of DataGridView)(f, "gridHistory")
        Dim idx = grid.Rows.Cast(Of DataGridViewRow).First(Function(r) CStr(r.Cells("supp_inv_no").Value) = "GF-100").Index
        CallPrivate(f, "Grid_DoubleClick", grid, New DataGridViewCellEventArgs(0, idx))
        Assert.Equal(DialogResult.OK, f.DialogResult)
        Assert.Equal(pid, f.SelectedPurchaseID)
        Assert.Equal("GF-100", f.SelectedInvoiceNo)
    End Sub

    <Fact>
    Public Sub J10_VoidCreditPurchase_ReversesStockBalanceAndLedger()
        Dim prod, supp As Integer
        Dim pid = Seed(prod, supp)
        Assert.True(SignIn("1234"))
        Dim f As New frmPurchaseHistory()
        f.Show()
        Dim grid = GetField(Of DataGridView)(f, "gridHistory")
        grid.ClearSelection()
        grid.Rows.Cast(Of DataGridViewRow).First(Function(r) CStr(r.Cells("supp_inv_no").Value) = "GF-100").Selected = True
        Using d As New Dialogs(Reply(DialogResult.Yes), Reply(DialogResult.Yes), Reply(DialogResult.OK))
            f.DeletePurchase(Nothing, Nothing)
            Assert.Contains("Voided Successfully", d.Seen(2))
        End Using
        Assert.Equal(10D, Dec($"SELECT stock_qty FROM products WHERE prod_id={prod}"))
        Assert.Equal(200D, Dec($"SELECT balance FROM suppliers WHERE supp_id={supp}"))
        Assert.Equal(200D, Dec($"SELECT balance FROM supplier_ledger WHERE description='Voided Purchase Reversal (GF-100)' AND debit=300"))
        Assert.Equal(0L, Scalar($"SELECT COUNT(*) FROM purchase_details WHERE purchase_id={pid}"))
        Assert.Equal(0L, Scalar($"SELECT COUNT(*) FROM purchase_header WHERE purchase_id={pid}"))
        Assert.Equal(2, grid.Rows.Count)
        f.Close()
    End Sub

End Class
