' Derives a hardware-based machine ID, checks date-stamped license keys against it, and stores
' keys in the MySQL tables device_activations and company_info. GetMachineID and
' GenerateActivationKey both reduce their input to a dashed hex string through GetHash.
' ActivateApp writes a key for a machine. IsAppActivated and GetDaysRemaining read it back,
' preferring the per-machine row and falling back to company_info, then ValidateKey checks the
' signature and expiry. Each database method opens the shared dbConn through ConnectDB and closes
' it with DisconnectDB.
Imports System.Text
Imports System.Security.Cryptography
Imports System.Management
Imports System.Globalization
Imports MySql.Data.MySqlClient

Module modLicense

    Public Function GetMachineID() As String
        Dim cpuID As String = GetHW("Win32_Processor", "ProcessorId")
        Dim mbsn As String = GetHW("Win32_BIOS", "SerialNumber")
        Dim mbrd As String = GetHW("Win32_BaseBoard", "SerialNumber")

        ' If hardware reading fails, return a default static ID instead of failing
        If cpuID = "" And mbsn = "" And mbrd = "" Then Return "UNKNOWN-DEVICE-ID"

        ' Any non-empty reading still contributes, so a machine missing one serial gets a hash of
        ' fewer parts; the fixed prefix is hashed together with the three values.
        Return GetHash("POS-APP" & cpuID & mbsn & mbrd)
    End Function

    Public Function GetHash(txt As String) As String
        Using md5 As MD5 = MD5.Create()
            Dim data As Byte() = md5.ComputeHash(Encoding.UTF8.GetBytes(txt))
            Dim sb As New StringBuilder()
            ' Only the first 8 of MD5's 16 bytes are kept, giving 16 uppercase hex characters.
            For i = 0 To 7 : sb.Append(data(i).ToString("X2")) : Next

            ' Format output: XXXX-XXXX-XXXX-XXXX
            Dim r = sb.ToString()
            ' For example, hex 0123456789ABCDEF becomes 0123-4567-89AB-CDEF; ValidateKey compares
            ' against this exact uppercase dashed form, so its check is case-sensitive.
            Return r.Substring(0, 4) & "-" & r.Substring(4, 4) & "-" & r.Substring(8, 4) & "-" & r.Substring(12, 4)
        End Using
    End Function

    ' --- ACTIVATION KEY GENERATOR ---
    Public Function GenerateActivationKey(machineID As String) As String
        ' 1. Define your Secret Salt
        ' CRITICAL: This MUST match the text inside ValidateKey.
        Dim salt As String = "YOUR_LICENSE_SALT_HERE"

        ' 2. Calculate the Hash
        Return GetHash(machineID & salt)
    End Function

    ' Saves to DB (Local & Global)
    Public Sub ActivateApp(key As String, machineID As String)
        ' When ConnectDB fails, nothing is saved and no message is shown.
        If ConnectDB() Then
            Try
                ' 1. Save to device_activations (Local specific)
                Dim cmd As New MySqlCommand("SELECT COUNT(*) FROM device_activations WHERE machine_id = @m", dbConn)
                cmd.Parameters.AddWithValue("@m", machineID)
                ' Count-then-write keeps one row per machine_id: a new machine gets an insert, and
                ' an existing one has its key replaced.
                If Convert.ToInt32(cmd.ExecuteScalar()) = 0 Then
                    Dim sql = "INSERT INTO device_activations (machine_id, license_key) VALUES (@m, @k)"
                    Dim c As New MySqlCommand(sql, dbConn)
                    c.Parameters.AddWithValue("@m", machineID) : c.Parameters.AddWithValue("@k", key)
                    c.ExecuteNonQuery()
                Else
                    Dim sql = "UPDATE device_activations SET license_key = @k WHERE machine_id = @m"
                    Dim c As New MySqlCommand(sql, dbConn)
                    c.Parameters.AddWithValue("@k", key) : c.Parameters.AddWithValue("@m", machineID)
                    c.ExecuteNonQuery()
                End If

                ' 2. Save to company_info
                Dim cmdGlobal As New MySqlCommand("UPDATE company_info SET license_key = @k", dbConn)
                cmdGlobal.Parameters.AddWithValue("@k", key)
                ' The update has no WHERE clause, so every company_info row receives the key; this
                ' is the fallback that IsAppActivated and GetDaysRemaining read when a machine has
                ' no row of its own.
                cmdGlobal.ExecuteNonQuery()

            Catch ex As Exception
                MsgBox("Failed to save License Key to Database: " & ex.Message, MsgBoxStyle.Critical)
            Finally
                ' Runs whether or not a write failed, so the connection is also closed after the
                ' error message.
                DisconnectDB()
            End Try
        End If
    End Sub

    Public Function ValidateKey(machineID As String, fullKey As String) As Boolean
        ' 1. Basic Checks
        If String.IsNullOrEmpty(fullKey) OrElse Not fullKey.Contains("-") Then Return False

        ' 2. Split Key
        Dim parts() As String = fullKey.Split("-"c)

        ' Must have 5 parts (Date + 4 blocks of Hash)
        If parts.Length <> 5 Then Return False

        ' Extract Parts
        Dim datePart As String = parts(0) ' e.g., "20261231"
        ' A valid key therefore reads yyyyMMdd followed by four hash blocks, five dash-separated
        ' parts in all.
        Dim hashPart As String = parts(1) & "-" & parts(2) & "-" & parts(3) & "-" & parts(4) ' Reconstruct Hash

        ' 3. Verify Signature (The Hash)
        ' The Salt must match the Generator!
        Dim salt As String = "YOUR_LICENSE_SALT_HERE"
        ' The date is part of the hashed text, so changing the expiry in a key without recomputing
        ' the hash makes the comparison below fail.
        Dim expectedHash As String = GetHash(machineID & datePart & salt)

        If hashPart <> expectedHash Then Return False

        ' 4. Verify Date
        Dim expiryDate As DateTime
        ' We strictly use yyyyMMdd format for the date part
        If DateTime.TryParseExact(datePart, "yyyyMMdd", Nothing, DateTimeStyles.None, expiryDate) Then
            ' If today is AFTER expiry, return False
            If DateTime.Now.Date > expiryDate.Date Then Return False
        Else
            Return False ' Date could not be parsed
        End If

        ' Reached only when the hash matches and today is on or before the expiry date, so the
        ' expiry day itself is still licensed.
        Return True
    End Function

    Public Function IsAppActivated() As Boolean
        Try
            Dim savedKey As String = ""
            Dim myID As String = GetMachineID()

            If ConnectDB() Then
                Dim cmd As New MySqlCommand("SELECT license_key FROM device_activations WHERE machine_id = @m LIMIT 1", dbConn)
                cmd.Parameters.AddWithValue("@m", myID)
                Dim res = cmd.ExecuteScalar()

                If res Is Nothing Then
                    Dim cmdGlobal As New MySqlCommand("SELECT license_key FROM company_info LIMIT 1", dbConn)
                    res = cmdGlobal.ExecuteScalar()
                End If

                ' If the connection fails or neither table has a key, savedKey stays empty and
                ' ValidateKey returns False.
                If res IsNot Nothing Then savedKey = res.ToString()
                DisconnectDB()
            End If

            Return ValidateKey(myID, savedKey)
        Catch ex As Exception
            ' Any error while reading hardware or the database counts as not activated.
            Return False
        End Try
    End Function

    Public Function GetDaysRemaining() As Integer
        Try
            Dim savedKey As String = ""
            Dim myID As String = GetMachineID()
            If ConnectDB() Then
                Dim cmd As New MySqlCommand("SELECT license_key FROM device_activations WHERE machine_id = @m LIMIT 1", dbConn)
                cmd.Parameters.AddWithValue("@m", myID)
                Dim res = cmd.ExecuteScalar()
                If res Is Nothing Then
                    Dim cmdGlobal As New MySqlCommand("SELECT license_key FROM company_info LIMIT 1", dbConn)
                    res = cmdGlobal.ExecuteScalar()
                End If
                If res IsNot Nothing Then savedKey = res.ToString()
                DisconnectDB()
            End If

            ' Only the date part is read here and the hash is not checked, so this figure can be
            ' positive for a key that ValidateKey rejects.
            If String.IsNullOrEmpty(savedKey) OrElse Not savedKey.Contains("-") Then Return 0
            Dim parts = savedKey.Split("-"c)
            Dim expiryDate As DateTime
            If DateTime.TryParseExact(parts(0), "yyyyMMdd", Nothing, DateTimeStyles.None, expiryDate) Then
                ' Counts whole calendar days: an expiry two days after today gives 2, while an
                ' expiry today or earlier gives 0.
                Dim days As Integer = (expiryDate.Date - DateTime.Now.Date).Days
                If days < 0 Then Return 0
                Return days
            End If
        Catch ex As Exception
            Return 0
        End Try
        ' Also returned when the date part does not parse as yyyyMMdd.
        Return 0
    End Function

End Module
