''' <summary>
''' A quick purchase is edited in the same editor as any other purchase, under its own title.
''' </summary>
Public Class frmQuickPurchase
    Inherits frmPurchase

    Public Sub New()
        FormTitle = "Edit Quick Purchase"
    End Sub

End Class
