' Mirrors native WinForms controls supplied by custom-drawn controls onto the owner form. Each
' sync walks the custom control tree. For every node implementing IMASWinFormsNativeControlHost,
' it adds that node's native controls to the form's Controls and sets their Visible and Enabled to
' whether the node and all its ancestors are visible and enabled. It requests a layout update only
' when that state or a size-and-bounds signature changed. Native controls not reported during a
' pass are taken off the form. The per-control and per-provider caches persist between passes,
' while the alive sets are rebuilt by each pass before the dead-control sweep reads them.
Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports System.Windows.Forms
Imports ZenleNor.Controls
Imports ZenleNor.Diagnostics
Imports ZenleNor.Theming

Namespace ZenleNor.Host
    Friend NotInheritable Class DRAVOLIOWinFormsNativeControlSync
        Implements IDisposable

        Private ReadOnly _owner As Form
        Private ReadOnly _hostSurface As Control
        ''' <summary>
        ''' Native controls this class registered on the owner; only these are ever removed from it.
        ''' </summary>
        Private ReadOnly _registered As New HashSet(Of Control)()
        ''' <summary>
        ''' Scratch sets reused by every pass, holding the native controls and providers seen during
        ''' the current walk; anything missing from them when the walk ends is treated as gone.
        ''' </summary>
        Private ReadOnly _alive As New HashSet(Of Control)()
        Private ReadOnly _aliveProviders As New HashSet(Of IMASWinFormsNativeControlHost)()
        ''' <summary>
        ''' Last Visible/Enabled value written per native control, so the properties are only set on
        ''' change.
        ''' </summary>
        Private ReadOnly _lastNativeActive As New Dictionary(Of Control, Boolean)()
        ''' <summary>
        ''' Signature at which each provider last had a layout update requested.
        ''' </summary>
        Private ReadOnly _lastProviderSignature As New Dictionary(Of IMASWinFormsNativeControlHost, Integer)()
        Private _disposed As Boolean

        Friend Sub New(owner As Form, hostSurface As Control)
            If owner Is Nothing Then Throw New ArgumentNullException(NameOf(owner))
            If hostSurface Is Nothing Then Throw New ArgumentNullException(NameOf(hostSurface))

            _owner = owner
            _hostSurface = hostSurface
        End Sub

        Friend ReadOnly Property HasRegisteredNativeControls As Boolean
            Get
                Return _registered.Count > 0
            End Get
        End Property

        Friend Sub SyncRoots(roots As IEnumerable(Of DRAVOLIOControlBase), ctx As JalriRexContext)
            If _disposed OrElse ctx Is Nothing Then Return
            If _owner Is Nothing OrElse _owner.IsDisposed Then Return
            If _hostSurface Is Nothing OrElse _hostSurface.IsDisposed Then Return

            _alive.Clear()
            _aliveProviders.Clear()

            If roots IsNot Nothing Then
                For Each root As DRAVOLIOControlBase In roots
                    SyncControlRecursive(root, ctx, _alive, parentAvailable:=True)
                Next
            End If

            RemoveDeadNativeControls(_alive)
        End Sub

        ''' <summary>
        ''' Treats the given root as the whole tree: native controls under any other root are
        ''' removed at the end, exactly as if those roots had vanished.
        ''' </summary>
        Friend Sub SyncRoot(root As DRAVOLIOControlBase, ctx As JalriRexContext)
            If _disposed OrElse ctx Is Nothing Then Return
            If _owner Is Nothing OrElse _owner.IsDisposed Then Return
            If _hostSurface Is Nothing OrElse _hostSurface.IsDisposed Then Return

            _alive.Clear()
            _aliveProviders.Clear()

            SyncControlRecursive(root, ctx, _alive, parentAvailable:=True)
            RemoveDeadNativeControls(_alive)
        End Sub

        ''' <summary>
        ''' Detaches every registered control from the owner without disposing it and forgets all
        ''' caches, so the next sync re-adds controls and re-applies state and layout from scratch.
        ''' </summary>
        Friend Sub RemoveAll()
            If _disposed Then Return

            For Each nativeControl As Control In _registered
                If nativeControl Is Nothing Then Continue For
                If nativeControl.IsDisposed Then Continue For
                If _owner Is Nothing OrElse _owner.IsDisposed Then Continue For
                If _owner.Controls.Contains(nativeControl) Then
                    _owner.Controls.Remove(nativeControl)
                End If
            Next

            _registered.Clear()
            _lastNativeActive.Clear()
            _lastProviderSignature.Clear()
            _alive.Clear()
            _aliveProviders.Clear()
        End Sub

        Private Sub SyncControlRecursive(
            ctrl As DRAVOLIOControlBase,
            ctx As JalriRexContext,
            alive As HashSet(Of Control),
            parentAvailable As Boolean)
            If ctrl Is Nothing OrElse alive Is Nothing Then Return

            ' A node counts as active only if it and every ancestor are visible and enabled; a
            ' visible provider inside a hidden panel receives False, so its native controls are
            ' hidden too.
            Dim controlActive As Boolean = ctrl.Visible AndAlso ctrl.Enabled
            Dim subtreeActive As Boolean = parentAvailable AndAlso controlActive

            Dim provider As IMASWinFormsNativeControlHost = TryCast(ctrl, IMASWinFormsNativeControlHost)
            If provider IsNot Nothing Then
                SyncProvider(provider, ctx, alive, subtreeActive)
            End If

            ' Ordinary children and the child layer are both walked with the same inherited flag.
            For Each child As DRAVOLIOControlBase In ctrl.GetChildrenSnapshotInternal()
                SyncControlRecursive(child, ctx, alive, subtreeActive)
            Next

            If ctrl.HasChildLayerInternal() Then
                For Each child As DRAVOLIOControlBase In ctrl.ChildLayerInternal.GetSnapshot()
                    SyncControlRecursive(child, ctx, alive, subtreeActive)
                Next
            End If
        End Sub

        Private Sub SyncProvider(
            provider As IMASWinFormsNativeControlHost,
            ctx As JalriRexContext,
            alive As HashSet(Of Control),
            isActive As Boolean)
            If provider Is Nothing OrElse ctx Is Nothing OrElse alive Is Nothing Then Return

            ' Recorded before NativeControls is read, so a provider whose getter throws still
            ' keeps its cached signature.
            _aliveProviders.Add(provider)

            Dim nativeControls As IEnumerable(Of Control) = Nothing
            Try
                nativeControls = provider.NativeControls
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex)
                nativeControls = Nothing
            End Try

            Dim changedNativeState As Boolean = False

            If nativeControls IsNot Nothing Then
                For Each nativeControl As Control In nativeControls
                    If nativeControl Is Nothing Then Continue For
                    If nativeControl.IsDisposed Then Continue For

                    ' Inactive controls are still marked alive: they stay on the form, hidden and
                    ' disabled, rather than being removed.
                    alive.Add(nativeControl)

                    If EnsureRegistered(nativeControl) Then
                        changedNativeState = True
                    End If

                    Dim wasVisible As Boolean = False
                    ' A missing cache entry forces the first write, so a newly seen control always
                    ' gets its state set; despite its name, wasVisible holds the last active
                    ' value.
                    If Not _lastNativeActive.TryGetValue(nativeControl, wasVisible) OrElse wasVisible <> isActive Then
                        nativeControl.Visible = isActive
                        nativeControl.Enabled = isActive
                        _lastNativeActive(nativeControl) = isActive
                        changedNativeState = True
                    End If
                Next
            End If

            ' Inactive providers get no layout calls and keep their old signature; on reactivation
            ' the Visible/Enabled change sets changedNativeState, which forces a layout anyway.
            If isActive Then
                Dim signature As Integer = BuildProviderSignature(provider, ctx)
                Dim lastSignature As Integer = 0

                If changedNativeState OrElse
                   Not _lastProviderSignature.TryGetValue(provider, lastSignature) OrElse
                   lastSignature <> signature Then

                    Try
                        provider.UpdateNativeControlLayout(ctx, _hostSurface)
                    Catch ex As Exception
                        DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex)
                    End Try

                    ' Stored even when the update throws, so the same inputs do not trigger
                    ' another attempt.
                    _lastProviderSignature(provider) = signature
                End If
            End If
        End Sub

        ''' <summary>
        ''' Returns True only on first registration, which forces a layout update for the provider;
        ''' a control already in the owner's Controls is registered without being added again.
        ''' </summary>
        Private Function EnsureRegistered(nativeControl As Control) As Boolean
            If nativeControl Is Nothing OrElse nativeControl.IsDisposed Then Return False
            If _owner Is Nothing OrElse _owner.IsDisposed Then Return False
            If _registered.Contains(nativeControl) Then Return False

            _registered.Add(nativeControl)

            If Not _owner.Controls.Contains(nativeControl) Then
                _owner.Controls.Add(nativeControl)
                ' Puts the new control at the top of the z-order among the owner's child controls.
                nativeControl.BringToFront()
            End If

            Return True
        End Function

        ''' <summary>
        ''' Rolling 17/31 hash over host client size, Dpi and, for custom controls, bounds and
        ''' flags. Each step multiplies in Long and masks to 31 bits before CInt, so the conversion
        ''' cannot overflow. For example, 17*31 = 527, and a client width of 800 gives 527 Xor 800 =
        ''' 303. Floats are scaled by 100 and rounded, so a Dpi of 1.5 contributes 150 and changes
        ''' under about 0.005 may leave the signature unchanged.
        ''' </summary>
        Private Function BuildProviderSignature(provider As IMASWinFormsNativeControlHost, ctx As JalriRexContext) As Integer
            Dim sig As Integer = 17
            sig = CInt((CLng(sig) * 31L) And &H7FFFFFFFL) Xor _hostSurface.ClientSize.Width
            sig = CInt((CLng(sig) * 31L) And &H7FFFFFFFL) Xor _hostSurface.ClientSize.Height
            sig = CInt((CLng(sig) * 31L) And &H7FFFFFFFL) Xor CInt(ctx.Dpi * 100.0F)

            Dim owner As DRAVOLIOControlBase = TryCast(provider, DRAVOLIOControlBase)
            If owner IsNot Nothing Then
                Dim b As SkiaSharp.SKRect = owner.BoundsLogical

                sig = CInt((CLng(sig) * 31L) And &H7FFFFFFFL) Xor CInt(b.Left * 100.0F)
                sig = CInt((CLng(sig) * 31L) And &H7FFFFFFFL) Xor CInt(b.Top * 100.0F)
                sig = CInt((CLng(sig) * 31L) And &H7FFFFFFFL) Xor CInt(b.Right * 100.0F)
                sig = CInt((CLng(sig) * 31L) And &H7FFFFFFFL) Xor CInt(b.Bottom * 100.0F)
                sig = CInt((CLng(sig) * 31L) And &H7FFFFFFFL) Xor If(owner.Visible, 1, 0)
                sig = CInt((CLng(sig) * 31L) And &H7FFFFFFFL) Xor If(owner.Enabled, 1, 0)
            End If

            Return sig
        End Function

        Private Sub RemoveDeadNativeControls(alive As HashSet(Of Control))
            If alive Is Nothing Then Return

            If _registered.Count = 0 Then
                RemoveDeadProviderSignatures()
                Return
            End If

            ' Collected first because the HashSet cannot be modified while it is being enumerated.
            Dim dead As New List(Of Control)()

            For Each nativeControl As Control In _registered
                If nativeControl Is Nothing OrElse nativeControl.IsDisposed Then
                    dead.Add(nativeControl)
                    Continue For
                End If

                If Not alive.Contains(nativeControl) Then
                    dead.Add(nativeControl)
                End If
            Next

            For Each nativeControl As Control In dead
                If nativeControl IsNot Nothing AndAlso
                   Not nativeControl.IsDisposed AndAlso
                   _owner IsNot Nothing AndAlso
                   Not _owner.IsDisposed AndAlso
                   _owner.Controls.Contains(nativeControl) Then
                    ' Taken off the form but not disposed.
                    _owner.Controls.Remove(nativeControl)
                End If

                _registered.Remove(nativeControl)
                _lastNativeActive.Remove(nativeControl)
            Next

            ' Also reached through the early return above, so providers that left the tree are
            ' forgotten either way and get a fresh layout if they come back.
            RemoveDeadProviderSignatures()
        End Sub

        Private Sub RemoveDeadProviderSignatures()
            If _lastProviderSignature.Count = 0 Then Return

            Dim deadProviders As New List(Of IMASWinFormsNativeControlHost)()

            For Each provider As IMASWinFormsNativeControlHost In _lastProviderSignature.Keys
                If Not _aliveProviders.Contains(provider) Then
                    deadProviders.Add(provider)
                End If
            Next

            For Each provider As IMASWinFormsNativeControlHost In deadProviders
                _lastProviderSignature.Remove(provider)
            Next
        End Sub

        ''' <summary>
        ''' RemoveAll runs before the flag is set because it does nothing once disposed; the flag is
        ''' set even if RemoveAll throws.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return

            Try
                RemoveAll()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex)
            End Try

            _disposed = True
        End Sub
    End Class
End Namespace
