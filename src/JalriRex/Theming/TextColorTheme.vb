' Holds seven text colors behind ITextColorTheme and checks every one in the constructor before
' any field is assigned. A created instance therefore never holds a rejected color. The fields are
' ReadOnly and the properties only return them, so the colors cannot change after construction.
Option Strict On
Option Explicit On
Option Infer Off

Imports SkiaSharp

Namespace JalriRex.Theming
    Public NotInheritable Class TextColorTheme
        Implements ITextColorTheme

        Private ReadOnly _primaryText As SKColor
        Private ReadOnly _secondaryText As SKColor
        Private ReadOnly _mutedText As SKColor
        Private ReadOnly _disabledText As SKColor
        Private ReadOnly _inverseText As SKColor
        Private ReadOnly _onBrandPrimaryText As SKColor
        Private ReadOnly _onBrandPrimaryStrongText As SKColor

        Public Sub New(
            primaryText As SKColor,
            secondaryText As SKColor,
            mutedText As SKColor,
            disabledText As SKColor,
            inverseText As SKColor,
            onBrandPrimaryText As SKColor,
            onBrandPrimaryStrongText As SKColor
        )
            ' Checks run in parameter order, and the first failure ends construction. Example: if
            ' mutedText and disabledText are both too transparent, the exception names mutedText
            ' only.
            ValidateRequiredTextColor(primaryText, NameOf(primaryText))
            ValidateRequiredTextColor(secondaryText, NameOf(secondaryText))
            ValidateRequiredTextColor(mutedText, NameOf(mutedText))
            ValidateRequiredTextColor(disabledText, NameOf(disabledText))
            ValidateRequiredTextColor(inverseText, NameOf(inverseText))
            ValidateRequiredTextColor(onBrandPrimaryText, NameOf(onBrandPrimaryText))
            ValidateRequiredTextColor(onBrandPrimaryStrongText, NameOf(onBrandPrimaryStrongText))

            ' These assignments run only after all seven checks have passed, so a failing color
            ' leaves no partly filled object.
            _primaryText = primaryText
            _secondaryText = secondaryText
            _mutedText = mutedText
            _disabledText = disabledText
            _inverseText = inverseText
            _onBrandPrimaryText = onBrandPrimaryText
            _onBrandPrimaryStrongText = onBrandPrimaryStrongText
        End Sub

        Public ReadOnly Property PrimaryText As SKColor Implements ITextColorTheme.PrimaryText
            Get
                Return _primaryText
            End Get
        End Property

        Public ReadOnly Property SecondaryText As SKColor Implements ITextColorTheme.SecondaryText
            Get
                Return _secondaryText
            End Get
        End Property

        Public ReadOnly Property MutedText As SKColor Implements ITextColorTheme.MutedText
            Get
                Return _mutedText
            End Get
        End Property

        Public ReadOnly Property DisabledText As SKColor Implements ITextColorTheme.DisabledText
            Get
                Return _disabledText
            End Get
        End Property

        Public ReadOnly Property InverseText As SKColor Implements ITextColorTheme.InverseText
            Get
                Return _inverseText
            End Get
        End Property

        Public ReadOnly Property OnBrandPrimaryText As SKColor Implements ITextColorTheme.OnBrandPrimaryText
            Get
                Return _onBrandPrimaryText
            End Get
        End Property

        Public ReadOnly Property OnBrandPrimaryStrongText As SKColor Implements ITextColorTheme.OnBrandPrimaryStrongText
            Get
                Return _onBrandPrimaryStrongText
            End Get
        End Property

        ''' <summary>
        ''' Rejects a color in two steps, each naming the caller's parameter in the
        ''' ArgumentException. All four channels at zero get the empty-color message. Any other
        ''' color with alpha below 170 gets the low-alpha message. Examples: white at alpha 169
        ''' throws, and any RGB at alpha 170 or 255 passes. Alpha 0 would also fail the second test,
        ''' so the first test only decides which message is thrown.
        ''' </summary>
        Private Shared Sub ValidateRequiredTextColor(color As SKColor, paramName As String)
            If color.Alpha = 0 AndAlso color.Red = 0 AndAlso color.Green = 0 AndAlso color.Blue = 0 Then
                Throw New ArgumentException("Text color cannot be empty or fully transparent black.", paramName)
            End If

            If color.Alpha < 170 Then
                Throw New ArgumentException("Text color alpha is too low.", paramName)
            End If
        End Sub
    End Class
End Namespace
