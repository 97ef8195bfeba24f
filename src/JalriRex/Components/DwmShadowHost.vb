' Ties DwmShadow to one form's lifetime. Attach subscribes to HandleCreated, Shown and FormClosed;
' the first two re-run Apply, and FormClosed disposes the host, which detaches all three handlers.
' Apply copies this host's delay and pulse settings into DwmShadow's shared static properties
' before enabling the shadow on the current handle, so the last host to apply leaves those values
' for every other DwmShadow caller.
Namespace JalriRex.Components

Friend NotInheritable Class DwmShadowHost
  Implements IDisposable

  Private ReadOnly _form As Form
  Private _attached As Boolean
  Private _disposed As Boolean

  Public Sub New(owner As Form)
    If owner Is Nothing Then Throw New ArgumentNullException(NameOf(owner))
    _form = owner
  End Sub

  Public ReadOnly Property Owner As Form
    Get
      Return _form
    End Get
  End Property

  Public ReadOnly Property IsAttached As Boolean
    Get
      Return _attached AndAlso Not _disposed
    End Get
  End Property

  Public Property Mode As DwmShadow.ShadowMode = DwmShadow.ShadowMode.PopupSafe
  Public Property ApplyDelayMs As Integer = 0
  Public Property UsePulseFix As Boolean = False

  ''' <summary>
  ''' Runs once until Detach clears _attached. It applies immediately when the handle already
  ''' exists, because that HandleCreated event has already passed.
  ''' </summary>
  Public Sub Attach()
    If _disposed OrElse _attached Then Exit Sub
    _attached = True

    AddHandler _form.HandleCreated, AddressOf OnHandleCreated
    AddHandler _form.Shown, AddressOf OnShown
    AddHandler _form.FormClosed, AddressOf OnFormClosed

    If _form.IsHandleCreated AndAlso Not _form.IsDisposed Then Apply()
  End Sub

  Public Sub Detach()
    If Not _attached Then Exit Sub
    _attached = False

    Try : RemoveHandler _form.HandleCreated, AddressOf OnHandleCreated : Catch ex As Exception : JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Detach") : End Try
    Try : RemoveHandler _form.Shown, AddressOf OnShown : Catch ex As Exception : JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Detach") : End Try
    Try : RemoveHandler _form.FormClosed, AddressOf OnFormClosed : Catch ex As Exception : JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Detach") : End Try
  End Sub

  Public Sub Apply()
    ' The Try below swallows exceptions from the native calls, so shadow failures do not reach the
    ' form's event handlers.
    If _disposed OrElse _form Is Nothing OrElse _form.IsDisposed OrElse Not _form.IsHandleCreated Then Exit Sub
    Try
      DwmShadow.ApplyDelayMs = Math.Max(0, ApplyDelayMs)
      DwmShadow.UsePulseFix = UsePulseFix
      DwmShadow.Enable(_form.Handle, Mode)
    Catch ex As Exception
      JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Apply")
    End Try
  End Sub

  Private Sub OnHandleCreated(sender As Object, e As EventArgs)
    Apply()
  End Sub

  Private Sub OnShown(sender As Object, e As EventArgs)
    Apply()
  End Sub

  Private Sub OnFormClosed(sender As Object, e As FormClosedEventArgs)
    Dispose()
  End Sub

  ''' <summary>
  ''' _disposed is set before Detach, so IsAttached becomes false and later Attach or Apply calls
  ''' exit early; repeated Dispose calls do nothing.
  ''' </summary>
  Public Sub Dispose() Implements IDisposable.Dispose
    If _disposed Then Exit Sub
    _disposed = True
    Detach()
  End Sub

End Class

End Namespace
