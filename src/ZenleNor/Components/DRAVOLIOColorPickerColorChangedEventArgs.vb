' An immutable record of both colors, the active slot and whether the change is a live drag
' preview. Its constructor is Friend, so only code in the same assembly creates it, and listeners
' can use IsLivePreview to skip intermediate drag updates.
Option Strict On
Option Explicit On

Namespace ZenleNor.Components
Public NotInheritable Class DRAVOLIOColorPickerColorChangedEventArgs
    Inherits EventArgs

    Friend Sub New(primaryColor As SkiaSharp.SKColor, secondaryColor As SkiaSharp.SKColor, activeSlot As DRAVOLIOColorPickerSlot, isLivePreview As Boolean)
        _PrimaryColor = primaryColor
        _SecondaryColor = secondaryColor
        _ActiveSlot = activeSlot
        _IsLivePreview = isLivePreview
    End Sub

    Public ReadOnly Property PrimaryColor As SkiaSharp.SKColor
    Public ReadOnly Property SecondaryColor As SkiaSharp.SKColor
    Public ReadOnly Property ActiveSlot As DRAVOLIOColorPickerSlot
    Public ReadOnly Property IsLivePreview As Boolean
End Class
End Namespace
