Namespace My

    Partial Friend NotInheritable Class MySettings

        ''' <summary>
        ''' Mono writes a setting that was only read from its default as an empty value, which the
        ''' next start then reads back, so each setting is given its own value before it is saved.
        ''' </summary>
        Protected Overrides Sub OnSettingsSaving(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
            For Each Setting As System.Configuration.SettingsProperty In Properties
                Me(Setting.Name) = Me(Setting.Name)
            Next
            MyBase.OnSettingsSaving(sender, e)
        End Sub
    End Class
End Namespace
