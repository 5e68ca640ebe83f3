Namespace My

    ' Mono's settings provider saves a setting that still holds its default as an empty value, so
    ' after any My.Settings.Save() GraphBaseUrl would come back empty. Giving such values their
    ' default explicitly before the save writes the default instead.
    Partial Friend NotInheritable Class MySettings

        Private Sub MySettings_SettingsSaving(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.SettingsSaving
            For Each value As System.Configuration.SettingsPropertyValue In Me.PropertyValues
                If value.UsingDefaultValue Then value.PropertyValue = value.PropertyValue
            Next
        End Sub
    End Class
End Namespace
