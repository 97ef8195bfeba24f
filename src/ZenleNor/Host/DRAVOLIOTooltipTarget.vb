' Holds one coordinator target together with the DRAVOLIOTooltips that issued it, so that Dispose
' or Remove unregisters it at most once through RemoveTargetCore, with failures swallowed as
' diagnostics.
Imports System
Imports ZenleNor.Controls
Imports ZenleNor.Diagnostics

Namespace ZenleNor.Host
    ''' <summary>
    ''' Opaque tooltip target ownership token returned by <see cref="DRAVOLIOTooltips"/>.
    ''' Disposing the token removes the target from the owning root UI system.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTooltipTarget
        Implements IDisposable

        Private ReadOnly _owner As DRAVOLIOTooltips
        Private ReadOnly _target As DRAVOLIOTooltipCoordinator.TooltipTarget
        Private _disposed As Boolean

        Friend Sub New(owner As DRAVOLIOTooltips, target As DRAVOLIOTooltipCoordinator.TooltipTarget)
            If owner Is Nothing Then Throw New ArgumentNullException(NameOf(owner))
            _owner = owner
            ' The target may be Nothing. Such a token never reports as registered, and disposing
            ' it only sets the flag.
            _target = target
        End Sub

        Friend ReadOnly Property IsRegistered As Boolean
            Get
                Return Not _disposed AndAlso _target IsNot Nothing
            End Get
        End Property

        Friend Sub Remove()
            Dispose()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            ' The flag is set before removal, so repeated Dispose or Remove calls are no-ops even
            ' when the first removal threw.
            _disposed = True

            Try
                If _target IsNot Nothing Then
                    _owner.RemoveTargetCore(_target)
                End If
            Catch ex As Exception
                Call DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOTooltipTarget.Dispose.Remove")
            End Try
        End Sub

    End Class

End Namespace
