' Wraps one tooltip-runtime target in a disposable handle, so the caller can take its tooltip out
' once through either Remove or Dispose.
Imports JalriRex.Diagnostics
Imports JalriRex.Host

Namespace JalriRex.Application
    ''' <summary>
    ''' Unified handle for an application-scope tooltip target.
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
                ' False once disposed, and also false if the handle was created around no target.
                Return Not _disposed AndAlso _target IsNot Nothing
            End Get
        End Property

        Public Sub Remove()
            Dispose()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            ' The flag is set before the runtime is called, so a Remove that throws still leaves
            ' the handle disposed and is not retried; the exception goes to the silencer instead
            ' of the caller.
            _disposed = True

            Try
                If _target IsNot Nothing Then _target.Remove()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try
        End Sub
    End Class
End Namespace
