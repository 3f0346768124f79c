Imports Microsoft.VisualBasic.ApplicationServices

Namespace My
    Partial Friend Class MyApplication

        Private Sub MyApplication_Startup(ByVal sender As Object, ByVal e As ApplicationServices.StartupEventArgs) Handles Me.Startup

            'when the application is started up, this sub will upgrade the previously saved application settings (if necessary)
            'this is important, since the settings contain users preferences, states of windows and forms, etc.
            UpgradeSettingsFromPreviousVersion()

        End Sub

        'this sub is used to upgrade the settings from a previous version of PinPoint. Settings can contain users preferences for 
        'options, the state (size and location) of windows and forms, etc.
        Private Shared Sub UpgradeSettingsFromPreviousVersion()

            Try

                If My.Settings.settingsUpgradeRequired = True Then
                    'convert settings file from previous version, if necessary
                    My.Settings.Upgrade()
                    ' Cleared only after Upgrade, which overwrites this flag with the earlier
                    ' version's value; saving right away stops later starts from upgrading again
                    ' over newer changes.
                    My.Settings.settingsUpgradeRequired = False
                    My.Settings.Save()
                End If

            Catch ex As Exception

                ' Startup goes on with current settings; if Upgrade threw, the flag stays set, so
                ' the next start retries.
                functions.Log("!!Error in UpgradeSettingsFromPreviousVersion: could not carry settings over from the previous version: " & ex.Message)

            End Try

        End Sub

    End Class

End Namespace
