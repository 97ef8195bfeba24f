Imports SkiaSharp
Imports ZenleNor.Controls

Namespace ZenleNor.Layout

    ''' <summary>
    ''' Immutable pair of optional overrides. The Has flags separate "not provided" from "provided",
    ''' since a provided rectangle may itself be Empty.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOLayoutSemanticBounds
        ''' <summary>
        ''' Shared instance with both flags False, handed out by Empty so that callers with no
        ''' overrides reuse one object instead of allocating a new one each time.
        ''' </summary>
        Private Shared ReadOnly _empty As New DRAVOLIOLayoutSemanticBounds(False, SKRect.Empty, False, SKRect.Empty)

        ''' <summary>
        ''' Each flag goes with the rectangle declared right after it. That rectangle means
        ''' something only while its flag is True; otherwise it holds SKRect.Empty.
        ''' </summary>
        Private ReadOnly _hasFocusBounds As Boolean
        Private ReadOnly _focusBounds As SKRect
        Private ReadOnly _hasFloatAnchorBounds As Boolean
        Private ReadOnly _floatAnchorBounds As SKRect

        Friend Shared ReadOnly Property Empty As DRAVOLIOLayoutSemanticBounds
            Get
                Return _empty
            End Get
        End Property

        ''' <summary>
        ''' Sets only the focus side. The float-anchor side stays unset with an Empty rectangle, so
        ''' HasFloatAnchorBounds reads False.
        ''' </summary>
        Friend Shared Function FromFocusBounds(focusBounds As SKRect) As DRAVOLIOLayoutSemanticBounds
            Return New DRAVOLIOLayoutSemanticBounds(True, focusBounds, False, SKRect.Empty)
        End Function

        ''' <summary>
        ''' Mirror of FromFocusBounds: only the float-anchor flag is set.
        ''' </summary>
        Friend Shared Function FromFloatAnchorBounds(floatAnchorBounds As SKRect) As DRAVOLIOLayoutSemanticBounds
            Return New DRAVOLIOLayoutSemanticBounds(False, SKRect.Empty, True, floatAnchorBounds)
        End Function

        ''' <summary>
        ''' Both flags are set even if either rectangle is Empty.
        ''' </summary>
        Friend Shared Function FromBounds(focusBounds As SKRect, floatAnchorBounds As SKRect) As DRAVOLIOLayoutSemanticBounds
            Return New DRAVOLIOLayoutSemanticBounds(True, focusBounds, True, floatAnchorBounds)
        End Function

        ''' <summary>
        ''' Private, so instances come only from Empty and the three factories, which together give
        ''' each flag combination: neither, focus only, anchor only, both.
        ''' </summary>
        Private Sub New(hasFocusBounds As Boolean,focusBounds As SKRect,hasFloatAnchorBounds As Boolean,floatAnchorBounds As SKRect)
            _hasFocusBounds = hasFocusBounds
            _focusBounds = focusBounds
            _hasFloatAnchorBounds = hasFloatAnchorBounds
            _floatAnchorBounds = floatAnchorBounds
        End Sub
        Friend ReadOnly Property HasFocusBounds As Boolean
            Get
                Return _hasFocusBounds
            End Get
        End Property

        ''' <summary>
        ''' Check HasFocusBounds before using this value, because an Empty result cannot tell an
        ''' unset override from a set one.
        ''' </summary>
        Friend ReadOnly Property FocusBounds As SKRect
            Get
                Return _focusBounds
            End Get
        End Property

        Friend ReadOnly Property HasFloatAnchorBounds As Boolean
            Get
                Return _hasFloatAnchorBounds
            End Get
        End Property

        ''' <summary>
        ''' Same rule as FocusBounds: read it only after HasFloatAnchorBounds is True.
        ''' </summary>
        Friend ReadOnly Property FloatAnchorBounds As SKRect
            Get
                Return _floatAnchorBounds
            End Get
        End Property

        ''' <summary>
        ''' When False, the factory keeps the default slot unchanged.
        ''' </summary>
        Friend ReadOnly Property HasAny As Boolean
            Get
                ' Only Empty yields False, since each factory sets at least one flag;
                ' FromFocusBounds(SKRect.Empty) still gives True.
                Return _hasFocusBounds OrElse _hasFloatAnchorBounds
            End Get
        End Property
    End Class

End Namespace
