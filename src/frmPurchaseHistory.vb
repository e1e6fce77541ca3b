Imports MySql.Data.MySqlClient

Public Class frmPurchaseHistory
    ''' <summary>
    ''' Set by the caller before the form is shown. When True, the Delete button is hidden, and
    ''' double-clicking a row returns that purchase through SelectedPurchaseID and SelectedInvoiceNo
    ''' instead of leaving the form open.
    ''' </summary>
    Public IsSelectionMode As Boolean = False
    ''' <summary>
    ''' Filled only by Grid_DoubleClick in selection mode. It keeps 0 if the form closes without a
    ''' pick, so the caller should check DialogResult.OK before reading it.
    ''' </summary>
    Public SelectedPurchaseID As Integer = 0
    Public SelectedInvoiceNo As String = ""

    ''' <summary>
    ''' Order matters here: the controls built by SetupLayout must exist before ApplyTheme can style
    ''' them and before the selection-mode check touches btnDelete, and LoadData needs the pickers
    ''' and grid in place.
    ''' </summary>
    Private Sub frmPurchaseHistory_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' 1. Set Title and Size FIRST
        Me.Text = "Purchase History Management"
        ' The designer size is 800x450; the header's button and total positions need the wider
        ' window.
        Me.Size = New Size(1000, 600)

        ' 2. Build the UI
        SetupLayout()

        ' 3. Immediately apply your Theme to the dynamic controls
        modTheme.ApplyTheme(Me)

        ' 4. Handle modes
        If IsSelectionMode Then
            ' Set after SetupLayout, which also writes Me.Text and would otherwise overwrite this
            ' title.
            Me.Text = "Select Purchase for Return"
            btnDelete.Visible = False
        End If

        ' 5. Load Data
        LoadData()
    End Sub

    ''' <summary>
    ''' Builds every control at runtime, because the designer creates only the bare form. Each
    ''' filter control is wired to LoadData, so any change re-runs the query.
    ''' </summary>
    Private Sub SetupLayout()
        ' Set text just in case
        Me.Text = "Purchase History Management"
        Me.BackColor = Color.WhiteSmoke

        ' 1. TOP HEADER PANEL
        Dim pnlHead As New Panel With {.Dock = DockStyle.Top, .Height = 110, .BackColor = Color.White}
        Me.Controls.Add(pnlHead)

        ' Page Name
        Dim lblTitle As New Label With {.Text = "PURCHASE HISTORY", .Font = New Font("Segoe UI", 18, FontStyle.Bold), .ForeColor = Color.FromArgb(40, 44, 52), .AutoSize = True, .Location = New Point(20, 15)}
        pnlHead.Controls.Add(lblTitle)

        ' Search
        txtSearch = New TextBox With {.Location = New Point(280, 18), .Width = 180, .Font = New Font("Segoe UI", 14)}
        ' LoadData's optional parameters let it match the EventHandler signature, so the grid
        ' re-queries the database on every keystroke.
        AddHandler txtSearch.TextChanged, AddressOf LoadData
        pnlHead.Controls.Add(txtSearch)

        ' Date Filters
        Dim lblFrom As New Label With {.Text = "From:", .Font = New Font("Segoe UI", 11, FontStyle.Bold), .Location = New Point(20, 65), .AutoSize = True}
        pnlHead.Controls.Add(lblFrom)

        ' The range starts on the first day of the current month, for example 1st of the month
        ' through today. Setting Value inside the initializer, before AddHandler, keeps it from
        ' firing LoadData while the other controls are still Nothing.
        dtpFrom = New DateTimePicker With {.Format = DateTimePickerFormat.Short, .Location = New Point(75, 63), .Width = 120, .Font = New Font("Segoe UI", 11), .Value = New Date(Now.Year, Now.Month, 1)}
        AddHandler dtpFrom.ValueChanged, AddressOf LoadData
        pnlHead.Controls.Add(dtpFrom)

        Dim lblTo As New Label With {.Text = "To:", .Font = New Font("Segoe UI", 11, FontStyle.Bold), .Location = New Point(210, 65), .AutoSize = True}
        pnlHead.Controls.Add(lblTo)

        ' No Value is given, so the picker starts at the current date and the default range ends
        ' today.
        dtpTo = New DateTimePicker With {.Format = DateTimePickerFormat.Short, .Location = New Point(245, 63), .Width = 120, .Font = New Font("Segoe UI", 11)}
        AddHandler dtpTo.ValueChanged, AddressOf LoadData
        pnlHead.Controls.Add(dtpTo)

        ' --- TOTAL VALUE INDICATOR ---
        Dim lblValTitle As New Label With {.Text = "TOTAL VALUE (AED):", .Font = New Font("Segoe UI", 11, FontStyle.Bold), .ForeColor = Color.DimGray, .Location = New Point(400, 65), .AutoSize = True}
        pnlHead.Controls.Add(lblValTitle)

        ' Rewritten by each LoadData as the sum of the visible rows' grand_total.
        lblTotalValue = New Label With {.Text = "0.00", .Font = New Font("Segoe UI", 14, FontStyle.Bold), .ForeColor = Color.DarkBlue, .Location = New Point(560, 62), .AutoSize = True}
        pnlHead.Controls.Add(lblTotalValue)

        ' Buttons
        btnDelete = New Button With {.Text = "❌ Delete", .Location = New Point(580, 15), .Size = New Size(80, 42), .Font = New Font("Segoe UI", 11, FontStyle.Bold), .BackColor = Color.IndianRed, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Cursor = Cursors.Hand}
        ' Only this button is hidden in selection mode; Edit stays available.
        AddHandler btnDelete.Click, AddressOf DeletePurchase
        pnlHead.Controls.Add(btnDelete)

        Dim btnEdit As New Button With {.Text = "✏️ EDIT ", .Location = New Point(490, 15), .Size = New Size(80, 42), .Font = New Font("Segoe UI", 11, FontStyle.Bold), .BackColor = Color.DarkOrange, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Cursor = Cursors.Hand, .Visible = True}
        AddHandler btnEdit.Click, AddressOf EditPurchase
        pnlHead.Controls.Add(btnEdit)

        btnRefresh = New Button With {.Text = "🔄 REFRESH", .Location = New Point(670, 15), .Size = New Size(100, 42), .Font = New Font("Segoe UI", 11, FontStyle.Bold), .BackColor = BlueColor, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Cursor = Cursors.Hand}
        AddHandler btnRefresh.Click, AddressOf LoadData
        pnlHead.Controls.Add(btnRefresh)

        ' 2. DATAGRID
        gridHistory = New DataGridView With {
            .Dock = DockStyle.Fill, .AllowUserToAddRows = False, .ReadOnly = True, .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .BackgroundColor = Color.WhiteSmoke, .BorderStyle = BorderStyle.None, .RowHeadersVisible = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .EnableHeadersVisualStyles = False, .ColumnHeadersHeight = 50
        }

        gridHistory.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(40, 44, 52)
        gridHistory.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        gridHistory.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI", 12, FontStyle.Bold)
        gridHistory.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter

        gridHistory.RowTemplate.Height = 35
        gridHistory.DefaultCellStyle.Font = New Font("Segoe UI", 12)
        gridHistory.DefaultCellStyle.SelectionBackColor = Color.FromArgb(200, 230, 255)
        gridHistory.DefaultCellStyle.SelectionForeColor = Color.Black
        gridHistory.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter

        gridHistory.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(245, 245, 245)
        gridHistory.CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal
        gridHistory.GridColor = Color.LightGray

        ' Selection mode only acts on cell double-clicks; otherwise they do nothing.
        AddHandler gridHistory.CellDoubleClick, AddressOf Grid_DoubleClick
        Me.Controls.Add(gridHistory)
        ' WinForms docks controls from back to front, so bringing the Fill grid to the front makes
        ' it take only the space left below the Top header instead of sliding under it.
        gridHistory.BringToFront()
    End Sub

    ''' <summary>
    ''' A header double-click arrives with RowIndex -1, which the guard ignores. The invoice number
    ''' is read from the displayed supp_inv_no, so a purchase without one returns "N/A".
    ''' </summary>
    Private Sub Grid_DoubleClick(sender As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex >= 0 AndAlso IsSelectionMode Then
            SelectedPurchaseID = Convert.ToInt32(gridHistory.Rows(e.RowIndex).Cells("purchase_id").Value)
            SelectedInvoiceNo = gridHistory.Rows(e.RowIndex).Cells("supp_inv_no").Value.ToString()
            Me.DialogResult = DialogResult.OK
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Runs on load, on every filter change, on Refresh, and after a successful edit or void. It
    ''' rebinds the grid to a fresh DataTable each time, so the column hiding, header text and
    ''' return styling below must be reapplied after every bind.
    ''' </summary>
    Public Sub LoadData(Optional sender As Object = Nothing, Optional e As EventArgs = Nothing)
        Try
            If ConnectDB() Then
                ' The LEFT JOIN keeps purchases whose supplier row is missing and labels them
                ' 'Unknown'. Rows with status NULL count as live, like 'Active' and 'Completed'.
                ' An empty search becomes '%%', which matches every row because IFNULL turns a
                ' missing invoice or name into ''.
                Dim query As String = "SELECT h.purchase_id, " &
                                      "IFNULL(s.company_name, 'Unknown') as 'company_name', " &
                                      "IFNULL(h.supp_inv_no, 'N/A') as 'supp_inv_no', " &
                                      "DATE_FORMAT(h.txn_date, '%d-%m-%Y') as 'Date', " &
                                      "h.grand_total, " &
                                      "h.status, h.is_return, IFNULL(h.remarks, '') as remarks " &
                                      "FROM purchase_header h " &
                                      "LEFT JOIN suppliers s ON h.supp_id = s.supp_id " &
                                      "WHERE (h.status = 'Active' OR h.status = 'Completed' OR h.status IS NULL) " &
                                      "AND (IFNULL(h.supp_inv_no, '') LIKE @s OR IFNULL(s.company_name, '') LIKE @s) " &
                                      "AND (DATE(h.txn_date) BETWEEN @d1 AND @d2) " &
                                      "ORDER BY h.txn_date DESC"

                Dim cmd As New MySqlCommand(query, dbConn)
                cmd.Parameters.AddWithValue("@s", "%" & txtSearch.Text & "%")
                ' Dates are sent as yyyy-MM-dd and compared with DATE(txn_date), so the time of
                ' day is ignored and both ends are inclusive. For example, 01-06 to 01-06 returns
                ' everything stamped on that one day.
                cmd.Parameters.AddWithValue("@d1", dtpFrom.Value.ToString("yyyy-MM-dd"))
                cmd.Parameters.AddWithValue("@d2", dtpTo.Value.ToString("yyyy-MM-dd"))

                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                gridHistory.DataSource = dt

                ' --- CALCULATE & DISPLAY TOTAL VALUE ---
                Dim totalVal As Decimal = 0
                For Each row As DataRow In dt.Rows
                    ' Purchases and returns are summed together from the stored grand_total. For
                    ' example, rows of 1200.5 and 300 give 1500.5, shown under N2 as 1,500.50 in
                    ' an en-US style culture.
                    totalVal += Convert.ToDecimal(row("grand_total"))
                Next
                lblTotalValue.Text = totalVal.ToString("N2")

                ' --- VISUAL POLISH: Hide IDs and Style Returns ---
                If gridHistory.Columns.Contains("purchase_id") Then gridHistory.Columns("purchase_id").Visible = False
                ' The hidden columns stay in the grid because Grid_DoubleClick, EditPurchase and
                ' DeletePurchase read purchase_id and is_return from the selected row.
                If gridHistory.Columns.Contains("is_return") Then gridHistory.Columns("is_return").Visible = False

                For Each row As DataGridViewRow In gridHistory.Rows
                    If Convert.ToInt32(row.Cells("is_return").Value) = 1 Then
                        row.DefaultCellStyle.BackColor = Color.MistyRose
                        ' Only the displayed name gets the prefix; the search still runs against
                        ' the raw company_name in SQL.
                        row.Cells("company_name").Value = "[RETURN] " & row.Cells("company_name").Value.ToString()
                    End If
                Next

                ' --- PROFESSIONAL HEADERS ---
                If gridHistory.Columns.Contains("grand_total") Then
                    gridHistory.Columns("grand_total").DefaultCellStyle.Format = "N2"
                    gridHistory.Columns("grand_total").HeaderText = "Amount (AED)"
                End If
                If gridHistory.Columns.Contains("company_name") Then gridHistory.Columns("company_name").HeaderText = "Supplier"
                If gridHistory.Columns.Contains("supp_inv_no") Then gridHistory.Columns("supp_inv_no").HeaderText = "Invoice No"
                If gridHistory.Columns.Contains("status") Then gridHistory.Columns("status").HeaderText = "Status"
            End If
        Catch ex As Exception
            ' Any failure, including a lost connection during typing, shows a message box. The
            ' Finally still runs DisconnectDB.
            MsgBox("Error loading history: " & ex.Message, MsgBoxStyle.Critical)
        Finally
            DisconnectDB()
        End Try
    End Sub

    Private Sub EditPurchase(sender As Object, e As EventArgs)
        ' Permission is checked before the selection, so the PIN prompt can appear even when no
        ' row is selected.
        If Not HasPermissionOrPIN("Edit Purchase", CanEditPurchases) Then Exit Sub

        If gridHistory.SelectedRows.Count = 0 Then Exit Sub

        ' The row's remarks and is_return decide which editor opens. A return always goes to
        ' frmPurchaseReturn whatever its remarks, and only the exact text "QUICK PURCHASE" routes
        ' to the quick editor.
        Dim remarks As String = gridHistory.SelectedRows(0).Cells("remarks").Value.ToString()
        Dim pid As Integer = Convert.ToInt32(gridHistory.SelectedRows(0).Cells("purchase_id").Value)
        Dim isRet As Integer = Convert.ToInt32(gridHistory.SelectedRows(0).Cells("is_return").Value)

        If isRet = 1 Then
            Dim fRet As New frmPurchaseReturn()
            fRet.EditPurchaseID = pid
            ' The grid reloads only when the editor closes with OK. A cancelled edit leaves the
            ' list as it was.
            If fRet.ShowDialog() = DialogResult.OK Then LoadData()
        ElseIf remarks = "QUICK PURCHASE" Then
            Dim fQuick As New frmQuickPurchase()
            fQuick.EditPurchaseID = pid
            fQuick.WindowState = FormWindowState.Maximized
            fQuick.StartPosition = FormStartPosition.CenterScreen
            If fQuick.ShowDialog() = DialogResult.OK Then LoadData()
        Else
            Dim fReg As New frmPurchase()
            fReg.EditPurchaseID = pid
            fReg.WindowState = FormWindowState.Maximized
            fReg.StartPosition = FormStartPosition.CenterScreen
            If fReg.ShowDialog() = DialogResult.OK Then LoadData()
        End If
    End Sub

    ''' <summary>
    ''' Public, like LoadData, so it can be triggered from outside as well as by btnDelete. It only
    ''' confirms the void; the database work happens in ReverseStockAndDelete.
    ''' </summary>
    Public Sub DeletePurchase(sender As Object, e As EventArgs)
        If Not HasPermissionOrPIN("Delete/Void Purchase", CanDeleteTransactions) Then Exit Sub

        If gridHistory.SelectedRows.Count = 0 Then Exit Sub

        Dim pid As Integer = Convert.ToInt32(gridHistory.SelectedRows(0).Cells("purchase_id").Value)
        ' This flag only changes the prompt text. ReverseStockAndDelete reads is_return again from
        ' the still-selected row.
        Dim isReturn As Boolean = (Convert.ToInt32(gridHistory.SelectedRows(0).Cells("is_return").Value) = 1)

        If MsgBox(If(isReturn, "Are you sure you want to VOID this purchase RETURN?", "Are you sure you want to VOID this purchase?") & vbCrLf & vbCrLf &
                  "This will completely remove it from VSystem and perfectly reverse any stock or credit balances.",
                  MsgBoxStyle.YesNo Or MsgBoxStyle.Critical, "Confirm Void") = MsgBoxResult.Yes Then
            ' Revert Stock logic directly tied to the Delete/Void method
            ReverseStockAndDelete(pid)
        End If
    End Sub

    ' --- Reverse Stock & Ask About Ledger ---
    Private Sub ReverseStockAndDelete(pid As Integer)
        Try
            If ConnectDB() Then
                ' Every change to balance, ledger, stock and deletions runs in this one
                ' transaction. They all commit together or are all rolled back in the inner Catch.
                Dim transaction As MySqlTransaction = dbConn.BeginTransaction()

                Try
                    ' 1. Get the information we need to know if it was Credit or Cash
                    Dim cmdHead As New MySqlCommand("SELECT supp_id, grand_total, payment_type, supp_inv_no FROM purchase_header WHERE purchase_id=" & pid, dbConn, transaction)
                    ' The reader must be closed before the next command runs, because
                    ' Connector/NET allows only one open reader per connection.
                    Dim readerHead As MySqlDataReader = cmdHead.ExecuteReader()
                    Dim suppId As Integer = 0
                    Dim grandTotal As Decimal = 0
                    Dim paymentType As String = ""
                    Dim invNo As String = ""

                    ' When no header row matches, suppId stays 0 and paymentType stays "". The
                    ' ledger step is skipped, the stock and delete steps find nothing, and the
                    ' commit still reports success.
                    If readerHead.Read() Then
                        suppId = Convert.ToInt32(readerHead("supp_id"))
                        grandTotal = Convert.ToDecimal(readerHead("grand_total"))
                        ' Upper-casing lets "credit" or "Credit" also match the CREDIT test below.
                        paymentType = readerHead("payment_type").ToString().ToUpper()
                        invNo = readerHead("supp_inv_no").ToString()
                    End If
                    readerHead.Close()

                    ' 2. Handle the Credit Balance Reversal via the Ledger (ASK THE USER)
                    If paymentType = "CREDIT" And suppId > 0 Then
                        Dim isReturn As Boolean = (gridHistory.SelectedRows(0).Cells("is_return").Value = 1)
                        Dim ansCredit As MsgBoxResult = MsgBox((If(isReturn, "This was a CREDIT RETURN.", "This was a CREDIT purchase.") & vbCrLf &
                                                                "Do you want to REVERSE the supplier's balance?" & vbCrLf & vbCrLf &
                                                                "YES = Adjust the balance and add a 'Void' entry to the ledger." & vbCrLf &
                                                                "NO = Leave the balance and ledger exactly as it is."),
                                                               MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Credit Ledger Action")

                        ' Choosing No still lets the void continue; only the balance and ledger
                        ' are left untouched.
                        If ansCredit = MsgBoxResult.Yes Then
                            ' Reverse Supplier Balance Directly
                            Dim cmdDeductBal As New MySqlCommand("UPDATE suppliers SET balance = balance - @gt WHERE supp_id=@sid", dbConn, transaction)
                            cmdDeductBal.Parameters.AddWithValue("@gt", grandTotal)
                            cmdDeductBal.Parameters.AddWithValue("@sid", suppId)
                            cmdDeductBal.ExecuteNonQuery()

                            ' Create a Reversal Entry in the Ledger
                            Dim actionText As String = If(isReturn, "Voided Return Reversal", "Voided Purchase Reversal")
                            ' The balance subquery runs after the UPDATE above within the same
                            ' transaction, so the ledger row records the balance after the
                            ' reversal. Swapping the two statements would store the old balance.
                            Dim cmdLedger As New MySqlCommand("INSERT INTO supplier_ledger (supp_id, txn_date, description, debit, credit, balance, purchase_id) VALUES (@sid, NOW(), @desc, @deb, @cred, (SELECT balance FROM suppliers WHERE supp_id=@sid), @pid)", dbConn, transaction)
                            cmdLedger.Parameters.AddWithValue("@sid", suppId)
                            cmdLedger.Parameters.AddWithValue("@desc", actionText & " (" & invNo & ")")

                            ' The sign of the total picks the column. For example, 500 is written
                            ' as debit 500 and credit 0, while -200 is written as debit 0 and
                            ' credit 200 via Math.Abs. A zero total lands in the credit branch as
                            ' 0.
                            If grandTotal > 0 Then
                                cmdLedger.Parameters.AddWithValue("@deb", grandTotal)
                                cmdLedger.Parameters.AddWithValue("@cred", 0)
                            Else
                                cmdLedger.Parameters.AddWithValue("@deb", 0)
                                cmdLedger.Parameters.AddWithValue("@cred", Math.Abs(grandTotal))
                            End If

                            cmdLedger.Parameters.AddWithValue("@pid", pid)
                            cmdLedger.ExecuteNonQuery()
                        End If
                    End If

                    ' 3. Revert the Stock in the products table
                    Dim sqlGet As String = "SELECT d.prod_id, d.qty, p.item_name FROM purchase_details d JOIN products p ON d.prod_id = p.prod_id WHERE d.purchase_id=" & pid
                    Dim readerData As MySqlDataReader = New MySqlCommand(sqlGet, dbConn, transaction).ExecuteReader()
                    ' Rows are buffered into a list so the reader can be closed before the UPDATEs
                    ' run on the same connection. Products named "General Items" are left out and
                    ' their stock is never adjusted.
                    Dim stockToRevert As New List(Of KeyValuePair(Of Integer, Decimal))()
                    While readerData.Read()
                        If readerData("item_name").ToString() <> "General Items" Then
                            stockToRevert.Add(New KeyValuePair(Of Integer, Decimal)(Convert.ToInt32(readerData("prod_id")), Convert.ToDecimal(readerData("qty"))))
                        End If
                    End While
                    readerData.Close()

                    For Each item As KeyValuePair(Of Integer, Decimal) In stockToRevert
                        ' The stock reverses the detail quantity. For example, with stock 12 and a
                        ' detail qty of 5, stock becomes 7, whether the row was a purchase or a
                        ' return.
                        Dim sqlUpdate As String = "UPDATE products SET stock_qty = stock_qty - @qty WHERE prod_id = @pid"
                        Dim cmdUpd As New MySqlCommand(sqlUpdate, dbConn, transaction)
                        cmdUpd.Parameters.AddWithValue("@qty", item.Value)
                        cmdUpd.Parameters.AddWithValue("@pid", item.Key)
                        cmdUpd.ExecuteNonQuery()
                    Next

                    ' 4. VOID LOGIC: Remove Purchase completely from reports by permanently deleting the records
                    Dim delDet As New MySqlCommand("DELETE FROM purchase_details WHERE purchase_id=" & pid, dbConn, transaction)
                    delDet.ExecuteNonQuery()

                    Dim delHead As New MySqlCommand("DELETE FROM purchase_header WHERE purchase_id=" & pid, dbConn, transaction)
                    delHead.ExecuteNonQuery()

                    transaction.Commit()
                    InvalidateCache()
                    MsgBox("Purchase Voided Successfully!" & vbCrLf & "Data has been completely removed from  reports.", MsgBoxStyle.Information)
                    ' Reloading after the commit removes the voided row from the grid and
                    ' recalculates the total.
                    LoadData()

                Catch ex As Exception
                    ' This undoes the balance, ledger and stock changes made so far, so a failure
                    ' at any step leaves the data as it was before the void.
                    transaction.Rollback()
                    MsgBox("Error voiding transaction: " & ex.Message, MsgBoxStyle.Critical)
                End Try
            End If
        Catch ex As Exception
            ' This outer handler catches failures that happen outside the transaction, such as
            ' connecting or BeginTransaction itself.
            MsgBox("Database Error: " & ex.Message, MsgBoxStyle.Critical)
        Finally
            DisconnectDB()
        End Try
    End Sub
End Class
