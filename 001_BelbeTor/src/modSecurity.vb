''' <summary>
''' An "ADMIN" role in any letter case passes without a prompt. The role permission flag is checked
''' next, and the PIN dialog is shown only when both fail.
''' </summary>
Module modSecurity

    ''' <summary>
    ''' Checks if current user has permission.
    ''' If not, prompts for Master PIN.
    ''' </summary>
    ''' <param name="actionName">Name of action (e.g. "Allow Discount")</param>
    ''' <param name="userHasPerm">Role-based Permission boolean</param>
    ''' <returns>True if authorized</returns>
    Public Function HasPermissionOrPIN(actionName As String, userHasPerm As Boolean) As Boolean

        ' 1. ADMIN ROLE BYPASS (Ultimate Override)
        If CurrentUserRole.ToUpper() = "ADMIN" Then Return True

        ' 2. Standard Check
        If userHasPerm Then Return True

        ' 3. Prompt for PIN
        Using f As New frmAdminPIN()
            f.ActionTitle = actionName
            ' Only DialogResult.OK authorizes. Cancelling or closing the form falls through to
            ' False.
            If f.ShowDialog() = DialogResult.OK Then
                ' PIN Correct
                ' Log the override usage
                LogActivity("PIN_OVERRIDE", $"Master PIN used to authorize: {actionName} (User: {CurrentUserName})")
                ' Admin and role-permission passes return earlier, so only PIN overrides are
                ' logged, with the action and current user name.
                Return True
            End If
        End Using

        ' 4. Failed
        Return False

    End Function

End Module
