Partial Class frmItemSalesReport
    Inherits System.Windows.Forms.Form

    Private gridItems As DataGridView
    Private dtpFrom As DateTimePicker
    Private dtpTo As DateTimePicker
    Private lblTotalSales As Label
    Private lblCash As Label
    Private lblCard As Label
    Private lblCredit As Label
End Class
