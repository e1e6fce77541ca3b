Imports MySql.Data.MySqlClient

''' <summary>
''' Shared state and helpers used by every screen: the one database connection, the signed-in
''' user and permissions, messages, and small conversions.
''' </summary>
Public Module modGlobal

    ' The single connection shared by all screens. ConnectDB creates it from My.Settings on
    ' first use.
    Public dbConn As MySqlConnection

    ' Set by the sign-in in Sub Main.
    Public CurrentUserID As Integer = 0
    Public CanDeleteTransactions As Boolean = False
    Public CanEditPurchases As Boolean = False

    Public GlobalCompanyName As String = My.Settings.CompanyName

    Private ProductCache As DataTable

    ''' <summary>
    ''' Opens dbConn when it is not already open. Calling it again while open just returns True,
    ''' so nested callers share the same connection.
    ''' </summary>
    Public Function ConnectDB() As Boolean
        Try
            If dbConn Is Nothing Then dbConn = New MySqlConnection(My.Settings.ConnectionString)
            If dbConn.State <> ConnectionState.Open Then dbConn.Open()
            Return True
        Catch ex As Exception
            MsgBox("Database connection failed: " & ex.Message, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ' The helpers below close the connection only when they opened it themselves.
    Private Function IsConnected() As Boolean
        Return dbConn IsNot Nothing AndAlso dbConn.State = ConnectionState.Open
    End Function

    Public Sub DisconnectDB()
        If dbConn IsNot Nothing AndAlso dbConn.State <> ConnectionState.Closed Then dbConn.Close()
    End Sub

    Public Sub Alert(message As String, Optional title As String = "")
        MsgBox(message, MsgBoxStyle.Information, title)
    End Sub

    Public Function Confirm(message As String, Optional title As String = "") As Boolean
        Return MsgBox(message, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, title) = MsgBoxResult.Yes
    End Function

    ''' <summary>
    ''' Nothing, DBNull and text that is not a number give 0. Formatted text such as "1,234.50"
    ''' reads as its number.
    ''' </summary>
    Public Function GetSafeDec(value As Object) As Decimal
        Dim d As Decimal = 0
        If value Is Nothing OrElse IsDBNull(value) Then Return 0
        If Decimal.TryParse(value.ToString(), Globalization.NumberStyles.Number, Globalization.CultureInfo.CurrentCulture, d) Then Return d
        Return 0
    End Function

    ' Inner spaces are kept, because the daily report also searches customer names with it.
    Public Function GetCleanInvoiceNo(text As String) As String
        If text Is Nothing Then Return ""
        Return text.Trim().ToUpper()
    End Function

    ''' <summary>
    ''' Looks up a user by PIN and, when found, signs that user in: CurrentUserID and both
    ''' permissions are set from the users row.
    ''' </summary>
    Public Function SignIn(pin As String) As Boolean
        Dim wasOpen As Boolean = IsConnected()
        Try
            If ConnectDB() Then
                Dim cmd As New MySqlCommand("SELECT user_id, can_delete_transactions, can_edit_purchases FROM users WHERE pin=@pin LIMIT 1", dbConn)
                cmd.Parameters.AddWithValue("@pin", pin)
                Using r As MySqlDataReader = cmd.ExecuteReader()
                    If r.Read() Then
                        CurrentUserID = Convert.ToInt32(r("user_id"))
                        CanDeleteTransactions = Convert.ToInt32(r("can_delete_transactions")) = 1
                        CanEditPurchases = Convert.ToInt32(r("can_edit_purchases")) = 1
                        Return True
                    End If
                End Using
            End If
        Catch ex As Exception
            Alert("Sign in error: " & ex.Message, "")
        Finally
            If Not wasOpen Then DisconnectDB()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' True at once when the user has the permission. Otherwise an ADMIN user's PIN is asked for;
    ''' a wrong PIN is refused with an alert and Cancel gives False.
    ''' </summary>
    Public Function HasPermissionOrPIN(action As String, allowed As Boolean) As Boolean
        If allowed Then Return True
        Dim pin As String = InputBox("Enter an admin PIN to allow: " & action, "Permission Required")
        If pin = "" Then Return False

        Dim wasOpen As Boolean = IsConnected()
        Dim ok As Boolean = False
        Try
            If ConnectDB() Then
                Dim cmd As New MySqlCommand("SELECT COUNT(*) FROM users WHERE pin=@pin AND role='ADMIN'", dbConn)
                cmd.Parameters.AddWithValue("@pin", pin)
                ok = Convert.ToInt32(cmd.ExecuteScalar()) > 0
            End If
        Catch ex As Exception
            Alert("Error checking PIN: " & ex.Message, "")
            Return False
        Finally
            If Not wasOpen Then DisconnectDB()
        End Try
        If Not ok Then Alert("Wrong admin PIN. " & action & " is not allowed.", "Access Denied")
        Return ok
    End Function

    ''' <summary>
    ''' Writes one activity_log row. A connection the caller already had open stays open.
    ''' </summary>
    Public Sub LogActivity(action As String, details As String)
        Dim wasOpen As Boolean = IsConnected()
        Try
            If ConnectDB() Then
                Dim cmd As New MySqlCommand("INSERT INTO activity_log (user_id, action, details, log_time) VALUES (@uid, @act, @det, NOW())", dbConn)
                cmd.Parameters.AddWithValue("@uid", CurrentUserID)
                cmd.Parameters.AddWithValue("@act", action)
                cmd.Parameters.AddWithValue("@det", details)
                cmd.ExecuteNonQuery()
            End If
        Catch
        Finally
            If Not wasOpen Then DisconnectDB()
        End Try
    End Sub

    ''' <summary>
    ''' The products that the product list shows, read once and kept until InvalidateCache, which
    ''' callers use after they change stock.
    ''' </summary>
    Public Function GetProductCache() As DataTable
        If ProductCache IsNot Nothing Then Return ProductCache
        Dim wasOpen As Boolean = IsConnected()
        Try
            If ConnectDB() Then
                Dim da As New MySqlDataAdapter("SELECT prod_id, item_code AS 'Item Code', barcode AS 'Barcode', item_name AS 'Product Name', stock_qty AS 'Stock' FROM products ORDER BY item_name", dbConn)
                Dim dt As New DataTable
                da.Fill(dt)
                ProductCache = dt
            End If
        Catch ex As Exception
            Alert("Error loading products: " & ex.Message, "")
        Finally
            If Not wasOpen Then DisconnectDB()
        End Try
        Return ProductCache
    End Function

    Public Sub InvalidateCache()
        ProductCache = Nothing
    End Sub

    ''' <summary>
    ''' Dragging the control with the left button moves the form it sits on, so a borderless form
    ''' can be moved by its own title panel.
    ''' </summary>
    Public Sub MakeDraggable(ctrl As Control)
        Dim dragging As Boolean = False
        Dim start As Point
        AddHandler ctrl.MouseDown, Sub(s, e)
                                       If e.Button = MouseButtons.Left Then
                                           dragging = True
                                           start = e.Location
                                       End If
                                   End Sub
        AddHandler ctrl.MouseMove, Sub(s, e)
                                       Dim frm As Form = ctrl.FindForm()
                                       If dragging AndAlso frm IsNot Nothing Then
                                           frm.Location = New Point(frm.Left + e.X - start.X, frm.Top + e.Y - start.Y)
                                       End If
                                   End Sub
        AddHandler ctrl.MouseUp, Sub() dragging = False
    End Sub

End Module
