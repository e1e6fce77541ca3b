' Bare declarations that let the build pass until the purchase-editor issue fills them.
Public Class frmPurchase
    Inherits Form
    Public EditPurchaseID As Integer
End Class

Public Class frmQuickPurchase
    Inherits Form
    Public EditPurchaseID As Integer
End Class
