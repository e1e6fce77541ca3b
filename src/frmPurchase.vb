' Loading fills the header fields and the grid. CurrentSuppID, CurrentPayType and OldGrandTotal
' are captured from the stored header at that point and kept until SavePurchase, which needs them
' to settle the supplier's side. Each committed cell edit reruns UpdateTotals, and saving calls it
' once more, so the grid's VAT and Total cells are what get written. Every database step opens the
' shared dbConn through ConnectDB and closes it in a Finally block. All writes in a save share one
' transaction, including AdjustStock's stock updates.
Imports MySql.Data.MySqlClient

''' <summary>
''' Edits a saved purchase. The caller sets EditPurchaseID and shows the form modally; LoadPurchase
''' fills the header and the lines, the user changes the supplier invoice number and each line's
''' quantity or cost (excluding VAT), and SavePurchase rewrites the purchase in one transaction,
''' then closes with DialogResult.OK so the caller reloads its list.
''' </summary>
Public Class frmPurchase
    Inherits Form

    ''' <summary>
    ''' Must be set before the form loads. With 0 or an unknown ID, LoadPurchase alerts "Purchase
    ''' not found." and the grid stays empty.
    ''' </summary>
    Public EditPurchaseID As Integer = 0
    ' frmQuickPurchase gives the same editor its own title.
    Protected FormTitle As String = "Edit Purchase"

    Private gridItems As DataGridView
    Private txtInvoiceNo As TextBox
    Private lblInfo As Label
    Private lblTotal As Label

    ''' <summary>
    ''' These three are read once in LoadPurchase. SavePurchase uses the payment type to choose the
    ''' ledger path and uses OldGrandTotal to work out the difference.
    ''' </summary>
    Private CurrentSuppID As Integer = 0
    Private CurrentPayType As String = ""
    Private OldGrandTotal As Decimal = 0

    Private Sub frmPurchase_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = FormTitle
        Me.Size = New Size(900, 540)
        Me.BackColor = Color.WhiteSmoke
        Me.FormBorderStyle = FormBorderStyle.None
        SetupLayout()
        ApplyTheme(Me)
        LoadPurchase()
    End Sub

    ''' <summary>
    ''' Added grid, header panel, title bar, so they stack title bar, header, grid from the top.
    ''' </summary>
    Private Sub SetupLayout()
        ' CellSelect lets each Qty or Cost cell be edited on its own. The read-only columns below
        ' reject edits.
        gridItems = New DataGridView With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False, .RowHeadersVisible = False, .SelectionMode = DataGridViewSelectionMode.CellSelect, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill, .BackgroundColor = Color.White}
        gridItems.Columns.Add("colID", "ID")
        gridItems.Columns("colID").Visible = False
        gridItems.Columns.Add("colName", "Item Name")
        gridItems.Columns.Add("colQty", "Qty")
        gridItems.Columns.Add("colCost", "Cost (excl. VAT)")
        gridItems.Columns.Add("colVAT", "VAT")
        gridItems.Columns.Add("colTotal", "Total")
        For Each c As String In {"colName", "colVAT", "colTotal"}
            gridItems.Columns(c).ReadOnly = True
        Next
        For Each c As String In {"colQty", "colCost"}
            gridItems.Columns(c).DefaultCellStyle.BackColor = Color.LightYellow
        Next
        ' Totals are recomputed when an edit is committed, not on every keystroke.
        AddHandler gridItems.CellEndEdit, Sub() UpdateTotals()
        Me.Controls.Add(gridItems)

        Dim pnlHead As New Panel With {.Dock = DockStyle.Top, .Height = 80, .BackColor = Color.White}
        Me.Controls.Add(pnlHead)
        lblInfo = New Label With {.Location = New Point(15, 10), .AutoSize = True, .Font = New Font("Segoe UI", 11, FontStyle.Bold)}
        pnlHead.Controls.Add(lblInfo)
        pnlHead.Controls.Add(New Label With {.Text = "Supp Inv No:", .Location = New Point(15, 47), .AutoSize = True})
        txtInvoiceNo = New TextBox With {.Location = New Point(115, 44), .Width = 180, .Font = New Font("Segoe UI", 10)}
        pnlHead.Controls.Add(txtInvoiceNo)

        Dim pnlTop As New Panel With {.Dock = DockStyle.Top, .Height = 40, .BackColor = Color.FromArgb(227, 230, 234)}
        Me.Controls.Add(pnlTop)
        MakeDraggable(pnlTop)
        Dim lblTopHead As New Label With {.Text = FormTitle, .ForeColor = Color.Black, .Font = New Font("Segoe UI", 16, FontStyle.Bold), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .Padding = New Padding(15, 0, 0, 0)}
        pnlTop.Controls.Add(lblTopHead)
        MakeDraggable(lblTopHead)
        Dim btnClose As New Button With {.Text = "✖", .Dock = DockStyle.Right, .Width = 60, .BackColor = Color.IndianRed, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 16, FontStyle.Bold)}
        btnClose.FlatAppearance.BorderSize = 0
        AddHandler btnClose.Click, Sub() Me.Close()
        pnlTop.Controls.Add(btnClose)

        Dim pnlFoot As New Panel With {.Dock = DockStyle.Bottom, .Height = 80, .BackColor = Color.FromArgb(240, 240, 240)}
        Me.Controls.Add(pnlFoot)
        lblTotal = New Label With {.Text = "Total: AED 0.00", .Font = New Font("Segoe UI", 14, FontStyle.Bold), .ForeColor = Color.DarkBlue, .Location = New Point(15, 25), .AutoSize = True}
        pnlFoot.Controls.Add(lblTotal)
        Dim btnSave As New Button With {.Text = "💾 SAVE CHANGES", .Size = New Size(200, 50), .Location = New Point(650, 15), .BackColor = Color.DarkOrange, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 12, FontStyle.Bold)}
        AddHandler btnSave.Click, AddressOf SavePurchase
        pnlFoot.Controls.Add(btnSave)
        gridItems.BringToFront()
    End Sub

    Private Sub LoadPurchase()
        Try
            If ConnectDB() Then
                ' The LEFT JOIN keeps the header even when its supplier row is gone; the name then
                ' shows as 'Unknown'.
                Dim cmdH As New MySqlCommand("SELECT h.*, IFNULL(s.company_name, 'Unknown') AS sname FROM purchase_header h LEFT JOIN suppliers s ON h.supp_id = s.supp_id WHERE h.purchase_id = @id", dbConn)
                cmdH.Parameters.AddWithValue("@id", EditPurchaseID)
                Using rdr As MySqlDataReader = cmdH.ExecuteReader()
                    If Not rdr.Read() Then
                        Alert("Purchase not found.", "")
                        ' Returning inside the Try still runs the Finally block, so the connection
                        ' is closed.
                        Return
                    End If
                    ' A null supplier becomes 0; a credit save then updates no supplier row.
                    CurrentSuppID = CInt(If(IsDBNull(rdr("supp_id")), 0, rdr("supp_id")))
                    ' Upper-cased so the "CREDIT" test in SavePurchase ignores how the value was
                    ' stored.
                    CurrentPayType = rdr("payment_type").ToString().ToUpper()
                    OldGrandTotal = Convert.ToDecimal(rdr("grand_total"))
                    txtInvoiceNo.Text = rdr("supp_inv_no").ToString()
                    lblInfo.Text = "Supplier: " & rdr("sname").ToString() & "    Payment: " & CurrentPayType & "    Date: " & Convert.ToDateTime(rdr("txn_date")).ToString("dd-MM-yyyy")
                End Using

                Dim cmdI As New MySqlCommand("SELECT d.prod_id, IFNULL(p.item_name, 'Unknown') AS item_name, d.qty, d.cost_price FROM purchase_details d LEFT JOIN products p ON d.prod_id = p.prod_id WHERE d.purchase_id = @id", dbConn)
                cmdI.Parameters.AddWithValue("@id", EditPurchaseID)
                gridItems.Rows.Clear()
                Using rI As MySqlDataReader = cmdI.ExecuteReader()
                    While rI.Read()
                        ' VAT and Total start at 0 and are filled in by UpdateTotals below.
                        gridItems.Rows.Add(rI("prod_id"), rI("item_name"), Convert.ToDecimal(rI("qty")), Convert.ToDecimal(rI("cost_price")), 0, 0)
                    End While
                End Using
                UpdateTotals()
            End If
        Catch ex As Exception
            Alert("Error loading purchase: " & ex.Message, "")
        Finally
            DisconnectDB()
        End Try
    End Sub

    ''' <summary>
    ''' Each line's total is qty × cost plus 5% VAT, rounded to fils; the VAT is then split off the
    ''' total as the return screens do (total / 1.05). Returns the grand total.
    ''' </summary>
    Private Function UpdateTotals() As Decimal
        Dim tot As Decimal = 0
        For Each row As DataGridViewRow In gridItems.Rows
            ' Math.Round defaults to rounding half to even. For example, qty 3 × cost 10.00 × 1.05
            ' = 31.50, and the VAT is 31.50 − 30.00 = 1.50. Qty 1 × 0.333 gives 0.34965, which
            ' rounds to 0.35, with VAT shown as 0.02.
            Dim lineTotal As Decimal = Math.Round(GetSafeDec(row.Cells("colQty").Value) * GetSafeDec(row.Cells("colCost").Value) * 1.05D, 2)
            row.Cells("colVAT").Value = (lineTotal - lineTotal / 1.05D).ToString("N2")
            ' Cells hold "N2" strings, for example "1,050.00". SavePurchase reads this text back
            ' as the line total.
            row.Cells("colTotal").Value = lineTotal.ToString("N2")
            tot += lineTotal
        Next
        lblTotal.Text = "Total: AED " & tot.ToString("N2")
        Return tot
    End Function

    ''' <summary>
    ''' Old lines out of stock and deleted, new lines in and added to stock, header updated, and the
    ''' supplier's side moved to the new total, all in one transaction.
    ''' </summary>
    Private Sub SavePurchase(sender As Object, e As EventArgs)
        ' Commits a cell still being edited so its value is counted before the totals are taken.
        gridItems.EndEdit()
        Dim newTotal As Decimal = UpdateTotals()
        ' The excl-VAT and VAT figures are derived from the rounded grand total. For example,
        ' 31.50 gives 30.00 excl. VAT and 1.50 VAT.
        Dim exVat As Decimal = newTotal / 1.05D
        Dim invNo As String = txtInvoiceNo.Text.Trim()

        Try
            If ConnectDB() Then
                ' Every command below is given this transaction. Any exception rolls back the
                ' stock changes, lines, header and ledger together.
                Dim trans = dbConn.BeginTransaction()
                Try
                    ' 1. Take the old quantities back out of stock, then delete the old lines
                    Dim cmdOld As New MySqlCommand("SELECT prod_id, qty FROM purchase_details WHERE purchase_id = @id", dbConn, trans)
                    cmdOld.Parameters.AddWithValue("@id", EditPurchaseID)
                    ' The old lines are collected into a list first because the reader must be
                    ' closed before AdjustStock can run commands on the same connection.
                    Dim oldItems As New List(Of KeyValuePair(Of Integer, Decimal))
                    Using rOld = cmdOld.ExecuteReader()
                        While rOld.Read()
                            oldItems.Add(New KeyValuePair(Of Integer, Decimal)(CInt(rOld("prod_id")), CDec(rOld("qty"))))
                        End While
                    End Using
                    For Each item In oldItems
                        ' A negative adjustment removes what the old lines had added to stock.
                        AdjustStock(item.Key, -item.Value, trans)
                    Next
                    Dim cmdDel As New MySqlCommand("DELETE FROM purchase_details WHERE purchase_id = @id", dbConn, trans)
                    cmdDel.Parameters.AddWithValue("@id", EditPurchaseID)
                    cmdDel.ExecuteNonQuery()

                    ' 2. New lines; a line set to 0 is dropped
                    For Each row As DataGridViewRow In gridItems.Rows
                        Dim qty As Decimal = GetSafeDec(row.Cells("colQty").Value)
                        ' A line with qty 0 or less is not inserted again, so it drops out of the
                        ' purchase. Its old stock was already taken out in step 1.
                        If qty <= 0 Then Continue For
                        Dim prid As Integer = Convert.ToInt32(row.Cells("colID").Value)
                        ' Read back from the grid as UpdateTotals wrote it, so the saved amounts
                        ' match what is shown.
                        Dim lineTotal As Decimal = GetSafeDec(row.Cells("colTotal").Value)
                        Dim lineExVat As Decimal = lineTotal / 1.05D
                        Dim cmdDet As New MySqlCommand("INSERT INTO purchase_details (purchase_id, prod_id, qty, cost_price, vat_amt, total_amt) VALUES (@pid, @prid, @qty, @cost, @vat, @tot)", dbConn, trans)
                        cmdDet.Parameters.AddWithValue("@pid", EditPurchaseID)
                        cmdDet.Parameters.AddWithValue("@prid", prid)
                        cmdDet.Parameters.AddWithValue("@qty", qty)
                        cmdDet.Parameters.AddWithValue("@cost", GetSafeDec(row.Cells("colCost").Value))
                        cmdDet.Parameters.AddWithValue("@vat", lineTotal - lineExVat)
                        cmdDet.Parameters.AddWithValue("@tot", lineTotal)
                        cmdDet.ExecuteNonQuery()
                        ' For example, a line edited from 5 to 3 does −5 in step 1 and +3 here, a
                        ' net change of −2.
                        AdjustStock(prid, qty, trans)
                    Next

                    ' 3. Header
                    Dim cmdUpd As New MySqlCommand("UPDATE purchase_header SET supp_inv_no = @inv, total_amount_excl_vat = @exv, total_vat_amount = @vat, grand_total = @gt WHERE purchase_id = @id", dbConn, trans)
                    cmdUpd.Parameters.AddWithValue("@inv", invNo)
                    cmdUpd.Parameters.AddWithValue("@exv", exVat)
                    cmdUpd.Parameters.AddWithValue("@vat", newTotal - exVat)
                    cmdUpd.Parameters.AddWithValue("@gt", newTotal)
                    cmdUpd.Parameters.AddWithValue("@id", EditPurchaseID)
                    cmdUpd.ExecuteNonQuery()

                    ' 4. Supplier side: a credit purchase moves the balance by the difference and
                    ' records it; a cash or card purchase's own ledger rows take the new total.
                    Dim diff As Decimal = newTotal - OldGrandTotal
                    If CurrentPayType = "CREDIT" Then
                        If diff <> 0 Then
                            ' A positive diff raises the balance and a negative one lowers it.
                            Dim cmdBal As New MySqlCommand("UPDATE suppliers SET balance = balance + @diff WHERE supp_id = @sid", dbConn, trans)
                            cmdBal.Parameters.AddWithValue("@diff", diff)
                            cmdBal.Parameters.AddWithValue("@sid", CurrentSuppID)
                            cmdBal.ExecuteNonQuery()

                            ' The balance subquery runs inside the same transaction after the
                            ' update above, so the ledger row records the new balance.
                            Dim cmdLog As New MySqlCommand("INSERT INTO supplier_ledger (supp_id, txn_date, description, debit, credit, balance, purchase_id) VALUES (@sid, NOW(), @desc, @deb, @cred, (SELECT balance FROM suppliers WHERE supp_id=@sid), @pid)", dbConn, trans)
                            cmdLog.Parameters.AddWithValue("@sid", CurrentSuppID)
                            cmdLog.Parameters.AddWithValue("@desc", "Purchase Edit Inv: " & invNo)
                            ' A negative diff is recorded as a debit and a positive one as a
                            ' credit. For example, −5.50 gives debit 5.50 and credit 0.
                            cmdLog.Parameters.AddWithValue("@deb", If(diff < 0, -diff, 0))
                            cmdLog.Parameters.AddWithValue("@cred", If(diff > 0, diff, 0))
                            cmdLog.Parameters.AddWithValue("@pid", EditPurchaseID)
                            cmdLog.ExecuteNonQuery()
                        End If
                    Else
                        ' Each ledger row of this purchase keeps its side: a nonzero credit or
                        ' debit becomes the new total, and a zero stays zero. Neither
                        ' suppliers.balance nor the ledger's balance column is changed.
                        Dim cmdLedg As New MySqlCommand("UPDATE supplier_ledger SET credit = IF(credit <> 0, @gt, 0), debit = IF(debit <> 0, @gt, 0) WHERE purchase_id = @id", dbConn, trans)
                        cmdLedg.Parameters.AddWithValue("@gt", newTotal)
                        cmdLedg.Parameters.AddWithValue("@id", EditPurchaseID)
                        cmdLedg.ExecuteNonQuery()
                    End If

                    trans.Commit()
                    ' Runs only after the commit, so a failed save leaves the cache untouched.
                    InvalidateCache()
                    Alert("Purchase Updated Successfully!", "")
                    Me.DialogResult = DialogResult.OK
                    Me.Close()
                Catch ex As Exception
                    ' AdjustStock ran on the same transaction, so the rollback undoes the stock
                    ' changes as well.
                    trans.Rollback()
                    MsgBox("Transaction Failed: " & ex.Message, MsgBoxStyle.Critical)
                End Try
            End If
        Catch ex As Exception
            MsgBox("Database Error: " & ex.Message, MsgBoxStyle.Critical)
        Finally
            DisconnectDB()
        End Try
    End Sub

    ' Stock of 'General Items' is never adjusted, as on the other screens.
    Private Sub AdjustStock(prodID As Integer, qty As Decimal, trans As MySqlTransaction)
        ' A product ID with no matching row updates nothing and raises no error.
        Dim cmd As New MySqlCommand("UPDATE products SET stock_qty = stock_qty + @q WHERE prod_id = @id AND item_name != 'General Items'", dbConn, trans)
        cmd.Parameters.AddWithValue("@q", qty)
        cmd.Parameters.AddWithValue("@id", prodID)
        cmd.ExecuteNonQuery()
    End Sub

End Class
