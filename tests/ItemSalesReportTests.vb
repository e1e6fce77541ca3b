''' <summary>
''' Checks the product-wise sales report: four bills are seeded, one a cash return, and the grid
''' rows, the payment-mode totals and the printed summary are compared with the sums they should
''' give for today, then for an empty range.
''' </summary>
Public Class ItemSalesReportTests

    <Fact>
    Public Sub GroupsByProductAndRate_WithPaymentCards_AndPrintsTheSummary()
        ResetDb()
        Dim a = AddProduct("Rice", "R1", "201", 50)
        Dim b = AddProduct("Oil", "O1", "202", 50)
        AddSale("S-1", 0, "CASH", Line(a, 2, 10D, "PCS"), Line(b, 1, 7D, "PCS"))
        AddSale("S-2", 0, "CARD", Line(a, 1, 12D, "PCS"))
        AddSale("S-3", 0, "CREDIT", Line(a, 3, 10D, "PCS"))
        ' The return is left out: Rice at 10 sums 2 + 3 = 5 for 50, and cash stays 27 rather than
        ' 27 − 10.
        Dim ret = AddSale("R-1", 0, "CASH", Line(a, -1, 10D, "PCS"))
        Exec("UPDATE sales_header SET is_return=1 WHERE invoice_id=" & ret)

        Dim f As New frmItemSalesReport()
        f.Show()
        Dim grid = GetField(Of DataGridView)(f, "gridItems")
        ' Rice at 10, Rice at 12 and Oil make three rows, so one product sold at two rates is
        ' split.
        Assert.Equal(3, grid.Rows.Count)
        Assert.Equal("Rice", grid.Rows(0).Cells("Product Name").Value)
        Assert.Equal(5D, Convert.ToDecimal(grid.Rows(0).Cells("Sold Qty").Value))
        Assert.Equal(50D, Convert.ToDecimal(grid.Rows(0).Cells("Total Revenue").Value))
        Assert.Equal("AED 69.00", GetField(Of Label)(f, "lblTotalSales").Text)
        Assert.Equal("AED 27.00", GetField(Of Label)(f, "lblCash").Text)
        Assert.Equal("AED 12.00", GetField(Of Label)(f, "lblCard").Text)
        Assert.Equal("AED 30.00", GetField(Of Label)(f, "lblCredit").Text)

        Dim text = Printed(Sub() FindButton(f, "PRINT").PerformClick())
        Assert.Contains("PRODUCT WISE SALES REPORT", text)
        Assert.Contains("Period: " & Now.ToString("dd-MMM-yyyy") & " to " & Now.ToString("dd-MMM-yyyy"), text)
        Assert.Matches("Rice\s+5 x 10.00\s+50.00", text)
        Assert.Matches("TOTAL SALES\s+69.00", text)
        Assert.Matches("CREDIT\s+30.00", text)

        GetField(Of DateTimePicker)(f, "dtpFrom").Value = Now.AddDays(1)
        Assert.Equal(0, grid.Rows.Count)
        Using d As New Dialogs()
            FindButton(f, "PRINT").PerformClick()
            Assert.Equal("No data to print.", d.Seen.Single())
        End Using
        f.Close()
    End Sub

End Class
