' Public, immutable handle around the internal dialog chrome options. It can only be obtained from
' the StartupDialog factory, and the chrome painter reads the wrapped Core settings.
Namespace JalriRex.Application
    Public NotInheritable Class DRAVOLIOApplicationLayeredDialogChromeOptions
        Friend ReadOnly Property Core As DRAVOLIOLayeredDialogChromeOptions

        ''' <summary>
        ''' The constructor is private, so StartupDialog is the only way to get an instance and Core
        ''' is never Nothing.
        ''' </summary>
        Private Sub New(core As DRAVOLIOLayeredDialogChromeOptions)
            If core Is Nothing Then Throw New ArgumentNullException(NameOf(core))
            Me.Core = core
        End Sub

        Public Shared Function StartupDialog() As DRAVOLIOApplicationLayeredDialogChromeOptions
            Return New DRAVOLIOApplicationLayeredDialogChromeOptions(DRAVOLIOLayeredDialogChromeOptions.StartupDialog())
        End Function
    End Class
End Namespace
