Public Class frmSalesReturn

    ''' <summary>
    ''' Database id of the loaded original invoice; it stays 0 until LoadInvoice finds a header, and
    ''' ProcessReturn does nothing while it is 0.
    ''' </summary>
    Private CurrentInvoiceID As Integer = 0
    ''' <summary>
    ''' The cleaned number that LoadInvoice matched for CurrentInvoiceID. The return header keeps it
    ''' as return_ref, which LoadInvoice counts earlier returns by, whatever the box holds since.
    ''' </summary>
    Private CurrentInvoiceNo As String = ""
    ''' <summary>
    ''' Customer of the original invoice. The return header uses it, and so do the credit-balance
    ''' update and the customer lookup for the receipt.
    ''' </summary>
    Private CurrentCustID As Integer = 0
    ''' <summary>
    ''' Payment type copied from the original invoice. The return header reuses it, and only the
    ''' value "CREDIT" (in any letter case) triggers the customer balance refund.
    ''' </summary>
    Private CurrentPayType As String = ""
    ''' <summary>
    ''' Set by the barcode flow just before LoadInvoice. While it is non-zero, only the matching
    ''' product's row is preselected with its full quantity. LoadInvoice resets it to 0 after
    ''' filling the grid.
    ''' </summary>
    Private ScannedProdIDOnly As Integer = 0
    ''' <summary>
    ''' Set to True only by the Process &amp; Share button. ProcessReturn reads it after commit to
    ''' decide whether to build the WhatsApp share, then clears it.
    ''' </summary>
    Private SendWhatsAppOnReturn As Boolean = False

    Private Sub frmSalesReturn_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' These values replace the designer's size and border. With no system border, SetupLayout
        ' has to supply its own title bar, drag handling and close button.
        Me.Size = New Size(900, 540)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.BackColor = Color.WhiteSmoke
        Me.FormBorderStyle = FormBorderStyle.None
        SetupLayout()
        ApplyTheme(Me)
    End Sub

    ''' <summary>
    ''' Builds every control in code. Top-docked controls added later sit above those added earlier,
    ''' so adding the grid, then the search panel, then the title bar stacks them title bar first,
    ''' search panel second, grid third. The footer docks to the bottom.
    ''' </summary>
    Private Sub SetupLayout()
        ' GRID
        gridItems = New DataGridView()
        ' The grid is editable so that Return Qty can be typed in. SetupGrid makes every other
        ' visible data column read-only.
        gridItems.Dock = DockStyle.Top : gridItems.Height = 300 : gridItems.ReadOnly = False : gridItems.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        gridItems.RowHeadersVisible = False : gridItems.BackgroundColor = Color.White
        gridItems.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill : gridItems.AllowUserToAddRows = False
        ' Editing any cell re-runs UpdateReturnTotal, which clamps the typed quantity and
        ' recomputes line and grand totals.
        AddHandler gridItems.CellEndEdit, AddressOf UpdateReturnTotal
        ' Two click handlers split the work. CellContentClick handles the checkbox itself, and
        ' CellClick toggles the row when any other column except Return Qty is clicked. The two
        ' never fire for the same column.
        AddHandler gridItems.CellContentClick, AddressOf Grid_CellContentClick
        AddHandler gridItems.CellClick, AddressOf Grid_CellClick
        Me.Controls.Add(gridItems)

        ' Columns must exist before LoadInvoice adds rows positionally.
        SetupGrid()

        ' TOP PANEL (Search)
        Dim pnlTop = New Panel() With {.Dock = DockStyle.Top, .Height = 80, .BackColor = Color.White}
        Me.Controls.Add(pnlTop)

        Dim lblTitle = New Label With {.Text = "SALES RETURN (CREDIT NOTE)", .Font = New Font("Segoe UI", 12, FontStyle.Bold), .Location = New Point(15, 10), .AutoSize = True}
        pnlTop.Controls.Add(lblTitle)

        Dim lblInv = New Label With {.Text = "Invoice No:", .Location = New Point(15, 45), .AutoSize = True}
        pnlTop.Controls.Add(lblInv)

        txtInvoiceNo = New TextBox With {.Location = New Point(95, 42), .Width = 150, .Font = New Font("Segoe UI", 10)}
        pnlTop.Controls.Add(txtInvoiceNo)

        btnFind = New Button With {.Text = "🔍 FIND", .Location = New Point(255, 40), .Size = New Size(80, 28), .BackColor = Color.SteelBlue, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        ' FIND goes through LoadInvoice. With an empty invoice box it first opens the daily report
        ' in selection mode.
        AddHandler btnFind.Click, AddressOf LoadInvoice
        pnlTop.Controls.Add(btnFind)

        Dim lblScan = New Label With {.Text = "Scan Product:", .Location = New Point(360, 45), .AutoSize = True}
        pnlTop.Controls.Add(lblScan)

        txtBarcodeScan = New TextBox With {.Location = New Point(455, 42), .Width = 180, .Font = New Font("Segoe UI", 10), .BackColor = Color.LightYellow}
        pnlTop.Controls.Add(txtBarcodeScan)
        ' Enter in this box starts the product-to-invoice lookup in BarcodeScan_KeyDown.
        AddHandler txtBarcodeScan.KeyDown, AddressOf BarcodeScan_KeyDown

        ' TITLE BAR (for dragging)
        Dim pnlTitle As New Panel() With {.Dock = DockStyle.Top, .Height = 40, .BackColor = Color.FromArgb(227, 230, 234)}
        Me.Controls.Add(pnlTitle)
        ' The label fills the whole title panel, so it is made draggable too; otherwise only
        ' uncovered panel area would respond.
        MakeDraggable(pnlTitle)

        Dim lblFormTitle As New Label() With {.Text = "Sales Return (Credit Note)", .ForeColor = Color.Black, .Font = New Font("Segoe UI", 16, FontStyle.Bold), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .Padding = New Padding(15, 0, 0, 0)}
        pnlTitle.Controls.Add(lblFormTitle)
        MakeDraggable(lblFormTitle)

        Dim btnX As New Button With {
            .Text = "✖", .Dock = DockStyle.Right, .Width = 60, .BackColor = Color.IndianRed, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 16, FontStyle.Bold)
        }
        btnX.FlatAppearance.BorderSize = 0
        AddHandler btnX.Click, Sub() Me.Close()
        pnlTitle.Controls.Add(btnX)

        ' FOOTER PANEL (Totals & Action)
        Dim pnlBottom = New Panel() With {.Dock = DockStyle.Bottom, .Height = 80, .BackColor = Color.FromArgb(240, 240, 240)}
        Me.Controls.Add(pnlBottom)

        lblOriginalTotal = New Label With {.Text = "Original Total: AED 0.00", .Font = New Font("Segoe UI", 11), .Location = New Point(15, 15), .AutoSize = True}
        pnlBottom.Controls.Add(lblOriginalTotal)

        lblReturnTotal = New Label With {.Text = "Return Total: AED 0.00", .Font = New Font("Segoe UI", 14, FontStyle.Bold), .ForeColor = Color.IndianRed, .Location = New Point(15, 45), .AutoSize = True}
        pnlBottom.Controls.Add(lblReturnTotal)

        btnProcess = New Button With {.Text = "♻ PROCESS RETURN", .Size = New Size(200, 50), .Location = New Point(430, 25), .BackColor = Color.IndianRed, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 12, FontStyle.Bold)}
        AddHandler btnProcess.Click, AddressOf ProcessReturn
        pnlBottom.Controls.Add(btnProcess)

        ' A double ampersand shows a literal "&" on the button, because a single "&" marks a
        ' keyboard mnemonic.
        Dim btnProcessShare As New Button With {.Text = "♻ PROCESS && SHARE", .Size = New Size(220, 50), .Location = New Point(640, 25), .BackColor = Color.SeaGreen, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 12, FontStyle.Bold)}
        ' Raises the share flag and then runs the same ProcessReturn path as the plain button, so
        ' both buttons record the return identically.
        AddHandler btnProcessShare.Click, Sub()
                                              SendWhatsAppOnReturn = True
                                              ProcessReturn(Nothing, Nothing)
                                              SendWhatsAppOnReturn = False
                                          End Sub
        pnlBottom.Controls.Add(btnProcessShare)
    End Sub

    Private Sub SetupGrid()
        ' Column order is an invariant. LoadInvoice's Rows.Add passes values by position: ID,
        ' select, name, unit, price, available qty, return qty, refund, Arabic name, cost,
        ' barcode.
        gridItems.Columns.Clear()
        gridItems.Columns.Add("colID", "ID") : gridItems.Columns("colID").Visible = False

        Dim chk As New DataGridViewCheckBoxColumn()
        chk.Name = "colSelect" : chk.HeaderText = "Return?" : chk.Width = 70
        chk.TrueValue = True : chk.FalseValue = False
        gridItems.Columns.Add(chk)

        gridItems.Columns.Add("colName", "Item Name") : gridItems.Columns("colName").ReadOnly = True
        gridItems.Columns.Add("colUnit", "Unit") : gridItems.Columns("colUnit").ReadOnly = True
        gridItems.Columns.Add("colPrice", "Price") : gridItems.Columns("colPrice").ReadOnly = True
        ' Despite the header, LoadInvoice fills this column with the quantity still returnable.
        ' For example, 5 sold and 2 already returned shows 3, which is what UpdateReturnTotal
        ' clamps against.
        gridItems.Columns.Add("colSoldQty", "Sold Qty") : gridItems.Columns("colSoldQty").ReadOnly = True
        gridItems.Columns.Add("colReturnQty", "Return Qty")
        gridItems.Columns("colReturnQty").DefaultCellStyle.BackColor = Color.LightYellow
        gridItems.Columns("colReturnQty").DefaultCellStyle.Font = New Font("Segoe UI", 10, FontStyle.Bold)

        gridItems.Columns.Add("colTotal", "Refund Amt") : gridItems.Columns("colTotal").ReadOnly = True
        ' The hidden columns carry values that ProcessReturn writes to sales_details and that the
        ' receipt table needs, without showing them to staff.
        gridItems.Columns.Add("colArabic", "Arabic Name") : gridItems.Columns("colArabic").Visible = False
        gridItems.Columns.Add("colCost", "Cost Price") : gridItems.Columns("colCost").Visible = False
        gridItems.Columns.Add("colBarcode", "Barcode") : gridItems.Columns("colBarcode").Visible = False
    End Sub

    Private Sub Grid_CellContentClick(sender As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex >= 0 AndAlso gridItems.Columns(e.ColumnIndex).Name = "colSelect" Then
            ' Commits the pending checkbox edit so that Value reflects the new checked state
            ' instead of the state before the click.
            gridItems.CommitEdit(DataGridViewDataErrorContexts.Commit)
            Dim isSelected As Boolean = Convert.ToBoolean(gridItems.Rows(e.RowIndex).Cells("colSelect").Value)
            If isSelected Then
                ' Ticking a row proposes returning the whole remaining quantity; unticking zeroes
                ' it. UpdateReturnTotal then syncs the tick with the quantity and refreshes
                ' totals.
                gridItems.Rows(e.RowIndex).Cells("colReturnQty").Value = gridItems.Rows(e.RowIndex).Cells("colSoldQty").Value
            Else
                gridItems.Rows(e.RowIndex).Cells("colReturnQty").Value = "0"
            End If
            UpdateReturnTotal(Nothing, Nothing)
        End If
    End Sub

    Private Sub Grid_CellClick(sender As Object, e As DataGridViewCellEventArgs)
        ' Clicking the checkbox column is left to Grid_CellContentClick, and Return Qty is
        ' excluded so it can be edited. Any other cell flips the row's selection here.
        If e.RowIndex >= 0 AndAlso gridItems.Columns(e.ColumnIndex).Name <> "colSelect" AndAlso gridItems.Columns(e.ColumnIndex).Name <> "colReturnQty" Then
            Dim isSelected As Boolean = Convert.ToBoolean(gridItems.Rows(e.RowIndex).Cells("colSelect").Value)
            gridItems.Rows(e.RowIndex).Cells("colSelect").Value = Not isSelected
            ' isSelected holds the state before the flip, so "Not isSelected" means the row has
            ' just been ticked and receives its full remaining quantity.
            If Not isSelected Then
                gridItems.Rows(e.RowIndex).Cells("colReturnQty").Value = gridItems.Rows(e.RowIndex).Cells("colSoldQty").Value
            Else
                gridItems.Rows(e.RowIndex).Cells("colReturnQty").Value = "0"
            End If
            UpdateReturnTotal(Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Loads an invoice's header and its still-returnable lines. With an empty box it first lets
    ''' staff pick an invoice from the daily report and looks up its number by id. If that lookup
    ''' yields nothing, the box stays empty and the method returns at the next check.
    ''' </summary>
    Private Sub LoadInvoice()
        If txtInvoiceNo.Text.Trim() = "" Then
            Dim fList = New frmDailyReport() With {.IsSelectionMode = True}
            If fList.ShowDialog() = DialogResult.OK Then
                Dim fID = fList.SelectedInvoiceID
                If fID > 0 Then
                    Try
                        If ConnectDB() Then
                            Dim cmd = New MySql.Data.MySqlClient.MySqlCommand("SELECT invoice_no FROM sales_header WHERE invoice_id=" & fID, dbConn)
                            Dim res = cmd.ExecuteScalar()
                            If res IsNot Nothing AndAlso Not IsDBNull(res) Then
                                txtInvoiceNo.Text = res.ToString()
                            End If
                        End If
                    Catch
                    Finally
                        DisconnectDB()
                    End Try
                End If
            End If
        End If

        If txtInvoiceNo.Text.Trim() = "" Then Return

        ' The cleaned number is used both to find the header and to match earlier returns through
        ' return_ref.
        Dim inv = GetCleanInvoiceNo(txtInvoiceNo.Text)
        Try
            If ConnectDB() Then
                ' 1. Fetch header
                Dim q = "SELECT invoice_id, cust_id, payment_type, grand_total, is_return, remarks FROM sales_header WHERE invoice_no=@inv"
                Dim cmd = New MySql.Data.MySqlClient.MySqlCommand(q, dbConn)
                cmd.Parameters.AddWithValue("@inv", inv)
                Dim r = cmd.ExecuteReader()

                If r.Read() Then
                    ' Credit notes themselves cannot be returned again, and headers whose remarks
                    ' contain "DELETED" are refused. Each refusal closes the reader before
                    ' leaving.
                    If r("is_return").ToString() = "1" Then
                        Alert("This is already a Return Invoice.") : r.Close() : DisconnectDB() : Return
                    End If
                    If Not IsDBNull(r("remarks")) AndAlso r("remarks").ToString().Contains("DELETED") Then
                        Alert("This invoice was deleted and cannot be returned.") : r.Close() : DisconnectDB() : Return
                    End If
                    ' These fields are set only after both checks pass, so a refused invoice
                    ' leaves the previous values in place.
                    CurrentInvoiceID = CInt(r("invoice_id"))
                    CurrentInvoiceNo = inv
                    CurrentCustID = CInt(r("cust_id"))
                    CurrentPayType = r("payment_type").ToString()
                    lblOriginalTotal.Text = "Original Total: AED " & Convert.ToDecimal(r("grand_total")).ToString("N2")
                Else
                    Alert("Invoice Not Found.") : r.Close() : DisconnectDB() : Return
                End If
                ' The first reader must be closed before cmd2 runs a second reader on the same
                ' connection.
                r.Close()

                ' 2. Fetch details with "Already Returned Qty"
                Dim q2 = "SELECT d.prod_id, p.item_name, d.arabic_name, d.unit_name, d.rate, d.qty, d.cost_price, p.barcode, " &
                         "COALESCE((SELECT SUM(ABS(rd.qty)) FROM sales_details rd JOIN sales_header rh ON rd.invoice_id = rh.invoice_id WHERE rh.is_return = 1 AND rh.return_ref = @inv AND rd.prod_id = d.prod_id), 0) AS returned_qty " &
                         "FROM sales_details d LEFT JOIN products p ON d.prod_id = p.prod_id WHERE d.invoice_id = @id"
                Dim cmd2 = New MySql.Data.MySqlClient.MySqlCommand(q2, dbConn)
                cmd2.Parameters.AddWithValue("@inv", inv) : cmd2.Parameters.AddWithValue("@id", CurrentInvoiceID)
                Dim r2 = cmd2.ExecuteReader()

                ' Clears the grid before refilling, so loading another invoice never mixes rows.
                gridItems.Rows.Clear()

                Dim availableItemsCount As Integer = 0
                While r2.Read()
                    Dim originalQty As Decimal = Convert.ToDecimal(r2("qty"))
                    Dim returnedQty As Decimal = Convert.ToDecimal(r2("returned_qty"))
                    ' Quantity already credited is subtracted from the quantity sold. Lines with
                    ' nothing left are skipped, so fully returned items never appear. Example: qty
                    ' 4 with 4 returned gives 0, and the row is omitted.
                    Dim availableQty As Decimal = originalQty - returnedQty

                    If availableQty > 0 Then
                        Dim aName As String = CStr(If(IsDBNull(r2("arabic_name")), "", r2("arabic_name")))
                        Dim iName As String = CStr(If(IsDBNull(r2("item_name")), "Unknown", r2("item_name")))
                        Dim cPrice As Decimal = CDec(If(IsDBNull(r2("cost_price")), 0, r2("cost_price")))
                        Dim bCode As String = CStr(If(IsDBNull(r2("barcode")), "", r2("barcode")))
                        Dim unitPrice As Decimal = CDec(r2("rate"))
                        ' The refund for the whole remaining quantity at the original rate, e.g. 3
                        ' × 12.50 = 37.50.
                        Dim totalAmt As Decimal = availableQty * unitPrice
                        Dim pId As Integer = Convert.ToInt32(r2("prod_id"))

                        Dim isSelected As Boolean = True
                        Dim qtyVal As Decimal = availableQty
                        Dim totalVal As Decimal = totalAmt

                        ' In scan mode, other products are still listed but unticked with quantity
                        ' 0, so staff can add them by hand.
                        If ScannedProdIDOnly > 0 AndAlso pId <> ScannedProdIDOnly Then
                            isSelected = False
                            qtyVal = 0
                            totalVal = 0
                        End If

                        gridItems.Rows.Add(pId, isSelected, iName, r2("unit_name"), unitPrice, availableQty, qtyVal, totalVal.ToString("N2"), aName, cPrice, bCode)
                        availableItemsCount += 1
                    End If
                End While
                r2.Close()

                ' Reset here so that the next load, for example from FIND, preselects every line
                ' again.
                ScannedProdIDOnly = 0

                ' Nothing is left to return. The grid is already empty, so ProcessReturn would
                ' total 0 and refuse.
                If availableItemsCount = 0 Then
                    Alert("ALL items from this invoice have already been returned previously!" & vbCrLf &
                                  "No further refunds can be processed for this receipt.")
                    lblOriginalTotal.Text = "Original Total: AED 0.00"
                    lblReturnTotal.Text = "Return Total: AED 0.00"
                    Return
                End If

                ' Recomputes every line and the grand total from the freshly loaded quantities.
                UpdateReturnTotal()
            End If
        Catch ex As Exception
            Alert("Error loading invoice: " & ex.Message)
        Finally
            DisconnectDB()
        End Try
    End Sub

    ''' <summary>
    ''' Works both as the CellEndEdit handler and as a direct call, which is why its parameters are
    ''' optional. It rewrites each row's quantity, tick, line total and the footer label.
    ''' ProcessReturn, PrepareReturnPrintData and the WhatsApp share all parse the label text later.
    ''' </summary>
    Private Sub UpdateReturnTotal(Optional sender As Object = Nothing, Optional e As DataGridViewCellEventArgs = Nothing)
        Dim totalAmt As Decimal = 0
        For Each row As DataGridViewRow In gridItems.Rows
            ' Clamp the Return Qty to not exceed sold qty
            Dim maxSellQty As Decimal = GetSafeDec(row.Cells("colSoldQty").Value)
            Dim returnQty As Decimal = GetSafeDec(row.Cells("colReturnQty").Value)
            Dim unitPrice As Decimal = GetSafeDec(row.Cells("colPrice").Value)

            ' Clamp to >= 0
            If returnQty < 0 Then returnQty = 0
            ' Over-limit input is capped at the available quantity and written back. A later pass
            ' therefore sees a valid value and does not repeat the alert.
            If returnQty > maxSellQty Then
                returnQty = maxSellQty
                Alert("Return quantity cannot exceed sold quantity.")
            End If

            ' The tick always follows the quantity. Any positive amount ticks the row, and zero
            ' unticks it, even when the user ticked it.
            If returnQty > 0 Then
                row.Cells("colSelect").Value = True
            Else
                row.Cells("colSelect").Value = False
            End If

            row.Cells("colReturnQty").Value = returnQty
            Dim lineTotal = returnQty * unitPrice
            row.Cells("colTotal").Value = lineTotal.ToString("N2")

            totalAmt += lineTotal
        Next
        ' This exact "Return Total: AED " prefix is stripped by other methods before
        ' Decimal.Parse, so the text and those Replace calls must stay in step.
        lblReturnTotal.Text = "Return Total: AED " & totalAmt.ToString("N2")
    End Sub

    ''' <summary>
    ''' Records the credit note in one transaction. It inserts a negative-amount header, gives it
    ''' its final number, inserts negative detail lines, adds stock back and credits the customer
    ''' for credit sales. After commit it prepares print data, optionally shares, prints and closes
    ''' the form.
    ''' </summary>
    Private Sub ProcessReturn(sender As Object, e As EventArgs)
        If CurrentInvoiceID = 0 Then Return

        If Not HasPermissionOrPIN("Process Sales Return", CanDeleteTransactions) Then Return

        ' Re-runs the clamp and totals so the label reflects the grid exactly before it is parsed.
        UpdateReturnTotal()
        Dim totAmt As Decimal = Decimal.Parse(lblReturnTotal.Text.Replace("Return Total: AED ", ""))
        If totAmt <= 0 Then Alert("No items selected to return.") : Return

        If Not Confirm("Process Sales Return for AED " & totAmt.ToString("N2") & "?") Then Return

        Dim sqlTrans As MySql.Data.MySqlClient.MySqlTransaction = Nothing

        Try
            If ConnectDB() Then
                sqlTrans = dbConn.BeginTransaction()

                ' The total is treated as VAT-inclusive. Example: 105.00 / 1.05 gives 100.00
                ' excluding VAT, and 105.00 − 100.00 gives 5.00 VAT.
                Dim exclVAT As Decimal = CDec(totAmt / 1.05)
                Dim vatAmt As Decimal = totAmt - exclVAT

                ' Generate temporary invoice number to avoid UNIQUE constraint failure on batch returns
                Dim rand = New Random()
                Dim rndSuffix = rand.Next(1000, 9999).ToString()
                Dim tempInvNo = "RET-" & Now.ToString("HHmmss") & rndSuffix
                ' Insert Return Header
                Dim q As String = "INSERT INTO sales_header (invoice_no, invoice_date, cust_id, user_id, payment_type, total_amount_excl_vat, total_vat_amount, grand_total, source, is_return, return_ref) VALUES (@inv, NOW(), @cust, @usr, @pay, @ex, @vt, @gt, 'DESKTOP', 1, @orig)"
                ' The header stores negative excluding-VAT, VAT and grand-total figures. is_return
                ' = 1 and return_ref is the original invoice number, which LoadInvoice's
                ' returned_qty subquery later matches on.
                Dim cmd As New MySql.Data.MySqlClient.MySqlCommand(q, dbConn, sqlTrans)
                cmd.Parameters.AddWithValue("@inv", tempInvNo)
                cmd.Parameters.AddWithValue("@cust", CurrentCustID)
                cmd.Parameters.AddWithValue("@usr", CurrentUserID)
                cmd.Parameters.AddWithValue("@pay", CurrentPayType)
                cmd.Parameters.AddWithValue("@ex", -exclVAT)
                cmd.Parameters.AddWithValue("@vt", -vatAmt)
                cmd.Parameters.AddWithValue("@gt", -totAmt)
                cmd.Parameters.AddWithValue("@orig", CurrentInvoiceNo)

                cmd.ExecuteNonQuery()
                ' The auto-increment id of the new header. It links the detail rows and produces
                ' the final RET-<id> number.
                Dim retID As Integer = CInt(cmd.LastInsertedId)

                ' Now normalize invoice number to RET-<invoice_id> for consistent display
                Dim retInvNo = "RET-" & retID
                ' Runs inside the same transaction, so the temporary number is never committed on
                ' its own.
                Dim cmdRen As New MySql.Data.MySqlClient.MySqlCommand("UPDATE sales_header SET invoice_no = @real WHERE invoice_id = @id", dbConn, sqlTrans)
                cmdRen.Parameters.AddWithValue("@real", retInvNo)
                cmdRen.Parameters.AddWithValue("@id", retID)
                cmdRen.ExecuteNonQuery()

                ' Insert Details and Update Stock
                For Each row As DataGridViewRow In gridItems.Rows
                    Dim rQty As Decimal = GetSafeDec(row.Cells("colReturnQty").Value)
                    ' Unselected or zeroed rows produce no detail line and no stock change.
                    If rQty <= 0 Then Continue For
                    Dim pID As Integer = CInt(row.Cells("colID").Value)
                    Dim rate As Decimal = CDec(row.Cells("colPrice").Value)
                    Dim unit As String = row.Cells("colUnit").Value.ToString()
                    Dim aName As String = row.Cells("colArabic").Value.ToString()
                    Dim cPrice As Decimal = GetSafeDec(row.Cells("colCost").Value)
                    ' Uses the rounded refund amount shown in the grid and splits it by the same
                    ' VAT rule as the header, e.g. 21.00 becomes 20.00 plus 1.00.
                    Dim lineTotal As Decimal = GetSafeDec(row.Cells("colTotal").Value)
                    Dim lineExcl As Decimal = CDec(lineTotal / 1.05)
                    Dim lineVat As Decimal = lineTotal - lineExcl

                    Dim q2 = "INSERT INTO sales_details (invoice_id, prod_id, unit_name, arabic_name, qty, rate, vat_amt, total_amt, cost_price) VALUES (@invID, @pid, @unit, @aname, @qty, @rate, @vamt, @tamt, @cost)"
                    Dim cmd2 = New MySql.Data.MySqlClient.MySqlCommand(q2, dbConn, sqlTrans)
                    cmd2.Parameters.AddWithValue("@invID", retID) : cmd2.Parameters.AddWithValue("@pid", pID)
                    cmd2.Parameters.AddWithValue("@unit", unit) : cmd2.Parameters.AddWithValue("@aname", aName)
                    ' Quantity, VAT and total are stored as negatives, and the rate stays
                    ' positive. LoadInvoice's ABS(rd.qty) reads these back as returned quantity.
                    cmd2.Parameters.AddWithValue("@qty", -rQty) : cmd2.Parameters.AddWithValue("@rate", rate)
                    cmd2.Parameters.AddWithValue("@vamt", -lineVat) : cmd2.Parameters.AddWithValue("@tamt", -lineTotal)
                    cmd2.Parameters.AddWithValue("@cost", cPrice)
                    cmd2.ExecuteNonQuery()

                    ' Stock addback calculation matching exact unit multiplier
                    Dim mult As Decimal = 1
                    ' Looks up how many base pieces one sold unit contains. Without a packaging
                    ' row for this unit name, mult stays 1.
                    Dim cmdMult = New MySql.Data.MySqlClient.MySqlCommand("SELECT qty_multiplier FROM product_packaging WHERE prod_id=@pid AND pack_name=@unit", dbConn, sqlTrans)
                    cmdMult.Parameters.AddWithValue("@pid", pID) : cmdMult.Parameters.AddWithValue("@unit", unit)
                    Dim resM = cmdMult.ExecuteScalar()
                    If resM IsNot Nothing AndAlso Not IsDBNull(resM) Then mult = Convert.ToDecimal(resM)

                    ' Stock is kept in pieces. Example: returning 2 of a unit with multiplier 12
                    ' adds 24.
                    Dim retPieces As Decimal = rQty * mult
                    Dim q3 = "UPDATE products SET stock_qty = stock_qty + @retPieces WHERE prod_id=@pid"
                    Dim cmd3 = New MySql.Data.MySqlClient.MySqlCommand(q3, dbConn, sqlTrans)
                    cmd3.Parameters.AddWithValue("@retPieces", retPieces) : cmd3.Parameters.AddWithValue("@pid", pID)
                    cmd3.ExecuteNonQuery()
                Next

                ' If Credit Payment originally, refund to balance
                If CurrentPayType.ToUpper() = "CREDIT" Then
                    ' Lowers the balance the customer owes by the full return amount.
                    Dim updCust = "UPDATE customers SET current_balance = current_balance - @amt WHERE cust_id=@cid"
                    Dim cUpd = New MySql.Data.MySqlClient.MySqlCommand(updCust, dbConn, sqlTrans)
                    cUpd.Parameters.AddWithValue("@amt", totAmt) : cUpd.Parameters.AddWithValue("@cid", CurrentCustID)
                    cUpd.ExecuteNonQuery()

                    ' The balance column is read by subquery after the update above in the same
                    ' transaction, so the ledger row carries the post-refund balance. Reversing
                    ' the two statements would record the old balance.
                    Dim qLedger = "INSERT INTO customer_ledger (cust_id, txn_date, txn_type, reference_no, description, debit, credit, balance) VALUES (@cust, NOW(), 'Return', @ref, 'Sales Return', 0, @credit, (SELECT current_balance FROM customers WHERE cust_id=@cust))"
                    Dim cmdL = New MySql.Data.MySqlClient.MySqlCommand(qLedger, dbConn, sqlTrans)
                    cmdL.Parameters.AddWithValue("@cust", CurrentCustID)
                    cmdL.Parameters.AddWithValue("@ref", retInvNo)
                    cmdL.Parameters.AddWithValue("@credit", totAmt)
                    cmdL.ExecuteNonQuery()
                End If

                ' Nothing is stored until this commit. Any exception before it reaches the Catch,
                ' which rolls back header, details, stock and balance together.
                sqlTrans.Commit()
                ' Recorded: a later failure has nothing to roll back, and neither button may record
                ' this invoice's return again.
                sqlTrans = Nothing : CurrentInvoiceID = 0
                LogActivity("SALES_RETURN", "Processed Return: " & retInvNo & " for Orig Inv: " & CurrentInvoiceNo & " Total: " & totAmt.ToString("N2"))
                ' Disables the plain Process button so the same return is not recorded twice from
                ' this form.
                btnProcess.Enabled = False

                IsReturnReceipt = True
                ' Must run before the share and the print. It fills the shared print fields,
                ' including the customer phone the WhatsApp step reads, from the grid and label,
                ' which still hold the processed return.
                PrepareReturnPrintData(retInvNo)

                If SendWhatsAppOnReturn Then
                    GenerateWhatsAppAndSaveLocalForReturn(retInvNo)
                    SendWhatsAppOnReturn = False
                End If

                PrintReturnReceipt()

                MsgBox("Sales Return Processed Successfully!", MsgBoxStyle.Information)
                InvalidateCache()
                ' The form closes only on success. On an error before the commit it stays open with
                ' Process re-enabled so staff can retry; after the commit Process stays off.
                Me.Close()
            End If
        Catch ex As Exception
            If sqlTrans IsNot Nothing Then sqlTrans.Rollback()
            Alert("Error Processing Return: " & ex.Message)
            btnProcess.Enabled = CurrentInvoiceID > 0
            Me.Show()
        Finally
            DisconnectDB()
        End Try
    End Sub

    ''' <summary>
    ''' Fills the shared print fields and the item table for a return receipt from this form's
    ''' state: the current customer, the footer total and the grid rows with a positive Return Qty.
    ''' </summary>
    Public Sub PrepareReturnPrintData(retInvNo As String)
        ' Prepare print data for the return receipt
        ResetPrintingVariables()
        PrintInvoiceNo = retInvNo
        PrintDate = Now.ToString("dd-MM-yyyy HH:mm")

        Dim custName = "Walking Customer", custAddr = "", custPh = "", custTRN = ""
        ' Customer id 1 and below are not looked up, so those receipts carry the default name with
        ' empty address, phone and TRN. A failed lookup leaves the same defaults.
        If CurrentCustID > 1 Then
            Try
                If ConnectDB() Then
                    Using cmdC = New MySql.Data.MySqlClient.MySqlCommand("SELECT name, address, phone, trn FROM customers WHERE cust_id=" & CurrentCustID, dbConn)
                        Using rC = cmdC.ExecuteReader()
                            If rC.Read() Then
                                custName = rC("name").ToString()
                                custAddr = If(IsDBNull(rC("address")), "", rC("address").ToString())
                                custPh = If(IsDBNull(rC("phone")), "", rC("phone").ToString())
                                custTRN = If(IsDBNull(rC("trn")), "", rC("trn").ToString())
                            End If
                        End Using
                    End Using
                End If
            Catch
            End Try
        End If
        PrintCustomer = custName
        PrintCustAddress = custAddr
        PrintCustPhone = custPh
        PrintCustTRN = custTRN

        ' Recomputes the VAT split from the footer total with the same rule ProcessReturn used, so
        ' the receipt matches the stored header.
        Dim totProcessed As Decimal = Decimal.Parse(lblReturnTotal.Text.Replace("Return Total: AED ", ""))
        Dim expExcl As Decimal = CDec(totProcessed / 1.05)
        Dim calcVat As Decimal = totProcessed - expExcl

        PrintTotal = "AED " & totProcessed.ToString("N2")
        PrintSubTotal = "Sub: " & expExcl.ToString("N2")
        PrintVAT = "VAT: " & calcVat.ToString("N2")
        ' A return receipt has no previous balance or rounding, so both are printed as zero.
        PrintOldBalance = "0.00"
        PrintRoundOff = "0.00"
        PrintPaymentMode = CurrentPayType
        PrintRemark = "SALES RETURN FOR INVOICE: " & CurrentInvoiceNo

        Dim dt As New DataTable

        ' Column names here are the ones the print routine reads. colMark is set to "NO" on every
        ' line.
        dt.Columns.Add("colName") : dt.Columns.Add("colArabicName")
        dt.Columns.Add("colQty") : dt.Columns.Add("colPrice")
        dt.Columns.Add("colTotal") : dt.Columns.Add("colBarcode")
        dt.Columns.Add("colMark")

        For Each r As DataGridViewRow In gridItems.Rows
            Dim rQty = GetSafeDec(r.Cells("colReturnQty").Value)
            ' Only returned lines go on the receipt, with the clamped quantity and the grid's
            ' formatted refund amount.
            If rQty > 0 Then
                dt.Rows.Add(r.Cells("colName").Value, r.Cells("colArabic").Value, rQty, r.Cells("colPrice").Value, r.Cells("colTotal").Value, r.Cells("colBarcode").Value, "NO")
            End If
        Next
        PrintItems = dt
    End Sub


    ' BARCODE SCANNER HANDLER — Finds product bills for dynamic verification
    Private Sub BarcodeScan_KeyDown(sender As Object, e As KeyEventArgs)
        ' Acts only on Enter, which scanners usually send after the code. SuppressKeyPress keeps
        ' the key from reaching the textbox.
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True
            Dim code As String = txtBarcodeScan.Text.Trim()
            Dim foundProdID As Integer = 0
            Dim foundItemName As String = ""

            ' Try Advanced Item Search F5 popup when empty
            If code = "" Then
                Dim fList As New frmProductList()
                If fList.ShowDialog() = DialogResult.OK Then
                    foundProdID = fList.SelectedID

                    ' Instant Database lookup of the name
                    Try
                        If ConnectDB() Then
                            Using cmd = New MySql.Data.MySqlClient.MySqlCommand("SELECT item_name FROM products WHERE prod_id = @id", dbConn)
                                cmd.Parameters.AddWithValue("@id", foundProdID)
                                Dim n = cmd.ExecuteScalar()
                                ' ExecuteScalar returns Nothing when no product has this id,
                                ' leaving the name empty.
                                If n IsNot Nothing Then foundItemName = n.ToString()
                            End Using
                        End If
                    Catch
                    Finally
                        DisconnectDB()
                    End Try
                Else
                    Return
                End If
            Else
                Try
                    If ConnectDB() Then
                        ' Query products table by barcode or item_code
                        Using cmd = New MySql.Data.MySqlClient.MySqlCommand("SELECT prod_id, item_name FROM products WHERE barcode = @code OR item_code = @code LIMIT 1", dbConn)
                            cmd.Parameters.AddWithValue("@code", code)
                            Using r = cmd.ExecuteReader()
                                If r.Read() Then
                                    foundProdID = Convert.ToInt32(r("prod_id"))
                                    foundItemName = r("item_name").ToString()
                                Else
                                    Alert("Product Not Found.")
                                    txtBarcodeScan.SelectAll()
                                    Return
                                End If
                            End Using
                        End Using
                    End If
                Catch ex As Exception
                    Alert("Error finding product: " & ex.Message)
                    Return
                Finally
                    DisconnectDB()
                End Try
            End If

            ' The bills lookup lists sales invoices containing the product. The chosen invoice
            ' number is then loaded like a typed one.
            If foundProdID > 0 Then
                Dim lookupForm As New frmProductBillsLookup(foundProdID, foundItemName, "SALES")
                If lookupForm.ShowDialog() = DialogResult.OK Then
                    Dim selBill = lookupForm.SelectedInvoiceNo
                    If selBill <> "" Then
                        txtInvoiceNo.Text = selBill
                        ' Must be set before LoadInvoice, which reads it to preselect only this
                        ' product and then resets it.
                        ScannedProdIDOnly = foundProdID ' Only show this item for refund
                        LoadInvoice()
                        ScannedProdIDOnly = 0 ' LoadInvoice leaves it set when it refuses the bill
                        txtBarcodeScan.Clear()
                        ' Scroll cell logic
                        For Each r As DataGridViewRow In gridItems.Rows
                            If Convert.ToInt32(r.Cells("colID").Value) = foundProdID Then
                                gridItems.ClearSelection()
                                r.Selected = True
                                r.Cells("colSelect").Value = True
                                r.Cells("colReturnQty").Value = r.Cells("colSoldQty").Value
                                UpdateReturnTotal()
                                gridItems.CurrentCell = r.Cells("colReturnQty")
                                gridItems.Focus()
                                Exit For
                            End If
                        Next
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the share for a finished return. It optionally saves the receipt image under a
    ''' per-customer folder, then opens the WhatsApp wait form for the customer's phone.
    ''' PrintCustPhone and PrintCustomer come from PrepareReturnPrintData, which has to run first.
    ''' </summary>
    Private Sub GenerateWhatsAppAndSaveLocalForReturn(retInvNo As String)
        Try
            Dim phone = PrintCustPhone.Trim()
            Dim cName = If(GlobalCompanyName = "", "Our Store", GlobalCompanyName).Replace("&", "%26")
            Dim rTotStr = lblReturnTotal.Text.Replace("Return Total: AED ", "")

            ' Newlines are written pre-encoded as %0A because the message is placed directly into
            ' the share URL.
            Dim msg = "*SALES RETURN PROCESSED*%0A%0A" & "Return No: " & retInvNo & "%0ARefund Total: AED " & rTotStr & "%0A%0A" & cName

            Dim fPath As String = ""
            Dim folderPath As String = ""

            ' Save receipt locally if enabled
            If My.Settings.SaveBillsLocally Then
                ' Characters that Windows forbids in paths are removed from the customer name
                ' before it is used as a folder name.
                Dim safeFolderName = System.Text.RegularExpressions.Regex.Replace(PrintCustomer, "[\\/:*?""<>|]", "").Trim()
                folderPath = If(String.IsNullOrEmpty(My.Settings.BillSaveFolder), "C:\POS_Bills", My.Settings.BillSaveFolder).TrimEnd("\"c) & "\" & safeFolderName
                If Not System.IO.Directory.Exists(folderPath) Then
                    System.IO.Directory.CreateDirectory(folderPath)
                End If
                ' When local saving is off, fPath stays empty and is passed that way to
                ' SaveReceiptAsPNG.
                fPath = folderPath & "\" & retInvNo.Replace(":", "-") & ".png"
            End If

            ' Save the image
            SaveReceiptAsPNG(fPath)

            If phone <> "" Then
                ' Keeps digits only. A 9-digit result not starting with 971 gets 971 prepended,
                ' e.g. "123 456 789" becomes "971123456789". Other lengths are used as they are.
                Dim waPhone = System.Text.RegularExpressions.Regex.Replace(phone, "[^0-9]", "")
                If Not waPhone.StartsWith("971") AndAlso waPhone.Length = 9 Then waPhone = "971" & waPhone

                Dim url = "https://web.whatsapp.com/send?phone=" & waPhone & "&text=" & msg
                Dim waitForm As New frmWhatsAppWait With {
                    .TargetUrl = url,
                    .TargetPhone = waPhone,
                    .TargetText = msg
                }
                waitForm.ShowDialog()
            Else
                ' With no phone, the user is only told the share is impossible, plus the folder
                ' path when the image was saved.
                If My.Settings.SaveBillsLocally Then
                    MsgBox("Customer does not have a valid phone number recorded. Return Bill saved to folder: " & folderPath, MsgBoxStyle.Information)
                Else
                    MsgBox("Customer does not have a valid phone number recorded.", MsgBoxStyle.Information)
                End If
            End If

        Catch ex As Exception
            ' Sharing failures only show a message. The return has already been committed by this
            ' point.
            MsgBox("Error generating WhatsApp Share: " & ex.Message, MsgBoxStyle.Exclamation)
        End Try
    End Sub

End Class
