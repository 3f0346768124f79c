Namespace My

    Partial Friend NotInheritable Class MySettings

        ' Mono's settings provider writes an empty value for every setting that still holds its default (or was not
        ' read since the start), and reads it back as empty; setting each one to its own value before a save makes
        ' it write the real value.
        Private Sub WriteAllBeforeSave(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.SettingsSaving
            For Each setting As System.Configuration.SettingsProperty In Properties
                Me(setting.Name) = Me(setting.Name)
            Next
        End Sub

    End Class

End Namespace
