' Shared guard functions that coerce panel-shell inputs into values the rendering code can rely
' on. Enum values are checked against their defined members, dip and bounds values are checked for
' NaN, infinity and sign, and keys are trimmed. None of these functions throws; each bad input
' maps to a fixed fallback.
Imports SkiaSharp

Namespace ZenleNor.Rendering

    Friend NotInheritable Class DRAVOLIOPanelShellValueNormalizer

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Sentinel that padding uses to mean "take the density default"; ResolveContentPadding
        ''' treats any negative side that way.
        ''' </summary>
        Friend Const ThemeDefaultPaddingDip As Single = -1.0F

        Friend Shared Function NormalizeDensity(value As DRAVOLIOPanelShellDensity) As DRAVOLIOPanelShellDensity
            Select Case value
                Case DRAVOLIOPanelShellDensity.Compact,
                     DRAVOLIOPanelShellDensity.Normal,
                     DRAVOLIOPanelShellDensity.Comfortable
                    Return value

                Case Else
                    Return DRAVOLIOPanelShellDensity.Normal
            End Select
        End Function

        ''' <summary>
        ''' Unknown values fall back to Normal rather than None, so a corrupted size still shows a
        ''' header.
        ''' </summary>
        Friend Shared Function NormalizeHeaderSize(value As DRAVOLIOPanelShellHeaderSize) As DRAVOLIOPanelShellHeaderSize
            Select Case value
                Case DRAVOLIOPanelShellHeaderSize.None,
                     DRAVOLIOPanelShellHeaderSize.Thin,
                     DRAVOLIOPanelShellHeaderSize.Compact,
                     DRAVOLIOPanelShellHeaderSize.Normal,
                     DRAVOLIOPanelShellHeaderSize.Comfortable,
                     DRAVOLIOPanelShellHeaderSize.Hero
                    Return value

                Case Else
                    Return DRAVOLIOPanelShellHeaderSize.Normal
            End Select
        End Function

        ''' <summary>
        ''' Unknown strength values fall back to ThemeDefault.
        ''' </summary>
        Friend Shared Function NormalizeStrength(value As DRAVOLIOPanelShellStrength) As DRAVOLIOPanelShellStrength
            Select Case value
                Case DRAVOLIOPanelShellStrength.ThemeDefault,
                     DRAVOLIOPanelShellStrength.Subtle,
                     DRAVOLIOPanelShellStrength.Low,
                     DRAVOLIOPanelShellStrength.Normal,
                     DRAVOLIOPanelShellStrength.High,
                     DRAVOLIOPanelShellStrength.Accent,
                     DRAVOLIOPanelShellStrength.Override
                    Return value

                Case Else
                    Return DRAVOLIOPanelShellStrength.ThemeDefault
            End Select
        End Function

        ''' <summary>
        ''' Zero is a valid explicit padding; only NaN, infinity and negative values map to the
        ''' sentinel.
        ''' </summary>
        Friend Shared Function NormalizePaddingDip(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return ThemeDefaultPaddingDip
            If value < 0.0F Then Return ThemeDefaultPaddingDip
            Return value
        End Function

        ''' <summary>
        ''' Unlike NormalizePaddingDip, this substitutes a fallback supplied by the caller, clamped
        ''' so that a negative fallback yields 0. Example: (-3, 5) returns 5, and (-1, -2) returns
        ''' 0.
        ''' </summary>
        Friend Shared Function NormalizeNonNegativeDip(value As Single, fallbackDip As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return Math.Max(0.0F, fallbackDip)
            If value < 0.0F Then Return Math.Max(0.0F, fallbackDip)
            Return value
        End Function

        ''' <summary>
        ''' Rejects rectangles with any non-finite edge or with zero or negative width or height.
        ''' For example, Left 10 and Right 10 returns SKRect.Empty.
        ''' </summary>
        Friend Shared Function NormalizeBoundsPx(boundsPx As SKRect) As SKRect
            If Not IsFinite(boundsPx.Left) OrElse
               Not IsFinite(boundsPx.Top) OrElse
               Not IsFinite(boundsPx.Right) OrElse
               Not IsFinite(boundsPx.Bottom) Then
                Return SKRect.Empty
            End If

            If boundsPx.Right <= boundsPx.Left OrElse
               boundsPx.Bottom <= boundsPx.Top Then
                Return SKRect.Empty
            End If

            Return boundsPx
        End Function

        ''' <summary>
        ''' A Nothing or whitespace-only value uses the fallback, which is returned untrimmed, with
        ''' a Nothing fallback mapped to an empty string.
        ''' </summary>
        Friend Shared Function NormalizeKey(value As String,
                                            fallback As String) As String

            Dim resolved As String = If(value, String.Empty).Trim()

            If resolved.Length = 0 Then
                Return If(fallback, String.Empty)
            End If

            Return resolved
        End Function

        Private Shared Function IsFinite(value As Single) As Boolean
            Return Not Single.IsNaN(value) AndAlso
                   Not Single.IsInfinity(value)
        End Function

    End Class

End Namespace
