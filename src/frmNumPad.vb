''' <summary>
''' A touch number pad. It opens showing the given value; the first key replaces it. OK (or Enter)
''' sets EnteredValue and closes with DialogResult.OK; Cancel (or Esc) closes without a value.
''' </summary>
Public Class frmNumPad
    Inherits Form

    ''' <summary>
    ''' Set only by OK. After Cancel it keeps its old value, so callers should check DialogResult.
    ''' </summary>
    Public EnteredValue As Decimal = 0

    Private lblDisplay As Label
    ''' <summary>
    ''' True until the first key. It makes the first digit replace the shown value and makes ⌫ reset
    ''' it to "0".
    ''' </summary>
    Private freshEntry As Boolean = True

    Public Sub New(title As String, value As Decimal)
        Me.Text = title
        Me.Size = New Size(300, 420)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.FormBorderStyle = FormBorderStyle.None
        Me.BackColor = Color.FromArgb(40, 44, 52)
        ' KeyPreview lets the form's key handlers see typed digits even while a pad button has
        ' focus.
        Me.KeyPreview = True
        SetupLayout(title)
        ' "0.###" drops trailing zeros and shows at most three decimals. For example, 12.500 shows
        ' as "12.5" and 0 as "0".
        lblDisplay.Text = value.ToString("0.###")
        ApplyTheme(Me)
    End Sub

    Private Sub SetupLayout(title As String)
        Dim lblTitle As New Label With {.Text = title, .ForeColor = Color.White, .Font = New Font("Segoe UI", 12, FontStyle.Bold), .Location = New Point(10, 8), .Size = New Size(280, 25)}
        Me.Controls.Add(lblTitle)
        MakeDraggable(lblTitle)

        lblDisplay = New Label With {.BackColor = Color.White, .Font = New Font("Segoe UI", 20, FontStyle.Bold), .TextAlign = ContentAlignment.MiddleRight, .Location = New Point(10, 38), .Size = New Size(280, 50)}
        Me.Controls.Add(lblDisplay)

        ' Keys in rows of three; ⌫ removes the last character and C clears.
        Dim padKeys() As String = {"7", "8", "9", "4", "5", "6", "1", "2", "3", ".", "0", "⌫", "C", "CANCEL", "OK"}
        For i As Integer = 0 To padKeys.Length - 1
            Dim key As String = padKeys(i)
            ' The column is i Mod 3 and the row is i \ 3. For example, OK at index 14 is column 2,
            ' row 4, at (200, 346), ending at 403 inside the 420-high form.
            Dim btn As New Button With {.Text = key, .Location = New Point(10 + (i Mod 3) * 95, 98 + (i \ 3) * 62), .Size = New Size(90, 57), .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 14, FontStyle.Bold), .ForeColor = Color.White, .BackColor = Color.DimGray}
            If key = "OK" Then btn.BackColor = Color.SeaGreen
            If key = "CANCEL" Then btn.BackColor = Color.IndianRed : btn.Font = New Font("Segoe UI", 10, FontStyle.Bold)
            ' key is declared inside the loop, so each button's lambda keeps its own caption.
            AddHandler btn.Click, Sub() PressKey(key)
            Me.Controls.Add(btn)
        Next

        AddHandler Me.KeyDown, Sub(s, e)
                                   If e.KeyCode = Keys.Back Then PressKey("⌫")
                               End Sub
        AddHandler Me.KeyPress, Sub(s, e)
                                    ' Any other character, including a minus sign, is ignored, so
                                    ' no negative value can be entered.
                                    If Char.IsDigit(e.KeyChar) OrElse e.KeyChar = "."c Then PressKey(e.KeyChar.ToString())
                                End Sub
    End Sub

    ' Enter and Esc are taken before the focused key button would click on them.
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        If keyData = Keys.Enter Then PressKey("OK") : Return True
        If keyData = Keys.Escape Then PressKey("CANCEL") : Return True
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    Private Sub PressKey(key As String)
        Select Case key
            Case "OK"
                EnteredValue = GetSafeDec(lblDisplay.Text)
                Me.DialogResult = DialogResult.OK
                Me.Close()
            Case "CANCEL"
                Me.DialogResult = DialogResult.Cancel
                Me.Close()
            Case "C"
                lblDisplay.Text = "0"
            Case "⌫"
                ' A fresh display, or one with a single character left, becomes "0" rather than
                ' empty. For example, "12.5" goes to "12.", then "12", then "1", then "0".
                lblDisplay.Text = If(freshEntry OrElse lblDisplay.Text.Length <= 1, "0", lblDisplay.Text.Substring(0, lblDisplay.Text.Length - 1))
            Case Else
                ' A "0" display is also cleared, so 5 gives "5" rather than "05". A point pressed
                ' on "0" shows ".".
                If freshEntry OrElse lblDisplay.Text = "0" Then lblDisplay.Text = ""
                ' Only one decimal point is taken.
                If Not (key = "." AndAlso lblDisplay.Text.Contains(".")) Then lblDisplay.Text &= key
        End Select
        ' Cleared after any key, including C, so later digits append.
        freshEntry = False
    End Sub

End Class
