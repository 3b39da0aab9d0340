Namespace My

    ' Mono's Save() writes each setting still at its default as an empty string. Assigning every
    ' value to itself just before the save stores it as read; on Windows this changes nothing.
    ' Compiled by BelbeTor and, linked, by TortaLix.
    Partial Friend NotInheritable Class MySettings

        Private Sub MySettings_SettingsSaving(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.SettingsSaving
            For Each p As System.Configuration.SettingsProperty In Me.Properties
                Me(p.Name) = Me(p.Name)
            Next
        End Sub

    End Class

End Namespace
