' Bundles what the layout applier needs from a host: the controls layer, the logical viewport, an
' optional theme context and an optional invalidate callback. FromRootHost fills these from a root
' host.
Imports System
Imports SkiaSharp
Imports ZenleNor.Controls
Imports ZenleNor.Host
Imports ZenleNor.Theming

Namespace ZenleNor.Composition
    Friend NotInheritable Class DRAVOLIOLayoutApplyTarget
        Inherits Object

        ''' <summary>
        ''' Never Nothing, because the constructor throws first.
        ''' </summary>
        Friend ReadOnly Property ControlsLayer As ControlsLayer
        Friend ReadOnly Property ViewportLogical As SKRect
        Friend ReadOnly Property ThemeContext As JalriRexContext
        ''' <summary>
        ''' May be Nothing; the applier checks for that before invoking it.
        ''' </summary>
        Friend ReadOnly Property RequestInvalidate As Action

        Friend Sub New(
                       controlsLayer As ControlsLayer,
                       viewportLogical As SKRect,
                       Optional themeContext As JalriRexContext = Nothing,
                       Optional requestInvalidate As Action = Nothing)
            If controlsLayer Is Nothing Then
                Throw New ArgumentNullException(NameOf(controlsLayer))
            End If

            _ControlsLayer = controlsLayer
            _ViewportLogical = viewportLogical
            _ThemeContext = themeContext
            _RequestInvalidate = requestInvalidate
        End Sub

        ''' <summary>
        ''' Takes the surface viewport in pixels, with the top inset applied, and converts it to
        ''' logical units. The theme is whatever TryGetContext returns. The callback is bound to
        ''' this root host's RequestInvalidate.
        ''' </summary>
        Friend Shared Function FromRootHost(rootHost As DRAVOLIOSkiaRootHost, Optional topInsetLogical As Single = 0F) As DRAVOLIOLayoutApplyTarget
            If rootHost Is Nothing Then
                Throw New ArgumentNullException(NameOf(rootHost))
            End If

            Dim viewportPx As SKRect = rootHost.GetSurfaceViewportPx(topInsetLogical)
            Dim logicalViewport As SKRect = rootHost.PxToLogical(viewportPx)
            Dim currentTheme As JalriRexContext = rootHost.ThemeHostCore.TryGetContext()
            Return New DRAVOLIOLayoutApplyTarget(
                rootHost.ControlsLayerCore,
                logicalViewport,
                currentTheme,
                AddressOf rootHost.RequestInvalidate)
        End Function
    End Class
End Namespace
