' Wraps a tooltip so the float runtime can render, size and host it, while callers drive it
' through thin forwarding methods. Each show, move, hide and clear forwards to the wrapped tooltip
' and then requests a repaint, and each does nothing once the object is disposed. Detaching the
' runtime session hides the tooltip at once. The surface size comes from the standard tooltip
' sizing rule.
Option Strict On
Option Explicit On

Imports ZenleNor.FloatRuntime
Imports ZenleNor.Layout
Imports ZenleNor.Rendering
Imports ZenleNor.Theming

Namespace ZenleNor.Controls
''' <summary>
''' Adapts DRAVOLIOTooltip to the float runtime. Every input policy returns False: pointer and keyboard
''' input are never taken, and outside clicks and Escape never close it. Closing is left to the
''' owning service.
''' </summary>
Friend NotInheritable Class DRAVOLIOTooltipFloatContent
    Implements IMASFloatContent,
               IMASFloatRenderableContent,
               IMASFloatInputPolicy,
               IMASFloatSurfaceSizeContract,
               IDisposable

    Private ReadOnly _tooltip As DRAVOLIOTooltip
    Private ReadOnly _invalidate As Action
    Private _session As IMASFloatSession
    Private _disposed As Boolean
    ''' <summary>
    ''' Starts as "auto"; the setter only ever stores the normalized form of the value it receives.
    ''' </summary>
    Private _surfaceMaterialKey As String = "auto"

    Friend Sub New(Optional invalidate As Action = Nothing)
        ' A null callback becomes an empty lambda, so every later _invalidate.Invoke() runs
        ' without a null check.
        Dim safeInvalidate As Action = invalidate
        If invalidate Is Nothing Then
            safeInvalidate = Sub()
                             End Sub
        End If

        _invalidate = safeInvalidate

        ' The tooltip's own change notifications go through the same invalidate callback that the
        ' wrapper methods use.
        _tooltip = New DRAVOLIOTooltip(
            Sub()
                _invalidate.Invoke()
            End Sub)
    End Sub

    Friend Property SurfaceMaterial As String
        Get
            Return _surfaceMaterialKey
        End Get
        Set(value As String)
            Dim normalized As String = DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.NormalizeForStorage(value)
            ' Keys are compared ignoring case after normalization. A value that normalizes to the
            ' current key changes nothing and requests no repaint.
            If String.Equals(_surfaceMaterialKey, normalized, StringComparison.OrdinalIgnoreCase) Then
                Return
            End If

            _surfaceMaterialKey = normalized
            If _tooltip IsNot Nothing Then
                _tooltip.SurfaceMaterial = normalized
            End If

            _invalidate.Invoke()
        End Set
    End Property

    Public ReadOnly Property Name As String
        Get
            Return "DRAVOLIO.Tooltip.FloatContent"
        End Get
    End Property

    Friend ReadOnly Property Tooltip As DRAVOLIOTooltip
        Get
            Return _tooltip
        End Get
    End Property

    Friend ReadOnly Property IsOpen As Boolean
        Get
            ' Reports False after disposal, whatever state the tooltip itself holds.
            Return Not _disposed AndAlso _tooltip IsNot Nothing AndAlso _tooltip.IsOpen
        End Get
    End Property

    Public Sub AttachSession(session As IMASFloatSession) Implements IMASFloatContent.AttachSession
        _session = session
    End Sub

    ''' <summary>
    ''' The session is cleared even after disposal; only the immediate hide is skipped then. Unlike
    ''' the wrapper methods below, this path requests no repaint.
    ''' </summary>
    Public Sub DetachSession() Implements IMASFloatContent.DetachSession
        _session = Nothing

        If _disposed OrElse _tooltip Is Nothing Then
            Return
        End If

        _tooltip.HideTooltipImmediate()
    End Sub

    ''' <summary>
    ''' This and the methods below share one pattern: return if disposed, forward the call to the
    ''' tooltip, then invalidate so the change is drawn.
    ''' </summary>
    Friend Sub ShowAt(clientX As Single, clientY As Single, Optional text As String = Nothing)
        If _disposed Then
            Return
        End If

        _tooltip.ShowAt(clientX, clientY, text)
        _invalidate.Invoke()
    End Sub

    Friend Sub ShowForRect(hoverRectClientPx As SkiaSharp.SKRect,
                            clientX As Single,
                            clientY As Single,
                            Optional text As String = Nothing)
        If _disposed Then
            Return
        End If

        _tooltip.ShowForRect(hoverRectClientPx, clientX, clientY, text)
        _invalidate.Invoke()
    End Sub

    Friend Sub UpdatePointer(clientX As Single, clientY As Single)
        If _disposed Then
            Return
        End If

        _tooltip.UpdatePointer(clientX, clientY)
        _invalidate.Invoke()
    End Sub

    Friend Sub HideTooltip()
        If _disposed Then
            Return
        End If

        _tooltip.HideTooltip()
        _invalidate.Invoke()
    End Sub

    Friend Sub HideTooltipImmediate()
        If _disposed Then
            Return
        End If

        _tooltip.HideTooltipImmediate()
        _invalidate.Invoke()
    End Sub

    Friend Sub ClearTooltip()
        If _disposed Then
            Return
        End If

        _tooltip.ClearTooltip()
        _invalidate.Invoke()
    End Sub

    Friend Sub RenderFloat(canvas As SkiaSharp.SKCanvas,
                           ctx As JalriRexContext,
                           boundsPx As SkiaSharp.SKRect) Implements IMASFloatRenderableContent.RenderFloat
        ' A missing canvas or context skips the frame instead of throwing.
        If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing Then
            Return
        End If

        _tooltip.RenderAsFloat(canvas, ctx, boundsPx)
    End Sub

    Private Function MeasureFloatSurface(context As DRAVOLIOSizeContext,
                                        availableSize As SkiaSharp.SKSize,
                                        intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASFloatSurfaceSizeContract.MeasureFloatSurface
        ' The intent is normalized before the standard tooltip sizing rule sees it; the context
        ' and available size are passed through unchanged.
        Return DRAVOLIOFloatSurfaceSizeResolver.ResolveStandardSurface(
            DRAVOLIOFloatSurfaceKind.Tooltip,
            context,
            availableSize,
            DRAVOLIOSize.Normalize(intent))
    End Function

    Public ReadOnly Property AcceptsPointerInput As Boolean Implements IMASFloatInputPolicy.AcceptsPointerInput
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property AcceptsKeyboardInput As Boolean Implements IMASFloatInputPolicy.AcceptsKeyboardInput
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property AcceptsTextInput As Boolean Implements IMASFloatInputPolicy.AcceptsTextInput
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property CloseOnOutsidePointer As Boolean Implements IMASFloatInputPolicy.CloseOnOutsidePointer
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property SwallowOutsidePointer As Boolean Implements IMASFloatInputPolicy.SwallowOutsidePointer
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property CloseOnEscape As Boolean Implements IMASFloatInputPolicy.CloseOnEscape
        Get
            Return False
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then
            Return
        End If

        ' Set before the tooltip is disposed, so the wrapper methods and RenderFloat stop using it
        ' from this point on.
        _disposed = True

        Try
            If _tooltip IsNot Nothing Then
                _tooltip.Dispose()
            End If
        Catch ex As Exception
            ' A failure while disposing the tooltip is logged as diagnostic-only under its own
            ' context key and not rethrown, so the session reference below is still cleared.
            ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(ex,
                                                                        "DRAVOLIOTooltipFloatContent.Dispose.Tooltip",
                                                                        ZenleNor.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                                                                        "Dispose")
        End Try

        _session = Nothing
    End Sub
End Class
End Namespace
