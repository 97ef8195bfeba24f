' Owns the tooltip coordinator for one root host and hands out a DRAVOLIOTooltipTarget token for
' each registration. Tokens call back into RemoveTargetCore when disposed. Changes to the surface
' material are normalized before being stored and forwarded to the coordinator. Material changes,
' removals and clears request a root invalidate so tooltips redraw. After Dispose the Add methods
' throw, while removal and clearing silently do nothing.
Imports System
Imports ZenleNor.Controls
Imports SK = SkiaSharp

Namespace ZenleNor.Host
    ''' <summary>
    ''' Root-owned tooltip aggregation service.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTooltips
        Implements IDisposable

        Private ReadOnly _rootHost As DRAVOLIOSkiaRootHost
        Private ReadOnly _coordinator As DRAVOLIOTooltipCoordinator
        Private _disposed As Boolean
        ''' <summary>
        ''' Starts as "auto". The constructor does not push this value to the coordinator; only the
        ''' setter does.
        ''' </summary>
        Private _surfaceMaterialKey As String = "auto"

        Friend Sub New(rootHost As DRAVOLIOSkiaRootHost)
            If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))
            _rootHost = rootHost
            _coordinator = New DRAVOLIOTooltipCoordinator(rootHost)
        End Sub

        Friend Property SurfaceMaterial As String
            Get
                Return _surfaceMaterialKey
            End Get
            Set(value As String)
                Dim normalized As String = ZenleNor.Rendering.DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.NormalizeForStorage(value)
                ' The value is normalized before comparing, and a match that ignores case returns
                ' early, so setting an equivalent key causes no invalidate.
                If String.Equals(_surfaceMaterialKey, normalized, StringComparison.OrdinalIgnoreCase) Then
                    Return
                End If

                _surfaceMaterialKey = normalized
                _coordinator.SurfaceMaterial = normalized
                _rootHost.RequestInvalidate()
            End Set
        End Property

        Friend Function AddTarget(rectProvider As Func(Of SK.SKRect),
                                  textProvider As Func(Of String)) As DRAVOLIOTooltipTarget

            ThrowIfDisposed()
            If rectProvider Is Nothing Then Throw New ArgumentNullException(NameOf(rectProvider))
            If textProvider Is Nothing Then Throw New ArgumentNullException(NameOf(textProvider))

            ' The coordinator's target is wrapped in a token that points back to Me, which later
            ' removes it.
            Return New DRAVOLIOTooltipTarget(Me, _coordinator.AddTarget(rectProvider, textProvider))
        End Function

        Friend Function AddControlTarget(control As DRAVOLIOControlBase) As DRAVOLIOTooltipTarget

            ThrowIfDisposed()
            If control Is Nothing Then Throw New ArgumentNullException(NameOf(control))

            Return AddControlTarget(control,
                Function() ZenleNor.Layout.DRAVOLIOLayoutSlotBoundsResolver.ResolveFloatAnchorPixel(control, _rootHost.GetDpi()))
        End Function

        Friend Function AddControlTarget(control As DRAVOLIOControlBase,
                                         rectProvider As Func(Of SK.SKRect)) As DRAVOLIOTooltipTarget

            ThrowIfDisposed()
            If control Is Nothing Then Throw New ArgumentNullException(NameOf(control))
            If rectProvider Is Nothing Then Throw New ArgumentNullException(NameOf(rectProvider))

            Dim target As DRAVOLIOTooltipCoordinator.TooltipTarget = _coordinator.AddControlTarget(control, rectProvider)

            Return New DRAVOLIOTooltipTarget(Me, target)
        End Function

        Friend Sub RemoveTargetCore(target As DRAVOLIOTooltipCoordinator.TooltipTarget)
            ' Once disposed, late disposals of issued tokens land here and are ignored.
            If _disposed OrElse target Is Nothing Then Return

            _coordinator.RemoveTarget(target)
            _rootHost.RequestInvalidate()
        End Sub

        Friend Sub ClearTargets()
            If _disposed Then Return

            _coordinator.ClearTargets()
            _rootHost.RequestInvalidate()
        End Sub

        Private Sub ThrowIfDisposed()
            If _disposed Then Throw New ObjectDisposedException(NameOf(DRAVOLIOTooltips))
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            ' Only the coordinator is disposed. Tokens issued earlier are not notified; their
            ' later Dispose calls reach the guard in RemoveTargetCore.
            _disposed = True

            Try
                _coordinator.Dispose()
            Catch ex As Exception
                Call ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOTooltips.Dispose.Coordinator")
            End Try
        End Sub

    End Class

End Namespace
