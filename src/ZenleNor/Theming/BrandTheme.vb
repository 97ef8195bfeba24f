' Holds eight brand colors behind IMASBrandTheme as an immutable object. The constructor checks
' its arguments, stores them in read-only fields, and each property returns its field unchanged. A
' color counts as missing only when all four channels are zero, so opaque black, or a transparent
' color with any nonzero channel, is accepted. Because the checks finish before any field is set,
' a rejected call yields no instance at all.
Imports SkiaSharp

Namespace ZenleNor.Theming
<System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
Friend NotInheritable Class BrandTheme
    Implements IMASBrandTheme

    Private ReadOnly _brandPrimary As SKColor
    Private ReadOnly _brandPrimaryStrong As SKColor
    Private ReadOnly _brandPrimarySoft As SKColor
    Private ReadOnly _brandSecondary As SKColor
    Private ReadOnly _brandSecondarySoft As SKColor
    Private ReadOnly _brandSilver As SKColor
    Private ReadOnly _brandSilverSoft As SKColor
    Private ReadOnly _brandHighlight As SKColor

    Friend Sub New(brandPrimary As SKColor, brandPrimaryStrong As SKColor, brandPrimarySoft As SKColor, brandSecondary As SKColor, brandSecondarySoft As SKColor, brandSilver As SKColor, brandSilverSoft As SKColor, brandHighlight As SKColor)
        ' Checks run in parameter order, so if both brandPrimary and brandHighlight are all zero,
        ' the ArgumentException names brandPrimary.
        ValidateRequiredColor(brandPrimary, "brandPrimary")
        ValidateRequiredColor(brandPrimaryStrong, "brandPrimaryStrong")
        ValidateRequiredColor(brandPrimarySoft, "brandPrimarySoft")
        ValidateRequiredColor(brandSecondary, "brandSecondary")
        ValidateRequiredColor(brandSecondarySoft, "brandSecondarySoft")
        ValidateRequiredColor(brandSilver, "brandSilver")
        ValidateRequiredColor(brandSilverSoft, "brandSilverSoft")
        ValidateRequiredColor(brandHighlight, "brandHighlight")
        ' Fields are assigned only after all eight checks pass, and being ReadOnly they cannot
        ' change once the constructor returns.
        _brandPrimary = brandPrimary
        _brandPrimaryStrong = brandPrimaryStrong
        _brandPrimarySoft = brandPrimarySoft
        _brandSecondary = brandSecondary
        _brandSecondarySoft = brandSecondarySoft
        _brandSilver = brandSilver
        _brandSilverSoft = brandSilverSoft
        _brandHighlight = brandHighlight
    End Sub

    Public ReadOnly Property BrandPrimary As SKColor Implements IMASBrandTheme.BrandPrimary
        Get
            Return _brandPrimary
        End Get
    End Property

    Public ReadOnly Property BrandPrimaryStrong As SKColor Implements IMASBrandTheme.BrandPrimaryStrong
        Get
            Return _brandPrimaryStrong
        End Get
    End Property

    Public ReadOnly Property BrandPrimarySoft As SKColor Implements IMASBrandTheme.BrandPrimarySoft
        Get
            Return _brandPrimarySoft
        End Get
    End Property

    Public ReadOnly Property BrandSecondary As SKColor Implements IMASBrandTheme.BrandSecondary
        Get
            Return _brandSecondary
        End Get
    End Property

    Public ReadOnly Property BrandSecondarySoft As SKColor Implements IMASBrandTheme.BrandSecondarySoft
        Get
            Return _brandSecondarySoft
        End Get
    End Property

    Public ReadOnly Property BrandSilver As SKColor Implements IMASBrandTheme.BrandSilver
        Get
            Return _brandSilver
        End Get
    End Property

    Public ReadOnly Property BrandSilverSoft As SKColor Implements IMASBrandTheme.BrandSilverSoft
        Get
            Return _brandSilverSoft
        End Get
    End Property

    Public ReadOnly Property BrandHighlight As SKColor Implements IMASBrandTheme.BrandHighlight
        Get
            Return _brandHighlight
        End Get
    End Property

    ''' <summary>
    ''' Rejects a color only when Alpha, Red, Green and Blue are all 0, which is the default value
    ''' of the SKColor structure. For example, alpha 0 with red 255 passes, and alpha 255 with red,
    ''' green and blue 0 passes; only 0,0,0,0 throws, with paramName reported as the
    ''' ArgumentException parameter name.
    ''' </summary>
    Private Shared Sub ValidateRequiredColor(color As SKColor, paramName As String)
        If color.Alpha = 0 AndAlso color.Red = 0 AndAlso color.Green = 0 AndAlso color.Blue = 0 Then
            Throw New ArgumentException("Color cannot be empty or fully transparent black.", paramName)
        End If
    End Sub
End Class
End Namespace
