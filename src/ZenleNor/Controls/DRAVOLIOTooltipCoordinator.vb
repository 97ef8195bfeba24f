' Maps pointer positions reported by a root input coordinator onto registered hover rectangles,
' and asks a tooltip float service to show, move or hide one tooltip. Each target holds two
' delegates that are evaluated on every pointer move, so geometry and text are always read fresh
' rather than cached. OnPointerMoved scans the shared _targets list from newest to oldest, and the
' first target whose rectangle contains the pointer decides the outcome. Pointer down, pointer
' leave and host focus loss always hide the tooltip. The constructors attach the input handlers,
' and Dispose detaches them and disposes the service only when this instance created it.
Option Explicit On
Option Strict On

Imports System
Imports System.Windows.Forms
Imports ZenleNor.Diagnostics
Imports SkiaSharp
Imports ZenleNor.Host
Imports ZenleNor.Rendering

Namespace ZenleNor.Controls

    ''' <summary>
    ''' Coordinates hover-to-tooltip behavior for one root Skia host.
    ''' 
    ''' Responsibilities:
    ''' - registers hover targets, each exposing exactly one current-frame client rectangle and one tooltip text;
    ''' - listens to root input coordinator pointer events;
    ''' - hides or keeps tooltip state consistent when target rectangles disappear, translate, clip, resize, or the pointer leaves;
    ''' - respects root float/modal blocking and never allows a hidden background target to show a tooltip;
    ''' - delegates actual tooltip drawing and overlay lifetime to DRAVOLIOTooltipFloatService.
    ''' 
    ''' Design boundaries:
    ''' - This is not a timeline component and does not allocate its own paint clock.
    ''' - Tooltip information is host/source geometry. It is drawn by a root-floating overlay, so it can cross control client bounds and top-level Forms.
    ''' - This coordinator does not access child InputCore private state. It consumes explicit root coordinator events only.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTooltipCoordinator
        Implements IDisposable

        ''' <summary>
        ''' Stores delegates rather than values, so a target's rectangle and text can change between
        ''' frames without being registered again. The instance returned by AddTarget is also the
        ''' handle that RemoveTarget expects.
        ''' </summary>
        Friend NotInheritable Class TooltipTarget
            Friend Sub New(rectProvider As Func(Of SKRect), textProvider As Func(Of String))
                If rectProvider Is Nothing Then Throw New ArgumentNullException(NameOf(rectProvider))
                If textProvider Is Nothing Then Throw New ArgumentNullException(NameOf(textProvider))

                Me.RectProvider = rectProvider
                Me.TextProvider = textProvider
            End Sub

            Friend ReadOnly Property RectProvider As Func(Of SKRect)
            Friend ReadOnly Property TextProvider As Func(Of String)

        End Class

#Region "Private Fields"

        Private ReadOnly _input As DRAVOLIOSkiaRootInputCoordinator
        Private ReadOnly _tooltipService As DRAVOLIOTooltipFloatService
        ''' <summary>
        ''' True only for the root-host constructor, which creates its own service. Dispose reads
        ''' this flag to decide whether to dispose the service.
        ''' </summary>
        Private ReadOnly _ownsService As Boolean
        ''' <summary>
        ''' Order matters here, because OnPointerMoved checks the most recently added entries first.
        ''' </summary>
        Private ReadOnly _targets As List(Of TooltipTarget) = New List(Of TooltipTarget)
        ''' <summary>
        ''' Records which target last showed a tooltip, so HideCurrentTarget can skip calling the
        ''' service when nothing is showing.
        ''' </summary>
        Private _currentTarget As TooltipTarget = Nothing
        Private _disposed As Boolean
        ''' <summary>
        ''' The service receives this key only through the SurfaceMaterial setter, and only when the
        ''' normalized value differs from the stored one.
        ''' </summary>
        Private _surfaceMaterialKey As String = "auto"

#End Region

#Region "Construction"

        ''' <summary>
        ''' Builds a private float service on the root host under a fixed name. The coordinator owns
        ''' that service and disposes it in Dispose.
        ''' </summary>
        Friend Sub New(rootHost As DRAVOLIOSkiaRootHost)
            If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))

            _input = rootHost.InputCore
            _tooltipService = New DRAVOLIOTooltipFloatService(rootHost, "DRAVOLIO.RootHost.Tooltip")
            _ownsService = True
            AttachInputEvents()
        End Sub

        ''' <summary>
        ''' Shares a service supplied by the caller. Dispose hides the tooltip but leaves the
        ''' service alive.
        ''' </summary>
        Friend Sub New(input As DRAVOLIOSkiaRootInputCoordinator, tooltipService As DRAVOLIOTooltipFloatService)
            If input Is Nothing Then Throw New ArgumentNullException(NameOf(input))
            If tooltipService Is Nothing Then Throw New ArgumentNullException(NameOf(tooltipService))

            _input = input
            _tooltipService = tooltipService
            _ownsService = False
            AttachInputEvents()
        End Sub

#End Region

#Region "Public API"

        ''' <summary>
        ''' Gets or sets the surface material used by the tooltip overlay drawer.
        ''' 
        ''' Boundary:
        ''' - tooltip is still a root-floating feedback overlay, not a layout control;
        ''' - this property only selects the surface treatment pipeline, so hover targets, RuntimeModel and
        '''   SkiaControlDrawContext remain source/host concepts;
        ''' - real rendering must still go through DrawTreatedSurface.
        ''' </summary>
        Friend Property SurfaceMaterial As String
            Get
                Return _surfaceMaterialKey
            End Get
            Set(value As String)
                ' The stored key is compared case-insensitively after normalization. An assignment
                ' that normalizes to the current key, even in a different case, changes nothing
                ' and does not notify the service.
                Dim normalized As String = DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.NormalizeForStorage(value)
                If String.Equals(_surfaceMaterialKey, normalized, StringComparison.OrdinalIgnoreCase) Then Return
                _surfaceMaterialKey = normalized
                If _tooltipService IsNot Nothing Then
                    _tooltipService.SurfaceMaterial = normalized
                End If
            End Set
        End Property

        ''' <summary>
        ''' Registers a generic tooltip target by explicit hover-rect and text delegates.
        ''' This is the stable cross-layer registration path used by both Controls and source objects.
        ''' </summary>
        Friend Function AddTarget(rectProvider As Func(Of SKRect), textProvider As Func(Of String)) As TooltipTarget
            ThrowIfDisposed()
            ' Duplicates are allowed, so registering the same delegates twice gives two distinct
            ' targets. Appending puts the new target first in the hover scan.
            Dim target = New TooltipTarget(rectProvider, textProvider)
            _targets.Add(target)
            Return target
        End Function

        ''' <summary>
        ''' Convenience path for DRAVOLIOControlBase derived controls.
        ''' It binds this coordinator to the existing control tooltip contract through the interface, without scanning
        ''' concrete control-tree code. New source/component paths should normally use AddTarget.
        ''' </summary>
        Friend Function AddControlTarget(control As DRAVOLIOControlBase, rectProvider As Func(Of SKRect)) As TooltipTarget
            ThrowIfDisposed()
            If control Is Nothing Then Throw New ArgumentNullException(NameOf(control))
            If rectProvider Is Nothing Then Throw New ArgumentNullException(NameOf(rectProvider))

            ' The Tooltip property is read through the interface on each hover. A change to the
            ' control's text therefore shows on the next pointer move.
            Dim provider = TryCast(control, IMASTooltipProvider)
            If provider Is Nothing Then
                Throw New InvalidOperationException("The supplied control does not provide tooltip text. Use Register(rectProvider, text) or implement IMASTooltipProvider on the control.")
            End If

            Return AddTarget(rectProvider, Function() provider.Tooltip)
        End Function

        Friend Sub RemoveTarget(target As TooltipTarget)
            ' Does nothing when disposed or given Nothing. Removing a target that is not
            ' registered leaves the list unchanged.
            If _disposed OrElse target Is Nothing Then Return
            _targets.Remove(target)
            ' The tooltip is also hidden when the list becomes empty, even if _currentTarget was
            ' already Nothing.
            If ReferenceEquals(_currentTarget, target) OrElse _targets.Count = 0 Then
                _currentTarget = Nothing
                HideImmediate()
            End If
        End Sub

        Friend Sub ClearTargets()
            If _disposed Then Return
            _targets.Clear()
            _currentTarget = Nothing
            HideImmediate()
        End Sub

#End Region

#Region "Private Methods"

        Private Sub ThrowIfDisposed()
            If _disposed Then Throw New ObjectDisposedException(NameOf(DRAVOLIOTooltipCoordinator))
        End Sub

        Private Sub AttachInputEvents()
            AddHandler _input.PointerMoved, AddressOf OnPointerMoved
            AddHandler _input.PointerDown, AddressOf OnPointerDown
            AddHandler _input.PointerLeft, AddressOf OnPointerLeft
            AddHandler _input.HostFocusLost, AddressOf OnHostFocusLost
        End Sub

        ''' <summary>
        ''' Re-resolves every target on each move instead of tracking enter and leave per target.
        ''' This is how translated, resized or vanished rectangles are picked up.
        ''' </summary>
        Private Sub OnPointerMoved(clientX As Single, clientY As Single)
            If _disposed Then Return

            ' A NaN or infinite pointer coordinate cannot be hit-tested, so it is treated like no
            ' hit.
            If Not IsFinite(clientX) OrElse Not IsFinite(clientY) Then
                HideCurrentTarget()
                Return
            End If

            ' A float or modal layer covering the point hides the tooltip, so a target beneath it
            ' never shows one.
            If IsPointerSuppressedByFloat(clientX, clientY) Then
                HideCurrentTarget()
                Return
            End If

            Dim point = New SKPoint(clientX, clientY)
            ' Scans newest to oldest. For example, if A is added and then B, and both contain the
            ' pointer, B's tooltip is shown.
            Dim i = _targets.Count - 1
            Do While i >= 0
                ' The index is re-checked because a delegate run during the scan may remove
                ' targets and shrink the list.
                If i < _targets.Count Then
                    Dim target = _targets(i)
                    Dim rect As SKRect
                    If target IsNot Nothing AndAlso TryResolveRect(target, rect) AndAlso IsUsableRect(rect) AndAlso rect.Contains(point) Then
                        Dim text As String = String.Empty
                        ' The first containing target ends the search even when its text is blank
                        ' or its provider throws. An older target underneath is not tried, so a
                        ' covering target with empty text suppresses the one below.
                        If Not TryResolveText(target, text) OrElse String.IsNullOrWhiteSpace(text) Then
                            HideCurrentTarget()
                            Return
                        End If

                        ' The text provider may have removed this very target, so membership is
                        ' checked again before it becomes current.
                        If Not _targets.Contains(target) Then
                            HideCurrentTarget()
                            Return
                        End If

                        _currentTarget = target
                        ' Both calls are made on every move over a hit, including repeated moves
                        ' over the same target. The service therefore always receives the latest
                        ' rectangle and pointer.
                        ShowForRect(rect, clientX, clientY, text)
                        UpdatePointer(clientX, clientY)
                        Return
                    End If
                End If

                i -= 1
            Loop

            ' Reached when no target contains the point. The tooltip is hidden only if one was
            ' showing.
            HideCurrentTarget()
        End Sub

        ''' <summary>
        ''' A throwing rectangle provider is reported and returns False. OnPointerMoved then treats
        ''' that target as a miss and continues with older targets.
        ''' </summary>
        Private Function TryResolveRect(target As TooltipTarget, ByRef rect As SKRect) As Boolean
            rect = SKRect.Empty
            Try
                rect = target.RectProvider.Invoke()
                Return True
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOTooltipCoordinator.RectProvider")
                rect = SKRect.Empty
                Return False
            End Try
        End Function

        Private Function TryResolveText(target As TooltipTarget, ByRef text As String) As Boolean
            text = String.Empty
            Try
                ' A Nothing result becomes an empty string, which OnPointerMoved then rejects as
                ' blank text.
                text = If(target.TextProvider.Invoke(), String.Empty)
                Return True
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOTooltipCoordinator.TextProvider")
                text = String.Empty
                Return False
            End Try
        End Function

        ''' <summary>
        ''' If the blocking check throws, the point is treated as not blocked, and hover continues
        ''' normally.
        ''' </summary>
        Private Function IsPointerSuppressedByFloat(clientX As Single, clientY As Single) As Boolean
            Try
                Return _input IsNot Nothing AndAlso _input.IsPointerBlockedByFloat(clientX, clientY)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOTooltipCoordinator.IsPointerSuppressedByFloat")
                Return False
            End Try
        End Function

        Private Sub ShowForRect(hoverRectClientPx As SKRect, clientX As Single, clientY As Single, text As String)
            If _tooltipService Is Nothing Then Return
            _tooltipService.ShowForRect(hoverRectClientPx, clientX, clientY, text)
        End Sub

        Private Sub UpdatePointer(clientX As Single, clientY As Single)
            If _tooltipService Is Nothing Then Return
            _tooltipService.UpdatePointer(clientX, clientY)
        End Sub

        ''' <summary>
        ''' Moves over empty space call the service only once after a tooltip was shown. The event
        ''' handlers below call HideImmediate directly, without this guard.
        ''' </summary>
        Private Sub HideCurrentTarget()
            If _currentTarget Is Nothing Then Return
            _currentTarget = Nothing
            HideImmediate()
        End Sub

        Private Sub HideImmediate()
            If _tooltipService Is Nothing Then Return
            _tooltipService.HideTooltipImmediate()
        End Sub

        ''' <summary>
        ''' The tooltip is hidden regardless of button or position, and appears again only after the
        ''' next pointer move.
        ''' </summary>
        Private Sub OnPointerDown(clientX As Single, clientY As Single, button As MouseButtons)
            If _disposed Then Return
            _currentTarget = Nothing
            HideImmediate()
        End Sub

        Private Sub OnPointerLeft()
            If _disposed Then Return
            _currentTarget = Nothing
            HideImmediate()
        End Sub

        Private Sub OnHostFocusLost()
            If _disposed Then Return
            _currentTarget = Nothing
            HideImmediate()
        End Sub

        Private Shared Function IsUsableRect(rect As SKRect) As Boolean
            If rect.IsEmpty Then Return False
            ' Rejects zero-size and inverted rectangles. For example, Left 10 with Right 5 gives
            ' Width -5.
            If rect.Width <= 0 OrElse rect.Height <= 0 Then Return False
            Return IsFinite(rect.Left) AndAlso IsFinite(rect.Top) AndAlso IsFinite(rect.Right) AndAlso IsFinite(rect.Bottom)
        End Function

        Private Shared Function IsFinite(value As Single) As Boolean
            Return Not Single.IsNaN(value) AndAlso Not Single.IsInfinity(value)
        End Function

#End Region

#Region "IDisposable"

        ''' <summary>
        ''' _disposed is set first, so handlers that still fire during teardown return early. Each
        ''' step has its own Try, so one failure does not skip the rest, and hiding runs before the
        ''' owned service is disposed.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True

            Try
                RemoveHandler _input.PointerMoved, AddressOf OnPointerMoved
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, "DRAVOLIOTooltipCoordinator.Dispose.PointerMoved")
            End Try
            Try
                RemoveHandler _input.PointerDown, AddressOf OnPointerDown
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, "DRAVOLIOTooltipCoordinator.Dispose.PointerDown")
            End Try
            Try
                RemoveHandler _input.PointerLeft, AddressOf OnPointerLeft
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, "DRAVOLIOTooltipCoordinator.Dispose.PointerLeft")
            End Try
            Try
                RemoveHandler _input.HostFocusLost, AddressOf OnHostFocusLost
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, "DRAVOLIOTooltipCoordinator.Dispose.HostFocusLost")
            End Try

            Try
                HideImmediate()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, "DRAVOLIOTooltipCoordinator.Dispose.HideImmediate")
            End Try

            If _ownsService AndAlso _tooltipService IsNot Nothing Then
                Try
                    _tooltipService.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, "DRAVOLIOTooltipCoordinator.Dispose.TooltipService")
                End Try
            End If

            _currentTarget = Nothing
            ' After disposal, AddTarget throws ObjectDisposedException, while RemoveTarget and
            ' ClearTargets return without doing anything.
            _targets.Clear()
        End Sub

#End Region

    End Class

End Namespace
