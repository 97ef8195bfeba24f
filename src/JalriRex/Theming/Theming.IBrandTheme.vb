' Brand colors: primary with strong and soft variants, secondary with a soft variant, silver with
' a soft variant, and a highlight.
Option Strict On
Option Explicit On
Option Infer On

Imports SkiaSharp

Namespace JalriRex.Theming
Public Interface IBrandTheme
    ReadOnly Property BrandPrimary As SKColor
    ReadOnly Property BrandPrimaryStrong As SKColor
    ReadOnly Property BrandPrimarySoft As SKColor
    ReadOnly Property BrandSecondary As SKColor
    ReadOnly Property BrandSecondarySoft As SKColor
    ReadOnly Property BrandSilver As SKColor
    ReadOnly Property BrandSilverSoft As SKColor
    ReadOnly Property BrandHighlight As SKColor
End Interface
End Namespace
