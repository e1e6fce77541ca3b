''' <summary>
''' Tests the supplier ledger screen on one seeded supplier whose ledger holds a credit purchase, a
''' cash purchase with its matching payment and a plain payment, ending at 250, plus a stored return
''' against the credit purchase. The tests pick the supplier from the list or through the search
''' dialog, show the ledger grouped per purchase with period totals, and write an HTML statement and
''' a clipboard image of the whole grid.
''' </summary>
Public Class SupplierLedgerTests

    ''' <summary>
    ''' Id of the supplier whose ledger is seeded; set by OpenShown.
    ''' </summary>
    Private supp As Integer

    Private Function OpenShown() As frmSupplierLedger
        ResetDb()
        Dim p = AddProduct("Salt", "SL", "501", 0)
        ' Inserted first, so the list's name order differs from insertion order.
        Exec("INSERT INTO suppliers (company_name, balance) VALUES ('Zeta Trading', 0)")
        supp = CInt(Exec("INSERT INTO suppliers (company_name, balance) VALUES ('Alpha Foods', 250)"))
        Dim p1 = AddPurchase("A-1", supp, "CREDIT", "", Line(p, 10, 300D))
        Dim p2 = AddPurchase("A-2", supp, "CASH", "", Line(p, 5, 100D))
        Dim r1 = AddPurchase("PR-A", supp, "CREDIT", "", Line(p, -1, -30D))
        Exec($"UPDATE purchase_header SET is_return=1, return_ref='{p1}' WHERE purchase_id={r1}")
        ' Running balances go 300, 400, 300, 250; the last payment has purchase_id 0, tied to no
        ' purchase.
        Exec($"INSERT INTO supplier_ledger (supp_id, txn_date, description, debit, credit, balance, purchase_id) VALUES
              ({supp}, NOW(), 'Purchase (CREDIT) Inv A-1', 0, 300, 300, {p1}),
              ({supp}, NOW(), 'Purchase (CASH) Inv A-2', 0, 100, 400, {p2}),
              ({supp}, NOW(), 'CASH Payment Inv A-2', 100, 0, 300, {p2}),
              ({supp}, NOW(), 'Payment to supplier', 50, 0, 250, 0)")
        Dim f As New frmSupplierLedger()
        f.Show()
        Return f
    End Function

    <Fact>
    Public Sub SupplierList_AndSearchAddPick()
        Dim f = OpenShown()
        Dim cmb = GetField(Of ComboBox)(f, "cmbSupplier")
        ' Suppliers are listed by name, not by insertion.
        Assert.Equal({"Alpha Foods", "Zeta Trading"}, cmb.Items.Cast(Of DataRowView).Select(Function(r) CStr(r("company_name"))).ToArray())

        ' Filters the search to one supplier, adds a new one through NEW and its name box, after
        ' which all three show with the new one selected, then picks it.
        Dim searchAddPick As Action(Of Form) = Sub(h)
                                                   Dim grid = FindAll(Of DataGridView)(h).First()
                                                   FindAll(Of TextBox)(h).First().Text = "zeta"
                                                   Assert.Equal(1, grid.Rows.Count)
                                                   FindButton(h, "NEW").PerformClick()
                                                   Assert.Equal(3, grid.Rows.Count)
                                                   Assert.Equal("Beta Traders", grid.SelectedRows(0).Cells("Company").Value)
                                                   FindButton(h, "SELECT").PerformClick()
                                               End Sub
        Using d As New Dialogs(searchAddPick, Reply(DialogResult.OK, "Beta Traders"))
            GetField(Of Button)(f, "btnSearch").PerformClick()
        End Using
        Assert.Equal("Beta Traders", cmb.Text)
        ' The supplier list is reloaded with the new supplier and shows it chosen.
        Assert.Equal(3, cmb.Items.Count)
        f.Close()
    End Sub

    <Fact>
    Public Sub ShowGroupsPerPurchase_WithBalanceAndPeriodTotals()
        Dim f = OpenShown()
        GetField(Of ComboBox)(f, "cmbSupplier").SelectedValue = supp
        GetField(Of Button)(f, "btnShow").PerformClick()
        Dim grid = GetField(Of DataGridView)(f, "gridLedger")
        ' Four ledger rows become three: the cash purchase and its payment merge into one Quick
        ' Purchase (CASH) row with 100 paid and nothing owed.
        Assert.Equal(3, grid.Rows.Count)
        Assert.Equal("Quick Purchase (CASH)", grid.Rows(1).Cells("Description").Value)
        Assert.Equal(100D, Convert.ToDecimal(grid.Rows(1).Cells("Paid").Value))
        Assert.Equal(0D, Convert.ToDecimal(grid.Rows(1).Cells("Purchased").Value))
        Assert.Equal(300D, Convert.ToDecimal(grid.Rows(0).Cells("Purchased").Value))
        Assert.Equal("Current Balance: AED 250.00", GetField(Of Label)(f, "lblBalanceDisplay").Text)
        ' Period purchases 300 + 100 = 400; returns are the stored 30; the balance is the
        ' supplier's 250.
        Assert.Equal("Total Purchase (Period): AED 400.00", GetField(Of Label)(f, "lblTotalPurchase").Text)
        Assert.Equal("Total Returns (Period): AED 30.00", GetField(Of Label)(f, "lblTotalReturn").Text)
        f.Close()
    End Sub

    <Fact>
    Public Sub GenerateWritesHtmlStatement_AndShareCopiesImage()
        Dim f = OpenShown()
        ' Forty extra rows make the grid taller than the screen, so the image must hold rows that
        ' are not displayed.
        For i = 1 To 40
            Exec($"INSERT INTO supplier_ledger (supp_id, txn_date, description, debit, credit, balance, purchase_id) VALUES ({supp}, NOW(), 'Payment {i}', 1, 0, 250, 0)")
        Next
        GetField(Of ComboBox)(f, "cmbSupplier").SelectedValue = supp
        GetField(Of Button)(f, "btnShow").PerformClick()
        Dim grid = GetField(Of DataGridView)(f, "gridLedger")
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), "belbetor-" & Guid.NewGuid().ToString("N"))
        Global.BelbeTor.My.MySettings.Default("BillSaveFolder") = folder
        Using d As New Dialogs()
            GetField(Of Button)(f, "btnPrint").PerformClick()
            Assert.Contains("Report generated successfully", d.Seen(0))
        End Using
        ' The statement is written under Suppliers and the supplier's name in the save folder,
        ' with a Statement_ prefix.
        Dim file = IO.Directory.GetFiles(IO.Path.Combine(folder, "Suppliers", "Alpha Foods"), "Statement_*.html").Single()
        Dim html = IO.File.ReadAllText(file)
        Assert.Contains("<h1>Supplier Statement: Alpha Foods</h1>", html)
        Assert.Contains("<td>Quick Purchase (CASH)</td>", html)
        Assert.Contains("Current Balance: AED 250.00", html)

        Clipboard.Clear()
        ' Scrolled to its end, more rows than fit on screen.
        grid.CurrentCell = grid.Rows(grid.Rows.Count - 1).Cells(0)
        Using d As New Dialogs()
            GetField(Of Button)(f, "btnShare").PerformClick()
            Assert.Contains("copied to clipboard", d.Seen.Single())
        End Using
        Dim img = ClipboardImage()
        Assert.True(img.Width >= grid.Columns.Cast(Of DataGridViewColumn)().Where(Function(c) c.Visible).Sum(Function(c) c.Width))
        ' The first and the last row's text are in the image, below its 100-pixel title band.
        Dim rowMiddle = Function(i As Integer) 100 + grid.ColumnHeadersHeight + grid.Rows.Cast(Of DataGridViewRow)().Take(i).Sum(Function(r) r.Height) + grid.Rows(i).Height \ 2
        For Each i In {0, grid.Rows.Count - 1}
            ' A pixel darker than 0.3 brightness within the first 200 pixels of that line counts
            ' as text.
            Assert.True(Enumerable.Range(0, 200).Any(Function(x) img.GetPixel(x, rowMiddle(i)).GetBrightness() < 0.3), "row " & i)
        Next
        f.Close()
    End Sub

End Class
