''' <summary>
''' Product search. It lists the shared product cache (GetProductCache), filtered by the search
''' box on item code, barcode or name. Enter, a double-click or SELECT returns the product through
''' SelectedID with DialogResult.OK.
''' </summary>
Public Class frmProductList
    Inherits Form

    ''' <summary>
    ''' Stays 0 when closed by ✖ or Esc; callers should go by DialogResult.
    ''' </summary>
    Public SelectedID As Integer = 0

    Private txtSearch As TextBox
    Private gridProducts As DataGridView

    Private Sub frmProductList_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Size = New Size(800, 500)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.FormBorderStyle = FormBorderStyle.None
        Me.BackColor = Color.WhiteSmoke
        ' KeyPreview makes Enter and Esc work while the search box has focus.
        Me.KeyPreview = True
        SetupLayout()
        ApplyTheme(Me)
        LoadProducts()
        txtSearch.Focus()
    End Sub

    Private Sub SetupLayout()
        gridProducts = New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill, .BackgroundColor = Color.White}
        gridProducts.DefaultCellStyle.Font = New Font("Segoe UI", 10)
        AddHandler gridProducts.CellDoubleClick, Sub(s, e) If e.RowIndex >= 0 Then SelectProduct()
        Me.Controls.Add(gridProducts)

        Dim pnlSearch As New Panel With {.Dock = DockStyle.Top, .Height = 50, .BackColor = Color.White}
        pnlSearch.Controls.Add(New Label With {.Text = "Search (Code / Barcode / Name):", .Location = New Point(15, 16), .AutoSize = True})
        txtSearch = New TextBox With {.Location = New Point(220, 12), .Width = 300, .Font = New Font("Segoe UI", 11)}
        ' Each keystroke re-filters the in-memory cache; no query runs per key.
        AddHandler txtSearch.TextChanged, Sub() LoadProducts()
        pnlSearch.Controls.Add(txtSearch)
        Me.Controls.Add(pnlSearch)

        Dim pnlTop As New Panel With {.Dock = DockStyle.Top, .Height = 45, .BackColor = Color.FromArgb(40, 44, 52)}
        Me.Controls.Add(pnlTop)
        MakeDraggable(pnlTop)
        Dim lblTitle As New Label With {.Text = "Select Product", .ForeColor = Color.White, .Font = New Font("Segoe UI", 12, FontStyle.Bold), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .Padding = New Padding(15, 0, 0, 0)}
        pnlTop.Controls.Add(lblTitle)
        MakeDraggable(lblTitle)
        Dim btnX As New Button With {.Text = "✖", .Dock = DockStyle.Right, .Width = 50, .BackColor = Color.IndianRed, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        AddHandler btnX.Click, Sub() Me.Close()
        pnlTop.Controls.Add(btnX)

        Dim pnlBottom As New Panel With {.Dock = DockStyle.Bottom, .Height = 60, .BackColor = Color.FromArgb(240, 240, 240)}
        Dim btnSelect As New Button With {.Text = "✓ SELECT (ENTER)", .Location = New Point(630, 10), .Size = New Size(150, 40), .BackColor = Color.SeaGreen, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
        AddHandler btnSelect.Click, Sub() SelectProduct()
        pnlBottom.Controls.Add(btnSelect)
        Me.Controls.Add(pnlBottom)
        ' The Fill-docked grid is brought to the front so it is laid out last and takes the space
        ' left by the top and bottom panels.
        gridProducts.BringToFront()

        AddHandler Me.KeyDown, Sub(s, e)
                                   If e.KeyCode = Keys.Enter Then
                                       ' Suppresses the key press so the search box does not also
                                       ' receive the Enter.
                                       e.SuppressKeyPress = True
                                       SelectProduct()
                                   ElseIf e.KeyCode = Keys.Escape Then
                                       Me.Close()
                                   End If
                               End Sub
    End Sub

    Private Sub LoadProducts()
        Dim cache As DataTable = GetProductCache()
        ' When no cache is returned, the grid keeps whatever it last showed.
        If cache Is Nothing Then Return
        ' Matching is a case-insensitive substring search on code, barcode and name joined by
        ' spaces. A term can span the join: code "A12" with barcode "500" matches "12 5".
        Dim term As String = txtSearch.Text.Trim().ToUpper()
        ' Clone copies the columns without the rows, so the filtered table keeps the hidden
        ' prod_id and the Stock column.
        Dim dt As DataTable = cache.Clone()
        For Each r As DataRow In cache.Rows
            If term = "" OrElse (r("Item Code").ToString() & " " & r("Barcode").ToString() & " " & r("Product Name").ToString()).ToUpper().Contains(term) Then dt.ImportRow(r)
        Next
        gridProducts.DataSource = dt
        ' Binding a new table regenerates the columns, so the hiding and formatting are applied
        ' again after each filter.
        gridProducts.Columns("prod_id").Visible = False
        gridProducts.Columns("Stock").DefaultCellStyle.Format = "N2"
    End Sub

    Private Sub SelectProduct()
        ' When nothing matched, there is no selected row, so Enter or SELECT does nothing and the
        ' form stays open.
        If gridProducts.SelectedRows.Count = 0 Then Return
        SelectedID = Convert.ToInt32(gridProducts.SelectedRows(0).Cells("prod_id").Value)
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

End Class
