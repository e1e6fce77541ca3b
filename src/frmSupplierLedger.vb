Imports MySql.Data.MySqlClient
Imports System.IO

''' <summary>
''' The whole screen is built in code: the Load handler clears the form, SetupLayout creates and
''' wires the controls, and LoadLedger fills the grid and the three labels, which SaveReport and
''' ShareLedger later read back for export.
''' </summary>
Public Class frmSupplierLedger

    ''' <summary>
    ''' These fields stay Nothing until SetupLayout runs from the Load handler, so calling
    ''' LoadSuppliers or LoadLedger before the form has loaded would fail on a null reference.
    ''' </summary>
    Private cmbSupplier As ComboBox
    Private gridLedger As DataGridView
    Private btnShow As Button, btnPrint As Button, btnShare As Button, btnSearch As Button
    Private dtpFrom As DateTimePicker, dtpTo As DateTimePicker
    Private lblBalanceDisplay As Label, lblTotalPurchase As Label, lblTotalReturn As Label

    Private Sub frmSupplierLedger_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Clearing first removes anything the designer placed, so the panel and grid built below
        ' are the only controls on the form.
        Me.Controls.Clear()
        Me.Text = "Supplier Ledger / Statement"
        ' This size replaces the 800 by 450 client size from InitializeComponent, while the fixed
        ' dialog border set there still stops the user from resizing.
        Me.Size = New Size(1000, 700)
        Me.StartPosition = FormStartPosition.CenterScreen

        ' Order matters: the controls must exist before ApplyTheme is given the form, and
        ' cmbSupplier must exist before LoadSuppliers binds to it.
        SetupLayout()
        ApplyTheme(Me)
        LoadSuppliers()
    End Sub

    ''' <summary>
    ''' Builds a 120-pixel top panel with the supplier picker, summary labels, date pickers and
    ''' action buttons, then a grid that fills the rest of the form, all at fixed pixel positions.
    ''' </summary>
    Private Sub SetupLayout()
        Dim pnlTop As New Panel With {.Dock = DockStyle.Top, .Height = 120, .BackColor = Color.White}
        Me.Controls.Add(pnlTop)

        ' 1. Supplier Selection Row
        Dim lbl As New Label With {.Text = "Select Supplier:", .Location = New Point(20, 20), .AutoSize = True, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
        pnlTop.Controls.Add(lbl)

        ' DropDownList blocks free typing, so SelectedValue is either a supp_id from the bound
        ' table or Nothing.
        cmbSupplier = New ComboBox With {.Location = New Point(150, 18), .Width = 300, .DropDownStyle = ComboBoxStyle.DropDownList, .Font = New Font("Segoe UI", 11)}
        pnlTop.Controls.Add(cmbSupplier)

        btnSearch = New Button With {.Text = "🔍", .Location = New Point(460, 18), .Size = New Size(40, 28), .BackColor = Color.LightGray, .FlatStyle = FlatStyle.Flat}
        pnlTop.Controls.Add(btnSearch)
        AddHandler btnSearch.Click, AddressOf OpenSearch

        lblBalanceDisplay = New Label With {.Text = "Current Balance: AED 0.00", .Location = New Point(510, 18), .AutoSize = True, .Font = New Font("Segoe UI", 11, FontStyle.Bold), .ForeColor = Color.DarkRed}
        pnlTop.Controls.Add(lblBalanceDisplay)

        ' Stats Labels
        lblTotalPurchase = New Label With {.Text = "Total Purchase: AED 0.00", .Location = New Point(510, 35), .AutoSize = True, .Font = New Font("Segoe UI", 10, FontStyle.Bold), .ForeColor = Color.DarkBlue}
        pnlTop.Controls.Add(lblTotalPurchase)

        lblTotalReturn = New Label With {.Text = "Total Returns: AED 0.00", .Location = New Point(510, 52), .AutoSize = True, .Font = New Font("Segoe UI", 10, FontStyle.Bold), .ForeColor = Color.IndianRed}
        pnlTop.Controls.Add(lblTotalReturn)

        ' 2. Date Row
        Dim lblFrom As New Label With {.Text = "From:", .Location = New Point(20, 65), .AutoSize = True, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
        pnlTop.Controls.Add(lblFrom)

        dtpFrom = New DateTimePicker With {.Location = New Point(70, 63), .Format = DateTimePickerFormat.Short, .Width = 130, .Font = New Font("Segoe UI", 11)}
        pnlTop.Controls.Add(dtpFrom)
        ' From defaults to the first day of the current month and To keeps the picker's default of
        ' today, so the first Show covers month to date.
        dtpFrom.Value = New DateTime(Now.Year, Now.Month, 1)

        Dim lblTo As New Label With {.Text = "To:", .Location = New Point(220, 65), .AutoSize = True, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
        pnlTop.Controls.Add(lblTo)

        dtpTo = New DateTimePicker With {.Location = New Point(270, 63), .Format = DateTimePickerFormat.Short, .Width = 130, .Font = New Font("Segoe UI", 11)}
        pnlTop.Controls.Add(dtpTo)

        ' 3. Action Buttons
        btnShow = New Button With {.Text = "👁 Show", .Location = New Point(420, 60), .Size = New Size(70, 45), .BackColor = BlueColor, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
        pnlTop.Controls.Add(btnShow)
        ' Generate and Share only read what the grid and labels already hold, so they have nothing
        ' to export until Show has loaded a statement.
        AddHandler btnShow.Click, AddressOf LoadLedger

        btnPrint = New Button With {.Text = "📄 Generate", .Location = New Point(495, 60), .Size = New Size(70, 45), .BackColor = Color.SeaGreen, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
        pnlTop.Controls.Add(btnPrint)
        AddHandler btnPrint.Click, AddressOf SaveReport

        btnShare = New Button With {.Text = "📱 Share", .Location = New Point(570, 60), .Size = New Size(70, 45), .BackColor = Color.FromArgb(37, 211, 102), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
        pnlTop.Controls.Add(btnShare)
        AddHandler btnShare.Click, AddressOf ShareLedger

        ' Grid
        gridLedger = New DataGridView With {
            .Dock = DockStyle.Fill,
            .ReadOnly = True,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .RowHeadersVisible = False,
            .BackgroundColor = Color.WhiteSmoke,
            .EnableHeadersVisualStyles = False,
            .ColumnHeadersHeight = 40
        }
        gridLedger.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(50, 50, 60)
        gridLedger.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        gridLedger.DefaultCellStyle.Font = New Font("Segoe UI", 10)
        Me.Controls.Add(gridLedger)
        ' Docked controls are laid out from the back of the z-order forward, so bringing the grid
        ' to the front lets the top panel take its 120 pixels first and the grid fill only the
        ' space left.
        gridLedger.BringToFront()

        ' Ensure AllowUserToAddRows is false in Designer or turn it off here
        gridLedger.AllowUserToAddRows = False
    End Sub

    ''' <summary>
    ''' Fills the combo box from a fresh table of all suppliers sorted by name, showing company_name
    ''' and carrying supp_id as the value. If ConnectDB returns False or any exception is thrown,
    ''' the combo box keeps its previous list; an exception is also shown as a message.
    ''' </summary>
    Public Sub LoadSuppliers()
        Dim dt As New DataTable
        Try
            If ConnectDB() Then
                Dim da As New MySqlDataAdapter("SELECT supp_id, company_name FROM suppliers ORDER BY company_name", dbConn)
                da.Fill(dt)
                cmbSupplier.DataSource = dt
                cmbSupplier.DisplayMember = "company_name"
                cmbSupplier.ValueMember = "supp_id"
            End If
        Catch ex As Exception
            Alert("Error loading suppliers: " & ex.Message, "")
        End Try
    End Sub

    ''' <summary>
    ''' Shows frmSupplierList modally and, on OK, reloads the list and selects the row whose supp_id
    ''' equals f.SelectedID. It does not call LoadLedger, so the grid keeps the previous statement
    ''' until Show is clicked.
    ''' </summary>
    Private Sub OpenSearch(sender As Object, e As EventArgs)
        Dim f As New frmSupplierList
        If f.ShowDialog() = DialogResult.OK Then
            ' Reloading before the assignment lets a supplier added while the dialog was open be
            ' found by its ID.
            LoadSuppliers()
            cmbSupplier.SelectedValue = f.SelectedID
        End If
        f.Dispose()
    End Sub

    ''' <summary>
    ''' Runs three queries on one connection: grouped ledger rows for the grid, the supplier's
    ''' stored balance for lblBalanceDisplay, and purchase and return totals for the period labels,
    ''' then calls DisconnectDB in Finally whether or not they succeeded. It has the Click
    ''' signature, so other code can refresh with LoadLedger(Nothing, Nothing).
    ''' </summary>
    Public Sub LoadLedger(sender As Object, e As EventArgs)
        ' SelectedIndex is -1 when the list is empty or failed to load; the handler then returns
        ' without querying and leaves the grid as it was.
        If cmbSupplier.SelectedIndex = -1 Then Return

        Try
            If ConnectDB() Then
                ' Query
                Dim sql As String = "SELECT " &
                                    "DATE_FORMAT(MAX(txn_date), '%d-%m-%Y') AS 'Date', " &
                                    "MAX(CASE " &
                                    "  WHEN description LIKE 'Purchase (CASH)%' OR description LIKE 'CASH Payment%' THEN 'Quick Purchase (CASH)' " &
                                    "  WHEN description LIKE 'Purchase (CARD)%' OR description LIKE 'CARD Payment%' THEN 'Quick Purchase (CARD)' " &
                                    "  WHEN description LIKE 'Purchase (CREDIT)%' THEN 'Quick Purchase (CREDIT)' " &
                                    "  WHEN description LIKE 'Quick Cash Purchase%' OR description LIKE 'Cash Paid for Inv:%' THEN 'Quick Purchase (CASH)' " &
                                    "  WHEN description LIKE 'Purchase Return%' THEN 'Purchase Return' " &
                                    "  ELSE description " &
                                    "END) AS 'Description', " &
                                    "SUM(CASE WHEN description LIKE 'Purchase Return%' THEN 0 ELSE debit END) AS 'Paid', " &
                                    "SUM(CASE WHEN description LIKE 'Purchase Return%' THEN debit ELSE 0 END) AS 'Returned', " &
                                    "SUM(CASE WHEN description LIKE 'Purchase (CASH)%' OR description LIKE 'Purchase (CARD)%' OR description LIKE 'Quick Cash Purchase%' OR description LIKE '%Refund Received%' THEN 0 ELSE credit END) AS 'Purchased', " &
                                    "SUBSTRING_INDEX(GROUP_CONCAT(balance ORDER BY ledger_id DESC), ',', 1) AS 'Balance' " &
                                    "FROM supplier_ledger " &
                                    "WHERE supp_id=@sid " &
                                    "AND DATE(txn_date) >= @d1 " &
                                    "AND DATE(txn_date) <= @d2 " &
                                    "GROUP BY " &
                                    "  CASE " &
                                    "    WHEN purchase_id > 0 THEN purchase_id " &
                                    "    ELSE ledger_id " &
                                    "  END " &
                                    "ORDER BY MAX(txn_date), MAX(ledger_id)"

                ' The query folds all ledger rows sharing a purchase_id above zero into one line,
                ' while rows with purchase_id of zero or less stay alone under their ledger_id.
                ' For example, 'Purchase (CASH) Inv 12' with credit 500 and 'CASH Payment Inv 12'
                ' with debit 500, both for purchase 12, give one line labelled 'Quick Purchase
                ' (CASH)' with Paid 500, Purchased 0 and Returned 0, because Purchased skips the
                ' credit of cash, card and quick cash purchase rows. Balance is the text of the
                ' balance on the group's highest ledger_id.
                Dim cmd As New MySqlCommand(sql, dbConn)
                cmd.Parameters.AddWithValue("@sid", cmbSupplier.SelectedValue)
                ' Dates go in as yyyy-MM-dd text and are compared with DATE(txn_date), so times
                ' are ignored and both ends are inclusive: a range of the 1st to the 15th includes
                ' everything stamped during the 15th.
                cmd.Parameters.AddWithValue("@d1", dtpFrom.Value.ToString("yyyy-MM-dd"))
                cmd.Parameters.AddWithValue("@d2", dtpTo.Value.ToString("yyyy-MM-dd"))
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable

                da.Fill(dt)
                ' Assigning a new table regenerates the columns from the query aliases, so the
                ' styles below have to be reapplied after every load.
                gridLedger.DataSource = dt

                ' Format Columns
                If gridLedger.Columns.Count > 0 Then
                    ' Format Debit/Credit columns
                    If gridLedger.Columns.Contains("Paid") Then
                        gridLedger.Columns("Paid").DefaultCellStyle.ForeColor = Color.Green
                    End If
                    If gridLedger.Columns.Contains("Purchased") Then gridLedger.Columns("Purchased").DefaultCellStyle.ForeColor = Color.Red
                    If gridLedger.Columns.Contains("Returned") Then gridLedger.Columns("Returned").DefaultCellStyle.ForeColor = Color.IndianRed ' Purchase Return
                    ' Columns are found by alias name, so renaming an alias in the query drops its
                    ' styling here and its colouring in SaveReport.
                    If gridLedger.Columns.Contains("Balance") Then gridLedger.Columns("Balance").DefaultCellStyle.Font = New Font("Segoe UI", 10, FontStyle.Bold)
                End If

                ' Total Balance
                Dim cmdVal As New MySqlCommand("SELECT balance FROM suppliers WHERE supp_id=@sid", dbConn)
                ' The displayed balance is the supplier's stored figure in the suppliers table,
                ' not the last Balance in the grid, so it does not depend on the date range.
                cmdVal.Parameters.AddWithValue("@sid", cmbSupplier.SelectedValue)
                Dim valRes = cmdVal.ExecuteScalar()
                ' ExecuteScalar gives Nothing when no supplier row matches and DBNull when balance
                ' is NULL, and both show as 0.00.
                Dim bal As Decimal = If(IsDBNull(valRes) OrElse valRes Is Nothing, 0, Convert.ToDecimal(valRes))
                lblBalanceDisplay.Text = "Current Balance: AED " & bal.ToString("N2")

                ' Totals for Purchase and Return
                ' Note: Purchase returns have grand_total stored as negative, so we use ABS()
                Dim sqlTotals As String = "SELECT " &
                    "SUM(CASE WHEN is_return=0 THEN grand_total ELSE 0 END) as total_p, " &
                    "SUM(CASE WHEN is_return=1 THEN ABS(grand_total) ELSE 0 END) as total_r " &
                    "FROM purchase_header WHERE supp_id=@sid AND DATE(txn_date) BETWEEN @d1 AND @d2 AND (status = 'Active' OR status = 'Completed' OR status IS NULL)"
                ' Totals come from purchase_header rather than the ledger: is_return=1 rows are
                ' summed as positive amounts, so a return stored as -150 adds 150 to total_r, and
                ' only rows with status Active, Completed or NULL count. BETWEEN keeps both dates
                ' inclusive, matching the ledger query.
                Dim cmdTotals As New MySqlCommand(sqlTotals, dbConn)
                cmdTotals.Parameters.AddWithValue("@sid", cmbSupplier.SelectedValue)
                cmdTotals.Parameters.AddWithValue("@d1", dtpFrom.Value.ToString("yyyy-MM-dd"))
                cmdTotals.Parameters.AddWithValue("@d2", dtpTo.Value.ToString("yyyy-MM-dd"))

                Dim rdrTotals As MySqlDataReader = cmdTotals.ExecuteReader()
                ' An aggregate with no GROUP BY always yields one row, so Read succeeds; when
                ' nothing matches both sums are NULL and the labels show 0.00.
                If rdrTotals.Read() Then
                    Dim tp As Decimal = If(IsDBNull(rdrTotals("total_p")), 0D, Convert.ToDecimal(rdrTotals("total_p")))
                    Dim tr As Decimal = If(IsDBNull(rdrTotals("total_r")), 0D, Convert.ToDecimal(rdrTotals("total_r")))
                    lblTotalPurchase.Text = "Total Purchase (Period): AED " & tp.ToString("N2")
                    lblTotalReturn.Text = "Total Returns (Period): AED " & tr.ToString("N2")
                End If
                ' The reader is closed here, before DisconnectDB runs in Finally.
                rdrTotals.Close()
            End If
        Catch ex As Exception
            ' Any database or conversion error is shown as a message, and the grid and labels keep
            ' whatever was set before the failure.
            MsgBox(ex.Message)
        Finally
            DisconnectDB()
        End Try
    End Sub

    ''' <summary>
    ''' Writes the grid and the three summary labels to an HTML file under the save folder, then
    ''' opens it with the default program for .html files.
    ''' </summary>
    Public Sub SaveReport(sender As Object, e As EventArgs)
        ' AllowUserToAddRows is off, so Rows.Count is exactly the number of loaded rows and zero
        ' means no statement has been shown.
        If gridLedger.Rows.Count = 0 Then
            MsgBox("No data to export.", vbExclamation)
            Return
        End If

        Try
            ' 1. Prepare Path
            Dim supplierName As String = System.Text.RegularExpressions.Regex.Replace(cmbSupplier.Text, "[\\/:*?""<>|]", "").Trim()
            ' An empty setting falls back to the fixed folder on drive C.
            Dim baseFolder = If(String.IsNullOrEmpty(My.Settings.BillSaveFolder), "C:\POS_Bills", My.Settings.BillSaveFolder)

            ' User Request: Suppliers/supp_name/
            Dim targetFolder As String = baseFolder.TrimEnd("\"c) & "\Suppliers\" & supplierName
            ' The target is the base folder, then Suppliers, then the supplier name, with any
            ' trailing backslash on the base trimmed first; CreateDirectory creates every missing
            ' level.
            If Not Directory.Exists(targetFolder) Then Directory.CreateDirectory(targetFolder)

            ' The timestamp to the second gives exports made in different seconds separate files
            ' rather than overwriting one statement.
            Dim fileName As String = targetFolder & "\Statement_" & Now.ToString("yyyyMMdd_HHmmss") & ".html"

            ' 2. Build HTML Content
            Dim html As String = "<html><head><title>Supplier Statement: " & cmbSupplier.Text & "</title>"
            html &= "<style>"
            html &= "body { font-family: 'Segoe UI', Tahoma, Geneva, Verdana, sans-serif; padding: 20px; color: #333; }"
            html &= "h1 { color: #0078D7; border-bottom: 2px solid #eee; padding-bottom: 10px; }"
            html &= "table { width: 100%; border-collapse: collapse; margin-top: 20px; }"
            html &= "th, td { border: 1px solid #ddd; padding: 10px; text-align: left; }"
            html &= "th { background-color: #f4f4f4; color: #333; }"
            html &= ".red { color: #D32F2F; } .green { color: #388E3C; font-weight: bold; } .bal { font-weight: bold; background: #fdfdfd; }"
            html &= ".summary { font-size: 1.2em; font-weight: bold; margin-top: 20px; padding: 15px; background: #f8f9fa; border-radius: 5px; }"
            ' The no-print class hides the print button in printed output and PDFs while keeping
            ' it visible on screen.
            html &= "@media print { .no-print { display: none !important; } }"
            html &= "</style></head><body>"
            html &= "<div class='no-print' style='margin-bottom: 20px;'><button onclick='window.print()' style='padding: 10px 20px; font-size: 16px; background: #28a745; color: white; border: none; border-radius: 5px; cursor: pointer;'>🖨️ Print / Save as PDF</button></div>"

            html &= "<h1>Supplier Statement: " & cmbSupplier.Text & "</h1>"
            html &= "<p><strong>Period:</strong> " & dtpFrom.Value.ToString("dd-MMM-yyyy") & " to " & dtpTo.Value.ToString("dd-MMM-yyyy") & "</p>"

            ' Header Row
            html &= "<table><tr>"
            ' HeaderText of generated columns equals the query aliases Date, Description, Paid,
            ' Returned, Purchased and Balance.
            For Each col As DataGridViewColumn In gridLedger.Columns
                html &= "<th>" & col.HeaderText & "</th>"
            Next
            html &= "</tr>"

            ' Data Rows
            For Each row As DataGridViewRow In gridLedger.Rows
                If Not row.IsNewRow Then
                    html &= "<tr>"
                    For Each cell As DataGridViewCell In row.Cells
                        ' A DBNull cell yields an empty string from ToString, and Nothing is
                        ' turned into an empty string here.
                        Dim cellText As String = If(cell.Value IsNot Nothing, cell.Value.ToString(), "")

                        ' Styling
                        If gridLedger.Columns(cell.ColumnIndex).Name = "Purchased" Then
                            ' Debit Column (Red)
                            If CDbl(If(IsNumeric(cellText), cellText, 0)) > 0 Then
                                ' A money cell gets its colour class only when its text is numeric
                                ' and above zero: '800.00' becomes red, while '0.00' or blank
                                ' falls through to the plain cell at the bottom. Continue For then
                                ' skips to the next cell so the fall-through branch does not write
                                ' a second td.
                                html &= "<td class='red'>" & cellText & "</td>"
                                Continue For
                            End If
                        End If

                        If gridLedger.Columns(cell.ColumnIndex).Name = "Paid" Then
                            ' Credit Column (Green)
                            If CDbl(If(IsNumeric(cellText), cellText, 0)) > 0 Then
                                html &= "<td class='green'>" & cellText & "</td>"
                                Continue For
                            End If
                        End If

                        If gridLedger.Columns(cell.ColumnIndex).Name = "Returned" Then
                            ' Return/Refund Column (Red)
                            If CDbl(If(IsNumeric(cellText), cellText, 0)) > 0 Then
                                html &= "<td class='red'>" & cellText & "</td>"
                                Continue For
                            End If
                        End If

                        ' Balance cells always get the bold class, with no numeric test, whether
                        ' the value is zero or not.
                        If gridLedger.Columns(cell.ColumnIndex).Name = "Balance" Then
                            html &= "<td class='bal'>" & cellText & "</td>"
                        Else
                            html &= "<td>" & cellText & "</td>"
                        End If
                    Next
                    html &= "</tr>"
                End If
            Next
            ' After the table, the summary repeats the three label texts exactly as the last
            ' LoadLedger call set them.
            html &= "</table>"

            ' Summary
            html &= "<div class='summary'>" & lblBalanceDisplay.Text & " | " & lblTotalPurchase.Text & " | " & lblTotalReturn.Text & "</div>"
            html &= "</body></html>"

            ' 3. Save and Open
            File.WriteAllText(fileName, html)

            MsgBox("Report generated successfully!" & vbCrLf & "Path: " & fileName, vbInformation)
            ' Under .NET, UseShellExecute must be True for a document path to open in its
            ' associated program; with the default False, Process.Start would try to run the .html
            ' file itself. The file opens only after the user closes the message box.
            Process.Start(New ProcessStartInfo(fileName) With {.UseShellExecute = True})

        Catch ex As Exception
            ' Folder, write and launch errors all end here; if only the launch fails, the written
            ' file stays on disk.
            MsgBox("Error Exporting: " & ex.Message, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Paints the grid into a bitmap, places it below a 100-pixel title band and puts the combined
    ''' image on the clipboard; nothing is written to disk.
    ''' </summary>
    Private Sub ShareLedger(sender As Object, e As EventArgs)
        If gridLedger.Rows.Count = 0 Then
            MsgBox("No data to share.", vbExclamation)
            Return
        End If

        Try
            ' 1. Capture Grid Image
            Dim w As Integer = gridLedger.Columns.Cast(Of DataGridViewColumn)().Where(Function(c) c.Visible).Sum(Function(c) c.Width) + gridLedger.RowHeadersWidth + 20
            Dim h As Integer = gridLedger.Rows.GetRowsHeight(DataGridViewElementStates.Visible) + gridLedger.ColumnHeadersHeight + 20

            Dim imgGrid As New Bitmap(w, h)
            ' DrawToBitmap paints only what the grid shows, so it gets room for every row first. A
            ' cell of row 0 made current takes a scrolled grid back to its top, on Mono too.
            Dim cur As DataGridViewCell = gridLedger.CurrentCell
            gridLedger.CurrentCell = gridLedger.Rows(0).Cells(If(cur Is Nothing, 0, cur.ColumnIndex))
            gridLedger.Dock = DockStyle.None : gridLedger.Size = New Size(w, h)
            gridLedger.DrawToBitmap(imgGrid, New Rectangle(0, 0, w, h))
            gridLedger.Dock = DockStyle.Fill : gridLedger.CurrentCell = cur

            ' 2. Create Final Image with Title and Summary
            Dim headerHeight As Integer = 100
            ' The final image is the grid height plus the band, so h = 280 makes it 380 pixels
            ' tall; the title lines at y 20, 50 and 75 all sit above y 100, where the grid starts.
            Dim finalImg As New Bitmap(w, h + headerHeight)
            Using g As Graphics = Graphics.FromImage(finalImg), fTitle As New Font("Segoe UI", 16, FontStyle.Bold), fSupplier As New Font("Segoe UI", 12), fPeriod As New Font("Segoe UI", 10)
                ' Clearing fills the whole image first, so any part the grid image leaves
                ' unpainted shows as WhiteSmoke.
                g.Clear(Color.WhiteSmoke)

                ' Draw Title
                g.DrawString("SUPPLIER STATEMENT", fTitle, Brushes.Black, 20, 20)
                g.DrawString("Supplier: " & cmbSupplier.Text, fSupplier, Brushes.Black, 20, 50)
                g.DrawString("Period: " & dtpFrom.Value.ToString("dd MMM yyyy") & " to " & dtpTo.Value.ToString("dd MMM yyyy"), fPeriod, Brushes.Gray, 20, 75)

                ' Draw Grid
                g.DrawImage(imgGrid, 0, headerHeight)
            End Using
            imgGrid.Dispose()

            ' 3. Copy to Clipboard
            Clipboard.SetImage(finalImg)

            MsgBox("Statement image copied to clipboard. You can now paste it into WhatsApp or Email.", vbInformation)

        Catch ex As Exception
            ' Errors from creating the bitmaps, for instance with a width or height too large, or
            ' from the clipboard are shown as a message, and the clipboard is left unchanged when
            ' SetImage was not reached.
            MsgBox("Error sharing Ledger: " & ex.Message, vbCritical)
        End Try
    End Sub

End Class
