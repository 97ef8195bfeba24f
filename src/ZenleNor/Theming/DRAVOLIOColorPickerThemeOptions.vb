' Groups the colors of a color picker into seven small immutable holders: the disabled surface
' wash, the preview, the slots, the text, the gradient surface, the markers and the swatches. Each
' class takes all its SKColor values in its Friend constructor, keeps them in ReadOnly fields and
' returns them unchanged from ReadOnly properties. Nothing is computed, validated or shared
' between the classes. SKColor is a value type and there are no setters, so an instance keeps the
' colors it was built with for its whole life.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.ComponentModel
Imports SkiaSharp
Imports SkiaSharp.Views.Desktop

Namespace ZenleNor.Theming

    ''' <summary>
    ''' EditorBrowsable Advanced hides this type from default IntelliSense lists, and Friend access
    ''' keeps it inside this assembly; every class below carries the same pair.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOColorPickerSurfaceTheme

        Private ReadOnly _DisabledWash As SKColor

        ''' <summary>
        ''' No validation is done, so any SKColor, including a fully transparent one, is stored as
        ''' given.
        ''' </summary>
        Friend Sub New(disabledWash As SKColor)
            _DisabledWash = disabledWash
        End Sub

        Friend ReadOnly Property DisabledWash As SKColor
            Get
                Return _DisabledWash
            End Get
        End Property

    End Class

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOColorPickerPreviewTheme

        Private ReadOnly _Stroke As SKColor
        Private ReadOnly _Divider As SKColor

        ''' <summary>
        ''' Arguments map one to one onto Stroke and Divider in the order given. Both are SKColor,
        ''' so swapping them at a call site still compiles and only shows up as wrong colors.
        ''' </summary>
        Friend Sub New(stroke As SKColor,
                       divider As SKColor)

            _Stroke = stroke
            _Divider = divider
        End Sub

        Friend ReadOnly Property Stroke As SKColor
            Get
                Return _Stroke
            End Get
        End Property

        Friend ReadOnly Property Divider As SKColor
            Get
                Return _Divider
            End Get
        End Property

    End Class

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOColorPickerSlotTheme

        ''' <summary>
        ''' Fills and strokes come in normal and selected pairs. Only the selected state has an
        ''' inner stroke, so this class holds no normal-state inner stroke color.
        ''' </summary>
        Private ReadOnly _NormalFill As SKColor
        Private ReadOnly _SelectedFill As SKColor
        Private ReadOnly _NormalStroke As SKColor
        Private ReadOnly _SelectedStroke As SKColor
        Private ReadOnly _SelectedInnerStroke As SKColor

        ''' <summary>
        ''' All five parameters are positional SKColor values, so callers must keep this order:
        ''' normal fill, selected fill, normal stroke, selected stroke, selected inner stroke.
        ''' </summary>
        Friend Sub New(normalFill As SKColor,
                       selectedFill As SKColor,
                       normalStroke As SKColor,
                       selectedStroke As SKColor,
                       selectedInnerStroke As SKColor)

            _NormalFill = normalFill
            _SelectedFill = selectedFill
            _NormalStroke = normalStroke
            _SelectedStroke = selectedStroke
            _SelectedInnerStroke = selectedInnerStroke
        End Sub

        Friend ReadOnly Property NormalFill As SKColor
            Get
                Return _NormalFill
            End Get
        End Property

        Friend ReadOnly Property SelectedFill As SKColor
            Get
                Return _SelectedFill
            End Get
        End Property

        Friend ReadOnly Property NormalStroke As SKColor
            Get
                Return _NormalStroke
            End Get
        End Property

        Friend ReadOnly Property SelectedStroke As SKColor
            Get
                Return _SelectedStroke
            End Get
        End Property

        Friend ReadOnly Property SelectedInnerStroke As SKColor
            Get
                Return _SelectedInnerStroke
            End Get
        End Property

    End Class

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOColorPickerTextTheme

        ''' <summary>
        ''' Holds both text colors but no enabled state, so choosing between Normal and Disabled is
        ''' left to whoever reads this theme.
        ''' </summary>
        Private ReadOnly _Normal As SKColor
        Private ReadOnly _Disabled As SKColor

        Friend Sub New(normal As SKColor,
                       disabled As SKColor)

            _Normal = normal
            _Disabled = disabled
        End Sub

        Friend ReadOnly Property Normal As SKColor
            Get
                Return _Normal
            End Get
        End Property

        Friend ReadOnly Property Disabled As SKColor
            Get
                Return _Disabled
            End Get
        End Property

    End Class

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOColorPickerGradientSurfaceTheme

        Private ReadOnly _WhiteStroke As SKColor
        Private ReadOnly _BlackStroke As SKColor
        Private ReadOnly _Gloss As SKColor
        Private ReadOnly _TopDepth0 As SKColor
        Private ReadOnly _TopDepth1 As SKColor
        Private ReadOnly _BottomDepth As SKColor

        ''' <summary>
        ''' Parameter order matches field order. With six same-typed arguments the compiler cannot
        ''' catch a positional mix-up, so named arguments keep the mapping visible at call sites.
        ''' </summary>
        Friend Sub New(whiteStroke As SKColor,
                       blackStroke As SKColor,
                       gloss As SKColor,
                       topDepth0 As SKColor,
                       topDepth1 As SKColor,
                       bottomDepth As SKColor)

            _WhiteStroke = whiteStroke
            _BlackStroke = blackStroke
            _Gloss = gloss
            _TopDepth0 = topDepth0
            _TopDepth1 = topDepth1
            _BottomDepth = bottomDepth
        End Sub

        Friend ReadOnly Property WhiteStroke As SKColor
            Get
                Return _WhiteStroke
            End Get
        End Property

        Friend ReadOnly Property BlackStroke As SKColor
            Get
                Return _BlackStroke
            End Get
        End Property

        Friend ReadOnly Property Gloss As SKColor
            Get
                Return _Gloss
            End Get
        End Property

        Friend ReadOnly Property TopDepth0 As SKColor
            Get
                Return _TopDepth0
            End Get
        End Property

        Friend ReadOnly Property TopDepth1 As SKColor
            Get
                Return _TopDepth1
            End Get
        End Property

        Friend ReadOnly Property BottomDepth As SKColor
            Get
                Return _BottomDepth
            End Get
        End Property

    End Class

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOColorPickerMarkerTheme

        ''' <summary>
        ''' SV and Hue each get a black stroke and a white stroke, stored as four independent values
        ''' with no link between the pairs.
        ''' </summary>
        Private ReadOnly _SVBlackStroke As SKColor
        Private ReadOnly _SVWhiteStroke As SKColor
        Private ReadOnly _HueBlackStroke As SKColor
        Private ReadOnly _HueWhiteStroke As SKColor

        Friend Sub New(svBlackStroke As SKColor,
                       svWhiteStroke As SKColor,
                       hueBlackStroke As SKColor,
                       hueWhiteStroke As SKColor)

            _SVBlackStroke = svBlackStroke
            _SVWhiteStroke = svWhiteStroke
            _HueBlackStroke = hueBlackStroke
            _HueWhiteStroke = hueWhiteStroke
        End Sub

        Friend ReadOnly Property SVBlackStroke As SKColor
            Get
                Return _SVBlackStroke
            End Get
        End Property

        Friend ReadOnly Property SVWhiteStroke As SKColor
            Get
                Return _SVWhiteStroke
            End Get
        End Property

        Friend ReadOnly Property HueBlackStroke As SKColor
            Get
                Return _HueBlackStroke
            End Get
        End Property

        Friend ReadOnly Property HueWhiteStroke As SKColor
            Get
                Return _HueWhiteStroke
            End Get
        End Property

    End Class

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOColorPickerSwatchTheme

        Private ReadOnly _BlackStroke As SKColor
        Private ReadOnly _WhiteStroke As SKColor

        ''' <summary>
        ''' Has the same black and white stroke shape as the marker and gradient themes but is a
        ''' separate type, so a swatch theme cannot be passed where those are expected.
        ''' </summary>
        Friend Sub New(blackStroke As SKColor,
                       whiteStroke As SKColor)

            _BlackStroke = blackStroke
            _WhiteStroke = whiteStroke
        End Sub

        Friend ReadOnly Property BlackStroke As SKColor
            Get
                Return _BlackStroke
            End Get
        End Property

        Friend ReadOnly Property WhiteStroke As SKColor
            Get
                Return _WhiteStroke
            End Get
        End Property

    End Class

End Namespace
