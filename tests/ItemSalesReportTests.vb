Public Class ItemSalesReportTests

    <Fact>
    Public Sub J5_GroupsByProductAndRate_WithPaymentCards()
        ResetDb()
        Dim a = AddProduct("Rice", "R1", "201", 50)
        Dim b = AddProduct("Oil", "O1", "202", 50)
        AddSale("S-1", 0, "CASH", Line(a, 2, 10D, "PCS"), Line(b, 1, 7D, "PCS"))
        AddSale("S-2", 0, "CARD", Line(a, 1, 12D, "PCS"))
        AddSale("S-3", 0, "CREDIT", Line(a, 3, 10D, "PCS"))
        Dim ret = AddSale("R-1", 0, "CASH", Line(a, -1, 10D, "PCS"))
        Exec("UPDATE sales_header SET is_return=1 WHERE invoice_id=" & ret)

        Dim f As New frmItemSalesReport()
        f.Show()
        Dim grid = GetField(Of DataGridView)(f, "gridItems")
        Assert.Equal(3, grid.Rows.Count)
        Assert.Equal("Rice", grid.Rows(0).Cells("Product Name").Value)
        Assert.Equal(5D, Convert.ToDecimal(grid.Rows(0).Cells("Sold Qty").Value))
        Assert.Equal(50D, Convert.ToDecimal(grid.Rows(0).Cells("Total Revenue").Value))
        Assert.Equal("AED 69.00", GetField(Of Label)(f, "lblTotalSales").Text)
        Assert.Equal("AED 27.00", GetField(Of Label)(f, "lblCash").Text)
        Assert.Equal("AED 12.00", GetField(Of Label)(f, "lblCard").Text)
        Assert.Equal("AED 30.00", GetField(Of Label)(f, "lblCredit").Text)
        f.Close()
    End Sub

End Class
