Namespace My

    Partial Friend NotInheritable Class MySettings

        ' Mono's settings provider writes back only the settings read since the start and blanks the others, in
        ' user.config and in memory; reading every setting before a save keeps their values.
        Private Sub ReadAllBeforeSave(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.SettingsSaving
            For Each setting As System.Configuration.SettingsProperty In Properties
                Dim unused As Object = Me(setting.Name)
            Next
        End Sub

    End Class

End Namespace
