Imports System
Imports JalriRex.Controls
Imports JalriRex.Diagnostics

Namespace JalriRex.Host
	''' <summary>
	''' Represents a managed tooltip registration owned by JalriRex.
	''' The registration is removed automatically even if the host is removed
	''' before the caller disposes the target.
	''' </summary>
	Friend NotInheritable Class DRAVOLIOTooltipTarget
		Implements IDisposable

		Private ReadOnly _owner As DRAVOLIOTooltips
		Private ReadOnly _target As DRAVOLIOTooltipCoordinator.TooltipTarget
		Private _disposed As Boolean

		''' <summary>
		''' The target may be Nothing. In that case IsRegistered is False and Dispose only marks the
		''' instance as disposed.
		''' </summary>
		Friend Sub New(owner As DRAVOLIOTooltips,
						target As DRAVOLIOTooltipCoordinator.TooltipTarget)
			If owner Is Nothing Then Throw New ArgumentNullException(NameOf(owner))
			_owner = owner
			_target = target
		End Sub

		Public ReadOnly Property IsRegistered As Boolean
			Get
				Return Not _disposed AndAlso _target IsNot Nothing
			End Get
		End Property

		Public Sub Remove()
			Dispose()
		End Sub

		Public Sub Dispose() Implements IDisposable.Dispose
			If _disposed Then Return
			' The flag is set before removal, so a removal that throws is never retried. Its
			' exception is swallowed and does not escape Dispose.
			_disposed = True
			Try
				If _target IsNot Nothing Then _owner.RemoveTargetCore(_target)
			Catch ex As Exception
				DRAVOLIOExceptionSilencer.Swallow(ex)
			End Try
		End Sub

	End Class
End Namespace
