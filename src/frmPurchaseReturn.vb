Imports MySql.Data.MySqlClient

''' <summary>
''' The form works in two modes chosen by EditPurchaseID: at zero it creates a new return from an
''' original purchase loaded by LoadInvoice, and above zero it reopens an existing return through
''' LoadReturnData. In both modes the grid rows are the shared working state. UpdateReturnTotal
''' keeps each row total and the footer label in step, and ProcessReturn reads the refund back from
''' that label and the quantities from the grid before writing everything in one transaction.
''' </summary>
Public Class frmPurchaseReturn

    ' --- Variables ---
    Dim CurrentPurchaseID As Integer = 0
    ''' <summary>
    ''' Set by LoadInvoice, where a NULL supp_id becomes 0, or by LoadReturnData. ProcessReturn uses
    ''' it for the supplier balance update and for every supplier_ledger row it inserts.
    ''' </summary>
    Dim CurrentSuppID As Integer = 0
    ''' <summary>
    ''' LoadInvoice stores this upper-cased, while LoadReturnData stores it exactly as read.
    ''' ProcessReturn compares it with "CREDIT" to choose between the balance-adjusting path and the
    ''' paired cash ledger rows, and a new return header copies it into payment_type.
    ''' </summary>
    Dim CurrentPayType As String = ""

    ' NEW: Filter Variable
    Dim ScannedProdIDOnly As Integer = 0

    ' --- For Edit Mode ---
    Public EditPurchaseID As Integer = 0
    ''' <summary>
    ''' Return headers store grand_total as a negative number, so the absolute value is kept here;
    ''' for example, a stored -52.50 becomes 52.50. In edit mode ProcessReturn adds this back to a
    ''' credit supplier's balance before subtracting the new refund.
    ''' </summary>
    Dim OldGrandTotal As Decimal = 0
    ''' <summary>
    ''' The original purchase id, read from the return header's return_ref column, which is stored
    ''' as text and converted here. LoadReturnData also copies it into CurrentPurchaseID, so
    ''' descriptions and the activity log refer to the original invoice.
    ''' </summary>
    Dim OriginalRefID As Integer = 0

    ''' <summary>
    ''' EditPurchaseID is a public field, so a caller must set it before the form is shown for this
    ''' handler to take the edit path.
    ''' </summary>
    Private Sub frmPurchaseReturn_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Size = New Size(900, 540)
        Me.WindowState = FormWindowState.Maximized
        Me.BackColor = Color.WhiteSmoke
        Me.FormBorderStyle = FormBorderStyle.None
        ' The designer creates no child controls, so every control used below is built by
        ' SetupLayout; it must run before ApplyTheme(Me) and before LoadReturnData touches the
        ' grid and labels.
        SetupLayout()
        ApplyTheme(Me) ' Apply Global Theme
        ' Edit Mode Only (Legacy)
        If EditPurchaseID > 0 Then
            ' Only runs for an existing return; the button text and colour change so the user can
            ' tell an update from a new return.
            LoadReturnData()
            btnProcess.Text = "💾 UPDATE RETURN"
            btnProcess.BackColor = Color.DarkOrange
        End If
    End Sub

    ''' <summary>
    ''' Builds all controls in code and assigns the designer-declared fields gridItems,
    ''' txtInvoiceNo, txtBarcodeScan, btnFind, btnProcess and the two total labels. WinForms lays
    ''' out docked controls from the last-added one inward, so adding the grid, then the search
    ''' panel, then the title bar stacks them title bar, search panel, grid from the top edge;
    ''' changing the Add order changes that stacking.
    ''' </summary>
    Private Sub SetupLayout()
        ' 1. Grid Area
        gridItems = New DataGridView With {.Dock = DockStyle.Top, .Height = 300, .ReadOnly = False}
        gridItems.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        gridItems.RowHeadersVisible = False
        gridItems.BackgroundColor = Color.White
        gridItems.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        gridItems.AllowUserToAddRows = False
        ' Recalculates after a typed edit, which matters for colReturnQty because it is the only
        ' text column left editable.
        AddHandler gridItems.CellEndEdit, Sub() UpdateReturnTotal()
        ' Re-use logic
        AddHandler gridItems.CellContentClick, AddressOf Grid_CellContentClick
        AddHandler gridItems.CellClick, AddressOf Grid_CellClick

        Me.Controls.Add(gridItems)
        ' Columns are created after the grid is on the form; their order must match the positional
        ' Rows.Add calls in both loaders.
        SetupGrid()

        ' 2. Header Area (Find Invoice)
        Dim pnlHead As New Panel With {.Dock = DockStyle.Top, .Height = 80, .BackColor = Color.White}
        Me.Controls.Add(pnlHead)

        Dim lblTitle As New Label With {.Text = "PURCHASE RETURN (DEBIT NOTE)", .Font = New Font("Segoe UI", 12, FontStyle.Bold), .Location = New Point(15, 10), .AutoSize = True}
        pnlHead.Controls.Add(lblTitle)

        Dim lblSearch As New Label With {.Text = "Supp Inv No:", .Location = New Point(15, 45), .AutoSize = True}
        pnlHead.Controls.Add(lblSearch)

        txtInvoiceNo = New TextBox With {.Location = New Point(115, 42), .Width = 150, .Font = New Font("Segoe UI", 10)}
        pnlHead.Controls.Add(txtInvoiceNo)

        btnFind = New Button With {.Text = "🔍 FIND", .Location = New Point(275, 40), .Size = New Size(80, 28), .BackColor = Color.SteelBlue, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        ' With an empty invoice box LoadInvoice opens the purchase picker instead of searching.
        AddHandler btnFind.Click, Sub() LoadInvoice()
        pnlHead.Controls.Add(btnFind)

        ' Barcode Scan Box (NEW)
        Dim lblScan As New Label With {.Text = "Scan Product:", .Location = New Point(380, 45), .AutoSize = True}
        pnlHead.Controls.Add(lblScan)

        txtBarcodeScan = New TextBox With {.Location = New Point(475, 42), .Width = 180, .Font = New Font("Segoe UI", 10), .BackColor = Color.LightYellow}
        pnlHead.Controls.Add(txtBarcodeScan)
        ' Enter in this box starts the product-first path, which fills txtInvoiceNo and calls
        ' LoadInvoice itself.
        AddHandler txtBarcodeScan.KeyDown, AddressOf BarcodeScan_KeyDown

        ' Modern Header Bar
        Dim pnlTop As New Panel With {.Dock = DockStyle.Top, .Height = 40, .BackColor = Color.FromArgb(227, 230, 234)}
        Me.Controls.Add(pnlTop)
        MakeDraggable(pnlTop)

        Dim lblTopHead As New Label With {.Text = "Purchase Return (Debit Note)", .ForeColor = Color.Black, .Font = New Font("Segoe UI", 16, FontStyle.Bold), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .Padding = New Padding(15, 0, 0, 0)}
        pnlTop.Controls.Add(lblTopHead)
        MakeDraggable(lblTopHead)

        Dim btnClose As New Button With {.Text = "✖", .Dock = DockStyle.Right, .Width = 60, .BackColor = Color.IndianRed, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 16, FontStyle.Bold)}
        btnClose.FlatAppearance.BorderSize = 0
        AddHandler btnClose.Click, Sub() Me.Close()
        pnlTop.Controls.Add(btnClose)


        ' 3. Footer / Total
        Dim pnlFoot As New Panel With {.Dock = DockStyle.Bottom, .Height = 80, .BackColor = Color.FromArgb(240, 240, 240)}
        Me.Controls.Add(pnlFoot)

        lblOriginalTotal = New Label With {.Text = "Original Total: AED 0.00", .Font = New Font("Segoe UI", 11), .Location = New Point(15, 15), .AutoSize = True}
        pnlFoot.Controls.Add(lblOriginalTotal)

        ' ProcessReturn parses the refund by stripping the exact prefix "Return Total: AED " from
        ' this label, so any text written here or in UpdateReturnTotal must keep that prefix.
        lblReturnTotal = New Label With {.Text = "Return Total: AED 0.00", .Font = New Font("Segoe UI", 14, FontStyle.Bold), .ForeColor = Color.IndianRed, .Location = New Point(15, 45), .AutoSize = True}
        pnlFoot.Controls.Add(lblReturnTotal)

        btnProcess = New Button With {.Text = "♻ PROCESS RETURN", .Size = New Size(200, 50), .Location = New Point(650, 15), .BackColor = Color.IndianRed, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 12, FontStyle.Bold)}
        ' The only place a return is written to the database.
        AddHandler btnProcess.Click, AddressOf ProcessReturn
        pnlFoot.Controls.Add(btnProcess)
    End Sub

    ''' <summary>
    ''' Values are added by position in this order: hidden product id, selection flag, name, unit
    ''' price, available quantity, return quantity, row total. Despite its header, colSoldQty holds
    ''' the quantity still available to return, the original quantity minus earlier returns, in both
    ''' loaders.
    ''' </summary>
    Private Sub SetupGrid()
        gridItems.Columns.Clear()
        gridItems.Columns.Add("colID", "ID")
        gridItems.Columns("colID").Visible = False

        ' Explicit True/False values let Convert.ToBoolean read the cell directly everywhere the
        ' selection is tested.
        Dim chk As New DataGridViewCheckBoxColumn With {.Name = "colSelect", .HeaderText = "Return?", .Width = 70}
        chk.TrueValue = True
        chk.FalseValue = False
        gridItems.Columns.Add(chk)

        gridItems.Columns.Add("colName", "Item Name")
        gridItems.Columns("colName").ReadOnly = True

        gridItems.Columns.Add("colPrice", "Cost")
        gridItems.Columns("colPrice").ReadOnly = True

        gridItems.Columns.Add("colSoldQty", "Purchased Qty")
        gridItems.Columns("colSoldQty").ReadOnly = True

        ' Left editable, unlike the other text columns, so quantities can be typed as well as
        ' entered through the number pad.
        gridItems.Columns.Add("colReturnQty", "Return Qty")
        gridItems.Columns("colReturnQty").DefaultCellStyle.BackColor = Color.LightYellow
        gridItems.Columns("colReturnQty").DefaultCellStyle.Font = New Font("Segoe UI", 10, FontStyle.Bold)

        gridItems.Columns.Add("colTotal", "Refund Amt")
        gridItems.Columns("colTotal").ReadOnly = True
    End Sub

    ' -------------------------------------------------------------------------
    '  INTERACTION
    ' -------------------------------------------------------------------------
    Private Sub Grid_CellContentClick(sender As Object, e As DataGridViewCellEventArgs)
        ' CommitEdit is needed because a clicked checkbox keeps its new state in the editing cell
        ' until committed; without it the Value read next would still be the old state. Checking a
        ' row fills in the full available quantity, and unchecking sets the string "0", which
        ' UpdateReturnTotal reads as a number.
        If e.RowIndex >= 0 AndAlso gridItems.Columns(e.ColumnIndex).Name = "colSelect" Then
            gridItems.CommitEdit(DataGridViewDataErrorContexts.Commit)
            If Convert.ToBoolean(gridItems.Rows(e.RowIndex).Cells("colSelect").Value) Then
                gridItems.Rows(e.RowIndex).Cells("colReturnQty").Value = gridItems.Rows(e.RowIndex).Cells("colSoldQty").Value
            Else
                gridItems.Rows(e.RowIndex).Cells("colReturnQty").Value = "0"
            End If
            UpdateReturnTotal()
        End If
    End Sub

    ''' <summary>
    ''' Clicking Return Qty opens the number pad, and clicking any other cell except the checkbox
    ''' toggles the row exactly as the checkbox would. That lets a whole row act as a selection
    ''' target.
    ''' </summary>
    Private Sub Grid_CellClick(sender As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex >= 0 Then
            Dim col = gridItems.Columns(e.ColumnIndex).Name
            If col = "colReturnQty" Then
                gridItems.EndEdit()
                Dim currentVal As Decimal = 0
                If IsNumeric(gridItems.Rows(e.RowIndex).Cells("colReturnQty").Value) Then
                    currentVal = Convert.ToDecimal(gridItems.Rows(e.RowIndex).Cells("colReturnQty").Value)
                End If
                ' The pad opens seeded with the current quantity; a blank or non-numeric cell
                ' starts it at 0.
                Dim numPad As New frmNumPad("Return Qty", currentVal)
                If numPad.ShowDialog() = DialogResult.OK Then
                    ' VALIDATE: Compare with Sold Quantity
                    Dim soldQty As Decimal = Convert.ToDecimal(gridItems.Rows(e.RowIndex).Cells("colSoldQty").Value)
                    Dim returnQty As Decimal = numPad.EnteredValue

                    ' Clamped against the available quantity, not the original purchase; with 3
                    ' still returnable, entering 5 shows the alert and stores 3.
                    If returnQty > soldQty Then
                        Alert("Cannot return more than purchased quantity (" & soldQty & ")", "")
                        returnQty = soldQty
                    End If

                    ' Update cell with valid quantity
                    gridItems.Rows(e.RowIndex).Cells("colReturnQty").Value = returnQty
                    ' Auto-check if returning
                    gridItems.Rows(e.RowIndex).Cells("colSelect").Value = (returnQty > 0)
                    UpdateReturnTotal()
                End If
            ElseIf col <> "colSelect" Then
                ' The current state is read before inverting it; a row that becomes checked gets
                ' its full available quantity, and one that becomes unchecked gets 0.
                Dim isChecked = Convert.ToBoolean(gridItems.Rows(e.RowIndex).Cells("colSelect").Value)
                gridItems.Rows(e.RowIndex).Cells("colSelect").Value = Not isChecked
                If Not isChecked Then
                    gridItems.Rows(e.RowIndex).Cells("colReturnQty").Value = gridItems.Rows(e.RowIndex).Cells("colSoldQty").Value
                Else
                    gridItems.Rows(e.RowIndex).Cells("colReturnQty").Value = "0"
                End If
                UpdateReturnTotal()
            End If
        End If
    End Sub

    ' -------------------------------------------------------------------------
    '  LOADING
    ' -------------------------------------------------------------------------
    Private Sub LoadInvoice()
        ' A typed or scanned invoice number replaces a previously loaded purchase
        If txtInvoiceNo.Text.Trim <> "" AndAlso EditPurchaseID = 0 Then CurrentPurchaseID = 0

        ' An empty box opens the purchase history in selection mode. Cancelling leaves the method,
        ' and an OK with no id leaves both the box and CurrentPurchaseID empty, so the check below
        ' exits.
        If txtInvoiceNo.Text.Trim = "" Then
            Dim picker As New frmPurchaseHistory()
            picker.IsSelectionMode = True
            If picker.ShowDialog() = DialogResult.OK Then
                If picker.SelectedPurchaseID > 0 Then
                    CurrentPurchaseID = picker.SelectedPurchaseID
                    txtInvoiceNo.Text = picker.SelectedInvoiceNo
                End If
            Else
                Exit Sub
            End If
        End If

        ' Reached with either a typed number or an id from the picker; with neither there is
        ' nothing to look up.
        If txtInvoiceNo.Text.Trim = "" AndAlso CurrentPurchaseID = 0 Then Exit Sub

        ' CurrentPurchaseID no longer names the purchase on screen, so its rows go before the
        ' lookup; a refused one then leaves nothing to process.
        gridItems.Rows.Clear()

        Try
            If ConnectDB() Then
                ' A known id, from the picker or left over in edit mode, is searched by primary
                ' key; otherwise the supplier invoice number is used, and LIMIT 1 takes the first
                ' row the server returns if several headers share that number.
                Dim sql As String = "SELECT purchase_id, supp_id, payment_type, grand_total, is_return, remarks FROM purchase_header "
                If CurrentPurchaseID > 0 Then
                    sql &= "WHERE purchase_id=@id"
                Else
                    sql &= "WHERE supp_inv_no=@inv LIMIT 1"
                End If

                Dim cmd As New MySqlCommand(sql, dbConn)
                If CurrentPurchaseID > 0 Then
                    cmd.Parameters.AddWithValue("@id", CurrentPurchaseID)
                Else
                    cmd.Parameters.AddWithValue("@inv", txtInvoiceNo.Text.Trim)
                End If


                ' Every early exit below closes this reader before leaving; the Finally block
                ' calls DisconnectDB again after those exits.
                Dim rdr As MySqlDataReader = cmd.ExecuteReader
                If rdr.Read Then
                    ' CHECK IF IT IS A RETURN INVOICE
                    If rdr("is_return").ToString() = "1" Then
                        Alert("This is already a Return Invoice.", "")
                        rdr.Close()
                        DisconnectDB()
                        Exit Sub
                    End If

                    ' CHECK IF INVOICE IS VOIDED - VOIDED INVOICES SHOULD NOT BE RE-PURCHASED OR RETURNED
                    If Not IsDBNull(rdr("remarks")) AndAlso rdr("remarks").ToString().Contains("VOID") Then
                        Alert("This invoice was voided and cannot be returned.", "")
                        rdr.Close()
                        DisconnectDB()
                        Exit Sub
                    End If

                    ' Set only after both checks pass, so a rejected invoice leaves the supplier
                    ' and payment type of any earlier load unchanged. CurrentPurchaseID is taken
                    ' from the row so the item query below works even when the header was found by
                    ' invoice number.
                    CurrentPurchaseID = CInt(rdr("purchase_id"))
                    CurrentSuppID = CInt(If(IsDBNull(rdr("supp_id")), 0, rdr("supp_id")))
                    ' Upper-cased so the case-sensitive "CREDIT" test in ProcessReturn matches
                    ' however the value was stored.
                    CurrentPayType = rdr("payment_type").ToString().ToUpper
                    lblOriginalTotal.Text = "Original Total: AED " & Convert.ToDecimal(rdr("grand_total")).ToString("N2")
                Else
                    Alert("Invoice Not Found.", "")
                    rdr.Close()
                    DisconnectDB()
                    Exit Sub
                End If
                rdr.Close()

                ' Load Items: Include dynamic check for previous returns for EACH item
                ' REMOVED strict "id < " clause to allow multiple partial returns on the same invoice
                Dim sqlItems As String = "SELECT d.prod_id, p.item_name, d.cost_price, d.qty, d.total_amt, " &
                                         "COALESCE((SELECT SUM(ABS(rd.qty)) FROM purchase_details rd " &
                                         "JOIN purchase_header rh ON rd.purchase_id = rh.purchase_id " &
                                         "WHERE rh.is_return = 1 AND rh.return_ref = CAST(@id AS CHAR) AND rd.prod_id = d.prod_id), 0) AS returned_qty " &
                                         "FROM purchase_details d LEFT JOIN products p ON d.prod_id = p.prod_id " &
                                         "WHERE d.purchase_id = @id"

                Dim cmdItem As New MySqlCommand(sqlItems, dbConn)
                cmdItem.Parameters.AddWithValue("@id", CurrentPurchaseID)


                ' The grid was already emptied before the lookup; clearing it again here keeps the
                ' rows below the only ones.
                Dim r As MySqlDataReader = cmdItem.ExecuteReader
                gridItems.Rows.Clear()

                ' NEW: Count available rows to prevents empty returns
                Dim availableCount As Integer = 0

                ' Example: qty 10, returned_qty 4, total_amt 52.50 gives remainingQty 6, unitPrice
                ' 5.25 and a row total of 31.50. Lines with nothing left are not added at all.
                While r.Read
                    ' LOGIC: Qty = TotalIn - ReturnedQty - ThisReturnQty
                    Dim originalQty As Decimal = Convert.ToDecimal(r("qty"))
                    Dim totalAmt As Decimal = If(IsDBNull(r("total_amt")), 0, Convert.ToDecimal(r("total_amt")))
                    Dim returnedQty As Decimal = Convert.ToDecimal(r("returned_qty"))
                    Dim remainingQty As Decimal = originalQty - returnedQty

                    ' Only show remaining items
                    If remainingQty > 0 Then
                        Dim itemName As String = CStr(If(IsDBNull(r("item_name")), "Unknown", r("item_name")))
                        ' The unit price is taken from the line's total_amt divided by its
                        ' quantity; the zero-quantity guard avoids a division by zero.
                        Dim unitPrice As Decimal = If(originalQty > 0, totalAmt / originalQty, 0)
                        Dim rowTotal As Decimal = remainingQty * unitPrice

                        Dim rowProdID As Integer = Convert.ToInt32(r("prod_id"))

                        ' Filter Logic
                        Dim isChecked As Boolean = True
                        Dim retQty As Decimal = remainingQty
                        Dim retTotal As Decimal = rowTotal

                        ' After a barcode scan only the scanned product starts checked with its
                        ' full remaining quantity; other lines are still listed but unchecked with
                        ' 0.
                        If ScannedProdIDOnly > 0 Then
                            If rowProdID <> ScannedProdIDOnly Then
                                isChecked = False
                                retQty = 0
                                retTotal = 0
                            End If
                        End If

                        ' The price is stored as two-decimal text, and UpdateReturnTotal and
                        ' ProcessReturn parse it back, so all later totals use the rounded price
                        ' shown.
                        gridItems.Rows.Add(rowProdID, isChecked, itemName, unitPrice.ToString("N2"), remainingQty, retQty, retTotal.ToString("N2"))
                        availableCount += 1
                    End If
                End While
                ' The scan filter is cleared right after this, so it affects only the single load
                ' started by BarcodeScan_KeyDown.
                r.Close()

                ' Reset Filter Var (Important for re-load)
                ScannedProdIDOnly = 0

                ' if NO ITEMS available for return (everything already returned)
                ' Result grid empty -> show warning and return
                If availableCount = 0 Then
                    ' The grid is already empty here and UpdateReturnTotal is skipped, so the
                    ' labels are reset by hand; any refund then reads as 0 and ProcessReturn
                    ' refuses it.
                    Alert("ALL items from this invoice have already been returned previously!" & vbCrLf & _
                          "No further refunds can be processed for this receipt.", "")
                    ' Clear header
                    lblOriginalTotal.Text = "Original Total: AED 0.00"
                    lblReturnTotal.Text = "Return Total: AED 0.00"
                    Exit Sub
                End If

                ' Recomputes totals from the pre-filled quantities, which also clamps them and
                ' fills each row's colTotal.
                UpdateReturnTotal()
            End If
        Catch ex As Exception
            ' DisconnectDB in Finally runs on every path, including the early exits inside the
            ' Try.
            Alert("Error loading purchase: " & ex.Message, "")
        Finally
            DisconnectDB()
        End Try
    End Sub

    ''' <summary>
    ''' Edit mode reads three things in order: the return header by EditPurchaseID, the original
    ''' purchase it refers to, and then every line of that original with this note's own quantity.
    ''' Unlike LoadInvoice, lines with nothing left are still listed, so the whole original invoice
    ''' is visible.
    ''' </summary>
    Private Sub LoadReturnData()
        Try
            If ConnectDB() Then
                ' 1. Get Return Header
                Dim sqlH As String = "SELECT * FROM purchase_header WHERE purchase_id = @id"
                Dim cmdH As New MySqlCommand(sqlH, dbConn)
                cmdH.Parameters.AddWithValue("@id", EditPurchaseID)
                Dim rdr As MySqlDataReader = cmdH.ExecuteReader()
                If rdr.Read Then
                    CurrentSuppID = CInt(rdr("supp_id"))
                    CurrentPayType = rdr("payment_type").ToString()
                    ' Stored negative, so the absolute value is kept for the credit reversal in
                    ' ProcessReturn.
                    OldGrandTotal = Math.Abs(Convert.ToDecimal(rdr("grand_total")))
                    OriginalRefID = Convert.ToInt32(rdr("return_ref"))
                    ' The search box is locked and Find disabled, so the original reference cannot
                    ' change while editing.
                    CurrentPurchaseID = OriginalRefID ' Treat as the current Purchase context
                    txtInvoiceNo.Text = "Ref: " & OriginalRefID
                    txtInvoiceNo.ReadOnly = True
                    btnFind.Enabled = False
                End If
                rdr.Close()

                ' 2. Get Original Total
                Dim sqlOrig As String = "SELECT grand_total FROM purchase_header WHERE purchase_id = @id"
                Dim cmdOrig As New MySqlCommand(sqlOrig, dbConn)
                cmdOrig.Parameters.AddWithValue("@id", OriginalRefID)
                ' The original total comes from the header named by return_ref, which step 1 must
                ' have set.
                lblOriginalTotal.Text = "Original Total: AED " & Convert.ToDecimal(cmdOrig.ExecuteScalar()).ToString("N2")

                ' 3. Get Items (LOAD ALL Original Items + Returning Qty + Available Qty)
                ' We want to see ALL items, but allow editing based on "Available Qty" (Original - OtherReturns)
                ' Total for display is (Original - OtherReturns)

                Dim sqlI As String = "SELECT d.prod_id, p.item_name, d.total_amt, d.qty, " &
                                     "(SELECT SUM(ABS(rd.qty)) FROM purchase_details rd JOIN purchase_header rh ON rd.purchase_id = rh.purchase_id " &
                                     " WHERE rh.is_return = 1 AND rh.return_ref = CAST(@refID AS CHAR) AND rd.prod_id = d.prod_id AND rh.purchase_id != @editID) AS other_returns_qty, " &
                                     "(SELECT ABS(rd.qty) FROM purchase_details rd WHERE rd.purchase_id = @editID AND rd.prod_id = d.prod_id) AS this_return_qty " &
                                     "FROM purchase_details d LEFT JOIN products p ON d.prod_id = p.prod_id WHERE d.purchase_id = @refID"

                Dim cmdI As New MySqlCommand(sqlI, dbConn)
                cmdI.Parameters.AddWithValue("@refID", OriginalRefID)
                cmdI.Parameters.AddWithValue("@editID", EditPurchaseID)
                Dim rI As MySqlDataReader = cmdI.ExecuteReader()
                gridItems.Rows.Clear()
                While rI.Read
                    Dim origQty As Decimal = Convert.ToDecimal(rI("qty"))
                    Dim totalVal As Decimal = If(IsDBNull(rI("total_amt")), 0, Convert.ToDecimal(rI("total_amt")))

                    ' Handle potential NULLs
                    Dim othersQty As Decimal = If(IsDBNull(rI("other_returns_qty")), 0, Convert.ToDecimal(rI("other_returns_qty")))
                    ' A product that is not in this note has no matching row, so it gets 0 and
                    ' starts unchecked.
                    Dim currentRetQty As Decimal = If(IsDBNull(rI("this_return_qty")), 0, Convert.ToDecimal(rI("this_return_qty")))

                    ' Calculate available for NEW returns
                    Dim availableQty As Decimal = origQty - othersQty

                    ' Same price derivation as LoadInvoice, so an edited return prices lines
                    ' exactly as a new one would.
                    Dim priceEach As Decimal = If(origQty > 0, totalVal / origQty, 0)

                    ' Items being returned in this note start checked
                    Dim isChecked As Boolean = (currentRetQty > 0)
                    Dim lineTotal As Decimal = currentRetQty * priceEach

                    ' Every original line is added, even one whose available quantity is 0;
                    ' UpdateReturnTotal then clamps any return quantity to that value.
                    gridItems.Rows.Add(rI("prod_id"), isChecked, rI("item_name"), priceEach.ToString("N2"), availableQty, currentRetQty, lineTotal.ToString("N2"))
                End While
                rI.Close()
                ' Brings the footer label in line with the loaded quantities before the user edits
                ' anything.
                UpdateReturnTotal()
            End If
        Catch ex As Exception
            Alert("Error loading return data: " & ex.Message, "")
        Finally
            DisconnectDB()
        End Try
    End Sub

    ' -------------------------------------------------------------------------
    '  PROCESS (Purchase Returns - DECREASE STOCK)
    ' -------------------------------------------------------------------------
    Private Sub UpdateReturnTotal()
        ' The single place where the refund is computed. It is called after every grid change and
        ' again by ProcessReturn just before that method reads the label.
        Dim tot As Decimal = 0

        For Each row As DataGridViewRow In gridItems.Rows
            Dim isSel As Boolean = Convert.ToBoolean(row.Cells("colSelect").Value)

            ' Validate Return Quantity does not exceed Sold Quantity
            Dim qty As Decimal = If(IsNumeric(row.Cells("colReturnQty").Value), Convert.ToDecimal(row.Cells("colReturnQty").Value), 0)
            Dim soldQty As Decimal = Convert.ToDecimal(row.Cells("colSoldQty").Value)

            ' Catches typed values that bypass the number pad; with 4 available, a typed 9 is
            ' rewritten to 4 in the cell.
            If qty > soldQty Then
                ' Auto-correct if user typed more via other means
                qty = soldQty
                row.Cells("colReturnQty").Value = soldQty
            End If

            ' Rows that are unchecked or have a zero quantity show "0.00" and add nothing, even if
            ' a quantity is typed in.
            If isSel And qty > 0 Then
                Dim price As Decimal = Convert.ToDecimal(row.Cells("colPrice").Value)
                Dim rowTot As Decimal = qty * price
                row.Cells("colTotal").Value = rowTot.ToString("N2")
                tot += rowTot
            Else
                row.Cells("colTotal").Value = "0.00"
            End If
        Next
        ' This text is the refund source for ProcessReturn, which strips the prefix and converts
        ' the remainder.
        lblReturnTotal.Text = "Return Total: AED " & tot.ToString("N2")
    End Sub

    ''' <summary>
    ''' EndEdit commits a quantity still being typed, and the recalculation then clamps it and
    ''' refreshes the label before the refund is read. All writes below share one transaction, so
    ''' stock, supplier balance, header, details and ledger change together or not at all.
    ''' </summary>
    Private Sub ProcessReturn(sender As Object, e As EventArgs)
        gridItems.EndEdit()
        UpdateReturnTotal()

        ' A refund of zero, from no checked rows or only zero quantities, stops here before any
        ' confirmation or database work.
        Dim refund As Decimal = Convert.ToDecimal(lblReturnTotal.Text.Replace("Return Total: AED ", ""))
        If refund <= 0 Then
            Alert("Please select items and ensure return quantity is greater than 0.", "")
            Exit Sub
        End If

        If MsgBox("Are you sure you want to process this return for AED " & refund.ToString("N2") & "?", MsgBoxStyle.YesNo + MsgBoxStyle.Question, "Confirm Return") = MsgBoxResult.No Then Exit Sub

        Try
            If ConnectDB() Then
                ' Every command below is created with this transaction; an exception in any of
                ' them reaches the inner Catch and rolls all of them back.
                Dim trans = dbConn.BeginTransaction()
                Try
                    ' EDIT MODE: DELETE OLD RETURN DETAILS TO REVERSE STOCK
                    If EditPurchaseID > 0 Then
                        ' 1. Get items
                        Dim sqlOld = "SELECT prod_id, ABS(qty) as qty FROM purchase_details WHERE purchase_id = @id"
                        ' The old lines are copied into a list first because the reader must be
                        ' closed before other commands run on the same connection.
                        Dim cmdOld As New MySqlCommand(sqlOld, dbConn, trans)
                        cmdOld.Parameters.AddWithValue("@id", EditPurchaseID)
                        Dim rOld = cmdOld.ExecuteReader()
                        Dim oldItems As New List(Of KeyValuePair(Of Integer, Decimal))
                        While rOld.Read()
                            oldItems.Add(New KeyValuePair(Of Integer, Decimal)(CInt(rOld("prod_id")), CDec(rOld("qty"))))
                        End While
                        rOld.Close()

                        ' 2. Reverse Stock
                        For Each item In oldItems
                            ' Puts the old return quantities back into stock, skipping products
                            ' named 'General Items' exactly as the deduction further down does, so
                            ' reversal and re-deduction cancel out.
                            Dim sqlStk = "UPDATE products SET stock_qty = stock_qty + @q WHERE prod_id = @id AND item_name != 'General Items'"
                            Dim cmdStk As New MySqlCommand(sqlStk, dbConn, trans)
                            cmdStk.Parameters.AddWithValue("@q", item.Value)
                            cmdStk.Parameters.AddWithValue("@id", item.Key)
                            cmdStk.ExecuteNonQuery()
                        Next

                        ' 3. Reverse Credit
                        If CurrentPayType.ToUpper = "CREDIT" Then
                            ' Undoes the old refund on a credit supplier's balance before the new
                            ' refund is subtracted below. Example: an old 50 and a new 30 add 50
                            ' and then subtract 30, a net change of +20 against the state before
                            ' the edit.
                            Dim sqlRev = "UPDATE suppliers SET balance = balance + @amt WHERE supp_id = @sid"
                            Dim cmdRev As New MySqlCommand(sqlRev, dbConn, trans)
                            cmdRev.Parameters.AddWithValue("@amt", OldGrandTotal)
                            cmdRev.Parameters.AddWithValue("@sid", CurrentSuppID)
                            cmdRev.ExecuteNonQuery()
                        End If

                        ' 4. Remove old ledger
                        Dim cmdLedg As New MySqlCommand("DELETE FROM supplier_ledger WHERE purchase_id = @id", dbConn, trans)
                        ' The note's ledger rows are deleted and rebuilt further down under the
                        ' same purchase_id.
                        cmdLedg.Parameters.AddWithValue("@id", EditPurchaseID)
                        cmdLedg.ExecuteNonQuery()

                        ' 5. Delete details and header (will be re-inserted)
                        Dim cmdDetDel As New MySqlCommand("DELETE FROM purchase_details WHERE purchase_id = @id", dbConn, trans)
                        ' Only the lines are deleted; the header row is kept and updated below, so
                        ' the return keeps its id and its return_ref.
                        cmdDetDel.Parameters.AddWithValue("@id", EditPurchaseID)
                        cmdDetDel.ExecuteNonQuery()
                    End If

                    ' CALCULATIONS
                    Dim exVat As Decimal = refund / 1.05D
                    ' The refund is treated as VAT-inclusive at a factor of 1.05: a refund of
                    ' 105.00 gives 100.00 excluding VAT and 5.00 VAT, and all three are stored
                    ' negated on the header.
                    Dim vat As Decimal = refund - exVat

                    ' A. Create or Update Purchase Header (Return)
                    Dim retNoID As Integer = EditPurchaseID
                    ' An edit rewrites only the amounts and date; supplier, payment type,
                    ' reference and note number stay as first saved.
                    If EditPurchaseID > 0 Then
                        ' UPDATE EXISTING
                        ' NEGATIVE VALUES: Refund is recorded as negative expense
                        ' Positive total_vat_amount = INPUT VAT claimable from your supplier
                        Dim sqlUpd As String = "UPDATE purchase_header SET total_amount_excl_vat = @exv, total_vat_amount = @vat, grand_total = @gt, txn_date = NOW() WHERE purchase_id = @pid"
                        Dim cmdUpd As New MySqlCommand(sqlUpd, dbConn, trans)
                        cmdUpd.Parameters.AddWithValue("@exv", exVat * -1)
                        cmdUpd.Parameters.AddWithValue("@vat", vat * -1)
                        cmdUpd.Parameters.AddWithValue("@gt", refund * -1)
                        cmdUpd.Parameters.AddWithValue("@pid", EditPurchaseID)
                        cmdUpd.ExecuteNonQuery()
                    Else
                        ' INSERT NEW
                        Dim noteNo As String = "PR-" & Now.ToString("yyMMddHHmmss")
                        ' New returns get a note number made of "PR-" and the current time to the
                        ' second, and are flagged is_return = 1 with return_ref holding the
                        ' original id as text.
                        Dim sqlH As String = "INSERT INTO purchase_header (supp_inv_no, txn_date, supp_id, total_amount_excl_vat, total_vat_amount, grand_total, payment_type, is_return, return_ref, status, user_id) " &
                                             "VALUES (@inv, NOW(), @sid, @exv, @vat, @gt, @pay, 1, @ref, 'Completed', @uid)"
                        Dim cmdH As New MySqlCommand(sqlH, dbConn, trans)
                        cmdH.Parameters.AddWithValue("@inv", noteNo)
                        cmdH.Parameters.AddWithValue("@sid", CurrentSuppID)
                        cmdH.Parameters.AddWithValue("@exv", exVat * -1)
                        cmdH.Parameters.AddWithValue("@vat", vat * -1)
                        cmdH.Parameters.AddWithValue("@gt", refund * -1)
                        cmdH.Parameters.AddWithValue("@pay", CurrentPayType)
                        ' Stored as text; both loaders match it with CAST(... AS CHAR) when
                        ' counting earlier returns.
                        cmdH.Parameters.AddWithValue("@ref", CurrentPurchaseID.ToString)
                        cmdH.Parameters.AddWithValue("@uid", CurrentUserID)
                        cmdH.ExecuteNonQuery()
                        ' The new header id links the detail and ledger rows written below; in
                        ' edit mode retNoID is already EditPurchaseID.
                        retNoID = Convert.ToInt32(cmdH.LastInsertedId)
                    End If

                    ' B. Details & Stock
                    For Each row As DataGridViewRow In gridItems.Rows
                        ' Only checked rows with a positive quantity are written, which is the
                        ' same test UpdateReturnTotal uses for the refund.
                        Dim isSel As Boolean = Convert.ToBoolean(row.Cells("colSelect").Value)
                        Dim qty As Decimal = Convert.ToDecimal(row.Cells("colReturnQty").Value)

                        If isSel AndAlso qty > 0 Then
                            Dim prid As Integer = Convert.ToInt32(row.Cells("colID").Value)
                            Dim price As Decimal = Convert.ToDecimal(row.Cells("colPrice").Value)
                            Dim rAmt As Decimal = qty * price
                            ' Each line is split the same way as the header. Example: quantity 2
                            ' at 5.25 gives rAmt 10.50, rExVat 10.00, rVat 0.50 and a costPerUnit
                            ' of 5.00.
                            Dim rExVat As Decimal = rAmt / 1.05D
                            Dim rVat As Decimal = rAmt - rExVat
                            Dim costPerUnit As Decimal = rExVat / qty

                            Dim sqlDet As String = "INSERT INTO purchase_details (purchase_id, prod_id, qty, cost_price, vat_amt, total_amt) " &
                                                   "VALUES (@pid, @prid, @qty, @cost, @vat, @tot)"
                            Dim cmdDet As New MySqlCommand(sqlDet, dbConn, trans)
                            cmdDet.Parameters.AddWithValue("@pid", retNoID)
                            cmdDet.Parameters.AddWithValue("@prid", prid)
                            ' Store negative values for returns
                            cmdDet.Parameters.AddWithValue("@qty", qty * -1)
                            ' Cost per unit stays positive and excludes VAT, while quantity, VAT
                            ' and total are stored negative so return lines offset purchase lines.
                            cmdDet.Parameters.AddWithValue("@cost", costPerUnit)
                            cmdDet.Parameters.AddWithValue("@vat", rVat * -1)
                            cmdDet.Parameters.AddWithValue("@tot", rAmt * -1)
                            cmdDet.ExecuteNonQuery()

                            ' DECREASE STOCK (Purchase Return - items go BACK to supplier)
                            ' SKIP if General Items
                            Dim sqlStk As String = "UPDATE products SET stock_qty = stock_qty - @q WHERE prod_id = @id AND item_name != 'General Items'"
                            ' The stock reduction mirrors the add-back in the edit branch and
                            ' skips products named 'General Items' in the same way.
                            Dim cmdStk As New MySqlCommand(sqlStk, dbConn, trans)
                            cmdStk.Parameters.AddWithValue("@q", qty)
                            cmdStk.Parameters.AddWithValue("@id", prid)
                            cmdStk.ExecuteNonQuery()
                        End If
                    Next

                    ' C. Ledger & Credit (Impact) - PURCHASE RETURN LOGIC
                    ' For Purchase History: 
                    ' If payment was CREDIT: We REDUCE what we owe the supplier (Credit Note)
                    ' If payment was CASH: We get MONEY BACK from supplier (Debit + Credit)

                    If CurrentPayType.ToUpper = "CREDIT" Then
                        ' SAFE TO: Purchased on credit - reduce our debt to supplier
                        Dim sqlAdj As String = "UPDATE suppliers SET balance = balance - @amt WHERE supp_id = @sid"
                        ' On credit the refund lowers the amount owed to the supplier.
                        Dim cmdAdj As New MySqlCommand(sqlAdj, dbConn, trans)
                        cmdAdj.Parameters.AddWithValue("@amt", refund)
                        cmdAdj.Parameters.AddWithValue("@sid", CurrentSuppID)
                        cmdAdj.ExecuteNonQuery()

                        ' Log to Supplier Ledger (Credit Note)
                        Dim sqlLog As String = "INSERT INTO supplier_ledger (supp_id, txn_date, description, debit, credit, balance, purchase_id) " &
                                               "VALUES (@sid, NOW(), @desc, @deb, 0, (SELECT balance FROM suppliers WHERE supp_id=@sid), @pid)"
                        ' The balance subquery runs after the UPDATE above within the same
                        ' transaction, so the ledger row records the reduced balance.
                        Dim cmdLog As New MySqlCommand(sqlLog, dbConn, trans)
                        cmdLog.Parameters.AddWithValue("@sid", CurrentSuppID)
                        cmdLog.Parameters.AddWithValue("@desc", "Purchase Return (CREDIT) Ref: " & CurrentPurchaseID)
                        cmdLog.Parameters.AddWithValue("@deb", refund) ' Debit reduces what we owe to supplier
                        cmdLog.Parameters.AddWithValue("@pid", retNoID)
                        cmdLog.ExecuteNonQuery()
                    Else
                        ' If CASH: We get money BACK from supplier (Debit + Credit Entry)

                        ' 1. Increase what supplier owes us back (Debit Note)
                        Dim sqlLogD As String = "INSERT INTO supplier_ledger (supp_id, txn_date, description, debit, credit, balance, purchase_id) " &
                                                "VALUES (@sid, NOW(), @desc, @deb, 0, (SELECT balance - @deb FROM suppliers WHERE supp_id=@sid), @pid)"
                        ' On the cash path the supplier balance is left unchanged. Two ledger rows
                        ' are written instead: a debit showing the balance lowered by the refund,
                        ' then a credit back at the stored balance. With a balance of 200 and a
                        ' refund of 30, the rows show 170 and then 200.
                        Dim cmdLogD As New MySqlCommand(sqlLogD, dbConn, trans)
                        cmdLogD.Parameters.AddWithValue("@sid", CurrentSuppID)
                        cmdLogD.Parameters.AddWithValue("@desc", "Purchase Return Ref: " & CurrentPurchaseID)
                        cmdLogD.Parameters.AddWithValue("@deb", refund)
                        cmdLogD.Parameters.AddWithValue("@pid", retNoID)
                        cmdLogD.ExecuteNonQuery()

                        ' 2. Money received (Credit Note/Refund)
                        Dim sqlLog As String = "INSERT INTO supplier_ledger (supp_id, txn_date, description, debit, credit, balance, purchase_id) " &
                                               "VALUES (@sid, NOW(), @desc, 0, @cred, (SELECT balance FROM suppliers WHERE supp_id=@sid), @pid)"
                        Dim cmdLog As New MySqlCommand(sqlLog, dbConn, trans)
                        cmdLog.Parameters.AddWithValue("@sid", CurrentSuppID)
                        ' The stored payment type prefixes the description, for example "CASH
                        ' Refund Received".
                        cmdLog.Parameters.AddWithValue("@desc", CurrentPayType & " Refund Received")
                        cmdLog.Parameters.AddWithValue("@cred", refund)
                        cmdLog.Parameters.AddWithValue("@pid", retNoID)
                        cmdLog.ExecuteNonQuery()
                    End If

                    ' Nothing is committed until every header, detail, stock and ledger command
                    ' has succeeded; the activity log is written after the commit, and the form
                    ' then closes.
                    trans.Commit()
                    InvalidateCache()
                    Alert("Return Processed Successfully!", "")
                    LogActivity("PURCHASE RETURN", "Processed return for Purchase ID: " & CurrentPurchaseID & " Amount: " & refund)
                    Me.DialogResult = DialogResult.OK
                    Me.Close()

                Catch ex As Exception
                    ' Undoes every command issued since BeginTransaction, including the edit-mode
                    ' stock and balance reversals.
                    trans.Rollback()
                    MsgBox("Transaction Failed: " & ex.Message, MsgBoxStyle.Critical)
                End Try
            End If
        Catch ex As Exception
            ' Catches failures outside the transaction block, such as BeginTransaction itself;
            ' Finally disconnects in every case.
            MsgBox("Database Error: " & ex.Message, MsgBoxStyle.Critical)
        Finally
            DisconnectDB()
        End Try
    End Sub


    ''' <summary>
    ''' The product-first path runs on Enter. The product is found by barcode or item code, or
    ''' picked from a list when the box is empty. The bills containing it are then listed, and the
    ''' chosen bill number loads through LoadInvoice with only that product pre-selected. Finally
    ''' the number pad opens for its quantity.
    ''' </summary>
    Private Sub BarcodeScan_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            ' Stops the Enter key from reaching the text box after it has been handled here.
            e.SuppressKeyPress = True
            Dim code As String = txtBarcodeScan.Text.Trim
            Dim prodID As Integer = 0
            Dim prodName As String = ""

            ' 1. Identify Product
            If code = "" Then
                ' MANUAL SEARCH
                Dim picker As New frmProductList()
                If picker.ShowDialog() = DialogResult.OK Then
                    ' The name is read separately for the bill lookup; any error in that read is
                    ' ignored, so prodName can stay empty while prodID is still used.
                    prodID = picker.SelectedID
                    ' Get Name 
                    Try
                        If ConnectDB() Then
                            Using cmdName As New MySqlCommand("SELECT item_name FROM products WHERE prod_id = @id", dbConn)
                                cmdName.Parameters.AddWithValue("@id", prodID)
                                Dim res = cmdName.ExecuteScalar()
                                If res IsNot Nothing Then prodName = res.ToString()
                            End Using
                        End If
                    Catch : Finally : DisconnectDB() : End Try
                Else
                    Exit Sub
                End If
            Else
                ' BARCODE LOOKUP
                Try
                    If ConnectDB() Then
                        ' One value is matched against either barcode or item_code, and only the
                        ' first matching product is used.
                        Using cmd As New MySqlCommand("SELECT prod_id, item_name FROM products WHERE barcode = @code OR item_code = @code LIMIT 1", dbConn)
                            cmd.Parameters.AddWithValue("@code", code)
                            Using r As MySqlDataReader = cmd.ExecuteReader()
                                If r.Read() Then
                                    prodID = Convert.ToInt32(r("prod_id"))
                                    prodName = r("item_name").ToString()
                                Else
                                    Alert("Product Not Found.", "")
                                    txtBarcodeScan.SelectAll()
                                    ' Leaving from inside the Using blocks still disposes the
                                    ' reader and command, and the Finally block still disconnects.
                                    Exit Sub
                                End If
                            End Using
                        End Using
                    End If
                Catch ex As Exception
                    Alert("Error finding product: " & ex.Message, "")
                    Exit Sub
                Finally
                    DisconnectDB()
                End Try
            End If

            ' 2. Auto Fetch -> Show Bill List
            If prodID > 0 Then
                ' Receives the product id, its name and "PURCHASE", and returns the bill number
                ' chosen by the user.
                Dim lookup As New frmProductBillsLookup(prodID, prodName, "PURCHASE")
                If lookup.ShowDialog() = DialogResult.OK Then
                    Dim selBillNo As String = lookup.SelectedInvoiceNo
                    If selBillNo <> "" Then
                        txtInvoiceNo.Text = selBillNo
                        ' Set just before LoadInvoice, which reads it while filling the grid and
                        ' then resets it to 0. Because the box is now non-empty, LoadInvoice also
                        ' clears CurrentPurchaseID outside edit mode and searches by this invoice
                        ' number.
                        ScannedProdIDOnly = prodID ' SET FILTER

                        LoadInvoice() ' Valid flow: Loads items, checks returns, updates totals
                        ScannedProdIDOnly = 0 ' LoadInvoice leaves it set when it refuses the bill

                        ' UX: Highlight the filtered item
                        txtBarcodeScan.Clear()

                        ' A product with nothing left to return is not loaded, so no row matches
                        ' and no number pad opens.
                        For Each gRow As DataGridViewRow In gridItems.Rows
                            If Convert.ToInt32(gRow.Cells("colID").Value) = prodID Then
                                gridItems.ClearSelection()
                                gRow.Selected = True
                                gRow.Cells("colSelect").Value = True
                                ' Moves focus to the quantity cell of the scanned product before
                                ' the pad opens.
                                gridItems.CurrentCell = gRow.Cells("colReturnQty")
                                ' Let's open NumPad immediately for Qty (like cashier speed)
                                Dim curr As Decimal = 0
                                If IsNumeric(gRow.Cells("colReturnQty").Value) Then curr = Convert.ToDecimal(gRow.Cells("colReturnQty").Value)

                                ' Same pad, clamp and selection rule as Grid_CellClick; a change
                                ' to one should be made in both.
                                Dim numPad As New frmNumPad("Return Qty", curr)
                                If numPad.ShowDialog() = DialogResult.OK Then
                                    Dim soldQty As Decimal = Convert.ToDecimal(gRow.Cells("colSoldQty").Value)
                                    Dim retQty As Decimal = numPad.EnteredValue

                                    If retQty > soldQty Then
                                        Alert("Cannot return more than purchased quantity (" & soldQty & ")", "")
                                        retQty = soldQty
                                    End If

                                    gRow.Cells("colReturnQty").Value = retQty
                                    gRow.Cells("colSelect").Value = (retQty > 0)
                                    UpdateReturnTotal()
                                End If
                                ' Only the first row carrying this product id is edited, even if
                                ' the invoice lists the product on several lines.
                                Exit For
                            End If
                        Next
                    End If
                End If
            End If
        End If
    End Sub

End Class
