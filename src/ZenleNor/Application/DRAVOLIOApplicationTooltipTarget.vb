' Wraps one tooltip target in a handle that callers can unregister through IDisposable. Remove and
' Dispose share one path: the first call detaches the target, and later calls do nothing.
Imports ZenleNor.Diagnostics
Imports ZenleNor.Host

Namespace ZenleNor.Application

    ''' <summary>
    ''' Application-level handle for a registered window tooltip target.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOApplicationTooltipTarget
        Implements IDisposable

        Private ReadOnly _target As DRAVOLIOTooltipTarget
        Private _disposed As Boolean

        Friend Sub New(target As DRAVOLIOTooltipTarget)
            _target = target
        End Sub

        Public ReadOnly Property IsRegistered As Boolean
            Get
                ' Reads False once the handle is disposed, or when it was built around a null
                ' target.
                Return Not _disposed AndAlso _target IsNot Nothing
            End Get
        End Property

        Public Sub Remove()
            Dispose()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            ' The flag is set before removal, so a Remove that throws still leaves the handle
            ' disposed and is not retried.
            _disposed = True

            Try
                If _target IsNot Nothing Then _target.Remove()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "DRAVOLIOApplicationTooltipTarget.Dispose.Remove", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, "Dispose", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Application\Facade\DRAVOLIOApplicationTooltipTarget.vb", 42)
            End Try
        End Sub

    End Class

End Namespace
