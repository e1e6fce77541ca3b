Public Module modPrint

    Public PrintInvoiceNo, PrintDate, PrintCustomer, PrintCustPhone, PrintCustAddress, PrintCustTRN As String
    Public PrintTotal, PrintSubTotal, PrintVAT, PrintRoundOff, PrintRemark, PrintOldBalance, PrintPaymentMode As String
    Public PrintItems As DataTable
    Public IsReturnReceipt As Boolean = False

    Public Rep_ItemSales_Table As DataTable
    Public Rep_ItemSales_DateFrom, Rep_ItemSales_DateTo As String
    Public Rep_ItemSales_Total, Rep_ItemSales_Cash, Rep_ItemSales_Card, Rep_ItemSales_Credit As Decimal

    Public Sub ResetPrintingVariables()
    End Sub

    Public Sub PrintReceipt()
    End Sub

    Public Sub PrintReturnReceipt()
    End Sub

    Public Sub SaveReceiptAsPNG(path As String)
    End Sub

    Public Sub PrintItemSalesSummary()
    End Sub

End Module
