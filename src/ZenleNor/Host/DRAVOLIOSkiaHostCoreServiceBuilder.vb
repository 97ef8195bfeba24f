Option Explicit On
Option Strict On
Option Infer Off

Imports System
Imports System.Windows.Forms
Imports ZenleNor.Controls
Imports ZenleNor.Theming
Imports ZenleNor.Host

Namespace ZenleNor.Host
    ''' <summary>
    ''' Static factory only; the private constructor blocks instances.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSkiaHostCoreServiceBuilder
        Private Sub New()
        End Sub

        ''' <summary>
        ''' onResizeBegin is not validated here and is passed to the runtime as given.
        ''' </summary>
        Friend Shared Function Build(ByVal owner As Form,
                                     ByVal sk As SkiaSharp.Views.Desktop.SKGLControl,
                                     ByVal rebuildAction As Action,
                                     ByVal requestInvalidate As Action,
                                     ByVal onResizeBegin As Action,
                                     ByVal autoHookPointerInput As Boolean) As DRAVOLIOSkiaHostServices
            ' Each of these four arguments is checked before anything is constructed, so a null
            ' one throws ArgumentNullException and no objects are built; autoHookPointerInput
            ' needs no check because it is a Boolean.
            If owner Is Nothing Then Throw New ArgumentNullException(NameOf(owner))
            If sk Is Nothing Then Throw New ArgumentNullException(NameOf(sk))
            If rebuildAction Is Nothing Then Throw New ArgumentNullException(NameOf(rebuildAction))
            If requestInvalidate Is Nothing Then Throw New ArgumentNullException(NameOf(requestInvalidate))

            ' This single ThemeHost instance is passed to the controls layer, the WinForms sink
            ' and the root input coordinator, so all three work against the same theme host.
            Dim themeHost As New ThemeHost()
            ' The same requestInvalidate delegate also goes to the runtime and the input
            ' coordinator below.
            Dim controlsLayer As New ControlsLayer(requestInvalidate)
            ' The controls layer is bound to the theme host before the sink wraps both.
            controlsLayer.SetHost(themeHost)

            Dim controlsSink As New DRAVOLIOSkiaWinFormsControlsLayer(owner, sk, themeHost, controlsLayer)
            Dim runtime As DRAVOLIOSkiaHostRuntime = New DRAVOLIOSkiaHostRuntime(sk, rebuildAction, requestInvalidate, onResizeBegin)
            ' The lambda reads runtime.ResizePulse each time it is invoked rather than copying the
            ' value once, which is why the runtime must be created first.
            Dim rootInput As DRAVOLIOSkiaRootInputCoordinator = New DRAVOLIOSkiaRootInputCoordinator(
                sk,
                themeHost,
                controlsSink,
                Function() runtime.ResizePulse,
                requestInvalidate,
                autoHookPointerInput)

            ' The services object bundles all five pieces built above.
            Return New DRAVOLIOSkiaHostServices(themeHost, controlsLayer, controlsSink, runtime, rootInput)
        End Function

    End Class
End Namespace
