' Keeps one tooltip's adorner registration with the overlay service in step with whether the
' tooltip should be shown. Ensure registers the content once under a per-instance key and only
' updates bounds on later calls. It closes the adorner when there is no theme context, the tooltip
' no longer wants to be alive, or an interactive overlay is open. _registered tracks whether the
' service holds the adorner, and NotifyClosed clears it when the service closed the adorner
' itself.
Imports System
Imports JalriRex.Theming
Imports SkiaSharp
Imports JalriRex.Overlay

Namespace JalriRex.Controls

    ''' <summary>
    ''' Internal helper that owns DRAVOLIOTooltip adorner registration with <see cref="OverlayService"/>.
    ''' Keeps registration policy and bounds refresh logic out of the control core.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTooltipAdornerHost

        Private ReadOnly _owner As DRAVOLIOTooltip
        ''' <summary>
        ''' The GUID makes the key unique per host, so several tooltips can hold adorners in the
        ''' same service.
        ''' </summary>
        Private ReadOnly _adornerKey As String = "DRAVOLIOTooltip:" & Guid.NewGuid().ToString("N")
        Private _adornerContent As DRAVOLIOTooltipOverlayContent
        Private _registered As Boolean

        Public Sub New(owner As DRAVOLIOTooltip)
            If owner Is Nothing Then Throw New ArgumentNullException(NameOf(owner))
            _owner = owner
        End Sub

        Public ReadOnly Property IsRegistered As Boolean
            Get
                Return _registered
            End Get
        End Property

        Public Sub Ensure(ctx As JalriRex.Theming.ThemeContext,
                         ov As JalriRex.Overlay.OverlayService,
                         bounds As SkiaSharp.SKRect,
                         wantsAlive As Boolean)
            ' Without a service there is nothing to close, so only the local registration flag is
            ' dropped.
            If ov Is Nothing Then
                _registered = False
                Return
            End If

            If ctx Is Nothing OrElse Not wantsAlive Then
                Close(ov)
                Return
            End If

            ' The tooltip's adorner is closed while any interactive overlay is open.
            If ov.HasInteractiveOverlay Then
                Close(ov)
                Return
            End If

            ' The content is created lazily once and reused when the adorner is registered again.
            If _adornerContent Is Nothing Then
                _adornerContent = New DRAVOLIOTooltipOverlayContent(_owner)
            End If

            If Not _registered Then
                ov.ShowAdorner(_adornerKey, _adornerContent, bounds)
                _registered = True
                Return
            End If

            ' The adorner is already registered, so only its rectangle is moved.
            ov.SetAdornerBounds(_adornerKey, bounds)
        End Sub

        Public Sub Close(ov As JalriRex.Overlay.OverlayService)
            If ov IsNot Nothing AndAlso _registered Then
                ov.CloseAdorner(_adornerKey)
            End If
            ' The flag is cleared even when ov is Nothing, which leaves any existing service
            ' registration untouched.
            _registered = False
        End Sub

        Public Sub NotifyClosed()
            _registered = False
        End Sub

    End Class

End Namespace
