Namespace My

    'This class handles the settings' events: SettingChanging, PropertyChanged, SettingsLoaded and
    'SettingsSaving.
    Partial Friend NotInheritable Class MySettings

        ''' <summary>
        ''' Mono's settings provider writes every user setting on Save, and one still at its default
        ''' goes out as empty text, to be read back as "" on the next start (the settings file name,
        ''' for one). Each setting at its default takes its value again here, so it is written as
        ''' that value.
        ''' </summary>
        Private Sub MySettings_SettingsSaving(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.SettingsSaving
            For Each value As System.Configuration.SettingsPropertyValue In PropertyValues
                ' PropertyValue is read first: it is what fetches the default.
                Dim currentValue As Object = value.PropertyValue
                If value.UsingDefaultValue Then value.PropertyValue = currentValue
            Next
        End Sub
    End Class
End Namespace
