Imports System.IO
Imports System.Diagnostics

Module modServiceManager
    ''' <summary>
    ''' Writes a batch script that sets the service to start automatically, starts it and opens its
    ''' TCP port in the firewall. It then runs the script elevated, waits for it to finish and
    ''' deletes it.
    ''' </summary>
    Public Function RepairMySQLService(port As String, Optional serviceName As String = "GarreNorDB") As Boolean
        Try
            ' Only accept a numeric port and a service name without command characters
            Dim portNum As Integer
            ' The service name is placed inside double quotes on cmd lines. Quotes, command
            ' separators, redirection, escape and percent characters and line breaks are therefore
            ' refused.
            Dim badChars As Char() = New Char() {""""c, "&"c, "|"c, "<"c, ">"c, "^"c, "%"c, ControlChars.Cr, ControlChars.Lf}
            ' The port must be a whole number from 1 to 65535. "3306x" or "0" is rejected before
            ' anything is written.
            If Not Integer.TryParse(port, portNum) OrElse portNum < 1 OrElse portNum > 65535 OrElse
               (serviceName IsNot Nothing AndAlso serviceName.IndexOfAny(badChars) >= 0) Then
                MsgBox("Invalid service name or port.", MsgBoxStyle.Critical)
                Return False
            End If

            Dim bat As String = Path.Combine(Path.GetTempPath(), "repair_mysql.bat")

            Using sw As New StreamWriter(bat)
                sw.WriteLine("@echo off")
                sw.WriteLine("echo [1/3] Setting Service " & serviceName & " to Automatic...")
                sw.WriteLine("sc config """ & serviceName & """ start= auto")
                sw.WriteLine("echo [2/3] Starting Service " & serviceName & "...")
                sw.WriteLine("net start """ & serviceName & """")
                ' Open Firewall Port
                sw.WriteLine("echo [3/3] Opening Firewall Port " & port & "...")
                ' Deleting the rule by name first means repeated repairs leave one rule rather
                ' than duplicates. The script carries on even if no such rule existed.
                sw.WriteLine("netsh advfirewall firewall delete rule name=""GarreNor MySQL Port " & port & """")
                sw.WriteLine("netsh advfirewall firewall add rule name=""GarreNor MySQL Port " & port & """ dir=in action=allow protocol=TCP localport=" & port)
                ' Final Success Message
                sw.WriteLine("echo Repair Complete!")
                ' The console waits for a key press, so WaitForExit below blocks until the user
                ' dismisses it.
                sw.WriteLine("pause")
            End Using

            Dim p As New Process()
            p.StartInfo.FileName = bat
            ' The runas verb needs UseShellExecute set to True. Declining the elevation prompt
            ' makes Start throw, which lands in the Catch.
            p.StartInfo.Verb = "runas" ' Admin privileges
            p.StartInfo.UseShellExecute = True
            p.Start()
            p.WaitForExit()

            Try : File.Delete(bat) : Catch : End Try
            ' True means the script ran to its end. The exit codes of sc, net and netsh are not
            ' checked.
            Return True
        Catch ex As Exception
            MsgBox("Could not run repair: " & ex.Message & vbCrLf & vbCrLf &
                   "Please try running the application as Administrator.", MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    Public Function IsServiceRunning(serviceName As String) As Boolean
        Try
            Dim p As New Process()
            p.StartInfo.FileName = "sc"
            ' Quoting lets a service name with spaces arrive as one argument.
            p.StartInfo.Arguments = "query """ & serviceName & """"
            p.StartInfo.RedirectStandardOutput = True
            p.StartInfo.UseShellExecute = False
            p.StartInfo.CreateNoWindow = True
            p.Start()
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            ' A missing service, an sc failure or any non-running state gives False.
            Return output.Contains("RUNNING")
        Catch
            Return False
        End Try
    End Function
End Module
