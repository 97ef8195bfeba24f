' Forwards pointer events to delegates supplied through AttachRouter and keeps a capture flag. A
' handled PointerDown sets the flag, and PointerUp, PointerLeave, PointerCancel and ClearCapture
' reset it. There is no owner check, hit test or external capture query, so IsCaptured reports
' only the local flag. Each forwarding method returns False when its delegate is missing or
' throws; a thrown exception is first passed to DRAVOLIOExceptionSilencer.SwallowBoundary.
Imports ZenleNor.Diagnostics

Namespace ZenleNor.Host
    Friend NotInheritable Class DRAVOLIOSkiaCompositionInputBridge

        Private _pointerDown As Func(Of Integer, Integer, MouseButtons, Boolean)
        Private _pointerMove As Func(Of Integer, Integer, Boolean)
        Private _pointerUp As Func(Of Integer, Integer, MouseButtons, Boolean)
        Private _pointerWheel As Func(Of Integer, Integer, Integer, Boolean)
        Private _pointerLeave As Func(Of Boolean)
        Private _pointerCancel As Func(Of Boolean)
        ''' <summary>
        ''' Set only by a handled PointerDown. It is cleared by the Finally blocks of up, leave and
        ''' cancel, and by ClearCapture.
        ''' </summary>
        Private _captured As Boolean

        Friend ReadOnly Property IsCaptured As Boolean
            Get
                Return _captured
            End Get
        End Property

        Friend Sub AttachRouter(pointerDown As Func(Of Integer, Integer, MouseButtons, Boolean),
                                pointerMove As Func(Of Integer, Integer, Boolean),
                                pointerUp As Func(Of Integer, Integer, MouseButtons, Boolean),
                                pointerWheel As Func(Of Integer, Integer, Integer, Boolean),
                                pointerLeave As Func(Of Boolean),
                                pointerCancel As Func(Of Boolean))

            ' Each call overwrites all six delegates, so passing Nothing for one removes it. The
            ' capture flag is left as it was, and ClearCapture is the only way to reset it without
            ' a pointer event.
            _pointerDown = pointerDown
            _pointerMove = pointerMove
            _pointerUp = pointerUp
            _pointerWheel = pointerWheel
            _pointerLeave = pointerLeave
            _pointerCancel = pointerCancel
        End Sub

        ''' <summary>
        ''' Resets capture without notifying any delegate.
        ''' </summary>
        Friend Sub ClearCapture()
            _captured = False
        End Sub

        Friend Function PointerDown(xPx As Integer, yPx As Integer, button As MouseButtons) As Boolean
            If _pointerDown Is Nothing Then Return False
            Try
                Dim handled As Boolean = _pointerDown(xPx, yPx, button)
                ' A False result or an exception leaves the flag untouched rather than clearing
                ' it.
                If handled Then
                    _captured = True
                End If
                Return handled
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.Composition.PointerDown", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, NameOf(PointerDown))
                Return False
            End Try
        End Function

        Friend Function PointerMove(xPx As Integer, yPx As Integer) As Boolean
            If _pointerMove Is Nothing Then Return False
            Try
                Return _pointerMove(xPx, yPx)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.Composition.PointerMove", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, NameOf(PointerMove))
                Return False
            End Try
        End Function

        Friend Function PointerUp(xPx As Integer, yPx As Integer, button As MouseButtons) As Boolean
            ' Returns before the Try when no up delegate is set, so the flag is not cleared in
            ' that case.
            If _pointerUp Is Nothing Then Return False
            Try
                Return _pointerUp(xPx, yPx, button)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.Composition.PointerUp", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, NameOf(PointerUp))
                Return False
            Finally
                _captured = False
            End Try
        End Function

        Friend Function PointerWheel(xPx As Integer, yPx As Integer, delta As Integer) As Boolean
            If _pointerWheel Is Nothing Then Return False
            Try
                Return _pointerWheel(xPx, yPx, delta)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.Composition.PointerWheel", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, NameOf(PointerWheel))
                Return False
            End Try
        End Function

        Friend Function PointerLeave() As Boolean
            ' Here the missing-delegate check is outside the Try, so with no leave delegate the
            ' flag survives. PointerCancel differs and always clears it.
            If _pointerLeave Is Nothing Then Return False
            Try
                Return _pointerLeave()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.Composition.PointerLeave", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, NameOf(PointerLeave))
                Return False
            Finally
                _captured = False
            End Try
        End Function

        Friend Function PointerCancel() As Boolean
            Try
                ' Falls back to the leave delegate when no cancel delegate is registered. The
                ' result is False when neither exists or when the call throws.
                If _pointerCancel IsNot Nothing Then
                    Return _pointerCancel()
                ElseIf _pointerLeave IsNot Nothing Then
                    Return _pointerLeave()
                End If
                Return False
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.Composition.PointerCancel", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, NameOf(PointerCancel))
                Return False
            Finally
                _captured = False
            End Try
        End Function

    End Class

End Namespace
