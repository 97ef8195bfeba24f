' Holds one verification capture's drawing resources (a bitmap, the canvas that draws into it, a
' theme host and a controls layer) and runs the draw pass over them. A scene builder adds extra
' renderers through AddAfterLayerRenderer. RenderLayerAndAfterLayer then draws the layer first and
' those renderers after it, all on the same canvas. DetachBitmap hands the finished bitmap out
' before Dispose releases whatever is still held.
Option Explicit On
Option Strict On

Imports System.ComponentModel
Imports ZenleNor.Controls
Imports SkiaSharp

Namespace ZenleNor.Verification
Friend NotInheritable Class DRAVOLIORenderVerificationCaptureContext
    Implements IDisposable

    ''' <summary>
    ''' These run in the order they were added, each after the layer has drawn, so they paint on top
    ''' of it.
    ''' </summary>
    Private ReadOnly _afterLayerRenderers As New List(Of Action(Of DRAVOLIORenderVerificationCaptureContext))()
    Private ReadOnly _themeHost As Theming.ThemeHost

    Private _bitmap As SKBitmap
    Private _canvas As SKCanvas
    Private _disposed As Boolean

    ''' <summary>
    ''' Takes ownership of the bitmap, canvas, theme host and layer; Dispose releases all of them
    ''' except a bitmap that has already been detached.
    ''' </summary>
    Friend Sub New(scenario As DRAVOLIORenderVerificationScenario,
                   bitmap As SKBitmap,
                   canvas As SKCanvas,
                   themeHost As Theming.ThemeHost,
                   layer As ControlsLayer)
        If scenario Is Nothing Then Throw New ArgumentNullException(NameOf(scenario))
        If bitmap Is Nothing Then Throw New ArgumentNullException(NameOf(bitmap))
        If canvas Is Nothing Then Throw New ArgumentNullException(NameOf(canvas))
        If themeHost Is Nothing Then Throw New ArgumentNullException(NameOf(themeHost))
        If layer Is Nothing Then Throw New ArgumentNullException(NameOf(layer))

        Me.Scenario = scenario
        _bitmap = bitmap
        _canvas = canvas
        _themeHost = themeHost
        Me.Layer = layer
    End Sub

    Friend ReadOnly Property Scenario As DRAVOLIORenderVerificationScenario

    Friend ReadOnly Property Canvas As SKCanvas
        Get
            ThrowIfDisposed()
            Return _canvas
        End Get
    End Property

    Friend ReadOnly Property Layer As ControlsLayer

    Friend ReadOnly Property ThemeContext As Theming.JalriRexContext
        Get
            ThrowIfDisposed()
            Return _themeHost.Context
        End Get
    End Property

    Friend Sub AddAfterLayerRenderer(renderer As Action(Of DRAVOLIORenderVerificationCaptureContext))
        ThrowIfDisposed()
        ' A null renderer is ignored rather than rejected.
        If renderer IsNot Nothing Then _afterLayerRenderers.Add(renderer)
    End Sub

    Friend Sub RenderLayerAndAfterLayer()
        ThrowIfDisposed()
        Layer.Render(Canvas, ThemeContext)

        For Each renderer As Action(Of DRAVOLIORenderVerificationCaptureContext) In _afterLayerRenderers
            renderer.Invoke(Me)
        Next
    End Sub

    ''' <summary>
    ''' Clearing the field hands ownership to the caller, so Dispose no longer releases the returned
    ''' bitmap; a second call returns Nothing.
    ''' </summary>
    Friend Function DetachBitmap() As SKBitmap
        ThrowIfDisposed()
        Dim result = _bitmap
        _bitmap = Nothing
        Return result
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Repeat calls do nothing; the flag is set first, so from here on Canvas, ThemeContext and
        ' the other guarded members throw.
        If _disposed Then Return
        _disposed = True

        If Layer IsNot Nothing Then
            Layer.Dispose()
        End If
        If _canvas IsNot Nothing Then
            _canvas.Dispose()
            _canvas = Nothing
        End If
        If _themeHost IsNot Nothing Then
            _themeHost.Dispose()
        End If
        If _bitmap IsNot Nothing Then
            _bitmap.Dispose()
            _bitmap = Nothing
        End If
    End Sub

    Private Sub ThrowIfDisposed()
        If _disposed Then Throw New ObjectDisposedException(GetType(DRAVOLIORenderVerificationCaptureContext).Name)
    End Sub

End Class
End Namespace
