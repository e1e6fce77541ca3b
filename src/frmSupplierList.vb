' The supplier list is re-queried from the database each time the search text changes, with the
' connection opened and closed per query. AddSupplier inserts a row, reloads the list, and then
' selects the new row by the hidden supp_id column. SelectSupplier reads that same column from the
' selected row into SelectedID. The caller gets a value only when DialogResult is OK.
Imports MySql.Data.MySqlClient

''' <summary>
''' Supplier search by company name, with each balance. A pick (double-click or SELECT) returns the
''' supplier through SelectedID with DialogResult.OK; NEW adds a supplier by name.
''' </summary>
Public Class frmSupplierList
    Inherits Form

    ''' <summary>
    ''' Stays 0 unless a row is picked, so callers should check DialogResult.
    ''' </summary>
    Public SelectedID As Integer = 0

    Private txtSearch As TextBox
    Private gridSuppliers As DataGridView

    Private Sub frmSupplierList_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = "Suppliers"
        Me.Size = New Size(600, 500)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.BackColor = Color.WhiteSmoke
        SetupLayout()
        ApplyTheme(Me)
        LoadSuppliers()
    End Sub

    Private Sub SetupLayout()
        ' FullRowSelect makes any click select the whole row, which is what SelectSupplier reads
        ' through SelectedRows.
        gridSuppliers = New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill, .BackgroundColor = Color.White}
        AddHandler gridSuppliers.CellDoubleClick, Sub(s, e) If e.RowIndex >= 0 Then SelectSupplier()
        Me.Controls.Add(gridSuppliers)

        Dim pnlTop As New Panel With {.Dock = DockStyle.Top, .Height = 55, .BackColor = Color.White}
        pnlTop.Controls.Add(New Label With {.Text = "Search:", .Location = New Point(15, 18), .AutoSize = True})
        txtSearch = New TextBox With {.Location = New Point(75, 14), .Width = 250, .Font = New Font("Segoe UI", 11)}
        ' Each keystroke runs a new LIKE query against the database.
        AddHandler txtSearch.TextChanged, Sub() LoadSuppliers()
        pnlTop.Controls.Add(txtSearch)

        Dim btnNew As New Button With {.Text = "➕ NEW", .Location = New Point(340, 10), .Size = New Size(90, 35), .BackColor = BlueColor, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        AddHandler btnNew.Click, AddressOf AddSupplier
        pnlTop.Controls.Add(btnNew)

        Dim btnSelect As New Button With {.Text = "✓ SELECT", .Location = New Point(440, 10), .Size = New Size(110, 35), .BackColor = Color.SeaGreen, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        AddHandler btnSelect.Click, Sub() SelectSupplier()
        pnlTop.Controls.Add(btnSelect)
        Me.Controls.Add(pnlTop)
        ' Brought to the front so the Fill-docked grid is laid out last and takes the space under
        ' the top panel.
        gridSuppliers.BringToFront()
    End Sub

    Private Sub LoadSuppliers()
        Try
            If ConnectDB() Then
                ' The term is wrapped in %, so it matches anywhere in the name. A typed % or _
                ' also acts as a LIKE wildcard.
                Dim da As New MySqlDataAdapter("SELECT supp_id, company_name AS 'Company', balance AS 'Balance' FROM suppliers WHERE company_name LIKE @s ORDER BY company_name", dbConn)
                ' An empty search gives "%%", which lists every supplier.
                da.SelectCommand.Parameters.AddWithValue("@s", "%" & txtSearch.Text.Trim() & "%")
                Dim dt As New DataTable
                da.Fill(dt)
                gridSuppliers.DataSource = dt
                gridSuppliers.Columns("supp_id").Visible = False
                gridSuppliers.Columns("Balance").DefaultCellStyle.Format = "N2"
            End If
        Catch ex As Exception
            Alert("Error loading suppliers: " & ex.Message, "")
        Finally
            DisconnectDB()
        End Try
    End Sub

    ''' <summary>Adds a supplier by name and shows it, selected, in the list.</summary>
    Private Sub AddSupplier(sender As Object, e As EventArgs)
        ' InputBox returns an empty string on Cancel, so Cancel and a blank name both stop at the
        ' next line.
        Dim name As String = InputBox("Company name of the new supplier:", "New Supplier").Trim()
        If name = "" Then Return
        Dim newID As Integer = 0
        Try
            If ConnectDB() Then
                Dim cmd As New MySqlCommand("INSERT INTO suppliers (company_name, balance) VALUES (@name, 0)", dbConn)
                cmd.Parameters.AddWithValue("@name", name)
                cmd.ExecuteNonQuery()
                newID = Convert.ToInt32(cmd.LastInsertedId)
            End If
        Catch ex As Exception
            Alert("Error adding supplier: " & ex.Message, "")
        Finally
            DisconnectDB()
        End Try

        ' Clearing the search reloads the list through TextChanged.
        If txtSearch.Text = "" Then LoadSuppliers() Else txtSearch.Text = ""
        ' Every row's Selected flag is set, which also clears the grid's default first-row
        ' selection. A following SELECT then returns the new supplier. With newID 0, no row ends
        ' up selected.
        For Each row As DataGridViewRow In gridSuppliers.Rows
            row.Selected = (Convert.ToInt32(row.Cells("supp_id").Value) = newID)
        Next
    End Sub

    Private Sub SelectSupplier()
        ' With nothing selected, for example after a failed add or an empty result, the form stays
        ' open.
        If gridSuppliers.SelectedRows.Count = 0 Then Return
        SelectedID = Convert.ToInt32(gridSuppliers.SelectedRows(0).Cells("supp_id").Value)
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

End Class
