' Packages what a layout pass needs from a root host: its controls layer, its viewport in logical
' units, its theme context and its invalidate callback. FromRootHost is the usual entry point. It
' reads the host's pixel viewport, converts it once, and passes everything to the constructor, so
' the stored viewport is a snapshot that does not follow later host resizes.
Option Strict On
Option Explicit On

Imports SkiaSharp
Imports JalriRex.Controls
Imports JalriRex.Host
Imports JalriRex.Theming

Namespace JalriRex.Composition

    ''' <summary>
    ''' Internal layout local application target that bridges Root Host geometry to ControlsLayer.
    ''' This type does not own a canvas, brain or Begin/Advance/Draw loop.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOLayoutApplyTarget
        Friend ReadOnly Property ControlsLayer As ControlsLayer
        Public ReadOnly Property ViewportLogical As SKRect
        Friend ReadOnly Property ThemeContext As ThemeContext
        Public ReadOnly Property RequestInvalidate As Action

        Friend Sub New(controlsLayer As ControlsLayer,
                       viewportLogical As SKRect,
                       Optional themeContext As ThemeContext = Nothing,
                       Optional requestInvalidate As Action = Nothing)
            ' Only the controls layer is required. Theme context and invalidate callback may stay
            ' Nothing, so consumers must check them before use.
            If controlsLayer Is Nothing Then Throw New ArgumentNullException(NameOf(controlsLayer))
            Me.ControlsLayer = controlsLayer
            Me.ViewportLogical = viewportLogical
            Me.ThemeContext = themeContext
            Me.RequestInvalidate = requestInvalidate
        End Sub

        Friend Shared Function FromRootHost(rootHost As DRAVOLIOSkiaRootHost, Optional topInsetLogical As Single = 0.0F) As DRAVOLIOLayoutApplyTarget
            If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))

            ' The inset is given in logical units but the returned rectangle is in pixels, so it
            ' is converted through the same host before it is stored.
            Dim surfaceBounds As SKRect = rootHost.GetSurfaceViewportPx(topInsetLogical)
            Dim logicalBounds As SKRect = rootHost.PxToLogical(surfaceBounds)
            Dim context As ThemeContext = rootHost.ThemeHostCore.TryGetContext()
            Return New DRAVOLIOLayoutApplyTarget(
                rootHost.ControlsLayerCore,
                logicalBounds,
                context,
                AddressOf rootHost.RequestInvalidate)
        End Function
    End Class

End Namespace
