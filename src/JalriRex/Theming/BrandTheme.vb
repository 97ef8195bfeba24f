' Holds a fixed set of eight brand colors for IBrandTheme and rejects any color left at its
' all-zero value when the object is built. The constructor runs every argument through one shared
' check before assigning any property, so a failure leaves no partly built object. The read-only
' auto-properties cannot change after construction.
Option Strict On
Imports SkiaSharp

Namespace JalriRex.Theming
    Public NotInheritable Class BrandTheme
        Implements IBrandTheme

        Public Sub New(brandPrimary As SKColor,
                       brandPrimaryStrong As SKColor,
                       brandPrimarySoft As SKColor,
                       brandSecondary As SKColor,
                       brandSecondarySoft As SKColor,
                       brandSilver As SKColor,
                       brandSilverSoft As SKColor,
                       brandHighlight As SKColor)
            ' Checks run in parameter order, so when several colors are invalid the exception
            ' names the first one, for example brandPrimarySoft before brandHighlight.
            ValidateRequiredColor(brandPrimary, NameOf(brandPrimary))
            ValidateRequiredColor(brandPrimaryStrong, NameOf(brandPrimaryStrong))
            ValidateRequiredColor(brandPrimarySoft, NameOf(brandPrimarySoft))
            ValidateRequiredColor(brandSecondary, NameOf(brandSecondary))
            ValidateRequiredColor(brandSecondarySoft, NameOf(brandSecondarySoft))
            ValidateRequiredColor(brandSilver, NameOf(brandSilver))
            ValidateRequiredColor(brandSilverSoft, NameOf(brandSilverSoft))
            ValidateRequiredColor(brandHighlight, NameOf(brandHighlight))

            Me.BrandPrimary = brandPrimary
            Me.BrandPrimaryStrong = brandPrimaryStrong
            Me.BrandPrimarySoft = brandPrimarySoft
            Me.BrandSecondary = brandSecondary
            Me.BrandSecondarySoft = brandSecondarySoft
            Me.BrandSilver = brandSilver
            Me.BrandSilverSoft = brandSilverSoft
            Me.BrandHighlight = brandHighlight
        End Sub

        Public ReadOnly Property BrandPrimary As SKColor Implements IBrandTheme.BrandPrimary
        Public ReadOnly Property BrandPrimaryStrong As SKColor Implements IBrandTheme.BrandPrimaryStrong
        Public ReadOnly Property BrandPrimarySoft As SKColor Implements IBrandTheme.BrandPrimarySoft
        Public ReadOnly Property BrandSecondary As SKColor Implements IBrandTheme.BrandSecondary
        Public ReadOnly Property BrandSecondarySoft As SKColor Implements IBrandTheme.BrandSecondarySoft
        Public ReadOnly Property BrandSilver As SKColor Implements IBrandTheme.BrandSilver
        Public ReadOnly Property BrandSilverSoft As SKColor Implements IBrandTheme.BrandSilverSoft
        Public ReadOnly Property BrandHighlight As SKColor Implements IBrandTheme.BrandHighlight

        Private Shared Sub ValidateRequiredColor(color As SKColor, paramName As String)
            ' Only a color whose alpha, red, green and blue channels are all zero fails, which is
            ' also what an unassigned SKColor holds. Other transparent colors, such as alpha 0
            ' with red 255, pass, and so does opaque black.
            If color.Alpha = 0 AndAlso color.Red = 0 AndAlso color.Green = 0 AndAlso color.Blue = 0 Then
                Throw New ArgumentException("Color cannot be empty or fully transparent black.", paramName)
            End If
        End Sub
    End Class
End Namespace
