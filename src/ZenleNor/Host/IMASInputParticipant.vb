' Declares two host contracts. A participant reports a name, a routing priority, whether it holds
' pointer capture and its capabilities, and answers whether it wants the pointer at a point. It
' receives pointer, key, text and IME input, and three subs let the caller release capture, clear
' hover and report that the host lost focus. The native control host exposes WinForms controls and
' lays them out against a theme context and the host surface.
Option Strict On
Option Explicit On

Imports System
Imports System.Windows.Forms
Imports ZenleNor.Layout

Namespace ZenleNor.Host
    ''' <summary>
    ''' Every pointer and key method returns a DRAVOLIOInputRoutingResult, so the participant
    ''' reports the routing outcome for each event.
    ''' </summary>
    Friend Interface IMASInputParticipant
        ReadOnly Property Name As String
        ReadOnly Property Priority As DRAVOLIOInputRoutingPriority
        ReadOnly Property HasPointerCapture As Boolean
        ReadOnly Property Capabilities As DRAVOLIOInputParticipantCapabilities

        ''' <summary>
        ''' Takes integer pixel coordinates, while the pointer event methods take a
        ''' DRAVOLIOSkiaPointerInputArgs.
        ''' </summary>
        Function WantsPointer(xPx As Integer, yPx As Integer) As Boolean

        Sub ReleasePointerCapture()
        Sub ClearPointerHover()
        Sub HostLostFocus()

        Function PointerMove(args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult
        Function PointerDown(args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult
        Function PointerUp(args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult
        Function PointerWheel(args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult
        Function PointerLeave() As DRAVOLIOInputRoutingResult

        Function KeyDown(e As KeyEventArgs) As DRAVOLIOInputRoutingResult
        Function KeyUp(e As KeyEventArgs) As DRAVOLIOInputRoutingResult
        Function TextInput(e As KeyPressEventArgs, text As String) As DRAVOLIOInputRoutingResult
        ''' <summary>
        ''' Message is a structure passed ByVal, so any change the participant makes to it, such as
        ''' to its Result, stays in its own copy.
        ''' </summary>
        Function Win32ImeMessage(m As Message) As DRAVOLIOInputRoutingResult
    End Interface

    ''' <summary>
    ''' Advanced browsability only trims editor completion lists; access stays Friend, which limits
    ''' it to this assembly.
    ''' </summary>
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Friend Interface IMASWinFormsNativeControlHost
        ReadOnly Property NativeControls As System.Collections.Generic.IEnumerable(Of System.Windows.Forms.Control)

        Sub UpdateNativeControlLayout(ctx As Theming.JalriRexContext, hostSurface As System.Windows.Forms.Control)
    End Interface
End Namespace
