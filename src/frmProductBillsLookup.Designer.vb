Partial Class frmProductBillsLookup
    Inherits System.Windows.Forms.Form

    Private gridInvoices As DataGridView
    Private btnSelect As Button
    Private btnClose As Button
    Private lblTitleHeader As Label

    Private Sub InitializeComponent()
        Me.Size = New Size(800, 500)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.FormBorderStyle = FormBorderStyle.None
        Me.BackColor = Color.WhiteSmoke
        Me.KeyPreview = True ' For Esc key

        Dim basePanel As New Panel With {.Dock = DockStyle.Fill, .BorderStyle = BorderStyle.FixedSingle}
        Me.Controls.Add(basePanel)

        Dim pnlTop As New Panel With {.Dock = DockStyle.Top, .Height = 50, .BackColor = Color.FromArgb(40, 44, 52)}
        basePanel.Controls.Add(pnlTop)

        lblTitleHeader = New Label With {
            .Text = "Select Invoice for: " & _itemName & " (" & _lookupType & " History)",
            .ForeColor = Color.White,
            .Font = New Font("Segoe UI", 12, FontStyle.Bold),
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Padding = New Padding(15, 0, 0, 0)
        }
        pnlTop.Controls.Add(lblTitleHeader)

        Dim btnX As New Button With {.Text = "✖", .Dock = DockStyle.Right, .Width = 50, .BackColor = Color.IndianRed, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 12, FontStyle.Bold)}
        btnX.FlatAppearance.BorderSize = 0
        AddHandler btnX.Click, Sub()
                                   Me.DialogResult = DialogResult.Cancel
                                   Me.Close()
                               End Sub
        pnlTop.Controls.Add(btnX)

        gridInvoices = New DataGridView With {
            .Dock = DockStyle.Fill,
            .AllowUserToAddRows = False,
            .ReadOnly = True,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .BackgroundColor = Color.White,
            .BorderStyle = BorderStyle.None,
            .RowHeadersVisible = False,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .EnableHeadersVisualStyles = False,
            .ColumnHeadersHeight = 40
        }
        gridInvoices.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(40, 44, 52)
        gridInvoices.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        gridInvoices.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI", 10, FontStyle.Bold)
        gridInvoices.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        gridInvoices.RowTemplate.Height = 35
        gridInvoices.DefaultCellStyle.Font = New Font("Segoe UI", 10)
        gridInvoices.DefaultCellStyle.SelectionBackColor = Color.FromArgb(200, 230, 255)
        gridInvoices.DefaultCellStyle.SelectionForeColor = Color.Black
        gridInvoices.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        gridInvoices.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(245, 245, 245)
        gridInvoices.CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal ' Crisp ERP lines
        gridInvoices.GridColor = Color.LightGray
        AddHandler gridInvoices.CellDoubleClick, AddressOf Grid_CellDoubleClick

        Dim pnlGrid As New Panel With {.Dock = DockStyle.Fill, .Padding = New Padding(15)}
        pnlGrid.Controls.Add(gridInvoices)
        basePanel.Controls.Add(pnlGrid)
        pnlGrid.BringToFront() ' Ensure grid is not overlapped by bottom button bar

        Dim pnlBottom As New Panel With {.Dock = DockStyle.Bottom, .Height = 60, .BackColor = Color.FromArgb(240, 240, 240)}
        basePanel.Controls.Add(pnlBottom)

        btnSelect = New Button With {
            .Text = "✓ SELECT (ENTER)",
            .Font = New Font("Segoe UI", 10, FontStyle.Bold),
            .BackColor = Color.SeaGreen,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Location = New Point(530, 10),
            .Size = New Size(150, 40)
        }
        btnSelect.FlatAppearance.BorderSize = 0
        AddHandler btnSelect.Click, AddressOf SelectInvoice
        pnlBottom.Controls.Add(btnSelect)

        btnClose = New Button With {
            .Text = "CANCEL",
            .Font = New Font("Segoe UI", 10, FontStyle.Bold),
            .BackColor = Color.Gray,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Location = New Point(690, 10),
            .Size = New Size(90, 40)
        }
        btnClose.FlatAppearance.BorderSize = 0
        AddHandler btnClose.Click, Sub()
                                       Me.DialogResult = DialogResult.Cancel
                                       Me.Close()
                                   End Sub
        pnlBottom.Controls.Add(btnClose)

        AddHandler Me.KeyDown, Sub(s, e)
                                   If e.KeyCode = Keys.Escape Then
                                       Me.DialogResult = DialogResult.Cancel
                                       Me.Close()
                                   ElseIf e.KeyCode = Keys.Enter Then
                                       SelectInvoice(Nothing, Nothing)
                                   End If
                               End Sub
    End Sub
End Class
