' Resolves tooltip text by asking an optional provider delegate first, falling back to a stored
' static string and trimming whatever is returned.
Option Strict On
Option Explicit On

Namespace JalriRex.Controls

    Friend NotInheritable Class DRAVOLIOTooltipTextStore

        Private _provider As DRAVOLIOTooltip.TooltipTextProvider = Nothing
        Private _staticText As String = String.Empty

        Public Sub SetStaticText(text As String)
            _staticText = Normalize(text)
        End Sub

        Public Sub AttachProvider(provider As DRAVOLIOTooltip.TooltipTextProvider)
            _provider = provider
        End Sub

        Public Sub ClearProvider()
            _provider = Nothing
        End Sub

        Public Sub Clear()
            _provider = Nothing
            _staticText = String.Empty
        End Sub

        ''' <summary>
        ''' A provider that throws or returns blank text falls back to the static text. For example,
        ''' a provider returning "  " with static text " Save " yields "Save".
        ''' </summary>
        Public Function ResolveText() As String
            Dim result As String = String.Empty

            If _provider IsNot Nothing Then
                Try
                    result = _provider.Invoke()
                Catch ex As Exception
                    result = String.Empty
                End Try
            End If

            If String.IsNullOrWhiteSpace(result) Then
                result = _staticText
            End If

            Return Normalize(result)
        End Function

        ''' <summary>
        ''' Null becomes an empty string, so callers never receive Nothing.
        ''' </summary>
        Private Shared Function Normalize(text As String) As String
            Return If(text, String.Empty).Trim()
        End Function

    End Class

End Namespace
