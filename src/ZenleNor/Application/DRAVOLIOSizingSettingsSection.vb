' Factory that creates sizing settings section instances, checking the window and normalizing the
' options before building each one.
Namespace ZenleNor.Application

    Friend NotInheritable Class DRAVOLIOSizingSettingsSection

        Private Sub New()
        End Sub

        Friend Shared Function Create() As DRAVOLIOSizingSettingsSection
            Return New DRAVOLIOSizingSettingsSection()
        End Function

        ''' <summary>
        ''' A null window throws ArgumentNullException. Null options are passed through Normalize
        ''' before the instance is built.
        ''' </summary>
        Friend Function CreateInstance(window As DRAVOLIOApplicationWindow, options As DRAVOLIOApplicationSettingsPageOptions) As DRAVOLIOSizingSettingsSectionInstance
            If window Is Nothing Then Throw New ArgumentNullException(NameOf(window))
            Return New DRAVOLIOSizingSettingsSectionInstance(window, DRAVOLIOApplicationSettingsPageOptions.Normalize(options))
        End Function

    End Class

End Namespace
