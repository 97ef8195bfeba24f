' Group box theme split into surface, title plate, text and separator parts.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.Theming
Public Interface IGroupBoxTheme
    ReadOnly Property Surface As GroupBoxSurfaceTheme
    ReadOnly Property TitlePlate As GroupBoxTitlePlateTheme
    ReadOnly Property Text As GroupBoxTextTheme
    ReadOnly Property Separator As GroupBoxSeparatorTheme
End Interface
End Namespace
