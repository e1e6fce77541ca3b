Public Module modMain

    ''' <summary>
    ''' Signs the user in by PIN, then runs the menu. A wrong PIN is refused and asked again;
    ''' Cancel (or an empty PIN) quits.
    ''' </summary>
    Public Sub Main()
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)

        Do
            Dim pin As String = InputBox("Enter your PIN:", "BelbeTor - Sign In")
            If pin = "" Then Return
            If SignIn(pin) Then Exit Do
            Alert("Wrong PIN. Please try again.", "Sign In")
        Loop

        Application.Run(New frmMenu())
    End Sub

End Module
