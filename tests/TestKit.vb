Imports System.Diagnostics
Imports System.Reflection
Imports MySql.Data.MySqlClient

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Test helpers: a fresh test database per test, reflection into the forms' private parts, and
''' an answerer for the modal dialogs (message boxes, input boxes, the program's own dialogs).
''' </summary>
Public Module TestKit

    Public ReadOnly TestConn As String = "Server=127.0.0.1;Port=3306;Database=belbetor_test;Uid=belbetor;Pwd=belbetor;SslMode=None;AllowUserVariables=True"

    ''' <summary>Recreates every table from db/schema.sql and points the program at it.</summary>
    Public Sub ResetDb()
        Global.BelbeTor.My.MySettings.Default("ConnectionString") = TestConn
        If dbConn IsNot Nothing Then DisconnectDB()
        dbConn = New MySqlConnection(TestConn)
        Dim schema = IO.File.ReadAllText(IO.Path.Combine(RepoRoot(), "db", "schema.sql"))
        Using c As New MySqlConnection(TestConn.Replace("Database=belbetor_test;", ""))
            c.Open()
            Dim cmd As New MySqlCommand("DROP DATABASE IF EXISTS belbetor_test; CREATE DATABASE belbetor_test CHARACTER SET utf8mb4; USE belbetor_test; " & schema, c)
            cmd.ExecuteNonQuery()
        End Using
        CurrentUserID = 0 : CanDeleteTransactions = False : CanEditPurchases = False
        InvalidateCache()
    End Sub

    Public Function RepoRoot() As String
        Dim d As New IO.DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While Not IO.File.Exists(IO.Path.Combine(d.FullName, "db", "schema.sql"))
            d = d.Parent
        End While
        Return d.FullName
    End Function

    ''' <summary>Runs SQL on its own connection; returns the last inserted id.</summary>
    Public Function Exec(sql As String) As Long
        Using c As New MySqlConnection(TestConn)
            c.Open()
            Dim cmd As New MySqlCommand(sql, c)
            cmd.ExecuteNonQuery()
            Return cmd.LastInsertedId
        End Using
    End Function

    Public Function Scalar(sql As String) As Object
        Using c As New MySqlConnection(TestConn)
            c.Open()
            Return New MySqlCommand(sql, c).ExecuteScalar()
        End Using
    End Function

    Public Function Dec(sql As String) As Decimal
        Return Convert.ToDecimal(Scalar(sql))
    End Function

    Public Function AddProduct(name As String, code As String, barcode As String, stock As Decimal) As Integer
        Return CInt(Exec($"INSERT INTO products (item_code, item_name, barcode, stock_qty) VALUES ('{code}', '{name}', '{barcode}', {stock})"))
    End Function

    ''' <summary>A sale with lines of (prod_id, qty, rate, unit); the header total is their sum.</summary>
    Public Function AddSale(invNo As String, custId As Integer, payType As String, ParamArray lines()() As Object) As Integer
        Dim total = lines.Sum(Function(l) CDec(l(1)) * CDec(l(2)))
        Dim id = CInt(Exec($"INSERT INTO sales_header (invoice_no, invoice_date, cust_id, user_id, payment_type, total_amount_excl_vat, total_vat_amount, grand_total, is_return) VALUES ('{invNo}', NOW(), {custId}, 1, '{payType}', {total / 1.05D:0.00}, {total - total / 1.05D:0.00}, {total}, 0)"))
        For Each l In lines
            Exec($"INSERT INTO sales_details (invoice_id, prod_id, unit_name, arabic_name, qty, rate, vat_amt, total_amt, cost_price) VALUES ({id}, {l(0)}, '{l(3)}', '', {l(1)}, {l(2)}, 0, {CDec(l(1)) * CDec(l(2))}, 1)")
        Next
        Return id
    End Function

    ''' <summary>A purchase with lines of (prod_id, qty, line total incl. VAT).</summary>
    Public Function AddPurchase(invNo As String, suppId As Integer, payType As String, remarks As String, ParamArray lines()() As Object) As Integer
        Dim total = lines.Sum(Function(l) CDec(l(2)))
        Dim id = CInt(Exec($"INSERT INTO purchase_header (supp_inv_no, txn_date, supp_id, user_id, payment_type, total_amount_excl_vat, total_vat_amount, grand_total, is_return, status, remarks) VALUES ('{invNo}', NOW(), {suppId}, 1, '{payType}', {total / 1.05D:0.00}, {total - total / 1.05D:0.00}, {total}, 0, 'Active', '{remarks}')"))
        For Each l In lines
            Exec($"INSERT INTO purchase_details (purchase_id, prod_id, qty, cost_price, vat_amt, total_amt) VALUES ({id}, {l(0)}, {l(1)}, {CDec(l(2)) / 1.05D / CDec(l(1)):0.0000}, {CDec(l(2)) - CDec(l(2)) / 1.05D:0.00}, {l(2)})")
        Next
        Return id
    End Function

    ''' <summary>
    ''' Runs the action and returns the text of the PDF that the cups-pdf printer wrote for it.
    ''' </summary>
    Public Function Printed(act As Action) As String
        Dim dir = IO.Path.Combine(Environment.GetEnvironmentVariable("HOME"), "PDF")
        IO.Directory.CreateDirectory(dir)
        For Each old In IO.Directory.GetFiles(dir, "*.pdf")
            IO.File.Delete(old)
        Next
        act()
        Dim sw = Stopwatch.StartNew()
        While sw.Elapsed.TotalSeconds < 60
            Dim pdf = IO.Directory.GetFiles(dir, "*.pdf").FirstOrDefault()
            If pdf IsNot Nothing Then
                Dim p = Process.Start(New ProcessStartInfo("pdftotext", $"-layout ""{pdf}"" -") With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
                Dim text = p.StandardOutput.ReadToEnd()
                p.WaitForExit()
                If p.ExitCode = 0 AndAlso text.Trim() <> "" Then Return text
            End If
            Threading.Thread.Sleep(300)
        End While
        Throw New TimeoutException("Nothing was printed.")
    End Function

    ''' <summary>
    ''' The image on the clipboard. Mono's Clipboard.GetImage gives Nothing here, so it is read
    ''' through xclip as the serialised Bitmap that Mono offers to X.
    ''' </summary>
    Public Function ClipboardImage() As Bitmap
        Dim img = Clipboard.GetImage()
        If img IsNot Nothing Then Return CType(img, Bitmap)
        Dim p = Process.Start(New ProcessStartInfo("xclip", "-selection clipboard -t BITMAP -o") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim data As New IO.MemoryStream()
        Dim copy = p.StandardOutput.BaseStream.CopyToAsync(data)
        ' This process owns the clipboard, so its message loop must run while xclip reads it.
        Dim sw = Stopwatch.StartNew()
        While Not copy.IsCompleted AndAlso sw.Elapsed.TotalSeconds < 10
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        data.Position = 0
        Return CType(New Runtime.Serialization.Formatters.Binary.BinaryFormatter().Deserialize(data), Bitmap)
    End Function

    ''' <summary>
    ''' Runs the action with the cups-pdf printer removed, as when the shop's printer is gone, then
    ''' puts it back as the default. Mono reads the printers again when they are listed.
    ''' </summary>
    Public Sub WithoutPrinter(act As Action)
        Dim lpadmin = Sub(args As String)
                          Process.Start("lpadmin", args).WaitForExit()
                          Dim count = Printing.PrinterSettings.InstalledPrinters.Count
                      End Sub
        lpadmin("-x PDF")
        Try
            act()
        Finally
            lpadmin("-p PDF -v cups-pdf:/ -m lsb/usr/cups-pdf/CUPS-PDF_noopt.ppd -E")
            lpadmin("-d PDF")
        End Try
    End Sub

    Public Function Line(ParamArray v() As Object) As Object()
        Return v
    End Function

    Public Function GetField(Of T)(obj As Object, name As String) As T
        Return CType(obj.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).GetValue(obj), T)
    End Function

    Public Function CallPrivate(obj As Object, name As String, ParamArray args() As Object) As Object
        Dim m = obj.GetType().GetMethods(BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).First(Function(x) x.Name = name AndAlso x.GetParameters().Length = args.Length)
        Return m.Invoke(obj, args)
    End Function

    ''' <summary>All controls of a type under a parent, depth first.</summary>
    Public Function FindAll(Of T As Control)(parent As Control) As List(Of T)
        Dim found As New List(Of T)
        For Each c As Control In parent.Controls
            If TypeOf c Is T Then found.Add(CType(c, T))
            found.AddRange(FindAll(Of T)(c))
        Next
        Return found
    End Function

    Public Function FindButton(parent As Control, textPart As String) As Button
        Return FindAll(Of Button)(parent).First(Function(b) b.Text.Contains(textPart))
    End Function

    ''' <summary>Types an invoice number on a return screen and presses FIND; returns the messages.</summary>
    Public Function FindInvoice(f As Form, invNo As String) As List(Of String)
        GetField(Of TextBox)(f, "txtInvoiceNo").Text = invNo
        Using d As New Dialogs()
            GetField(Of Button)(f, "btnFind").PerformClick()
            Return d.Seen
        End Using
    End Function

    ''' <summary>Presses Enter in a text box as a scanner would.</summary>
    Public Sub PressEnter(form As Form, handlerName As String, box As TextBox)
        CallPrivate(form, handlerName, box, New KeyEventArgs(Keys.Enter))
    End Sub

    ''' <summary>
    ''' Presses a key on the form's focused control, through the same pre-processing and window
    ''' procedure that the message loop gives a real key.
    ''' </summary>
    Public Sub PressKey(f As Form, key As Keys)
        Dim target As Control = If(f.ActiveControl, f)
        Dim m = Message.Create(target.Handle, &H100, New IntPtr(key), IntPtr.Zero)
        If Not target.PreProcessMessage(m) Then target.WindowTarget.OnMessage(m)
    End Sub

    ''' <summary>
    ''' The text a modal dialog shows: a message box's message, else its labels and title.
    ''' </summary>
    Public Function DialogText(f As Form) As String
        Dim fld = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
        If fld IsNot Nothing Then Return CStr(fld.GetValue(f))
        Return f.Text & " " & String.Join(" ", FindAll(Of Label)(f).Select(Function(l) l.Text))
    End Function

    ''' <summary>Answers a dialog with a result, typing text into its text box first.</summary>
    Public Function Reply(result As DialogResult, Optional text As String = Nothing) As Action(Of Form)
        Return Sub(f)
                   If text IsNot Nothing Then FindAll(Of TextBox)(f).First().Text = text
                   Dim btn = FindAll(Of Button)(f).FirstOrDefault(Function(b) b.DialogResult = result)
                   If btn IsNot Nothing Then btn.PerformClick() Else f.DialogResult = result
               End Sub
    End Function
End Module

''' <summary>
''' Answers the modal dialogs that open while it lives, in order, with the given actions; a
''' dialog beyond them gets OK. Seen keeps the text of each dialog it answered.
''' </summary>
Public Class Dialogs
    Implements IDisposable

    Public ReadOnly Seen As New List(Of String)
    Private ReadOnly answers As Queue(Of Action(Of Form))
    Private ReadOnly handled As New HashSet(Of Form)
    Private WithEvents tmr As New Timer With {.Interval = 100}

    Public Sub New(ParamArray acts() As Action(Of Form))
        answers = New Queue(Of Action(Of Form))(acts)
        tmr.Start()
    End Sub

    Private Sub tmr_Tick(sender As Object, e As EventArgs) Handles tmr.Tick
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If f.Modal AndAlso f.Visible AndAlso Not handled.Contains(f) Then
                handled.Add(f)
                Seen.Add(DialogText(f))
                Dim act = If(answers.Count > 0, answers.Dequeue(), Reply(DialogResult.OK))
                ' Run from the message loop, not inside this tick, so that a dialog the answer
                ' opens is answered too.
                f.BeginInvoke(act, f)
                Return
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        tmr.Stop()
        tmr.Dispose()
    End Sub
End Class
