''' <summary>
''' The day's summary (Z-report): the product-wise sales report as it opens, for today, under its
''' own title.
''' </summary>
Public Class frmDailySummary
    Inherits frmItemSalesReport

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        Me.Text = "Daily Summary (Z-Report)"
    End Sub

End Class
