' Keeps tooltip text from two sources, a provider callback and a static string, and resolves them
' into one normalized string. ResolveText calls the provider on every request and falls back to
' the static text when the provider returns blank text or throws.
Imports ZenleNor.Diagnostics

Namespace ZenleNor.Controls
    ''' <summary>
    ''' Encapsulates tooltip text behavior.
    ''' Allows to provide tooltip text statically (SetStaticText())
    ''' or dynamically depending on any event (AttachProvider()).
    ''' Both mechanisms can be used together
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTooltipTextStore
        Private _provider As DRAVOLIOTooltip.TooltipTextProvider = Nothing
        Private _staticText As String = String.Empty

        Friend Sub SetStaticText(text As String)
            _staticText = Normalize(text)
        End Sub

        Friend Sub AttachProvider(provider As DRAVOLIOTooltip.TooltipTextProvider)
            _provider = provider
        End Sub

        Friend Sub ClearProvider()
            _provider = Nothing
        End Sub

        Friend Sub Clear()
            _provider = Nothing
            _staticText = String.Empty
        End Sub

        Friend Function ResolveText() As String
            Dim resolved As String = String.Empty
            If _provider IsNot Nothing Then
                Try
                    ' A throwing provider is logged through the silencer and treated as returning
                    ' nothing, so the static text is used instead.
                    resolved = _provider.Invoke()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowRecoverable(ex,
                                                            "DRAVOLIOTooltipTextStore.ResolveText.Provider")
                    resolved = String.Empty
                End Try
            End If

            If String.IsNullOrWhiteSpace(resolved) Then
                resolved = _staticText
            End If

            ' Static text is normalized once when set and again here, so both sources go through
            ' DRAVOLIOTooltipVisualPolicy.NormalizeText.
            Return Normalize(resolved)
        End Function

        Private Shared Function Normalize(text As String) As String
            Return DRAVOLIOTooltipVisualPolicy.NormalizeText(text)
        End Function
    End Class
End Namespace
