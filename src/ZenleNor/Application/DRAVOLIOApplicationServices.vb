' Shows a progress panel as a float on the root host and returns a small handle through which
' business code updates and closes it. ShowOperation wraps a progress box in float content that
' takes no pointer, keyboard or text input and cannot be dismissed by Escape or outside clicks. It
' sizes and centres the content from the current viewport and DPI, then submits a float request to
' the host's float runtime. On success the handle takes ownership of the content and the box. Each
' Update writes to the box and presents a frame right away. Close asks the runtime to close the
' float and then disposes the content, and it does this only once.
Imports System
Imports System.Windows.Forms
Imports SkiaSharp
Imports ZenleNor.Controls
Imports ZenleNor.FloatRuntime
Imports ZenleNor.Host
Imports ZenleNor.Layout

Namespace ZenleNor.Application

    ''' <summary>
    ''' Application-facing progress handle. The business module receives this handle
    ''' instead of controls, float handles, host objects, or painting contracts.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOApplicationProgressHandle
        Implements IDisposable

        Private ReadOnly _rootHost As DRAVOLIOSkiaRootHost
        Private ReadOnly _floatHandle As DRAVOLIOFloatHandle
        Private ReadOnly _content As DRAVOLIOFloatControlsContent
        Private ReadOnly _progressBox As DRAVOLIOOperationProgressBox
        ''' <summary>
        ''' Becomes True on the first Close and never resets, so any later Update or Close call on
        ''' this handle does nothing.
        ''' </summary>
        Private _closed As Boolean

        Friend Sub New(ByVal rootHost As DRAVOLIOSkiaRootHost,
                       ByVal floatHandle As DRAVOLIOFloatHandle,
                       ByVal content As DRAVOLIOFloatControlsContent,
                       ByVal progressBox As DRAVOLIOOperationProgressBox)
            If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))
            If floatHandle Is Nothing Then Throw New ArgumentNullException(NameOf(floatHandle))
            If content Is Nothing Then Throw New ArgumentNullException(NameOf(content))
            If progressBox Is Nothing Then Throw New ArgumentNullException(NameOf(progressBox))
            _rootHost = rootHost
            _floatHandle = floatHandle
            _content = content
            _progressBox = progressBox
        End Sub

        Public ReadOnly Property IsOpen As Boolean
            Get
                ' Both conditions must hold: the handle has not been closed, and the float runtime
                ' still reports the float as open. A float that the runtime closes without going
                ' through this handle therefore reads as not open, even though _closed is still
                ' False.
                Return Not _closed AndAlso _rootHost.FloatRuntimeCore.IsOpen(_floatHandle)
            End Get
        End Property

        Public Sub Update(ByVal statusText As String, ByVal percent As Double)
            If _closed Then Exit Sub
            ' A null status becomes an empty string. The percent value goes straight to the box's
            ' WithPercent.
            _progressBox.StatusText = If(statusText, String.Empty)
            _progressBox.WithPercent(percent)
            ' Presents a frame immediately instead of waiting for a later paint, so the new text
            ' and percent appear before the caller's next step.
            _rootHost.PresentFrameNow()
        End Sub

        Public Sub Update(ByVal titleText As String, ByVal statusText As String, ByVal percent As Double)
            If _closed Then Exit Sub
            ' A null, empty or whitespace title keeps the title already shown. Status, percent and
            ' the frame present are left to the two-argument overload.
            If Not String.IsNullOrWhiteSpace(titleText) Then _progressBox.TitleText = titleText
            Update(statusText, percent)
        End Sub

        Public Sub Close()
            If _closed Then Exit Sub
            ' The flag is set before the runtime close and the disposal, so a call that re-enters
            ' Close during those steps returns at once.
            _closed = True
            _rootHost.FloatRuntimeCore.Close(_floatHandle, DRAVOLIOFloatCloseReason.Programmatic)
            ' The content is disposed only after the runtime has closed the float that displays
            ' it.
            _content.Dispose()
            _rootHost.PresentFrameNow()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Dispose simply calls Close, so a Using block and an explicit Close together still
            ' close and dispose only once.
            Close()
        End Sub
    End Class

    ''' <summary>
    ''' Application-layer progress service. It owns the resource-backed progress
    ''' content and exposes only a simple handle to business code.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOApplicationWindowProgress
        ''' <summary>
        ''' Default owner key for ShowOperation. Callers that pass no ownerKey all submit requests
        ''' under this same owner.
        ''' </summary>
        Private Const ProgressLaneOwnerKey As String = "DRAVOLIO.Application.Progress"

        Private ReadOnly _rootHost As DRAVOLIOSkiaRootHost

        Friend Sub New(ByVal rootHost As DRAVOLIOSkiaRootHost)
            If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))
            _rootHost = rootHost
        End Sub

        Public Function ShowOperation(ByVal titleText As String,
                                      ByVal statusText As String,
                                      Optional ByVal percent As Double = 0R,
                                      Optional ByVal ownerKey As String = ProgressLaneOwnerKey) As DRAVOLIOApplicationProgressHandle
            Dim box As DRAVOLIOOperationProgressBox = DRAVOLIOOperationProgressBox.Create(If(titleText, String.Empty), If(statusText, String.Empty)) _
                                                                         .WithPercent(percent)
            Dim content As DRAVOLIOFloatControlsContent = New DRAVOLIOFloatControlsContent("DRAVOLIO.Application.Progress.FloatContent",
                                                                                 _rootHost.ThemeHostCore,
                                                                                 AddressOf _rootHost.RequestInvalidate)
            ' These settings make the content a passive display. It ignores all input and does not
            ' react to Escape or outside pointer presses, so it stays until it is closed through
            ' the handle or by the runtime.
            content.AcceptsPointerInput = False
            content.AcceptsKeyboardInput = False
            content.AcceptsTextInput = False
            content.CloseOnEscape = False
            content.CloseOnOutsidePointer = False
            content.SwallowOutsidePointer = False
            content.Add(box)

            Dim available As SKRect = _rootHost.GetSurfaceViewportPx()
            ' The initial bounds are computed once, from the viewport and DPI at the time of the
            ' call.
            Dim initialBounds As SKRect = ResolveProgressBoundsPx(available, _rootHost.GetDpi())
            Dim request As DRAVOLIOFloatRequest = New DRAVOLIOFloatRequest() With
            {
                .FloatKey = "DRAVOLIO.Progress",
                .OwnerKey = ownerKey,
                .Content = content,
                .RequestedSlot = DRAVOLIOFloatSlot.Adorner,
                .RequestedScope = DRAVOLIOFloatScope.Owner,
                .RequestedLayer = DRAVOLIOFloatLayerLevel.Passive,
                .RequestedPresentation = DRAVOLIOFloatPresentationProfiles.Progress(),
                .ShowPolicy = DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                .InitialBoundsPx = initialBounds,
                .AvailableBoundsPx = available,
                .Shield = DRAVOLIOFloatShieldOptions.None
            }

            Dim result As DRAVOLIOFloatShowResult = _rootHost.FloatRuntimeCore.ShowEx(request)
            ' The request counts as failed if there is no result, if its status is Rejected, or if
            ' it has no handle. In each case no handle will own the content, so it is disposed
            ' here before throwing.
            If result Is Nothing OrElse result.Status = DRAVOLIOFloatShowStatus.Rejected OrElse result.Handle Is Nothing Then
                content.Dispose()
                Throw New InvalidOperationException("DRAVOLIO operation progress float was rejected: " &
                                                     If(result Is Nothing, "No result", result.Reason))
            End If

            _rootHost.PresentFrameNow()
            ' From here on, the returned handle is responsible for disposing the content, through
            ' its Close.
            Return New DRAVOLIOApplicationProgressHandle(_rootHost, result.Handle, content, box)
        End Function

        Private Shared Function ResolveProgressBoundsPx(ByVal availablePx As SKRect, ByVal dpi As Single) As SKRect
            ' A DPI that is zero, negative, NaN or infinite is treated as 1.
            If dpi <= 0.0F OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then dpi = 1.0F
            Dim width As Single = 520.0F * dpi
            Dim height As Single = 132.0F * dpi
            ' With DPI 1.5 and a viewport of (0,0,1000,600), the size starts at 780x198 and stays
            ' that way, because the limits are 952 and 552. The panel is centred at
            ' (110,201,890,399).
            If Not availablePx.IsEmpty AndAlso availablePx.Width > 1.0F AndAlso availablePx.Height > 1.0F Then
                width = Math.Min(width, availablePx.Width - 32.0F * dpi)
                height = Math.Min(height, availablePx.Height - 32.0F * dpi)
                Dim left As Single = availablePx.Left + (availablePx.Width - width) / 2.0F
                Dim top As Single = availablePx.Top + (availablePx.Height - height) / 2.0F
                Return New SKRect(left, top, left + width, top + height)
            End If

            ' An empty viewport, or one at most 1 px wide or high, gets the unclamped size placed
            ' at the origin.
            Return New SKRect(0.0F, 0.0F, width, height)
        End Function
    End Class

End Namespace
