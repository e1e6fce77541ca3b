Imports MySql.Data.MySqlClient

''' <summary>
''' All controls are built in code at Load rather than in InitializeComponent. A caller that wants a
''' bill to edit sets IsSelectionMode before the form loads, shows it, and reads SelectedInvoiceID
''' when DialogResult comes back OK. SetupLayout reads IsSelectionMode only once, so changing it
''' after Load has no effect on the buttons or title.
''' </summary>
Public Class frmDailyReport

    ' Public variables to allow POS to check results
    Public IsSelectionMode As Boolean = False
    ''' <summary>
    ''' Remains 0 unless SelectForEdit copies the selected row's invoice_id into it just before the
    ''' form closes with OK.
    ''' </summary>
    Public SelectedInvoiceID As Integer = 0

    ''' <summary>
    ''' These controls are created in SetupLayout, so the fields are Nothing until Load runs.
    ''' LoadReport, LoadInvoiceItems and the handlers all rely on them existing.
    ''' </summary>
    Private dtpFrom As DateTimePicker
    Private dtpTo As DateTimePicker
    Private txtSearch As TextBox
    Private gridReport As DataGridView
    Private gridItems As DataGridView
    Private splitContainer As SplitContainer
    Private lblTotalSales As Label
    Private btnAction As Button
    Private btnReprint As Button
    Private btnEdit As Button

    Private Sub frmDailyReport_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The size is set first, then the window is maximized without a border, so it fills the
        ' screen. The custom title panel from SetupLayout provides the caption and the close
        ' button.
        Me.Size = New Size(800, 650)
        Me.StartPosition = FormStartPosition.Manual
        Me.Location = New Point(0, 0)
        Me.WindowState = FormWindowState.Maximized
        Me.FormBorderStyle = FormBorderStyle.None
        Me.BackColor = Color.WhiteSmoke

        ' SetupLayout must run before the pickers are given values and before LoadReport, because
        ' both use controls it creates. ApplyTheme is called only once every control exists.
        SetupLayout()
        ApplyTheme(Me)

        ' The default range is the last 30 days up to now. Changing either picker later does not
        ' reload the list by itself; only typing in the search box or pressing REFRESH calls
        ' LoadReport.
        dtpFrom.Value = Now.AddDays(-30)
        dtpTo.Value = Now
        LoadReport()

        ' Hide the action button in selection mode (POS)
        If IsSelectionMode Then
            ' In selection mode SetupLayout has already made btnAction an EDIT BILL button and has
            ' shown btnEdit. Hiding btnAction here leaves btnEdit as the only edit button.
            btnAction.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Builds the title bar, the filter header and a horizontal split of two grids, invoices on top
    ''' and their line items below. It wires every handler, so it must run exactly once per form
    ''' instance or the handlers would fire twice.
    ''' </summary>
    Private Sub SetupLayout()
        ' Header Panel
        Dim pnlHeader As New Panel() With {.Dock = DockStyle.Top, .Height = 80, .BackColor = Color.White}
        Me.Controls.Add(pnlHeader)

        ' Filters
        Dim AddLabel = Sub(lbl As String, x As Integer, ByRef ctrl As Control)
                           ' Puts a bold caption at y=10 and the given control at y=30, both at
                           ' the same x, so each filter shows its caption directly above it.
                           Dim l As New Label With {.Text = lbl, .Location = New Point(x, 10), .AutoSize = True, .Font = New Font("Segoe UI", 9, FontStyle.Bold)}
                           pnlHeader.Controls.Add(l)
                           ctrl.Location = New Point(x, 30)
                           pnlHeader.Controls.Add(ctrl)
                       End Sub

        dtpFrom = New DateTimePicker() With {.Format = DateTimePickerFormat.Short, .Width = 110}
        AddLabel("From Date:", 20, dtpFrom)

        dtpTo = New DateTimePicker() With {.Format = DateTimePickerFormat.Short, .Width = 110}
        AddLabel("To Date:", 140, dtpTo)

        txtSearch = New TextBox() With {.Width = 200}
        AddLabel("Search (Name/Inv/ID):", 260, txtSearch)

        ' LoadReport runs on every keystroke, so each character typed queries the database again
        ' and rebuilds both the grid and the total.
        AddHandler txtSearch.TextChanged, Sub() LoadReport()

        Dim btnRef As New Button() With {.Text = "REFRESH", .Location = New Point(470, 28), .Size = New Size(90, 25), .BackColor = Color.DimGray, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        AddHandler btnRef.Click, Sub() LoadReport()
        pnlHeader.Controls.Add(btnRef)

        ' Total Sales Label
        lblTotalSales = New Label() With {
            .Text = "AED 0.00",
            .Font = New Font("Segoe UI", 14, FontStyle.Bold),
            .ForeColor = Color.FromArgb(0, 100, 0),
            .Location = New Point(580, 10),
            .AutoSize = True
        }
        pnlHeader.Controls.Add(lblTotalSales)

        ' Delete Button (or Edit Button in Selection Mode)
        btnAction = New Button() With {.Location = New Point(690, 25), .Size = New Size(100, 40), .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
        pnlHeader.Controls.Add(btnAction)

        btnReprint = New Button() With {.Text = "🖨 Reprint", .Size = New Size(100, 40), .Location = New Point(580, 25), .BackColor = Color.Orange, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Cursor = Cursors.Hand}
        AddHandler btnReprint.Click, AddressOf ReprintSelectedBill
        pnlHeader.Controls.Add(btnReprint)

        ' Visibility is set from IsSelectionMode once, when the button is created, and is not
        ' updated later.
        btnEdit = New Button() With {.Text = "📝 EDIT", .Size = New Size(100, 40), .Location = New Point(690, 25), .BackColor = Color.SeaGreen, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 10, FontStyle.Bold), .Cursor = Cursors.Hand, .Visible = IsSelectionMode}
        AddHandler btnEdit.Click, AddressOf SelectForEdit
        pnlHeader.Controls.Add(btnEdit)

        If IsSelectionMode Then
            ' SelectForEdit takes no parameters. Visual Basic's relaxed delegate conversion still
            ' lets AddressOf attach it to Click.
            btnAction.Text = "EDIT BILL" ' Change text
            btnAction.BackColor = Color.Orange
            AddHandler btnAction.Click, AddressOf SelectForEdit ' Link to EDIT function
        Else
            btnAction.Text = "DELETE BILL"
            btnAction.BackColor = Color.IndianRed
            btnAction.ForeColor = Color.White
            ' Outside selection mode, the delete button is shown only when CanDeleteTransactions
            ' is true.
            btnAction.Visible = CanDeleteTransactions
            AddHandler btnAction.Click, AddressOf DeleteSale
        End If

        ' Title Bar
        Dim pnlTitle As New Panel() With {.Dock = DockStyle.Top, .Height = 60, .BackColor = Color.FromArgb(199, 195, 206)}
        ' This panel is added after the header, so it sits further back in z-order and docks to
        ' the top first. That puts the title strip above the filter header.
        Me.Controls.Add(pnlTitle)
        MakeDraggable(pnlTitle)

        Dim lblTitle As New Label() With {
            .Text = If(IsSelectionMode, "History - Select Bill to Edit", "Daily Sales Report"),
            .ForeColor = Color.White,
            .Font = New Font("Segoe UI", 16, FontStyle.Bold),
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Padding = New Padding(15, 0, 0, 0)
        }
        pnlTitle.Controls.Add(lblTitle)
        MakeDraggable(lblTitle)

        Dim btnClose As New Button() With {.Text = "✖", .Dock = DockStyle.Right, .Width = 60, .BackColor = Color.IndianRed, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 16, FontStyle.Bold)}
        btnClose.FlatAppearance.BorderSize = 0
        AddHandler btnClose.Click, Sub() Me.Close()
        pnlTitle.Controls.Add(btnClose)

        ' Split Container
        splitContainer = New SplitContainer() With {
            .Dock = DockStyle.Fill,
            .Orientation = Orientation.Horizontal,
            .SplitterDistance = 250
        }
        Me.Controls.Add(splitContainer)
        ' A Fill control must be docked last. Bringing the split container to the front makes it
        ' take only the space left under the two top panels instead of sliding beneath them.
        splitContainer.BringToFront()

        ' --- TOP GRID (INVOICES) ---
        Dim pnlScrollReport As New Panel() With {.Dock = DockStyle.Right, .Width = 50, .BackColor = Color.WhiteSmoke}

        ' Up Button for Report
        Dim btnUp As New Button() With {.Text = "▲", .Dock = DockStyle.Top, .Height = 50, .Font = New Font("Segoe UI", 14, FontStyle.Bold), .BackColor = Color.FromArgb(40, 44, 52), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Cursor = Cursors.Hand}
        btnUp.FlatAppearance.BorderSize = 0
        ' Down Button for Report
        Dim btnDown As New Button() With {.Text = "▼", .Dock = DockStyle.Bottom, .Height = 50, .Font = New Font("Segoe UI", 14, FontStyle.Bold), .BackColor = Color.FromArgb(40, 44, 52), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Cursor = Cursors.Hand}
        btnDown.FlatAppearance.BorderSize = 0

        pnlScrollReport.Controls.Add(btnUp)
        pnlScrollReport.Controls.Add(btnDown)

        ' The grid is read-only with full-row selection. Reprint, edit and delete all act on
        ' SelectedRows(0), so this grid decides which invoice they use.
        gridReport = New DataGridView() With {.Dock = DockStyle.Fill, .BackgroundColor = Color.WhiteSmoke, .ReadOnly = True, .RowHeadersVisible = False, .AllowUserToAddRows = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}

        splitContainer.Panel1.Controls.Add(gridReport)
        ' The grid is added before the scroll panel, so the panel docks right first and the grid
        ' fills the remaining width. The same order is used for the items grid.
        splitContainer.Panel1.Controls.Add(pnlScrollReport)

        ' --- BOTTOM GRID (ITEMS) ---
        Dim pnlScrollItems As New Panel() With {.Dock = DockStyle.Right, .Width = 50, .BackColor = Color.White}

        ' Create Up Button
        Dim btnUpI As New Button() With {.Text = "▲", .Dock = DockStyle.Top, .Height = 50, .Font = New Font("Segoe UI", 14, FontStyle.Bold), .BackColor = Color.FromArgb(40, 44, 52), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Cursor = Cursors.Hand}
        btnUpI.FlatAppearance.BorderSize = 0
        ' Create Down Button
        Dim btnDownI As New Button() With {.Text = "▼", .Dock = DockStyle.Bottom, .Height = 50, .Font = New Font("Segoe UI", 14, FontStyle.Bold), .BackColor = Color.FromArgb(40, 44, 52), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Cursor = Cursors.Hand}
        btnDownI.FlatAppearance.BorderSize = 0
        ' Add buttons to the new scrollbar panel
        pnlScrollItems.Controls.Add(btnUpI)
        pnlScrollItems.Controls.Add(btnDownI)

        gridItems = New DataGridView() With {
            .Dock = DockStyle.Fill,
            .BackgroundColor = Color.White,
            .ReadOnly = True,
            .RowHeadersVisible = False,
            .AllowUserToAddRows = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .EnableHeadersVisualStyles = False,
            .ColumnHeadersHeight = 35
        }
        gridItems.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(50, 50, 60)
        gridItems.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        gridItems.DefaultCellStyle.Font = New Font("Segoe UI", 10)
        gridItems.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(240, 245, 250)

        splitContainer.Panel2.Controls.Add(gridItems)
        splitContainer.Panel2.Controls.Add(pnlScrollItems)

        ' The arrow buttons page each grid by roughly a screenful through ScrollGrid, with -1
        ' meaning up and 1 meaning down.
        AddHandler btnUp.Click, Sub() ScrollGrid(gridReport, -1)
        AddHandler btnDown.Click, Sub() ScrollGrid(gridReport, 1)
        AddHandler btnUpI.Click, Sub() ScrollGrid(gridItems, -1)
        AddHandler btnDownI.Click, Sub() ScrollGrid(gridItems, 1)

        AddHandler gridReport.CellDoubleClick, AddressOf Grid_DblClick
        ' Every change of the selected invoice runs LoadInvoiceItems, which opens its own
        ' connection and refills the lower grid. A double-click only has an effect in selection
        ' mode.
        AddHandler gridReport.SelectionChanged, AddressOf LoadInvoiceItems
    End Sub
    '/////////////////////////////////////////////////////////////////
    ' --- Reprint Logic ---
    Private Sub ReprintSelectedBill(sender As Object, e As EventArgs)
        ' With nothing selected, the user is warned and nothing is printed.
        If gridReport.SelectedRows.Count = 0 Then
            Alert("Please select a bill to reprint.", "")
            Return
        End If

        Dim invID As Integer = 0
        Try
            ' Try getting ID by column name (safest)
            If gridReport.Columns.Contains("invoice_id") Then
                invID = Convert.ToInt32(gridReport.SelectedRows(0).Cells("invoice_id").Value)
            Else
                ' invoice_id is the first column in the LoadReport query, so for a grid filled by
                ' LoadReport both branches read the same value.
                invID = Convert.ToInt32(gridReport.SelectedRows(0).Cells(0).Value)
            End If
        Catch ex As Exception
            ' A value that cannot convert, such as DBNull, stops the reprint with an alert before
            ' any database work starts.
            Alert("Error getting Bill ID: " & ex.Message, "")
            Return
        End Try

        ReprintSelectedBill(invID)
    End Sub
    ''' <summary>
    ''' Fills the shared Print values from the header and detail tables, then calls PrintReceipt. It
    ''' also reads the return flag from the grid's currently selected row, so it expects that row to
    ''' be the invoice identified by invID. When ConnectDB returns False, nothing is printed and no
    ''' message is shown.
    ''' </summary>
    Private Sub ReprintSelectedBill(invID As Integer)
        Try
            If ConnectDB() Then
                ResetPrintingVariables()

                ' A. Load Header (Using LEFT JOIN to handle Cash Customers/NULLs)
                Dim sqlH As String = "SELECT s.*, IFNULL(c.name, 'Cash Customer') as cname, " &
                                 "IFNULL(c.phone, '') as cphone, IFNULL(c.address, '') as caddress, " &
                                 "IFNULL(c.trn, '') as ctrn, IFNULL(c.current_balance, 0) as cbal " &
                                 "FROM sales_header s LEFT JOIN customers c ON s.cust_id = c.cust_id " &
                                 "WHERE s.invoice_id=@id"

                Dim cmdH As New MySqlCommand(sqlH, dbConn)
                cmdH.Parameters.AddWithValue("@id", invID)
                ' This reader is closed before the details command runs, because a Connector/NET
                ' connection allows only one open reader at a time.
                Dim readerH As MySqlDataReader = cmdH.ExecuteReader()

                If readerH.Read() Then
                    PrintInvoiceNo = readerH("invoice_no").ToString()
                    ' The date is printed as day-month-year with 24-hour time, for example
                    ' 05-03-2024 14:07.
                    PrintDate = Convert.ToDateTime(readerH("invoice_date")).ToString("dd-MM-yyyy HH:mm")

                    PrintCustomer = readerH("cname").ToString()
                    PrintCustPhone = readerH("cphone").ToString()
                    PrintCustAddress = readerH("caddress").ToString()
                    PrintCustTRN = readerH("ctrn").ToString()

                    PrintTotal = Format(readerH("grand_total"), "0.00")
                    PrintSubTotal = Format(readerH("total_amount_excl_vat"), "0.00")
                    PrintVAT = Format(readerH("total_vat_amount"), "0.00")

                    ' round_off and remarks are checked for DBNull before use. A NULL round-off
                    ' prints as 0.00 and a NULL remark as empty text.
                    PrintRoundOff = Format(If(IsDBNull(readerH("round_off")), 0, readerH("round_off")), "0.00")
                    PrintRemark = If(IsDBNull(readerH("remarks")), "", readerH("remarks").ToString())

                    ' This is the customer's current_balance at the moment of reprinting, not the
                    ' balance when the bill was made. A cash customer with no customers row gets
                    ' 0.00.
                    PrintOldBalance = Format(readerH("cbal"), "0.00")
                    PrintPaymentMode = readerH("payment_type").ToString()
                Else
                    readerH.Close()
                    Alert("Error: Invoice not found.", "")
                    Return
                End If
                readerH.Close()

                ' B. Load Items
                PrintItems = New DataTable()
                ' The column order must match the order of values passed to Rows.Add below,
                ' because those values are positional.
                PrintItems.Columns.Add("colName")
                PrintItems.Columns.Add("colArabicName")
                PrintItems.Columns.Add("colQty")
                PrintItems.Columns.Add("colPrice")
                PrintItems.Columns.Add("colTotal")
                PrintItems.Columns.Add("colBarcode")
                PrintItems.Columns.Add("colMark")
                PrintItems.Columns.Add("colSNo")

                Dim sqlD As String = "SELECT d.*, p.item_name as pName, p.barcode as pBarcode FROM sales_details d LEFT JOIN products p ON d.prod_id = p.prod_id WHERE d.invoice_id=@id"
                Dim cmdD As New MySqlCommand(sqlD, dbConn)
                cmdD.Parameters.AddWithValue("@id", invID)
                Dim readerD As MySqlDataReader = cmdD.ExecuteReader()

                Dim sno As Integer = 1
                While readerD.Read()
                    ' The LEFT JOIN returns NULL product fields for a detail row whose prod_id
                    ' matches no product. Such a row prints as "Unknown Item" with no barcode.
                    Dim pName = If(Not IsDBNull(readerD("pName")), readerD("pName").ToString(), "Unknown Item")
                    Dim arName = If(Not IsDBNull(readerD("arabic_name")), readerD("arabic_name").ToString(), "")
                    Dim bcd = If(Not IsDBNull(readerD("pBarcode")), readerD("pBarcode").ToString(), "")

                    ' The serial number restarts at 1 for each reprint and follows the reader's
                    ' row order. Every row is marked "NO".
                    PrintItems.Rows.Add(pName, arName, readerD("qty"), readerD("rate"), readerD("total_amt"), bcd, "NO", sno)
                    sno += 1
                End While
                readerD.Close()

                ' C. Handle Return Logic
                Dim isRet As Boolean = False
                ' A missing is_return column or a DBNull value leaves isRet False, so the receipt
                ' prints as a normal sale.
                If gridReport.Columns.Contains("is_return") AndAlso Not IsDBNull(gridReport.SelectedRows(0).Cells("is_return").Value) Then
                    isRet = Convert.ToBoolean(gridReport.SelectedRows(0).Cells("is_return").Value)
                End If
                IsReturnReceipt = isRet

                PrintReceipt()
                ' IsReturnReceipt is set only around the PrintReceipt call and then cleared, so a
                ' later print does not inherit the return flag.
                IsReturnReceipt = False
            End If
        Catch ex As Exception
            Alert("Reprint Error: " & ex.Message, "")
        Finally
            ' This runs on every path, including early returns, failed queries and a False result
            ' from ConnectDB.
            DisconnectDB()
        End Try
    End Sub
    '////////////////////////////////////////////////////////////////
    Public Sub LoadReport()
        Try
            If ConnectDB() Then
                ' Rows whose remarks are exactly VAT_HIDDEN are left out of both the list and the
                ' total. NULL remarks become empty text, so those rows stay in. DATE() compares
                ' calendar days only, so invoices at any hour of both end days are included.
                Dim sql As String = "SELECT h.invoice_id, h.invoice_no AS 'Invoice No', " &
                                    "DATE_FORMAT(h.invoice_date, '%d-%m-%Y %H:%i') AS 'Date', " &
                                    "IFNULL(c.name, 'Cash Customer') AS 'Customer', " &
                                    "h.grand_total AS 'Total', h.payment_type AS 'Mode', " &
                                    "IFNULL(h.is_return, 0) AS is_return " &
                                    "FROM sales_header h LEFT JOIN customers c ON h.cust_id = c.cust_id " &
                                    "WHERE DATE(h.invoice_date) BETWEEN @d1 AND @d2 AND IFNULL(h.remarks, '') != 'VAT_HIDDEN' "

                ' With a blank or whitespace-only search, the query has no search clause and no @s
                ' parameter.
                If txtSearch.Text.Trim() <> "" Then
                    sql &= "AND (h.invoice_no LIKE @s OR c.name LIKE @s) " ' Search by invoice no or customer name
                End If
                sql &= "ORDER BY h.invoice_id DESC"

                Dim cmd As New MySqlCommand(sql, dbConn)
                cmd.Parameters.AddWithValue("@d1", dtpFrom.Value.ToString("yyyy-MM-dd"))
                cmd.Parameters.AddWithValue("@d2", dtpTo.Value.ToString("yyyy-MM-dd"))
                ' The cleaned text is wrapped in % on both sides for a substring match. For
                ' example, a search of 12 matches invoice numbers and customer names containing
                ' 12. The single @s value is used in both LIKE tests.
                If txtSearch.Text.Trim() <> "" Then cmd.Parameters.AddWithValue("@s", "%" & GetCleanInvoiceNo(txtSearch.Text) & "%")

                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable()
                da.Fill(dt)
                ' Binding replaces the previous DataTable entirely. Any earlier selection is lost,
                ' and the Total column's N2 format below is applied again.
                gridReport.DataSource = dt

                ' Hide internal columns
                If gridReport.Columns.Contains("invoice_id") Then gridReport.Columns("invoice_id").Visible = False
                If gridReport.Columns.Contains("is_return") Then gridReport.Columns("is_return").Visible = False
                If gridReport.Columns.Contains("Total") Then gridReport.Columns("Total").DefaultCellStyle.Format = "N2"

                For Each row As DataGridViewRow In gridReport.Rows
                    ' Return invoices, where is_return equals 1, are shown in red. They are still
                    ' listed and still counted in the total.
                    If Not IsDBNull(row.Cells("is_return").Value) AndAlso Convert.ToInt32(row.Cells("is_return").Value) = 1 Then
                        row.DefaultCellStyle.ForeColor = Color.IndianRed
                    End If
                Next

                ' The total is summed from the fetched rows, so it follows the date range and the
                ' search filter. For example, rows of 100.00 and 25.50 show "AED 125.50".
                Dim totalAmt As Decimal = 0
                For Each row As DataRow In dt.Rows
                    totalAmt += Convert.ToDecimal(row("Total"))
                Next
                If lblTotalSales IsNot Nothing Then lblTotalSales.Text = "AED " & totalAmt.ToString("N2")
            End If
        Catch ex As Exception
            Alert("Error loading daily report: " & ex.Message, "")
        Finally
            DisconnectDB()
        End Try
    End Sub

    ''' <summary>
    ''' Requires a selected row whose invoice_id is non-null. The ID is stored before the dialog
    ''' result is set, so a caller that gets OK can read SelectedInvoiceID.
    ''' </summary>
    Public Sub SelectForEdit()
        If gridReport.SelectedRows.Count = 0 Then
            Alert("Select a bill first.", "")
            Return
        End If
        SelectedInvoiceID = CInt(gridReport.SelectedRows(0).Cells("invoice_id").Value)
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    ''' <summary>
    ''' Uses the selected row rather than e.RowIndex, so double-clicking a header cell still picks
    ''' the currently selected bill.
    ''' </summary>
    Private Sub Grid_DblClick(sender As Object, e As DataGridViewCellEventArgs)
        If IsSelectionMode Then
            SelectForEdit()
        End If
    End Sub

    Public Sub DeleteSale()
        If gridReport.SelectedRows.Count = 0 Then Exit Sub
        ' Direct user to POS for complex edits
        Confirm("Use POS 'History' to Void/Edit safely?", "")
    End Sub

    Private Sub LoadInvoiceItems()
        If gridReport.SelectedRows.Count = 0 Then
            ' Clearing the items grid when no invoice is selected keeps the lower grid from
            ' showing the items of a bill that is no longer selected.
            gridItems.DataSource = Nothing
            Return
        End If

        Dim invID As Integer = 0

        Try
            ' Robust ID Retrieval
            If gridReport.Columns.Contains("invoice_id") Then
                invID = Convert.ToInt32(gridReport.SelectedRows(0).Cells("invoice_id").Value)
            Else
                invID = Convert.ToInt32(gridReport.SelectedRows(0).Cells(0).Value)
            End If
        Catch
            ' A failed ID conversion exits without any message and leaves the items grid showing
            ' what it showed before.
            Exit Sub
        End Try

        Try
            If ConnectDB() Then
                ' The column aliases are the headers shown in the items grid. Product fields are
                ' NULL, and so show as empty cells, for details whose product no longer matches.
                Dim sql As String = "SELECT p.item_code as 'Item Code', p.item_name as 'Product Name', d.qty as 'Qty', " &
                                    "d.unit_name as 'Unit', d.rate as 'Price', d.total_amt as 'Total (AED)' " &
                                    "FROM sales_details d LEFT JOIN products p ON d.prod_id = p.prod_id " &
                                    "WHERE d.invoice_id = @id"

                Dim dt As New DataTable
                Dim da As New MySqlDataAdapter(sql, dbConn)
                da.SelectCommand.Parameters.AddWithValue("@id", invID)

                ' A failed fill empties the items grid and says why, so no earlier bill's items
                ' stay under the new selection.
                da.Fill(dt)
                gridItems.DataSource = dt
            End If
        Catch ex As Exception
            gridItems.DataSource = Nothing
            Alert("Error loading bill items: " & ex.Message, "")
        Finally
            DisconnectDB()
        End Try
    End Sub

    ''' <summary>
    ''' Moves the first visible row by about 80% of a screenful, keeping some rows in view across
    ''' pages. For example, with 10 rows displayed the step is 8, so going down from row 3 moves to
    ''' row 11 and going up from row 3 moves to 0.
    ''' </summary>
    Private Sub ScrollGrid(dgv As DataGridView, direction As Integer)
        Try
            If dgv.Rows.Count = 0 Then Exit Sub
            Dim rowsToScroll As Integer = dgv.DisplayedRowCount(False)
            ' When no full row is displayed, a page of 5 rows is assumed, which gives a step of 4.
            If rowsToScroll <= 0 Then rowsToScroll = 5
            Dim step_size As Integer = Math.Max(1, CInt(rowsToScroll * 0.8))
            Dim newIndex As Integer = dgv.FirstDisplayedScrollingRowIndex + (direction * step_size)

            If newIndex < 0 Then newIndex = 0
            ' The new index is kept between 0 and the last row, so paging past either end stops at
            ' that end.
            If newIndex >= dgv.Rows.Count Then newIndex = dgv.Rows.Count - 1

            ' Any exception from setting the first displayed row is ignored, so a failed scroll
            ' just leaves the grid where it was.
            dgv.FirstDisplayedScrollingRowIndex = newIndex
            ' Mono only stores that index; making a row of the new page current scrolls to it, the
            ' page's last row going down, so that the page starts at newIndex on both.
            dgv.CurrentCell = dgv.Rows(If(direction > 0, Math.Min(newIndex + rowsToScroll - 1, dgv.Rows.Count - 1), newIndex)).Cells(dgv.Columns.Cast(Of DataGridViewColumn)().First(Function(c) c.Visible).Index)
        Catch
        End Try
    End Sub

End Class
