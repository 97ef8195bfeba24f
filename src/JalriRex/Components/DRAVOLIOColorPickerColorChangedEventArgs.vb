' Carries an immutable snapshot of a color change: both colors, the slot that was active, and
' whether the change came from an ongoing drag (IsLivePreview True) or from a property assignment
' or the end of a drag (False).
Imports SkiaSharp

Namespace JalriRex.Components
    Public NotInheritable Class DRAVOLIOColorPickerColorChangedEventArgs
        Inherits EventArgs

        Private _PrimaryColor As SKColor
        Private _SecondaryColor As SKColor
        Private _ActiveSlot As DRAVOLIOColorPickerSlot
        ''' <summary>
        ''' Written only by the constructor, so one handler cannot alter what later handlers of the
        ''' same event see.
        ''' </summary>
        Private _IsLivePreview As Boolean

        Public Sub New(primaryColor As SKColor, secondaryColor As SKColor, activeSlot As DRAVOLIOColorPickerSlot, isLivePreview As Boolean)
            _PrimaryColor = primaryColor
            _SecondaryColor = secondaryColor
            _ActiveSlot = activeSlot
            _IsLivePreview = isLivePreview
        End Sub

        Public ReadOnly Property PrimaryColor As SKColor
            Get
                Return _PrimaryColor
            End Get
        End Property

        Public ReadOnly Property SecondaryColor As SKColor
            Get
                Return _SecondaryColor
            End Get
        End Property

        Public ReadOnly Property ActiveSlot As DRAVOLIOColorPickerSlot
            Get
                Return _ActiveSlot
            End Get
        End Property

        Public ReadOnly Property IsLivePreview As Boolean
            Get
                Return _IsLivePreview
            End Get
        End Property
    End Class
End Namespace
