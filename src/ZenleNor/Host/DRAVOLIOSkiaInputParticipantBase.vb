' Supplies pass-through defaults for IMASInputParticipant so a participant overrides only the
' events it handles. Every input handler here returns ContinueRouting. WantsPointer returns False,
' Capabilities is None and HasPointerCapture is False. An override that skips a member leaves that
' event to other participants.
Imports System.Windows.Forms

Namespace ZenleNor.Host
    ''' <summary>
    ''' Name and Priority have no default, so every subclass must supply them.
    ''' </summary>
    Friend MustInherit Class DRAVOLIOSkiaInputParticipantBase
        Implements IMASInputParticipant

        Public MustOverride ReadOnly Property Name As String Implements IMASInputParticipant.Name
        Public MustOverride ReadOnly Property Priority As DRAVOLIOInputRoutingPriority Implements IMASInputParticipant.Priority

        Public Overridable ReadOnly Property HasPointerCapture As Boolean Implements IMASInputParticipant.HasPointerCapture
            Get
                Return False
            End Get
        End Property

        Public Overridable ReadOnly Property Capabilities As DRAVOLIOInputParticipantCapabilities Implements IMASInputParticipant.Capabilities
            Get
                ' None() is called on each read rather than cached.
                Return DRAVOLIOInputParticipantCapabilities.None()
            End Get
        End Property

        Public Overridable Function WantsPointer(xPx As Integer, yPx As Integer) As Boolean Implements IMASInputParticipant.WantsPointer
            Return False
        End Function

        ''' <summary>
        ''' Empty by default. HostLostFocus still calls it, so an override here also takes effect on
        ''' focus loss.
        ''' </summary>
        Public Overridable Sub ReleasePointerCapture() Implements IMASInputParticipant.ReleasePointerCapture
        End Sub

        ''' <summary>
        ''' Empty by default; an override is reached from the default HostLostFocus as well as from
        ''' direct callers.
        ''' </summary>
        Public Overridable Sub ClearPointerHover() Implements IMASInputParticipant.ClearPointerHover
        End Sub

        Public Overridable Sub HostLostFocus() Implements IMASInputParticipant.HostLostFocus
            ' Capture is released before hover is cleared. Both calls dispatch to overrides, so a
            ' subclass that overrides only these two still gets focus-loss cleanup.
            ReleasePointerCapture()
            ClearPointerHover()
        End Sub

        Public Overridable Function PointerMove(args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult Implements IMASInputParticipant.PointerMove
            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Function

        Public Overridable Function PointerDown(args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult Implements IMASInputParticipant.PointerDown
            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Function

        Public Overridable Function PointerUp(args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult Implements IMASInputParticipant.PointerUp
            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Function

        Public Overridable Function PointerWheel(args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult Implements IMASInputParticipant.PointerWheel
            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Function

        Public Overridable Function PointerLeave() As DRAVOLIOInputRoutingResult Implements IMASInputParticipant.PointerLeave
            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Function

        ''' <summary>
        ''' Key and text handlers receive the WinForms event objects, so an override can set Handled
        ''' or SuppressKeyPress on them directly.
        ''' </summary>
        Public Overridable Function KeyDown(e As KeyEventArgs) As DRAVOLIOInputRoutingResult Implements IMASInputParticipant.KeyDown
            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Function

        Public Overridable Function KeyUp(e As KeyEventArgs) As DRAVOLIOInputRoutingResult Implements IMASInputParticipant.KeyUp
            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Function

        Public Overridable Function TextInput(e As KeyPressEventArgs, text As String) As DRAVOLIOInputRoutingResult Implements IMASInputParticipant.TextInput
            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Function

        ''' <summary>
        ''' The raw WinForms Message is passed through unchanged for overrides to inspect.
        ''' </summary>
        Public Overridable Function Win32ImeMessage(m As Message) As DRAVOLIOInputRoutingResult Implements IMASInputParticipant.Win32ImeMessage
            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Function
    End Class
End Namespace
