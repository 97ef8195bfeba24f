' Relays pointer and focus events from a root input coordinator to public events, and passes its
' top-bar options and its native-input attach, detach and capture calls straight through to that
' coordinator. The constructor subscribes one private handler per coordinator event, and each
' handler raises the matching public event inside a Try block. An exception thrown by any
' subscriber is handed to the input-boundary silencer with a label naming the event, so it does
' not propagate back into the coordinator that fired the event. Apart from the coordinator
' reference, the instance holds no state of its own.
Option Strict On

Imports System.Windows.Forms
Imports ZenleNor.Diagnostics
Imports ZenleNor.Host

Namespace ZenleNor.Application

    ''' <summary>
    ''' Public application input facade mounted on <see cref="DRAVOLIOApplicationWindow.Input"/>.
    ''' </summary>
    ''' <remarks>
    ''' Native WinForms event handlers remain inside <see cref="DRAVOLIOSkiaRootHost"/>. This
    ''' facade exposes a stable SDK-level pointer seam.
    ''' </remarks>
    Public NotInheritable Class DRAVOLIOApplicationWindowInput

        ''' <summary>
        ''' Source of every event and target of every property and method here; it cannot change
        ''' after construction.
        ''' </summary>
        Private ReadOnly _input As DRAVOLIOSkiaRootInputCoordinator

        ''' <summary>
        ''' Each public event mirrors the coordinator event of the same name and carries its
        ''' arguments unchanged.
        ''' </summary>
        Public Event PointerMoved(clientX As Single, clientY As Single)
        Public Event PointerDown(clientX As Single, clientY As Single, button As MouseButtons)
        Public Event PointerUp(clientX As Single, clientY As Single, button As MouseButtons)
        Public Event PointerWheel(clientX As Single, clientY As Single, delta As Integer)
        Public Event PointerLeft()
        Public Event HostFocusLost()

        Friend Sub New(input As DRAVOLIOSkiaRootInputCoordinator)
            If input Is Nothing Then
                Throw New ArgumentNullException(NameOf(input))
            End If

            _input = input
            ' These handlers are attached here and nothing in this class removes them, so the
            ' coordinator keeps a reference to this object for as long as it holds its event
            ' lists.
            AddHandler _input.PointerMoved, AddressOf Input_PointerMoved
            AddHandler _input.PointerDown, AddressOf Input_PointerDown
            AddHandler _input.PointerUp, AddressOf Input_PointerUp
            AddHandler _input.PointerWheel, AddressOf Input_PointerWheel
            AddHandler _input.PointerLeft, AddressOf Input_PointerLeft
            AddHandler _input.HostFocusLost, AddressOf Input_HostFocusLost
        End Sub

        ''' <summary>
        ''' Reads and writes the coordinator's setting directly; nothing is cached, so a change made
        ''' on the coordinator shows up here at once.
        ''' </summary>
        Public Property UseMouseCaptureForTopBar As Boolean
            Get
                Return _input.UseMouseCaptureForTopBar
            End Get
            Set(value As Boolean)
                _input.UseMouseCaptureForTopBar = value
            End Set
        End Property

        Public Property UseSmartTopBarMove As Boolean
            Get
                Return _input.UseSmartTopBarMove
            End Get
            Set(value As Boolean)
                _input.UseSmartTopBarMove = value
            End Set
        End Property

        ''' <summary>
        ''' Read-only pass-through; this class never changes the value.
        ''' </summary>
        Public ReadOnly Property HasTopBar As Boolean
            Get
                Return _input.HasTopBar
            End Get
        End Property

        Public ReadOnly Property IsNativeInputAttached As Boolean
            Get
                Return _input.IsNativeInputAttached
            End Get
        End Property

        ''' <summary>
        ''' Forwarded unchanged; IsNativeInputAttached reports the coordinator's state after the
        ''' call.
        ''' </summary>
        Public Sub AttachNativeInput()
            _input.AttachNativeInput()
        End Sub

        Public Sub DetachNativeInput()
            _input.DetachNativeInput()
        End Sub

        ''' <summary>
        ''' Exposed under a pointer-oriented name; the release is done entirely by the coordinator.
        ''' </summary>
        Public Sub ReleasePointerCapture()
            _input.ForceReleaseAllCapture()
        End Sub

        Public Sub SyncPointerFromCursor()
            ' Always passes False to the coordinator's sync call, so callers cannot choose the
            ' other value through this facade.
            _input.SyncMouseFromCursor(False)
        End Sub

        ''' <summary>
        ''' Because the Obsolete attribute is marked as an error, any code that references this
        ''' property fails to compile; its getter only returns the coordinator.
        ''' </summary>
        <Obsolete("AdvancedCoordinator is a internal advanced compatibility hook. Prefer DRAVOLIOApplicationWindow.Input for new SDK code.", True)>
        Friend ReadOnly Property AdvancedCoordinator As DRAVOLIOSkiaRootInputCoordinator
            Get
                Return _input
            End Get
        End Property

        Private Sub Input_PointerMoved(clientX As Single, clientY As Single)
            Try
                ' A subscriber exception is caught here and handed to the silencer with this
                ' event's label, so the coordinator that raised the event does not receive it.
                RaiseEvent PointerMoved(clientX, clientY)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOApplicationWindow.Input.PointerMoved")
            End Try
        End Sub

        Private Sub Input_PointerDown(clientX As Single, clientY As Single, button As MouseButtons)
            Try
                RaiseEvent PointerDown(clientX, clientY, button)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOApplicationWindow.Input.PointerDown")
            End Try
        End Sub

        Private Sub Input_PointerUp(clientX As Single, clientY As Single, button As MouseButtons)
            Try
                RaiseEvent PointerUp(clientX, clientY, button)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOApplicationWindow.Input.PointerUp")
            End Try
        End Sub

        Private Sub Input_PointerWheel(clientX As Single, clientY As Single, delta As Integer)
            Try
                RaiseEvent PointerWheel(clientX, clientY, delta)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOApplicationWindow.Input.PointerWheel")
            End Try
        End Sub

        Private Sub Input_PointerLeft()
            Try
                ' The parameterless events use the same guard as the pointer events.
                RaiseEvent PointerLeft()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOApplicationWindow.Input.PointerLeft")
            End Try
        End Sub

        Private Sub Input_HostFocusLost()
            Try
                RaiseEvent HostFocusLost()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOApplicationWindow.Input.HostFocusLost")
            End Try
        End Sub

    End Class

End Namespace
