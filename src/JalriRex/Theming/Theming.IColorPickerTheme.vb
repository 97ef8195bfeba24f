' Color picker theme split into seven parts: surface, preview, slot, text, gradient surface,
' marker and swatch.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.Theming
Public Interface IColorPickerTheme
    ReadOnly Property Surface As ColorPickerSurfaceTheme
    ReadOnly Property Preview As ColorPickerPreviewTheme
    ReadOnly Property Slot As ColorPickerSlotTheme
    ReadOnly Property Text As ColorPickerTextTheme
    ReadOnly Property GradientSurface As ColorPickerGradientSurfaceTheme
    ReadOnly Property Marker As ColorPickerMarkerTheme
    ReadOnly Property Swatch As ColorPickerSwatchTheme
End Interface
End Namespace
