Imports MySql.Data.MySqlClient

''' <summary>
''' Dialog for picking one past invoice of a product; after ShowDialog returns OK, the caller reads
''' SelectedInvoiceNo and SelectedID, and on Cancel they keep "" and 0.
''' </summary>
Public Class frmProductBillsLookup
    Private _prodId As Integer
    Private _itemName As String
    Private _lookupType As String
    
    Public SelectedInvoiceNo As String = ""
    Public SelectedID As Integer = 0

    Public Sub New(ByVal prodId As Integer, ByVal itemName As String, ByVal lookupType As String)
        _prodId = prodId
        _itemName = itemName
        ' Upper-casing lets "purchase" or "Purchase" match the check in LoadInvoiceHistory, and
        ' any other value loads sales history; these fields must be set before InitializeComponent
        ' because the header label text is built from _itemName and _lookupType.
        _lookupType = lookupType.ToUpper() ' "PURCHASE" or "SALES"
        InitializeComponent()
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        LoadInvoiceHistory()
        ' Focus goes to the grid only when there are rows, so arrow keys move the selection at
        ' once.
        If gridInvoices.Rows.Count > 0 Then gridInvoices.Focus()
    End Sub

    Private Sub LoadInvoiceHistory()
        Try
            ' Returning here still runs the Finally block, so DisconnectDB is called even when
            ' connecting fails.
            If Not ConnectDB() Then Return

            Dim sql As String = ""
            ' Both queries give the same ID and Invoice No aliases, so SelectInvoice can read them
            ' by name for either type; both skip return invoices and list the newest first.
            If _lookupType = "PURCHASE" Then
                sql = "SELECT h.purchase_id AS ID, " & _
                      "h.supp_inv_no AS `Invoice No`, " & _
                      "DATE_FORMAT(h.txn_date, '%Y-%m-%d %H:%i') AS `Date`, " & _
                      "IFNULL(s.company_name, 'Unknown') AS `Supplier`, " & _
                      "ABS(d.qty) AS `Qty`, " & _
                      "d.cost_price AS `Cost` " & _
                      "FROM purchase_details d " & _
                      "JOIN purchase_header h ON d.purchase_id = h.purchase_id " & _
                      "LEFT JOIN suppliers s ON h.supp_id = s.supp_id " & _
                      "WHERE d.prod_id = @prodId AND h.is_return = 0 " & _
                      "AND (h.status = 'Active' OR h.status = 'Completed' OR h.status IS NULL) " & _
                      "ORDER BY h.txn_date DESC"
            Else
                ' SALES
                sql = "SELECT h.invoice_id AS ID, " & _
                      "h.invoice_no AS `Invoice No`, " & _
                      "DATE_FORMAT(h.invoice_date, '%Y-%m-%d %H:%i') AS `Date`, " & _
                      "IFNULL(c.name, 'Walking Customer') AS `Customer`, " & _
                      "ABS(d.qty) AS `Qty`, " & _
                      "d.rate AS `Rate` " & _
                      "FROM sales_details d " & _
                      "JOIN sales_header h ON d.invoice_id = h.invoice_id " & _
                      "LEFT JOIN customers c ON h.cust_id = c.cust_id " & _
                      "WHERE d.prod_id = @prodId AND h.is_return = 0 " & _
                      "AND (h.remarks NOT LIKE '%DELETED%' OR h.remarks IS NULL) " & _
                      "ORDER BY h.invoice_date DESC"
            End If

            Dim dbcmd As New MySqlCommand(sql, dbConn)
            ' The product ID is bound as a parameter rather than joined into the SQL text.
            dbcmd.Parameters.AddWithValue("@prodId", _prodId)
            Dim adp As New MySqlDataAdapter(dbcmd)
            Dim dt As New DataTable
            adp.Fill(dt)

            gridInvoices.DataSource = dt
            
            ' Hide ID column if grid allows it, but keep in dt
            If gridInvoices.Columns.Contains("ID") Then gridInvoices.Columns("ID").Visible = False
            
            ' Formatting
            If gridInvoices.Columns.Contains("Qty") Then gridInvoices.Columns("Qty").DefaultCellStyle.Format = "N3"
            ' Cost exists only in purchase results and Rate only in sales results, so the Contains
            ' checks skip whichever column is absent.
            If gridInvoices.Columns.Contains("Cost") Then gridInvoices.Columns("Cost").DefaultCellStyle.Format = "N2"
            If gridInvoices.Columns.Contains("Rate") Then gridInvoices.Columns("Rate").DefaultCellStyle.Format = "N2"

        Catch ex As Exception
            ' On any error the grid keeps no rows, so Select does nothing until the dialog is
            ' cancelled.
            MessageBox.Show("Error loading invoice history: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            DisconnectDB()
        End Try
    End Sub

    Private Sub SelectInvoice(ByVal sender As Object, ByVal e As EventArgs)
        ' With no selected row, Enter or Select leaves the dialog open and the public fields
        ' unchanged.
        If gridInvoices.SelectedRows.Count > 0 Then
            Dim selectedRow As DataGridViewRow = gridInvoices.SelectedRows(0)
            ' The ID column is hidden but still bound, so its cell value can be read here.
            SelectedID = Convert.ToInt32(selectedRow.Cells("ID").Value)
            SelectedInvoiceNo = selectedRow.Cells("Invoice No").Value.ToString()
            Me.DialogResult = DialogResult.OK
            Me.Close()
        End If
    End Sub

    Private Sub Grid_CellDoubleClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs)
        ' RowIndex is -1 when a column header is double-clicked, and such clicks are ignored.
        If e.RowIndex >= 0 Then
            SelectInvoice(Nothing, Nothing)
        End If
    End Sub
End Class
