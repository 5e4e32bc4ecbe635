Namespace My

    Partial Friend NotInheritable Class MySettings

        ''' <summary>
        ''' Under Mono, Save writes a setting that still holds its default value as blank, and the
        ''' blank then replaces the default on every later start (the server address, the snippet
        ''' object name, the script fields). Each setting is given its current value again before a
        ''' save, so every one is written with its value.
        ''' </summary>
        Private Sub MySettings_SettingsSaving(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.SettingsSaving
            For Each p As System.Configuration.SettingsProperty In Me.Properties
                Me(p.Name) = Me(p.Name)
            Next
        End Sub

    End Class

End Namespace
