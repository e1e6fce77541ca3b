Public Module modTheme

    ' The blue the screens use for their main buttons.
    Public ReadOnly BlueColor As Color = Color.FromArgb(0, 120, 215)
    Public ReadOnly ThemeFont As New Font("Segoe UI", 9)

    ''' <summary>
    ''' Gives the form the theme's font, which every control that sets no font of its own
    ''' inherits. Colours that the forms set stay as they are.
    ''' </summary>
    Public Sub ApplyTheme(frm As Form)
        frm.Font = ThemeFont
    End Sub

End Module
