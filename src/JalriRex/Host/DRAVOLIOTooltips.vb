Imports System
Imports SkiaSharp
Imports JalriRex.Controls
Imports JalriRex.Diagnostics

Namespace JalriRex.Host
	''' <summary>
	''' Per-host tooltip API.  Tooltips are not global state.  Each root host
	''' owns one instance, and this type forwards registrations/removals to that host's
	''' DRAVOLIOTooltipCoordinator.
	''' </summary>
	Friend NotInheritable Class DRAVOLIOTooltips
		Implements IDisposable

		Private ReadOnly _rootHost As DRAVOLIOSkiaRootHost
		Private ReadOnly _coordinator As DRAVOLIOTooltipCoordinator
		Private _disposed As Boolean

		Friend Sub New(rootHost As DRAVOLIOSkiaRootHost)
			If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))
			_rootHost = rootHost
			_coordinator = New DRAVOLIOTooltipCoordinator(rootHost)
		End Sub

		''' <summary>
		''' Adds a rectangle-based tooltip target owned by this host.
		''' </summary>
		Friend Function AddTarget(rectProvider As Func(Of SKRect),
								  textProvider As Func(Of String)) As DRAVOLIOTooltipTarget
			' The disposed check runs before argument validation, so calls on a disposed instance
			' always throw ObjectDisposedException.
			ThrowIfDisposed()
			If rectProvider Is Nothing Then Throw New ArgumentNullException(NameOf(rectProvider))
			If textProvider Is Nothing Then Throw New ArgumentNullException(NameOf(textProvider))
			' The wrapper returned here owns removal. Disposing it routes back through
			' RemoveTargetCore on this instance.
			Return New DRAVOLIOTooltipTarget(Me, _coordinator.AddTarget(rectProvider, textProvider))
		End Function

		''' <summary>
		''' Adds a tooltip target for a custom-drawn control owned by this host.
		''' </summary>
		Friend Function AddControlTarget(control As ControlsBase,
										 rectProvider As Func(Of SKRect)) As DRAVOLIOTooltipTarget
			ThrowIfDisposed()
			If control Is Nothing Then Throw New ArgumentNullException(NameOf(control))
			If rectProvider Is Nothing Then Throw New ArgumentNullException(NameOf(rectProvider))
			Return New DRAVOLIOTooltipTarget(Me, _coordinator.AddControlTarget(control, rectProvider))
		End Function

		''' <summary>Removes one previously registered tooltip target without exposing coordinator internals.</summary>
		Friend Sub RemoveTargetCore(target As DRAVOLIOTooltipCoordinator.TooltipTarget)
			' After this instance is disposed, removal is a silent no-op, so targets that outlive
			' the host can still be disposed without throwing.
			If _disposed OrElse target Is Nothing Then Return
			_coordinator.RemoveTarget(target)
			' Each removal requests a repaint so the change shows on screen.
			_rootHost.RequestInvalidate()
		End Sub

		''' <summary>Removes all tooltip targets registered on this host.</summary>
		Friend Sub ClearTargets()
			If _disposed Then Return
			_coordinator.ClearTargets()
			_rootHost.RequestInvalidate()
		End Sub

		Private Sub ThrowIfDisposed()
			If _disposed Then Throw New ObjectDisposedException(NameOf(DRAVOLIOTooltips))
		End Sub

		''' <summary>
		''' After disposal, AddTarget and AddControlTarget throw, while RemoveTargetCore and
		''' ClearTargets return without doing anything. Coordinator disposal failures are swallowed.
		''' </summary>
		Public Sub Dispose() Implements IDisposable.Dispose
			If _disposed Then Return
			_disposed = True
			Try
				_coordinator.Dispose()
			Catch ex As Exception
				DRAVOLIOExceptionSilencer.Swallow(ex)
			End Try
		End Sub

	End Class
End Namespace
