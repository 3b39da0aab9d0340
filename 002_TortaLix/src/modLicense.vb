Imports MySql.Data.MySqlClient
Imports System.Security.Cryptography

Partial Module modLicense
    Public CurrentLicenseTier As Integer = 3 ' Default to Pro (3)

    Function GetMachineID() As String
        Dim userCPU = GetHW("Win32_Processor", "ProcessorId")
        Dim userBios = GetHW("Win32_BIOS", "SerialNumber")
        Dim userMotherboard = GetHW("Win32_BaseBoard", "SerialNumber")

        ' Fallback ID when no hardware identifiers are available
        If userCPU = "" And userBios = "" And userMotherboard = "" Then
            Return "UNKNOWN-DEVICE-ID"
        Else
            Return GetHash("POS-APP" & userCPU & userBios & userMotherboard)
        End If
    End Function

    Public Function GetHash(txt As String) As String
        Using md5 As MD5 = MD5.Create()
            Dim bytes = md5.ComputeHash(System.Text.Encoding.UTF8.GetBytes(txt))
            Dim builder = New System.Text.StringBuilder()
            For i As Integer = 0 To 7
                builder.Append(bytes(i).ToString("X2"))
            Next
            Dim raw = builder.ToString()
            Return raw.Substring(0, 4) & "-" & raw.Substring(4, 4) & "-" & raw.Substring(8, 4) & "-" & raw.Substring(12, 4)
        End Using
    End Function

    ''' <summary>
    ''' Generates the activation hash for a given machine ID.
    ''' </summary>
    Public Function GenerateActivationKey(machineID As String) As String
        Dim salt As String = "YOUR_LICENSE_SALT"
        Return GetHash(machineID & salt)
    End Function

    Public Sub ActivateApp(key As String, machineID As String)
        If ConnectDB() = False Then Exit Sub
        Try
            ' Check if record exists
            Dim checkCmd As New MySqlCommand("SELECT COUNT(*) FROM device_activations WHERE machine_id = @m", dbConn)
            checkCmd.Parameters.AddWithValue("@m", machineID)
            Dim exists As Integer = Convert.ToInt32(checkCmd.ExecuteScalar())

            If exists = 0 Then
                ' INSERT: Record this installation
                Dim sql As String = "INSERT INTO device_activations (machine_id, license_key) VALUES (@m, @k)"
                Dim cmd As New MySqlCommand(sql, dbConn)
                cmd.Parameters.AddWithValue("@m", machineID)
                cmd.Parameters.AddWithValue("@k", key)
                cmd.ExecuteNonQuery()
            Else
                ' UPDATE: Just update the key for this machine
                Dim sql As String = "UPDATE device_activations SET license_key = @k WHERE machine_id = @m"
                Dim cmd As New MySqlCommand(sql, dbConn)
                cmd.Parameters.AddWithValue("@k", key)
                cmd.Parameters.AddWithValue("@m", machineID)
                cmd.ExecuteNonQuery()
            End If

            ' Legacy fallback: Also update company_info
            Dim infoCmd As New MySqlCommand("UPDATE company_info SET license_key = @k", dbConn)
            infoCmd.Parameters.AddWithValue("@k", key)
            infoCmd.ExecuteNonQuery()

        Catch ex As Exception
            MsgBox("Failed to save License Key to Database: " & ex.Message, vbCritical)
        Finally
            DisconnectDB()
        End Try
    End Sub

    Public Function ValidateKey(machineID As String, fullKey As String) As Boolean
        If String.IsNullOrEmpty(fullKey) OrElse Not fullKey.Contains("-") Then Return False

        Dim parts = fullKey.Split("-"c)
        If parts.Length <> 5 Then Return False

        Dim keyDatePart = parts(0)
        Dim activationProvided = parts(1) & "-" & parts(2) & "-" & parts(3) & "-" & parts(4)

        Dim tierStr As String = "3" ' Default to Pro
        Dim dateStr As String = keyDatePart

        ' Check if it's the new 9-char format (8 digits + 1 digit tier)
        If keyDatePart.Length = 9 Then
            dateStr = keyDatePart.Substring(0, 8)
            tierStr = keyDatePart.Substring(8, 1)
        End If

        Dim salt As String = "YOUR_LICENSE_SALT"
        Dim expectedHash = GetHash(machineID & dateStr & tierStr & salt)

        ' Fallback for old 8-char keys to avoid breaking current customers
        If activationProvided <> expectedHash AndAlso keyDatePart.Length = 8 Then
            expectedHash = GetHash(machineID & keyDatePart & salt)
            tierStr = "3" ' Tier is legacy Pro
        End If

        If activationProvided <> expectedHash Then Return False

        Dim expiryDate As Date
        If Date.TryParseExact(dateStr, "yyyyMMdd", Nothing, Globalization.DateTimeStyles.None, expiryDate) Then
            If Date.Now.Date > expiryDate.Date Then Return False

            ' Valid Activation Key (Paid/Full)
            Integer.TryParse(tierStr, CurrentLicenseTier)
            If CurrentLicenseTier < 1 Or CurrentLicenseTier > 3 Then CurrentLicenseTier = 3
            Return True
        End If

        Return False
    End Function

    Public Function IsAppActivated() As Boolean
        Try
            Dim dbKey = ""
            Dim machineID = GetMachineID()

            If ConnectDB() = True Then
                ' Check device_activations first (new way) then company_info (legacy)
                Dim cmd As New MySqlCommand("SELECT license_key FROM device_activations WHERE machine_id = @m LIMIT 1", dbConn)
                cmd.Parameters.AddWithValue("@m", machineID)
                Dim res = cmd.ExecuteScalar()

                If res Is Nothing Then
                    ' Legacy check
                    Dim legacyCmd As New MySqlCommand("SELECT license_key FROM company_info LIMIT 1", dbConn)
                    res = legacyCmd.ExecuteScalar()
                End If

                If res IsNot Nothing Then dbKey = res.ToString()
                DisconnectDB()
            End If

            ' ALWAYS validate against Machine ID + DB Key
            Return ValidateKey(machineID, dbKey)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the number of remaining days on the license key. 0 if invalid or expired.
    ''' </summary>
    Public Function GetDaysRemaining() As Integer
        Try
            Dim dbKey = ""
            Dim machineID = GetMachineID()

            If ConnectDB() = True Then
                Dim cmd As New MySqlCommand("SELECT license_key FROM device_activations WHERE machine_id = @m LIMIT 1", dbConn)
                cmd.Parameters.AddWithValue("@m", machineID)
                Dim res = cmd.ExecuteScalar()

                If res Is Nothing Then
                    Dim legacyCmd As New MySqlCommand("SELECT license_key FROM company_info LIMIT 1", dbConn)
                    res = legacyCmd.ExecuteScalar()
                End If

                If res IsNot Nothing Then dbKey = res.ToString()
                DisconnectDB()
            End If

            If String.IsNullOrEmpty(dbKey) OrElse Not dbKey.Contains("-") Then Return 0

            Dim keyDatePart = dbKey.Split("-"c)(0)
            Dim dateStr As String = keyDatePart
            If keyDatePart.Length = 9 Then dateStr = keyDatePart.Substring(0, 8)

            Dim expiryDate As Date
            If Date.TryParseExact(dateStr, "yyyyMMdd", Nothing, Globalization.DateTimeStyles.None, expiryDate) Then
                Dim diff = (expiryDate.Date - Date.Now.Date).Days
                If diff < 0 Then Return 0
                Return diff
            End If
        Catch
        End Try
        Return 0
    End Function


    ' --------------------------------------------------------------------------------
    ' TRIAL MODE LOGIC
    ' --------------------------------------------------------------------------------

    ''' <summary>
    ''' Gets or creates the hidden trial start date stored in the local application data folder.
    ''' </summary>
    Public Function GetTrialStartDate() As Date
        Dim trialFolder As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "TortaLix")
        Dim trialFile As String = IO.Path.Combine(trialFolder, "trial.dat")

        If Not IO.Directory.Exists(trialFolder) Then
            IO.Directory.CreateDirectory(trialFolder)
        End If

        If IO.File.Exists(trialFile) Then
            Try
                Dim bytes As Byte() = Convert.FromBase64String(IO.File.ReadAllText(trialFile))
                Dim trialDate As Date
                If Date.TryParseExact(System.Text.Encoding.UTF8.GetString(bytes), "yyyyMMdd", Nothing, Globalization.DateTimeStyles.None, trialDate) Then
                    Return trialDate
                End If
            Catch
            End Try
        End If

        ' First run: Set today as the trial start
        Dim todayStr As String = Date.Now.ToString("yyyyMMdd")
        Dim encoded As String = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(todayStr))
        Try
            IO.File.WriteAllText(trialFile, encoded)
        Catch
        End Try

        Return Date.Now.Date
    End Function

    ''' <summary>
    ''' Returns remaining days of trial (0 to 7).
    ''' If enrolled in trial AND within 7 days -> return remaining.
    ''' If trial has expired (7+ days) -> return 0.
    ''' </summary>
    Public Function GetTrialDaysRemaining() As Integer
        Dim startDate = GetTrialStartDate()
        Dim diffDays = (Date.Now.Date - startDate.Date).Days

        ' If diffDays is negative, it means client changed system date to past.
        ' Keep it simple: negative diff means 7 days remain.
        If diffDays < 0 Then Return 7

        Dim remaining = 7 - diffDays
        Return Math.Max(0, remaining)
    End Function

    ''' <summary>
    ''' Returns the number of today's sales invoices (returns excluded).
    ''' </summary>
    Public Function GetSalesCount() As Integer
        Dim count As Integer = 0
        Try
            If ConnectDB() = True Then
                Dim cmd As New MySqlCommand("SELECT COUNT(*) FROM sales_header WHERE DATE(invoice_date) = CURDATE() AND is_return = 0", dbConn)
                count = Convert.ToInt32(cmd.ExecuteScalar())
            End If
        Catch
        Finally
            DisconnectDB()
        End Try
        Return count
    End Function

    ''' <summary>
    ''' Checks if a user is allowed to create a new transaction.
    ''' Allowed if Activated, OR Trial not expired, OR today's sales &lt; 10
    ''' </summary>
    Public Function CheckTransactionLimitAllowed() As Boolean
        If IsAppActivated() Then Return True

        Dim trialDays = GetTrialDaysRemaining()
        If trialDays > 0 Then Return True

        ' Trial Expired -> Check Sales Count
        Dim sales = GetSalesCount()
        If sales < 10 Then Return True

        Return False
    End Function

End Module
