Imports System.Windows.Forms

Module modSecurity
    ' ==========================================
    ' CENTRAL SECURITY CHECK
    ' ==========================================
    ' If the user has Admin role, it always returns True.
    ' Otherwise, it checks the userHasPerm flag. 
    ' If FALSE, it prompts for Admin PIN replacement.
    Public Function HasPermissionOrPIN(actionName As String, userHasPerm As Boolean) As Boolean

        ' 1. You are the Admin
        If CurrentUserRole.ToUpper() = "ADMIN" Then Return True

        ' 2. Your employee already has permission
        If userHasPerm Then Return True

        ' 3. You need to override 
        Using f As New frmAdminPIN()
            ' The action name goes to the PIN dialog, and the same name is written into the log
            ' entry below.
            f.ActionTitle = actionName
            ' Only an OK result authorises. Cancelling or closing the dialog falls through to
            ' False.
            If f.ShowDialog() = DialogResult.OK Then
                LogActivity("PIN_OVERRIDE", $"Master PIN used to authorize: {actionName} (User: {CurrentUserName})")
                Return True
            End If
        End Using
        ' Reached only when the role is not admin, the flag is False and the dialog did not return
        ' OK.
        Return False
    End Function

End Module
