Imports System.Management

' The hardware reads behind GetMachineID; compiled by BelbeTor and, linked, by TortaLix.
Partial Module modLicense

    ' The first value of a WMI class's property, or "" when it cannot be read (no WMI off Windows).
    Public Function GetHW(wmiClass As String, propertyName As String) As String
        Try
            Using searcher As New ManagementObjectSearcher("SELECT " & propertyName & " FROM " & wmiClass)
                For Each obj As ManagementObject In searcher.Get()
                    If obj(propertyName) IsNot Nothing Then Return obj(propertyName).ToString().Trim()
                Next
            End Using
        Catch
        End Try
        Return ""
    End Function

End Module
