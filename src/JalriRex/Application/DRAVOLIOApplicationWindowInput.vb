' Forwards pointer and host-focus notifications from the root input coordinator to application
' code as this class's own events. It also passes the top-bar capture and move settings straight
' through to that coordinator. The constructor subscribes to each of the six coordinator events.
' Each private handler re-raises the matching public event inside a Try block, so an exception
' from an application handler is swallowed with a tag naming the event instead of reaching the
' coordinator.
Option Strict On
Option Explicit On

Imports System.Windows.Forms
Imports JalriRex.Diagnostics
Imports JalriRex.Host

Namespace JalriRex.Application
    Public NotInheritable Class DRAVOLIOApplicationWindowInput

        ''' <summary>
        ''' Every property and method here goes through this coordinator; the wrapper keeps no state
        ''' of its own beyond the reference.
        ''' </summary>
        Private ReadOnly _input As DRAVOLIOSkiaRootInputCoordinator

        Friend Sub New(input As DRAVOLIOSkiaRootInputCoordinator)
            If input Is Nothing Then
                Throw New ArgumentNullException(NameOf(input))
            End If

            _input = input

            ' Subscriptions are made once, before any caller can attach to the public events, so
            ' coordinator events arriving first are raised with no listeners.
            AddHandler _input.PointerMoved, AddressOf Input_PointerMoved
            AddHandler _input.PointerDown, AddressOf Input_PointerDown
            AddHandler _input.PointerUp, AddressOf Input_PointerUp
            AddHandler _input.PointerWheel, AddressOf Input_PointerWheel
            AddHandler _input.PointerLeft, AddressOf Input_PointerLeft
            AddHandler _input.HostFocusLost, AddressOf Input_HostFocusLost
        End Sub

        ''' <summary>
        ''' Coordinates are passed on unchanged in the host's client space; this class does no
        ''' conversion.
        ''' </summary>
        Public Event PointerMoved(ByVal clientX As Single, ByVal clientY As Single)
        Public Event PointerDown(ByVal clientX As Single, ByVal clientY As Single, ByVal button As MouseButtons)
        Public Event PointerUp(ByVal clientX As Single, ByVal clientY As Single, ByVal button As MouseButtons)
        ''' <summary>
        ''' The delta is the wheel amount as the coordinator reports it, forwarded unchanged.
        ''' </summary>
        Public Event PointerWheel(ByVal clientX As Single, ByVal clientY As Single, ByVal delta As Integer)
        Public Event PointerLeft()
        Public Event HostFocusLost()

        ''' <summary>
        ''' No copy is kept: the value lives on the coordinator, so setting it here is the same as
        ''' setting it there.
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

        Public ReadOnly Property HasTopBar As Boolean
            Get
                Return _input.HasTopBar
            End Get
        End Property

        ''' <summary>
        ''' Release host-level pointer capture and coordinator-managed internal captures.
        ''' This is the only capture-release entry point intended for external callers.
        ''' </summary>
        Public Sub ReleasePointerCapture()
            _input.ForceReleaseAllCapture()
        End Sub

        ''' <summary>
        ''' Re-sync current client-space mouse position from the live screen cursor.
        ''' Does not force-release capture.
        ''' </summary>
        Public Sub SyncPointerFromCursor()
            _input.SyncMouseFromCursor()
        End Sub

        ''' <summary>
        ''' Advanced compatibility hook.
        ''' Prefer DRAVOLIOApplicationWindow.Input for normal SDK/user usage.
        ''' </summary>
        <Obsolete("AdvancedCoordinator is a internal advanced compatibility hook. Prefer DRAVOLIOApplicationWindow.Input for new SDK code.")>
        Friend ReadOnly Property AdvancedCoordinator As DRAVOLIOSkiaRootInputCoordinator
            Get
                Return _input
            End Get
        End Property

        ''' <summary>
        ''' RaiseEvent runs the attached application handlers synchronously. If one throws, the
        ''' handlers attached after it are skipped for that event, and the exception is swallowed
        ''' here rather than returned into the coordinator's dispatch.
        ''' </summary>
        Private Sub Input_PointerMoved(ByVal clientX As Single, ByVal clientY As Single)
            Try
                RaiseEvent PointerMoved(clientX, clientY)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, "DRAVOLIOApplicationWindow.Input.PointerMoved")
            End Try
        End Sub

        Private Sub Input_PointerDown(ByVal clientX As Single, ByVal clientY As Single, ByVal button As MouseButtons)
            Try
                RaiseEvent PointerDown(clientX, clientY, button)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, "DRAVOLIOApplicationWindow.Input.PointerDown")
            End Try
        End Sub

        Private Sub Input_PointerUp(ByVal clientX As Single, ByVal clientY As Single, ByVal button As MouseButtons)
            Try
                RaiseEvent PointerUp(clientX, clientY, button)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, "DRAVOLIOApplicationWindow.Input.PointerUp")
            End Try
        End Sub

        Private Sub Input_PointerWheel(ByVal clientX As Single, ByVal clientY As Single, ByVal delta As Integer)
            Try
                RaiseEvent PointerWheel(clientX, clientY, delta)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, "DRAVOLIOApplicationWindow.Input.PointerWheel")
            End Try
        End Sub

        ''' <summary>
        ''' PointerLeft and HostFocusLost carry no arguments, so only the fact that the event
        ''' happened is forwarded.
        ''' </summary>
        Private Sub Input_PointerLeft()
            Try
                RaiseEvent PointerLeft()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, "DRAVOLIOApplicationWindow.Input.PointerLeft")
            End Try
        End Sub

        Private Sub Input_HostFocusLost()
            Try
                RaiseEvent HostFocusLost()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, "DRAVOLIOApplicationWindow.Input.HostFocusLost")
            End Try
        End Sub
    End Class
End Namespace
