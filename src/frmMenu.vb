''' <summary>
''' The main menu: one button per screen. Each screen opens as its own window.
''' </summary>
Public Class frmMenu
    Inherits Form

    Private Sub frmMenu_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = "BelbeTor"
        Me.Size = New Size(360, 480)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.BackColor = Color.WhiteSmoke
        SetupLayout()
        ApplyTheme(Me)
    End Sub

    Private Sub SetupLayout()
        ' The heading shows the shared company name; the window caption is set in Load.
        Dim lblTitle As New Label With {.Text = GlobalCompanyName, .Font = New Font("Segoe UI", 16, FontStyle.Bold), .ForeColor = Color.FromArgb(40, 44, 52), .Location = New Point(20, 15), .AutoSize = True}
        Me.Controls.Add(lblTitle)

        ' Each entry is a caption and the form it opens.
        Dim items As New List(Of KeyValuePair(Of String, Func(Of Form))) From {
            New KeyValuePair(Of String, Func(Of Form))("Daily Sales Report", Function() New frmDailyReport()),
            New KeyValuePair(Of String, Func(Of Form))("Product Wise Sales Report", Function() New frmItemSalesReport()),
            New KeyValuePair(Of String, Func(Of Form))("Purchase History", Function() New frmPurchaseHistory()),
            New KeyValuePair(Of String, Func(Of Form))("Purchase Return", Function() New frmPurchaseReturn()),
            New KeyValuePair(Of String, Func(Of Form))("Sales Return", Function() New frmSalesReturn()),
            New KeyValuePair(Of String, Func(Of Form))("Supplier Ledger", Function() New frmSupplierLedger())
        }

        ' The six buttons, each 50 high, stack from y = 60 in steps of 60. The last sits at 360
        ' and ends at 410, inside the 480-high window.
        Dim y As Integer = 60
        For Each item In items
            ' The lambda below captures this local, so each button opens the form of its own
            ' entry.
            Dim open As Func(Of Form) = item.Value
            Dim btn As New Button With {.Text = item.Key, .Location = New Point(20, y), .Size = New Size(300, 50), .BackColor = BlueColor, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 11, FontStyle.Bold), .Cursor = Cursors.Hand}
            btn.FlatAppearance.BorderSize = 0
            ' Each click calls the factory, so every click opens a new non-modal window. Two
            ' clicks open two copies.
            AddHandler btn.Click, Sub() open().Show()
            Me.Controls.Add(btn)
            y += 60
        Next
    End Sub

End Class
