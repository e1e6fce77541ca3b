Imports MySql.Data.MySqlClient

Public Class frmItemSalesReport

    ''' <summary>
    ''' Runs once when the form opens. SetupUI must come before LoadData, because LoadData reads the
    ''' date pickers and writes into the grid and summary labels that SetupUI creates.
    ''' </summary>
    Private Sub frmItemSalesReport_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = "Product Wise Sales Report"
        Me.Size = New Size(900, 700)
        Me.BackColor = Color.White

        ' Apply Theme Colors
        ApplyTheme(Me)

        SetupUI()
        LoadData()
    End Sub

    Private Sub SetupUI()
        ' Top Panel for Filters and Print
        Dim pnlTop As New Panel With {.Dock = DockStyle.Top, .Height = 70, .BackColor = Color.FromArgb(240, 240, 240)}
        Me.Controls.Add(pnlTop)

        ' Date From
        Dim lblFrom As New Label With {.Text = "From:", .Location = New Point(20, 25), .AutoSize = True}
        pnlTop.Controls.Add(lblFrom)
        ' The value is set in the initializer, before the handler below is attached, so creating
        ' the picker does not trigger a load; after that, any date change reloads the report. Both
        ' pickers start at today, so the first load covers the current day.
        dtpFrom = New DateTimePicker With {.Format = DateTimePickerFormat.Short, .Location = New Point(70, 22), .Width = 110, .Value = Now}
        AddHandler dtpFrom.ValueChanged, AddressOf LoadData
        pnlTop.Controls.Add(dtpFrom)

        ' Date To
        Dim lblTo As New Label With {.Text = "To:", .Location = New Point(190, 25), .AutoSize = True}
        pnlTop.Controls.Add(lblTo)
        dtpTo = New DateTimePicker With {.Format = DateTimePickerFormat.Short, .Location = New Point(220, 22), .Width = 110, .Value = Now}
        AddHandler dtpTo.ValueChanged, AddressOf LoadData
        pnlTop.Controls.Add(dtpTo)

        ' Refresh Button
        Dim btnRefresh As New Button With {.Text = "🔄 REFRESH", .Location = New Point(350, 18), .Size = New Size(110, 35), .BackColor = Color.SeaGreen, .ForeColor = Color.White}
        ' LoadData takes no arguments, but VB's relaxed delegate conversion lets it handle Click
        ' and ValueChanged directly.
        AddHandler btnRefresh.Click, AddressOf LoadData
        pnlTop.Controls.Add(btnRefresh)

        ' Print Button
        Dim btnPrint As New Button With {.Text = "🖨 PRINT", .Location = New Point(470, 18), .Size = New Size(110, 35), .BackColor = Color.DodgerBlue, .ForeColor = Color.White}
        AddHandler btnPrint.Click, AddressOf PrintProductSales
        pnlTop.Controls.Add(btnPrint)

        ' --- SUMMARY PANEL (Dashboard) ---
        Dim pnlSummary As New Panel With {.Dock = DockStyle.Top, .Height = 100, .BackColor = Color.White}
        Me.Controls.Add(pnlSummary)

        ' Creates a bold title label and a larger value label at the same x position and returns
        ' only the value label, which the caller keeps so it can be updated later. The cards sit
        ' 220 pixels apart.
        Dim AddCard = Function(title As String, x As Integer, color As Color) As Label
                          Dim l As New Label With {.Text = title, .Location = New Point(x, 20), .AutoSize = True, .Font = New Font("Segoe UI", 9, FontStyle.Bold)}
                          pnlSummary.Controls.Add(l)
                          Dim v As New Label With {.Text = "0.00", .Location = New Point(x, 45), .AutoSize = True, .Font = New Font("Segoe UI", 16, FontStyle.Bold), .ForeColor = color}
                          pnlSummary.Controls.Add(v)
                          Return v
                      End Function

        lblTotalSales = AddCard("TOTAL SALES", 20, Color.Black)
        lblCash = AddCard("CASH COLLECTED", 220, Color.SeaGreen)
        lblCard = AddCard("CARD COLLECTED", 440, Color.DodgerBlue)
        lblCredit = AddCard("CREDIT (DEBT)", 660, Color.IndianRed)

        ' Grid View (Placed below summary)
        gridItems = New DataGridView With {
            .Dock = DockStyle.Fill,
            .BackgroundColor = Color.White,
            .ReadOnly = True,
            .RowHeadersVisible = False,
            .AllowUserToAddRows = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        }
        Me.Controls.Add(gridItems)
        ' Bringing the grid to the front of the z-order makes it dock last, so its Fill takes only
        ' the space left below the two top-docked panels.
        gridItems.BringToFront()
    End Sub

    Private Sub LoadData()
        ' Only the date part is sent, matching DATE() in the query, so times of day are ignored.
        ' BETWEEN is inclusive, so picking the same day in both pickers returns that whole day,
        ' and a From date later than To returns no rows.
        Dim fDate = dtpFrom.Value.ToString("yyyy-MM-dd")
        Dim tDate = dtpTo.Value.ToString("yyyy-MM-dd")

        ' Grouping by product and rate shows a product sold at two prices as two rows, each with
        ' its own quantity and revenue sums. Rows are sorted by revenue, highest first. The column
        ' aliases become grid headers and are looked up by name in PrintProductSales, so renaming
        ' one breaks printing.
        Dim sql As String = "SELECT p.item_name AS 'Product Name', SUM(sd.qty) AS 'Sold Qty', sd.rate AS 'Rate', SUM(sd.total_amt) AS 'Total Revenue' " &
                       "FROM sales_details sd " &
                       "JOIN sales_header sh ON sd.invoice_id = sh.invoice_id " &
                       "JOIN products p ON sd.prod_id = p.prod_id " &
                       "WHERE DATE(sh.invoice_date) BETWEEN @fDate AND @tDate AND sh.is_return = 0 " &
                       "GROUP BY p.prod_id, sd.rate " &
                       "ORDER BY SUM(sd.total_amt) DESC"

        Try
            If ConnectDB() Then
                ' The adapter runs on the shared dbConn. If ConnectDB returns False, nothing is
                ' loaded and the grid and cards keep their previous values.
                Dim da As New MySqlDataAdapter(sql, dbConn)
                da.SelectCommand.Parameters.AddWithValue("@fDate", fDate)
                da.SelectCommand.Parameters.AddWithValue("@tDate", tDate)
                Dim tbl As New DataTable()
                da.Fill(tbl)
                gridItems.DataSource = tbl

                ' Format Cols
                If gridItems.Columns.Contains("Total Revenue") Then
                    gridItems.Columns("Total Revenue").DefaultCellStyle.Format = "N2"
                End If
                If gridItems.Columns.Contains("Rate") Then
                    gridItems.Columns("Rate").DefaultCellStyle.Format = "N2"
                End If

                ' Load Summary Card Data
                Dim sqlTotals As String = "SELECT SUM(grand_total) as total, " &
                                        "SUM(IF(payment_type='CASH', grand_total, 0)) as cash, " &
                                        "SUM(IF(payment_type='CARD', grand_total, 0)) as card, " &
                                        "SUM(IF(payment_type='CREDIT', grand_total, 0)) as credit " &
                                        "FROM sales_header WHERE DATE(invoice_date) BETWEEN @fDate AND @tDate AND is_return = 0"

                Dim cmdTotals As New MySqlCommand(sqlTotals, dbConn)
                cmdTotals.Parameters.AddWithValue("@fDate", fDate)
                cmdTotals.Parameters.AddWithValue("@tDate", tDate)
                Dim rdrTotals As MySqlDataReader = cmdTotals.ExecuteReader()
                If rdrTotals.Read() Then
                    ' SUM over no matching invoices yields NULL, which is read as 0, so an empty
                    ' range shows AED 0.00 on every card.
                    Dim total = If(IsDBNull(rdrTotals("total")), 0D, Convert.ToDecimal(rdrTotals("total")))
                    Dim cash = If(IsDBNull(rdrTotals("cash")), 0D, Convert.ToDecimal(rdrTotals("cash")))
                    Dim card = If(IsDBNull(rdrTotals("card")), 0D, Convert.ToDecimal(rdrTotals("card")))
                    Dim credit = If(IsDBNull(rdrTotals("credit")), 0D, Convert.ToDecimal(rdrTotals("credit")))

                    ' GetVal in PrintProductSales parses this "AED " prefix and N2 text back into
                    ' numbers, so changing the format here changes the printed totals.
                    lblTotalSales.Text = "AED " & total.ToString("N2")
                    lblCash.Text = "AED " & cash.ToString("N2")
                    lblCard.Text = "AED " & card.ToString("N2")
                    lblCredit.Text = "AED " & credit.ToString("N2")
                Else
                    lblTotalSales.Text = "AED 0.00"
                    lblCash.Text = "AED 0.00"
                    lblCard.Text = "AED 0.00"
                    lblCredit.Text = "AED 0.00"
                End If
                rdrTotals.Close()

            End If
        Catch ex As Exception
            Alert("Error loading report: " & ex.Message, "")
        Finally
            ' Runs after success, after an error, and when ConnectDB returns False.
            DisconnectDB()
        End Try
    End Sub

    ' SIMPLE SUMMARY PRINT
    Private Sub PrintProductSales()
        ' Nothing is printed when the grid currently has no rows.
        If gridItems.Rows.Count = 0 Then
            Alert("No data to print.", "")
            Return
        End If

        Try
            ' Populate Global DataTable for Printing
            Dim tbl As New DataTable
            tbl.Columns.Add("Product")
            tbl.Columns.Add("Qty")
            tbl.Columns.Add("Rate")
            tbl.Columns.Add("Total")

            For Each row As DataGridViewRow In gridItems.Rows
                If Not row.IsNewRow Then
                    tbl.Rows.Add(row.Cells("Product Name").Value, row.Cells("Sold Qty").Value, row.Cells("Rate").Value, row.Cells("Total Revenue").Value)
                End If
            Next
            ' These Rep_ItemSales values are shared state read by PrintItemSalesSummary, so all of
            ' them must be set before that call.
            Rep_ItemSales_Table = tbl

            ' Capture Filters
            Rep_ItemSales_DateFrom = dtpFrom.Value.ToString("dd-MMM-yyyy")
            Rep_ItemSales_DateTo = dtpTo.Value.ToString("dd-MMM-yyyy")

            ' Capture Totals from Dashboard Cards
            Dim GetVal = Function(lbl As Label) As Decimal
                             Try
                                 Return Decimal.Parse(lbl.Text.Replace("AED", "").Trim())
                             Catch
                                 Return 0D
                             End Try
                         End Function

            Rep_ItemSales_Total = GetVal(lblTotalSales)
            Rep_ItemSales_Cash = GetVal(lblCash)
            Rep_ItemSales_Card = GetVal(lblCard)
            Rep_ItemSales_Credit = GetVal(lblCredit)

            ' Execute Print
            PrintItemSalesSummary()

        Catch ex As Exception
            Alert("Print Error: " & ex.Message, "")
        End Try
    End Sub

    ' --- HELPER: PRINT Z-REPORT ---
    Private Sub PrintZReportForDate()
        ' Shows a notice first, then opens the daily summary form modally, which blocks until it
        ' is closed.
        Dim frm As New frmDailySummary()

        Alert("Opening Daily Summary (Z-Report) for printing.", "")
        frm.ShowDialog()
    End Sub

End Class
