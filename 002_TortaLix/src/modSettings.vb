Imports System.Windows.Forms

Module modSettings
    ' --- USER PERMISSIONS & SESSION DATA ---
    Public CurrentUserID As Integer
    Public CurrentUserName As String
    Public CanOpenSales As Boolean = False
    Public CanOpenPurchases As Boolean = False
    Public CanOpenPayments As Boolean = False
    Public CanOpenInventory As Boolean = False
    Public CanOpenAccounts As Boolean = False
    ''' <summary>
    ''' HasPermissionOrPIN compares this case-insensitively with ADMIN. Any other value, including
    ''' the default, goes through the permission flag and the PIN check.
    ''' </summary>
    Public CurrentUserRole As String = "Staff"

    ' --- BROAD PERMISSIONS ---
    Public CanViewReports As Boolean = False
    Public CanEditItems As Boolean = False
    Public CanDeleteTransactions As Boolean = False
    Public CanAccessSettings As Boolean = False
    Public CanGiveDiscount As Boolean = False
    Public CanEditPrice As Boolean = False
    Public CanEditSales As Boolean = False
    Public CanEditPurchases As Boolean = False

    ''' <summary>
    ''' LoadGlobalCompanySettings replaces this from admin_override_pin. A NULL column sets this
    ''' same default again.
    ''' </summary>
    Public AdminOverridePIN As String = "1234"

    ''' <summary>
    ''' If this is still empty after LoadGlobalCompanySettings reads the database, it is filled from
    ''' the machine's DefaultPrinter setting. A value assigned before that call is kept.
    ''' </summary>
    Public UserPrinter As String = ""
    Public UserPaperType As String = "Thermal"

    ' --- SHARED / GLOBAL COMPANY SETTINGS ---
    Public CompanyName As String = "" ' Kept for backward compatibility in old reports
    Public CompanyTRN As String = ""  ' Kept for backward compatibility in old reports
    Public GlobalCompanyName As String = ""
    Public GlobalCompanyNameArabic As String = ""
    Public GlobalTRN As String = ""
    Public GlobalAddress As String = ""
    Public GlobalAddressArabic As String = ""
    Public GlobalFooter As String = ""
    Public GlobalLogo As Image = Nothing
    ''' <summary>
    ''' This default is also applied when vat_rate is NULL, so a missing rate resets to it rather
    ''' than keeping an older one.
    ''' </summary>
    Public GlobalVATRate As Decimal = 5.00D

    ' --- SHIFT ACCOUNTING SWITCHES ---
    Public GlobalEnableShift As Boolean = False
    Public GlobalEnablePurchaseImages As Boolean = False
    Public GlobalPurchaseImageFolder As String = ""
    ''' <summary>
    ''' After LoadActiveShift, 0 means no open shift was found for CurrentUserID.
    ''' </summary>
    Public ActiveShiftID As Integer = 0 ' Tracks the currently open shift for the logged-in user

    ' --- GLOBAL EMAIL SETTINGS ---
    Public SmtpHost As String = ""
    ''' <summary>
    ''' Kept unchanged when smtp_port is NULL. SmtpSSL and UseFifoPricing likewise keep their
    ''' current values on NULL.
    ''' </summary>
    Public SmtpPort As Integer = 587
    Public SmtpUser As String = ""
    Public SmtpPass As String = ""
    Public SmtpSSL As Boolean = True
    Public OwnerEmails As String = ""
    Public UseFifoPricing As Boolean = False

    ''' <summary>
    ''' Reads only the first company_info row into the globals. Any exception, such as a missing
    ''' column, is swallowed: fields assigned before the failure stay updated and the rest keep
    ''' their old values.
    ''' </summary>
    Public Sub LoadGlobalCompanySettings()
        Dim sql As String = "SELECT * FROM company_info LIMIT 1"
        Dim cmd As New MySql.Data.MySqlClient.MySqlCommand(sql, dbConn)

        Try
            If ConnectDB() Then
                Dim dr As MySql.Data.MySqlClient.MySqlDataReader = cmd.ExecuteReader
                ' With no row, every global keeps its current value, but the printer fallback
                ' below still runs.
                If dr.Read Then
                    GlobalCompanyName = dr("company_name").ToString
                    GlobalCompanyNameArabic = dr("company_name_arabic").ToString
                    GlobalTRN = dr("trn_number").ToString
                    GlobalAddress = dr("address").ToString
                    GlobalAddressArabic = dr("address_arabic").ToString
                    GlobalFooter = dr("terms_conditions").ToString
                    GlobalVATRate = If(IsDBNull(dr("vat_rate")), 5.00D, Convert.ToDecimal(dr("vat_rate")))
                    ' Convert.ToBoolean turns a nonzero number into True, so 1 enables shift
                    ' management while 0 or NULL disables it.
                    GlobalEnableShift = If(Not IsDBNull(dr("enable_shift_management")), Convert.ToBoolean(dr("enable_shift_management")), False)
                    GlobalEnablePurchaseImages = If(Not IsDBNull(dr("enable_purchase_images")), Convert.ToBoolean(dr("enable_purchase_images")), False)
                    GlobalPurchaseImageFolder = dr("purchase_image_folder").ToString

                    ' Load Logo safely
                    If Not IsDBNull(dr("logo_data")) Then
                        ' A corrupt or unsupported image only clears the logo. The email, pricing
                        ' and PIN settings after it still load.
                        Try
                            Dim imgBytes As Byte() = dr("logo_data")
                            Using ms As New IO.MemoryStream(imgBytes)
                                Using tmpImg As Image = Image.FromStream(ms)
                                    GlobalLogo = New Bitmap(tmpImg)
                                End Using
                            End Using
                        Catch ex As Exception
                            GlobalLogo = Nothing
                        End Try
                    Else
                        GlobalLogo = Nothing
                    End If

                    ' --- GLOBAL EMAIL SETTINGS ---
                    SmtpHost = dr("smtp_host").ToString
                    If Not IsDBNull(dr("smtp_port")) Then SmtpPort = Convert.ToInt32(dr("smtp_port"))
                    SmtpUser = dr("smtp_user").ToString
                    SmtpPass = dr("smtp_pass").ToString
                    If Not IsDBNull(dr("smtp_ssl")) Then SmtpSSL = Convert.ToBoolean(dr("smtp_ssl"))
                    OwnerEmails = dr("owner_emails").ToString
                    If Not IsDBNull(dr("use_fifo_pricing")) Then UseFifoPricing = Convert.ToBoolean(dr("use_fifo_pricing"))
                    ' Safely load admin PIN
                    AdminOverridePIN = If(IsDBNull(dr("admin_override_pin")), "1234", dr("admin_override_pin").ToString)
                End If
                ' The reader must be closed before the connection is released or used for another
                ' command.
                dr.Close()

                DisconnectDB()
            End If

            ' --- FALLBACK: If no user-specific printer is set, try the machine default ---
            If String.IsNullOrEmpty(UserPrinter) AndAlso Not String.IsNullOrEmpty(My.Settings.DefaultPrinter) Then
                UserPrinter = My.Settings.DefaultPrinter
            End If

        Catch ex As Exception
            ' Fail silently or log
        End Try
    End Sub

    ' --- CHECK FOR ANY ACTIVE OPEN SHIFT ---
    Public Sub LoadActiveShift()
        ' Clearing first means a failed query, or no open shift, leaves 0 instead of the previous
        ' user's shift.
        ActiveShiftID = 0
        Try
            If ConnectDB() Then
                ' Select the LATEST open shift belonging to the CURRENT logged-in user.
                Dim sql As String = "SELECT shift_id FROM pos_shifts WHERE user_id = @uid AND status = 'OPEN' ORDER BY shift_id DESC LIMIT 1"
                Using cmd As New MySql.Data.MySqlClient.MySqlCommand(sql, dbConn)
                    ' Only shifts of the logged-in user are considered, so another user's open
                    ' shift is ignored.
                    cmd.Parameters.AddWithValue("@uid", CurrentUserID)
                    ' ExecuteScalar returns Nothing when no row matches. If this user has open
                    ' shifts 12 and 15, ORDER BY DESC LIMIT 1 returns 15.
                    Dim res = cmd.ExecuteScalar()
                    ' If a shift is found, set the ID
                    If res IsNot Nothing AndAlso Not IsDBNull(res) Then
                        ActiveShiftID = Convert.ToInt32(res)
                    End If
                End Using
            End If
        Catch
        Finally
            ' Runs even when ConnectDB fails or the query throws; the empty Catch drops that
            ' error.
            DisconnectDB()
        End Try
    End Sub

End Module
