Imports System.Drawing.Imaging
Imports System.Drawing.Printing

''' <summary>
''' Shared print values that the screens fill, and the routines that print them on the default
''' printer: the sales receipt (also drawn as an image for sharing) and the product-wise summary.
''' </summary>
Public Module modPrint

    Public PrintInvoiceNo, PrintDate, PrintCustomer, PrintCustPhone, PrintCustAddress, PrintCustTRN As String
    Public PrintTotal, PrintSubTotal, PrintVAT, PrintRoundOff, PrintRemark, PrintOldBalance, PrintPaymentMode As String
    ''' <summary>colName, colArabicName, colQty, colPrice, colTotal, colBarcode, colMark and, from
    ''' the daily report only, colSNo.</summary>
    Public PrintItems As DataTable
    Public IsReturnReceipt As Boolean = False

    Public Rep_ItemSales_Table As DataTable
    Public Rep_ItemSales_DateFrom, Rep_ItemSales_DateTo As String
    Public Rep_ItemSales_Total, Rep_ItemSales_Cash, Rep_ItemSales_Card, Rep_ItemSales_Credit As Decimal

    Private ReadOnly fntNormal As New Font("Segoe UI", 8)
    Private ReadOnly fntBold As New Font("Segoe UI", 9, FontStyle.Bold)
    Private ReadOnly fntTitle As New Font("Segoe UI", 12, FontStyle.Bold)
    Private Const ReceiptWidth As Integer = 280
    Private ReadOnly Separator As New String("-"c, 48)

    ' IsReturnReceipt is left as it is: the return screen sets it before filling the values.
    Public Sub ResetPrintingVariables()
        PrintInvoiceNo = "" : PrintDate = "" : PrintCustomer = "" : PrintCustPhone = "" : PrintCustAddress = "" : PrintCustTRN = ""
        PrintTotal = "" : PrintSubTotal = "" : PrintVAT = "" : PrintRoundOff = "" : PrintRemark = "" : PrintOldBalance = "" : PrintPaymentMode = ""
        PrintItems = Nothing
    End Sub

    Public Sub PrintReceipt()
        PrintOnDefaultPrinter("Receipt " & PrintInvoiceNo, AddressOf DrawReceipt)
    End Sub

    ''' <summary>Prints the receipt as a return, then clears the return flag.</summary>
    Public Sub PrintReturnReceipt()
        IsReturnReceipt = True
        PrintReceipt()
        IsReturnReceipt = False
    End Sub

    ''' <summary>
    ''' Draws the receipt on a bitmap and puts it on the clipboard; it is also written as PNG to
    ''' path unless path is empty.
    ''' </summary>
    Public Sub SaveReceiptAsPNG(path As String)
        Dim height As Single
        Using probe As New Bitmap(1, 1), g As Graphics = Graphics.FromImage(probe)
            height = DrawReceipt(g, 0, 0)
        End Using
        Dim bmp As New Bitmap(ReceiptWidth + 20, CInt(height) + 20)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.Clear(Color.White)
            DrawReceipt(g, 10, 10)
        End Using
        Clipboard.SetImage(bmp)
        ' Written through a FileStream, so the path goes through the same file handling as the
        ' folder that the caller created.
        If path <> "" Then
            Using fs As New IO.FileStream(path, IO.FileMode.Create)
                bmp.Save(fs, ImageFormat.Png)
            End Using
        End If
    End Sub

    Public Sub PrintItemSalesSummary()
        PrintOnDefaultPrinter("Product Wise Sales", AddressOf DrawItemSalesSummary)
    End Sub

    ' Prints one page drawn by draw(graphics, left, top), without a progress dialog.
    Private Sub PrintOnDefaultPrinter(name As String, draw As Func(Of Graphics, Single, Single, Single))
        Using doc As New PrintDocument()
            doc.DocumentName = name
            doc.PrintController = New StandardPrintController()
            AddHandler doc.PrintPage, Sub(s, e)
                                          draw(e.Graphics, e.MarginBounds.Left, e.MarginBounds.Top)
                                          e.HasMorePages = False
                                      End Sub
            doc.Print()
        End Using
    End Sub

    ''' <summary>
    ''' Writes one line at y and moves y below it: left text, and right text aligned to the
    ''' receipt's right edge, or the left text centred.
    ''' </summary>
    Private Sub WriteLine(g As Graphics, x As Single, ByRef y As Single, left As String, Optional right As String = "", Optional fnt As Font = Nothing, Optional center As Boolean = False)
        fnt = If(fnt, fntNormal)
        If center Then
            g.DrawString(left, fnt, Brushes.Black, x + (ReceiptWidth - g.MeasureString(left, fnt).Width) / 2, y)
        Else
            g.DrawString(left, fnt, Brushes.Black, x, y)
            If right <> "" Then g.DrawString(right, fnt, Brushes.Black, x + ReceiptWidth - g.MeasureString(right, fnt).Width, y)
        End If
        y += fnt.GetHeight(g) + 2
    End Sub

    ' Returns the y below the last line, so the caller knows the receipt's height.
    Private Function DrawReceipt(g As Graphics, x As Single, y As Single) As Single
        WriteLine(g, x, y, GlobalCompanyName, fnt:=fntTitle, center:=True)
        WriteLine(g, x, y, If(IsReturnReceipt, "SALES RETURN (CREDIT NOTE)", "TAX INVOICE"), fnt:=fntBold, center:=True)
        WriteLine(g, x, y, "Invoice: " & PrintInvoiceNo, PrintDate)
        WriteLine(g, x, y, "Customer: " & PrintCustomer)
        If PrintCustPhone <> "" Then WriteLine(g, x, y, "Phone: " & PrintCustPhone)
        If PrintCustAddress <> "" Then WriteLine(g, x, y, "Address: " & PrintCustAddress)
        If PrintCustTRN <> "" Then WriteLine(g, x, y, "TRN: " & PrintCustTRN)
        WriteLine(g, x, y, Separator)

        If PrintItems IsNot Nothing Then
            Dim hasSNo As Boolean = PrintItems.Columns.Contains("colSNo")
            For i As Integer = 0 To PrintItems.Rows.Count - 1
                Dim r As DataRow = PrintItems.Rows(i)
                Dim sno As String = If(hasSNo AndAlso r("colSNo").ToString() <> "", r("colSNo").ToString(), (i + 1).ToString())
                WriteLine(g, x, y, sno & ". " & r("colName").ToString())
                If r("colArabicName").ToString() <> "" Then WriteLine(g, x, y, "    " & r("colArabicName").ToString())
                WriteLine(g, x, y, "    " & r("colQty").ToString() & " x " & r("colPrice").ToString(), r("colTotal").ToString())
            Next
        End If

        WriteLine(g, x, y, Separator)
        WriteLine(g, x, y, "Sub Total", PrintSubTotal)
        WriteLine(g, x, y, "VAT", PrintVAT)
        WriteLine(g, x, y, "Round Off", PrintRoundOff)
        WriteLine(g, x, y, "TOTAL", PrintTotal, fntBold)
        WriteLine(g, x, y, "Old Balance", PrintOldBalance)
        WriteLine(g, x, y, "Payment", PrintPaymentMode)
        If PrintRemark <> "" Then WriteLine(g, x, y, PrintRemark)
        Return y
    End Function

    Private Function DrawItemSalesSummary(g As Graphics, x As Single, y As Single) As Single
        WriteLine(g, x, y, GlobalCompanyName, fnt:=fntTitle, center:=True)
        WriteLine(g, x, y, "PRODUCT WISE SALES REPORT", fnt:=fntBold, center:=True)
        WriteLine(g, x, y, "Period: " & Rep_ItemSales_DateFrom & " to " & Rep_ItemSales_DateTo)
        WriteLine(g, x, y, Separator)
        If Rep_ItemSales_Table IsNot Nothing Then
            For Each r As DataRow In Rep_ItemSales_Table.Rows
                WriteLine(g, x, y, r("Product").ToString())
                WriteLine(g, x, y, "    " & GetSafeDec(r("Qty")).ToString("0.###") & " x " & GetSafeDec(r("Rate")).ToString("N2"), GetSafeDec(r("Total")).ToString("N2"))
            Next
        End If
        WriteLine(g, x, y, Separator)
        WriteLine(g, x, y, "TOTAL SALES", Rep_ItemSales_Total.ToString("N2"), fntBold)
        WriteLine(g, x, y, "CASH", Rep_ItemSales_Cash.ToString("N2"))
        WriteLine(g, x, y, "CARD", Rep_ItemSales_Card.ToString("N2"))
        WriteLine(g, x, y, "CREDIT", Rep_ItemSales_Credit.ToString("N2"))
        Return y
    End Function

End Module
