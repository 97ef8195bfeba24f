Namespace JalriRex.Application

    Public NotInheritable Class DRAVOLIOWindowChromeOptions

        ''' <summary>
        ''' These defaults match SoftRounded.
        ''' </summary>
        Public Sub New()
            ' Each factory below builds on this constructor and then reassigns all three
            ' properties, so changing these defaults affects only direct New calls, not the
            ' presets.
            ShadowMode = DRAVOLIOWindowShadowMode.PopupSafe
            ApplyDelayMs = 0
            UsePulseFix = False
        End Sub

        Public Property ShadowMode As DRAVOLIOWindowShadowMode

        ''' <summary>
        ''' A negative value is clamped to 0 when the controller applies it.
        ''' </summary>
        Public Property ApplyDelayMs As Integer

        Public Property UsePulseFix As Boolean

        ''' <summary>
        ''' Returns a fresh instance on every call, so a caller can change the returned options
        ''' without affecting other users of the same preset.
        ''' </summary>
        Public Shared Function SoftRounded() As DRAVOLIOWindowChromeOptions
            Return New DRAVOLIOWindowChromeOptions() With {
                .ShadowMode = DRAVOLIOWindowShadowMode.PopupSafe,
                .ApplyDelayMs = 0,
                .UsePulseFix = False
            }
        End Function

        ''' <summary>
        ''' Differs from SoftRounded only in ShadowMode; delay and pulse settings stay at 0 and
        ''' False.
        ''' </summary>
        Public Shared Function SystemDwm() As DRAVOLIOWindowChromeOptions
            Return New DRAVOLIOWindowChromeOptions() With {
                .ShadowMode = DRAVOLIOWindowShadowMode.SystemDwm,
                .ApplyDelayMs = 0,
                .UsePulseFix = False
            }
        End Function

        ''' <summary>
        ''' Returns exactly the SoftRounded settings.
        ''' </summary>
        Public Shared Function LayeredDialog() As DRAVOLIOWindowChromeOptions
            ' Delegating instead of copying the values keeps this preset in step with any edit to
            ' SoftRounded.
            Return SoftRounded()
        End Function

    End Class

End Namespace
