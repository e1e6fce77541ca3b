''' <summary>
''' Shown after a return is shared: tells the user that the receipt image is on the clipboard and
''' that the chat with TargetPhone is being opened, shows the message, and hands TargetUrl to the
''' desktop. When the desktop cannot open it, the link stays on the form. DONE closes it.
''' </summary>
Public Class frmWhatsAppWait
    Inherits Form

    Public TargetUrl As String = ""
    Public TargetPhone As String = ""
    Public TargetText As String = ""

    Private txtLink As TextBox

    Private Sub frmWhatsAppWait_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = "WhatsApp"
        Me.Size = New Size(460, 400)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.BackColor = Color.White
        SetupLayout()
        ApplyTheme(Me)
    End Sub

    Private Sub SetupLayout()
        Dim pnlTop As New Panel With {.Dock = DockStyle.Top, .Height = 50, .BackColor = Color.FromArgb(37, 211, 102)}
        pnlTop.Controls.Add(New Label With {.Text = "Opening WhatsApp chat with +" & TargetPhone, .ForeColor = Color.White, .Font = New Font("Segoe UI", 12, FontStyle.Bold), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .Padding = New Padding(15, 0, 0, 0)})
        Me.Controls.Add(pnlTop)

        Me.Controls.Add(New Label With {.Text = "The receipt image is on the clipboard: paste it (Ctrl+V) into the chat.", .Location = New Point(15, 65), .Size = New Size(420, 35)})
        ' The message is URL-encoded for the link; %0A are its line breaks.
        Me.Controls.Add(New TextBox With {.Text = Uri.UnescapeDataString(TargetText).Replace(vbLf, vbCrLf), .Multiline = True, .ReadOnly = True, .Location = New Point(15, 105), .Size = New Size(420, 120)})
        txtLink = New TextBox With {.Text = TargetUrl, .ReadOnly = True, .Location = New Point(15, 235), .Size = New Size(420, 25), .Visible = False}
        Me.Controls.Add(txtLink)

        Dim btnDone As New Button With {.Text = "✓ DONE", .Location = New Point(305, 290), .Size = New Size(130, 45), .BackColor = Color.SeaGreen, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 11, FontStyle.Bold), .DialogResult = DialogResult.OK}
        Me.Controls.Add(btnDone)
        Me.AcceptButton = btnDone
    End Sub

    Private Sub frmWhatsAppWait_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Try
            Process.Start(New ProcessStartInfo(TargetUrl) With {.UseShellExecute = True})
        Catch ex As Exception
            txtLink.Visible = True
            Me.Controls.Add(New Label With {.Text = "Could not open the browser (" & ex.Message & "). Open this link:", .ForeColor = Color.IndianRed, .Location = New Point(15, 265), .Size = New Size(420, 20)})
        End Try
    End Sub

End Class
