' Holds seven immutable text colors and exposes them through IMASTextColorTheme. The constructor
' checks every color with ValidateRequiredTextColor before storing any, so an instance either
' holds seven accepted colors or is never created; the properties just return the stored values.
Imports System
Imports System.ComponentModel
Imports SkiaSharp

Namespace ZenleNor.Theming
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class TextColorTheme
        Implements IMASTextColorTheme

        Private ReadOnly _primaryText As SKColor
        Private ReadOnly _secondaryText As SKColor
        Private ReadOnly _mutedText As SKColor
        Private ReadOnly _disabledText As SKColor
        Private ReadOnly _inverseText As SKColor
        Private ReadOnly _onBrandPrimaryText As SKColor
        Private ReadOnly _onBrandPrimaryStrongText As SKColor

        Friend Sub New(
            primaryText As SKColor,
            secondaryText As SKColor,
            mutedText As SKColor,
            disabledText As SKColor,
            inverseText As SKColor,
            onBrandPrimaryText As SKColor,
            onBrandPrimaryStrongText As SKColor)

            ' Checks run in parameter order, so when several colors are bad the exception names
            ' the first one; a bad mutedText is reported even if disabledText is also bad.
            ValidateRequiredTextColor(primaryText, NameOf(primaryText))
            ValidateRequiredTextColor(secondaryText, NameOf(secondaryText))
            ValidateRequiredTextColor(mutedText, NameOf(mutedText))
            ValidateRequiredTextColor(disabledText, NameOf(disabledText))
            ValidateRequiredTextColor(inverseText, NameOf(inverseText))
            ValidateRequiredTextColor(onBrandPrimaryText, NameOf(onBrandPrimaryText))
            ValidateRequiredTextColor(onBrandPrimaryStrongText, NameOf(onBrandPrimaryStrongText))

            ' Fields are set only after all seven checks pass, and being ReadOnly they stay fixed
            ' for the instance's lifetime.
            _primaryText = primaryText
            _secondaryText = secondaryText
            _mutedText = mutedText
            _disabledText = disabledText
            _inverseText = inverseText
            _onBrandPrimaryText = onBrandPrimaryText
            _onBrandPrimaryStrongText = onBrandPrimaryStrongText
        End Sub

        Public ReadOnly Property PrimaryText As SKColor Implements IMASTextColorTheme.PrimaryText
            Get
                Return _primaryText
            End Get
        End Property

        Public ReadOnly Property SecondaryText As SKColor Implements IMASTextColorTheme.SecondaryText
            Get
                Return _secondaryText
            End Get
        End Property

        Public ReadOnly Property MutedText As SKColor Implements IMASTextColorTheme.MutedText
            Get
                Return _mutedText
            End Get
        End Property

        Public ReadOnly Property DisabledText As SKColor Implements IMASTextColorTheme.DisabledText
            Get
                Return _disabledText
            End Get
        End Property

        Public ReadOnly Property InverseText As SKColor Implements IMASTextColorTheme.InverseText
            Get
                Return _inverseText
            End Get
        End Property

        Public ReadOnly Property OnBrandPrimaryText As SKColor Implements IMASTextColorTheme.OnBrandPrimaryText
            Get
                Return _onBrandPrimaryText
            End Get
        End Property

        Public ReadOnly Property OnBrandPrimaryStrongText As SKColor Implements IMASTextColorTheme.OnBrandPrimaryStrongText
            Get
                Return _onBrandPrimaryStrongText
            End Get
        End Property

        ''' <summary>
        ''' Throws ArgumentException carrying the caller's parameter name; it returns normally only
        ''' when alpha is 170 or higher and the color is not all zeros.
        ''' </summary>
        Private Shared Sub ValidateRequiredTextColor(color As SKColor, paramName As String)
            ' All four channels zero is the default SKColor value, which an unset argument would
            ' have, so it gets its own message. Transparent white (alpha 0, RGB 255) skips this
            ' test and is caught by the alpha check below.
            If color.Alpha = 0 AndAlso
               color.Red = 0 AndAlso
               color.Green = 0 AndAlso
               color.Blue = 0 Then

                Throw New ArgumentException(
                    "Text color cannot be empty or fully transparent black.",
                    paramName)
            End If

            ' Alpha is a byte, so only 170 through 255 pass: alpha 169 throws, alpha 170 is
            ' accepted, and an opaque color parsed from six hex digits (alpha 255) passes.
            If color.Alpha < 170 Then
                Throw New ArgumentException(
                    "Text color alpha is too low.",
                    paramName)
            End If
        End Sub

    End Class
End Namespace
