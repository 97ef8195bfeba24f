' Routes pointer input from the host to delegates registered by a single owner object, and tracks
' whether a pointer press is captured. AttachRouter stores the owner and its delegates, and
' ClearRouter removes them only when it is given that same owner reference. Each forwarding method
' returns False when its delegate is missing or throws; a thrown exception is first passed to
' DRAVOLIOExceptionSilencer.SwallowBoundary. A handled PointerDown sets the capture flag, and
' PointerUp, PointerLeave and PointerCancel reset it in Finally blocks, so an exception inside the
' delegate still ends the capture.
Imports ZenleNor.Diagnostics

Namespace ZenleNor.Host
    Friend NotInheritable Class DRAVOLIOSkiaApplicationScrollInputBridge

        ''' <summary>
        ''' Holds the object that last called AttachRouter. ClearRouter compares against it by
        ''' reference, so only that caller can detach the delegates.
        ''' </summary>
        Private _owner As Object
        Private _pointerDown As Func(Of Integer, Integer, MouseButtons, Boolean)
        Private _pointerMove As Func(Of Integer, Integer, Boolean)
        Private _pointerUp As Func(Of Integer, Integer, MouseButtons, Boolean)
        Private _pointerWheel As Func(Of Integer, Integer, Integer, Boolean)
        Private _pointerLeave As Func(Of Boolean)
        Private _pointerCancel As Func(Of Boolean)
        Private _wantsPointer As Func(Of Integer, Integer, Boolean)
        Private _hasCapture As Func(Of Boolean)
        ''' <summary>
        ''' Local capture flag. IsCaptured uses it only when no hasCapture delegate is registered or
        ''' when that delegate throws.
        ''' </summary>
        Private _captured As Boolean

        Friend ReadOnly Property IsCaptured As Boolean
            Get
                ' The owner's own capture report takes priority. If it throws, the exception is
                ' reported and the getter falls through to the local flag instead of failing.
                If _hasCapture IsNot Nothing Then
                    Try
                        Return _hasCapture()
                    Catch ex As Exception
                        DRAVOLIOExceptionSilencer.SwallowBoundary(
                            ex,
                            "RootInput.ApplicationScroll.HasCapture",
                            DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                            NameOf(IsCaptured))
                    End Try
                End If
                Return _captured
            End Get
        End Property

        Friend Sub AttachRouter(owner As Object,
                                pointerDown As Func(Of Integer, Integer, MouseButtons, Boolean),
                                pointerMove As Func(Of Integer, Integer, Boolean),
                                pointerUp As Func(Of Integer, Integer, MouseButtons, Boolean),
                                pointerWheel As Func(Of Integer, Integer, Integer, Boolean),
                                pointerLeave As Func(Of Boolean),
                                pointerCancel As Func(Of Boolean),
                                wantsPointer As Func(Of Integer, Integer, Boolean),
                                hasCapture As Func(Of Boolean))

            ' Only the owner is required. Any delegate may be Nothing, and then the matching
            ' forwarding method returns False; PointerCancel first tries the leave delegate.
            If owner Is Nothing Then Throw New ArgumentNullException(NameOf(owner))
            ' Attaching replaces any previous owner and delegates outright, without checking who
            ' held them. The capture flag is reset, so a press begun under the old router is not
            ' carried over.
            _owner = owner
            _pointerDown = pointerDown
            _pointerMove = pointerMove
            _pointerUp = pointerUp
            _pointerWheel = pointerWheel
            _pointerLeave = pointerLeave
            _pointerCancel = pointerCancel
            _wantsPointer = wantsPointer
            _hasCapture = hasCapture
            _captured = False
        End Sub

        Friend Sub ClearRouter(owner As Object)
            ' A Nothing owner, or one that is not the currently attached reference, is ignored. A
            ' stale clear from a previous owner therefore cannot detach a router attached later.
            If owner Is Nothing Then Exit Sub
            If Object.ReferenceEquals(_owner, owner) Then
                _owner = Nothing
                _pointerDown = Nothing
                _pointerMove = Nothing
                _pointerUp = Nothing
                _pointerWheel = Nothing
                _pointerLeave = Nothing
                _pointerCancel = Nothing
                _wantsPointer = Nothing
                _hasCapture = Nothing
                _captured = False
            End If
        End Sub

        ''' <summary>
        ''' Returns False both when no delegate is registered and when the delegate throws, so
        ''' callers see a failing check the same as a False answer for (xPx, yPx).
        ''' </summary>
        Friend Function WantsPointer(xPx As Integer, yPx As Integer) As Boolean
            If _wantsPointer Is Nothing Then Return False
            Try
                Return _wantsPointer(xPx, yPx)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "RootInput.ApplicationScroll.WantsPointer",
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    NameOf(WantsPointer))
                Return False
            End Try
        End Function

        Friend Function PointerDown(xPx As Integer, yPx As Integer, button As MouseButtons) As Boolean
            If _pointerDown Is Nothing Then Return False
            Try
                ' Only a True result sets capture. A False result or an exception leaves the flag
                ' as it was rather than clearing it.
                Dim handled As Boolean = _pointerDown(xPx, yPx, button)
                If handled Then
                    _captured = True
                End If
                Return handled
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "RootInput.ApplicationScroll.PointerDown",
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    NameOf(PointerDown))
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Move and wheel events never change the capture flag, whether or not they are handled.
        ''' </summary>
        Friend Function PointerMove(xPx As Integer, yPx As Integer) As Boolean
            If _pointerMove Is Nothing Then Return False
            Try
                Return _pointerMove(xPx, yPx)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "RootInput.ApplicationScroll.PointerMove",
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    NameOf(PointerMove))
                Return False
            End Try
        End Function

        Friend Function PointerUp(xPx As Integer, yPx As Integer, button As MouseButtons) As Boolean
            ' This early return happens before the Try, so when no up delegate is registered this
            ' call does not reset the capture flag.
            If _pointerUp Is Nothing Then Return False
            Try
                Return _pointerUp(xPx, yPx, button)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "RootInput.ApplicationScroll.PointerUp",
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    NameOf(PointerUp))
                Return False
            Finally
                ' Runs after the return value is computed, including after an exception, so
                ' capture ends with every up event that reaches the Try.
                _captured = False
            End Try
        End Function

        Friend Function PointerWheel(xPx As Integer, yPx As Integer, delta As Integer) As Boolean
            If _pointerWheel Is Nothing Then Return False
            Try
                Return _pointerWheel(xPx, yPx, delta)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "RootInput.ApplicationScroll.PointerWheel",
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    NameOf(PointerWheel))
                Return False
            End Try
        End Function

        Friend Function PointerLeave() As Boolean
            Try
                ' Unlike in PointerUp, the missing-delegate check sits inside the Try, so the
                ' Finally clears capture even when no leave delegate is registered.
                If _pointerLeave IsNot Nothing Then
                    Return _pointerLeave()
                Else
                    Return False
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "RootInput.ApplicationScroll.PointerLeave",
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    NameOf(PointerLeave))
                Return False
            Finally
                _captured = False
            End Try
        End Function

        Friend Function PointerCancel() As Boolean
            Try
                If _pointerCancel IsNot Nothing Then
                    ' A registered cancel delegate wins; otherwise the leave delegate stands in,
                    ' and with neither the result is False. The Finally clears capture in every
                    ' case.
                    Return _pointerCancel()
                ElseIf _pointerLeave IsNot Nothing Then
                    Return _pointerLeave()
                Else
                    Return False
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "RootInput.ApplicationScroll.PointerCancel",
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    NameOf(PointerCancel))
                Return False
            Finally
                _captured = False
            End Try
        End Function

    End Class

End Namespace
