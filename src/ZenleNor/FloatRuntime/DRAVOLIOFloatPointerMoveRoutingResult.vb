Namespace ZenleNor.FloatRuntime
    ''' <summary>
    ''' Describes the result of one Float pointer-move routing attempt.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFloatPointerMoveRoutingResult
        ''' <summary>
        ''' Only three results exist, and they are shared instances, so this type must stay
        ''' immutable.
        ''' </summary>
        Private Shared ReadOnly _notHandled As New DRAVOLIOFloatPointerMoveRoutingResult(False, False)
        Private Shared ReadOnly _handledWithoutVisualChange As New DRAVOLIOFloatPointerMoveRoutingResult(True, False)
        Private Shared ReadOnly _handledWithVisualChange As New DRAVOLIOFloatPointerMoveRoutingResult(True, True)

        Private Sub New(ByVal handled As Boolean, ByVal visualChanged As Boolean)
            _Handled = handled
            _VisualChanged = visualChanged
        End Sub

        ''' <summary>
        ''' Gets whether the pointer-move event was consumed by Float routing.
        ''' </summary>
        Friend ReadOnly Property Handled As Boolean
        ''' <summary>
        ''' Gets whether routing changed visual Float state and requires redraw.
        ''' </summary>
        Friend ReadOnly Property VisualChanged As Boolean

        ''' <summary>
        ''' Creates an unhandled pointer-move routing result.
        ''' </summary>
        Friend Shared Function NotHandled() As DRAVOLIOFloatPointerMoveRoutingResult
            Return _notHandled
        End Function

        ''' <summary>
        ''' Creates a handled pointer-move routing result.
        ''' </summary>
        Friend Shared Function HandledResult(ByVal visualChanged As Boolean) As DRAVOLIOFloatPointerMoveRoutingResult
            ' Handled is always True here. A not-handled result comes only from NotHandled, so
            ' "not handled but visually changed" cannot be produced.
            Return If(visualChanged, _handledWithVisualChange, _handledWithoutVisualChange)
        End Function
    End Class
End Namespace
