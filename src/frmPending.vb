' Bare declarations that let the build pass until the printing, dialogs and purchase-editor
' issues fill them.
Public Class frmNumPad
    Inherits Form
    Public EnteredValue As Decimal
    Public Sub New(title As String, value As Decimal)
    End Sub
End Class

Public Class frmProductList
    Inherits Form
    Public SelectedID As Integer
End Class

Public Class frmSupplierList
    Inherits Form
    Public SelectedID As Integer
End Class

Public Class frmWhatsAppWait
    Inherits Form
    Public TargetUrl, TargetPhone, TargetText As String
End Class

Public Class frmPurchase
    Inherits Form
    Public EditPurchaseID As Integer
End Class

Public Class frmQuickPurchase
    Inherits Form
    Public EditPurchaseID As Integer
End Class

Public Module modCache
    Public Sub InvalidateCache()
    End Sub
End Module
