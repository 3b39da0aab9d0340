Imports System.Diagnostics
Imports System.IO
Imports System.Text.RegularExpressions

Module modServiceManager

    ''' <summary>
    ''' Writes a batch script that sets the service to start automatically, starts it and recreates
    ''' an inbound TCP firewall rule for the port. It then runs the script elevated and waits. True
    ''' means only that the script ran to its end, not that each command succeeded.
    ''' </summary>
    Public Function RepairMySQLService(port As String, Optional serviceName As String = "GarreNorDB") As Boolean
        Try
            ' Only accept a numeric port and a plain service name in the generated script
            Dim portNum As Integer
            ' Checked before anything is written. The port must parse to 1–65535, and the name may
            ' hold only letters, digits, underscore, dot, hyphen and space, so no quote or batch
            ' metacharacter reaches the quoted arguments.
            If Not Integer.TryParse(port, portNum) OrElse portNum < 1 OrElse portNum > 65535 OrElse String.IsNullOrEmpty(serviceName) OrElse Not Regex.IsMatch(serviceName, "^[A-Za-z0-9_.\- ]+$") Then
                MsgBox("Could not run repair: invalid port or service name.", MsgBoxStyle.Critical)
                Return False
            End If

            ' Generate a temp .bat file
            Dim tempPath = Path.Combine(Path.GetTempPath(), "repair_mysql.bat")
            ' Uses a fixed file name in the temp folder, overwritten on every run.
            Using sw As New StreamWriter(tempPath)
                sw.WriteLine("@echo off")
                sw.WriteLine("echo [1/3] Setting Service " & serviceName & " to Automatic...")
                sw.WriteLine("sc config """ & serviceName & """ start= auto")
                sw.WriteLine("echo [2/3] Starting Service " & serviceName & "...")
                sw.WriteLine("net start """ & serviceName & """")
                sw.WriteLine("echo [3/3] Opening Firewall Port " & port & "...")
                ' Deleting the rule by name first keeps repeated repairs from stacking duplicate
                ' rules. When no rule exists, netsh prints an error and the script continues.
                sw.WriteLine("netsh advfirewall firewall delete rule name=""GarreNor MySQL Port " & port & """")
                sw.WriteLine("netsh advfirewall firewall add rule name=""GarreNor MySQL Port " & port & """ dir=in action=allow protocol=TCP localport=" & port)
                sw.WriteLine("echo Repair Complete!")
                ' The pause keeps the console open until a key is pressed, so WaitForExit below
                ' blocks until then.
                sw.WriteLine("pause")
            End Using

            ' Run as Administrator
            Dim startInfo As New ProcessStartInfo()
            startInfo.FileName = tempPath
            ' The runas verb needs UseShellExecute and raises the UAC prompt. Declining it makes
            ' Process.Start throw, which lands in the Catch and returns False.
            startInfo.Verb = "runas" ' Triggers UAC
            startInfo.UseShellExecute = True

            Dim p = Process.Start(startInfo)
            p.WaitForExit()

            ' Cleanup
            Try
                ' A failed delete is ignored and does not change the result.
                File.Delete(tempPath)
            Catch
            End Try

            Return True
        Catch ex As Exception
            MsgBox("Could not run repair: " & ex.Message & vbCrLf & vbCrLf & "Please try running the application as Administrator.", MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs sc query with output captured and no window, and answers True when the text contains
    ''' RUNNING. An unknown service or a failed launch gives False.
    ''' </summary>
    Public Function IsServiceRunning(serviceName As String) As Boolean
        Try
            ' Use SC query
            Dim p As New Process()
            p.StartInfo.FileName = "sc"
            p.StartInfo.Arguments = "query """ & serviceName & """"
            p.StartInfo.RedirectStandardOutput = True
            p.StartInfo.UseShellExecute = False
            p.StartInfo.CreateNoWindow = True
            p.Start()
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output.Contains("RUNNING")
        Catch
            Return False
        End Try
    End Function

End Module
