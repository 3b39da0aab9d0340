Imports System.Configuration
Imports MySql.Data.MySqlClient
Imports System.IO
Imports System.Net.Mail

Module modSettings
    ''' <summary>
    ''' Session-wide state read throughout the application. This module only holds these values and
    ''' does not set them for the logged-in user.
    ''' </summary>
    Public CurrentUserID As Integer
    Public CurrentUserName As String
    ''' <summary>
    ''' Permission flags start False, so an unset flag denies. They are the values passed as
    ''' userHasPerm to HasPermissionOrPIN.
    ''' </summary>
    Public CanOpenSales As Boolean = False
    Public CanOpenPurchases As Boolean = False
    Public CanOpenPayments As Boolean = False
    Public CanOpenInventory As Boolean = False
    Public CanOpenAccounts As Boolean = False
    Public CanOpenVanSale As Boolean = False
    ''' <summary>
    ''' Compared case-insensitively with ADMIN in HasPermissionOrPIN, where it bypasses every
    ''' permission check.
    ''' </summary>
    Public CurrentUserRole As String = "Staff"
    Public CanViewReports As Boolean = False
    Public CanEditItems As Boolean = False
    Public CanDeleteTransactions As Boolean = False
    Public CanAccessSettings As Boolean = False
    Public CanGiveDiscount As Boolean = False
    Public CanEditPrice As Boolean = False
    Public CanEditSales As Boolean = False
    Public CanEditPurchases As Boolean = False
    ''' <summary>
    ''' Built-in default, replaced by admin_override_pin when the company row loads. A NULL column
    ''' restores the default.
    ''' </summary>
    Public AdminOverridePIN As String = "1234"

    ' User Preference: Default Printer (from User Config)
    Public UserPrinter As String = ""
    Public UserPaperType As String = "Thermal" ' or "A4"

    ' Company Identity (Receipt Header)
    Public CompanyName As String = ""
    ''' <summary>
    ''' Kept apart from the Global fields. LoadGlobalCompanySettings never assigns CompanyName or
    ''' CompanyTRN.
    ''' </summary>
    Public CompanyTRN As String = ""

    ' Global Company Info (Loaded from DB for branding)
    Public GlobalCompanyName As String = ""
    Public GlobalCompanyNameArabic As String = ""
    Public GlobalTRN As String = ""
    Public GlobalAddress As String = ""
    Public GlobalAddressArabic As String = ""
    Public GlobalFooter As String = ""
    ''' <summary>
    ''' Decoded from the logo_data blob. Nothing when the column is NULL or the bytes cannot be
    ''' decoded as an image.
    ''' </summary>
    Public GlobalLogo As Image = Nothing

    ' Email Settings (ADMIN SET GLOBALLY)
    Public SmtpHost As String = ""
    ''' <summary>
    ''' Kept when smtp_port is NULL.
    ''' </summary>
    Public SmtpPort As Integer = 587
    Public SmtpUser As String = ""
    Public SmtpPass As String = ""
    ''' <summary>
    ''' Kept when smtp_ssl is NULL.
    ''' </summary>
    Public SmtpSSL As Boolean = True
    Public OwnerEmails As String = ""

    ' Costing Method: FIFO or LIFO
    Public UseFifoPricing As Boolean = False

    ''' <summary>
    ''' Copies the first company_info row returned into the globals. With no row, every global keeps
    ''' its current value. Any exception is swallowed: fields read before a failing column stay
    ''' updated, later ones keep their old values, and the printer step is skipped.
    ''' </summary>
    Public Sub LoadGlobalCompanySettings()
        Dim sql As String = "SELECT * FROM company_info LIMIT 1"
        ' The command is bound to dbConn before ConnectDB runs but executed only after it
        ' succeeds.
        Dim cmd As New MySqlCommand(sql, dbConn)
        Try
            If ConnectDB() Then
                ' ToString on a NULL column gives an empty string, so text fields become ""
                ' instead of throwing.
                Dim r As MySqlDataReader = cmd.ExecuteReader()
                If r.Read() Then
                    GlobalCompanyName = r("company_name").ToString
                    GlobalCompanyNameArabic = r("company_name_arabic").ToString
                    GlobalTRN = r("trn_number").ToString
                    GlobalAddress = r("address").ToString
                    GlobalAddressArabic = r("address_arabic").ToString
                    GlobalFooter = r("terms_conditions").ToString

                    ' Load Logo Data
                    If Not IsDBNull(r("logo_data")) Then
                        Try
                            ' The cast expects the column to hold a byte array. A wrong type or
                            ' undecodable bytes end in the inner Catch, leaving no logo while
                            ' loading continues.
                            Dim byteData As Byte() = CType(r("logo_data"), Byte())
                            Using ms As New MemoryStream(byteData)
                                Using img As Image = Image.FromStream(ms)
                                    GlobalLogo = New Bitmap(img)
                                End Using
                            End Using
                        Catch ex As Exception
                            GlobalLogo = Nothing
                        End Try
                    Else
                        GlobalLogo = Nothing
                    End If

                    ' Load Email Settings (GLOBAL)
                    SmtpHost = r("smtp_host").ToString
                    ' Convert.ToInt32 accepts whatever numeric type the column returns.
                    If Not IsDBNull(r("smtp_port")) Then SmtpPort = Convert.ToInt32(r("smtp_port"))
                    SmtpUser = r("smtp_user").ToString
                    SmtpPass = r("smtp_pass").ToString
                    If Not IsDBNull(r("smtp_ssl")) Then SmtpSSL = Convert.ToBoolean(r("smtp_ssl"))
                    OwnerEmails = r("owner_emails").ToString

                    ' Load FIFO Pricing Setting
                    If Not IsDBNull(r("use_fifo_pricing")) Then
                        ' Left unchanged when the column is NULL, keeping the earlier value or the
                        ' False default.
                        UseFifoPricing = Convert.ToBoolean(r("use_fifo_pricing"))
                    End If

                    AdminOverridePIN = If(IsDBNull(r("admin_override_pin")), "1234", r("admin_override_pin").ToString)
                End If
                ' The reader is closed before disconnecting, and only when ConnectDB succeeded.
                r.Close()
                DisconnectDB()
            End If

            ' Load User Preference: Printer (from settings)
            If String.IsNullOrEmpty(UserPrinter) AndAlso Not String.IsNullOrEmpty(My.Settings.DefaultPrinter) Then
                ' Filled from My.Settings only when no printer has been chosen yet. This runs even
                ' when the database step was skipped.
                UserPrinter = My.Settings.DefaultPrinter
            End If

        Catch ex As Exception
        End Try
    End Sub
End Module
