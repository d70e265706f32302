Namespace My

    Partial Friend NotInheritable Class MySettings

        ' Mono saves a setting that was never assigned, one still at its default, as an empty value,
        ' which the next start reads back in place of the default: save the default's text instead.
        Private Sub MySettings_SettingsSaving(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.SettingsSaving
            For Each value As Global.System.Configuration.SettingsPropertyValue In PropertyValues
                Dim loaded As Object = value.PropertyValue ' loads the saved value, or else the default
                If value.UsingDefaultValue Then value.SerializedValue = value.Property.DefaultValue
            Next value
        End Sub

    End Class
End Namespace
