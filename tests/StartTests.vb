''' <summary>
''' Checks that a PIN sign-in sets the current user and permissions, and that HasPermissionOrPIN
''' asks for an admin PIN when the permission is missing: a non-admin PIN is refused with an alert,
''' 1234 is accepted, cancel refuses, and a user holding the permission is not asked.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub SignIn_SetsUserAndPermissions_AndPinGateAsksForAdmin()
        ResetDb()
        Exec("INSERT INTO users (name, pin, role) VALUES ('Cashier', '5555', 'CASHIER')")
        Assert.False(SignIn("0000"))
        Assert.True(SignIn("5555"))
        Assert.False(CanDeleteTransactions)
        Assert.False(CanEditPurchases)

        Using d As New Dialogs(Reply(DialogResult.OK, "5555"), Reply(DialogResult.OK), Reply(DialogResult.OK, "1234"))
            Assert.False(HasPermissionOrPIN("Void", CanDeleteTransactions))
            Assert.True(HasPermissionOrPIN("Void", CanDeleteTransactions))
            Assert.Contains("Wrong admin PIN", d.Seen(1))
        End Using
        Using d As New Dialogs(Reply(DialogResult.Cancel))
            Assert.False(HasPermissionOrPIN("Void", False))
        End Using

        Assert.True(SignIn("1234"))
        Assert.True(CanDeleteTransactions AndAlso CanEditPurchases)
        Assert.True(HasPermissionOrPIN("Void", CanDeleteTransactions))
    End Sub

End Class
