' Keeps real WinForms controls, supplied by custom controls that implement
' IMASWinFormsNativeControlHost, in step with the custom control tree drawn on a host surface. A
' sync walks the tree from one or more roots and adds each provider's native controls to the owner
' form once. It sets their Visible and Enabled from whether the provider and all its ancestors are
' visible and enabled, and asks active providers to lay them out only when their signature or
' native set changed. Native controls not reached in a pass are removed from the form and
' forgotten, and signatures of unreached providers are pruned; _alive and _seenProviders are
' shared fields cleared at the start of each pass.
Option Strict On
Option Explicit On

Imports System.Windows.Forms
Imports JalriRex.Controls
Imports JalriRex.Diagnostics
Imports JalriRex.Theming

Namespace JalriRex.Host
    Friend NotInheritable Class DRAVOLIOWinFormsNativeControlSync
        Implements IDisposable

        Private ReadOnly _owner As Form
        Private ReadOnly _hostSurface As Control
        ''' <summary>
        ''' Native controls this class added to the owner form or found already there; removal and
        ''' pruning only ever touch controls in this set.
        ''' </summary>
        Private ReadOnly _registered As New HashSet(Of Control)()
        ''' <summary>
        ''' Native controls reached during the current pass; any registered control missing from it
        ''' at the end of the pass is removed.
        ''' </summary>
        Private ReadOnly _alive As New HashSet(Of Control)()
        ''' <summary>
        ''' The last Visible and Enabled value written for each native control, so the properties
        ''' are assigned only when the computed state changes.
        ''' </summary>
        Private ReadOnly _lastNativeActive As New Dictionary(Of Control, Boolean)()
        ''' <summary>
        ''' The last layout signature for each provider; a matching signature with no new or
        ''' state-changed native control skips UpdateNativeControlLayout.
        ''' </summary>
        Private ReadOnly _lastProviderSignature As New Dictionary(Of IMASWinFormsNativeControlHost, Integer)()
        ''' <summary>
        ''' Providers reached in the current pass, used to drop the stored signatures of providers
        ''' no longer in the tree.
        ''' </summary>
        Private ReadOnly _seenProviders As New HashSet(Of IMASWinFormsNativeControlHost)()
        Private _disposed As Boolean

        Public Sub New(owner As Form, hostSurface As Control)
            If owner Is Nothing Then Throw New ArgumentNullException(NameOf(owner))
            If hostSurface Is Nothing Then Throw New ArgumentNullException(NameOf(hostSurface))

            _owner = owner
            _hostSurface = hostSurface
        End Sub

        Friend Sub SyncRoots(roots As IEnumerable(Of ControlsBase), ctx As ThemeContext)
            If _disposed Then Exit Sub
            If ctx Is Nothing Then Exit Sub
            If _owner Is Nothing OrElse _owner.IsDisposed Then Exit Sub
            If _hostSurface Is Nothing OrElse _hostSurface.IsDisposed Then Exit Sub

            _alive.Clear()
            _seenProviders.Clear()

            ' A Nothing roots sequence still runs removal with an empty alive set, so every
            ' registered native control is taken off the form.
            If roots IsNot Nothing Then
                For Each root In roots
                    SyncControlRecursive(root, ctx, _alive, True)
                Next
            End If

            RemoveDeadNativeControls(_alive)
            PruneProviderSignatures()
        End Sub

        Friend Sub SyncRoot(root As ControlsBase, ctx As ThemeContext)
            If _disposed Then Exit Sub
            If ctx Is Nothing Then Exit Sub
            If _owner Is Nothing OrElse _owner.IsDisposed Then Exit Sub
            If _hostSurface Is Nothing OrElse _hostSurface.IsDisposed Then Exit Sub

            _alive.Clear()
            _seenProviders.Clear()

            ' Native controls that live outside this root are not marked alive, so this pass
            ' removes them from the form.
            SyncControlRecursive(root, ctx, _alive, True)

            RemoveDeadNativeControls(_alive)
            PruneProviderSignatures()
        End Sub

        Private Sub PruneProviderSignatures()
            ' Keys are collected first because a Dictionary cannot be changed while its keys are
            ' being enumerated.
            Dim stale As New List(Of IMASWinFormsNativeControlHost)()
            For Each knownProvider In _lastProviderSignature.Keys
                If Not _seenProviders.Contains(knownProvider) Then stale.Add(knownProvider)
            Next
            For Each knownProvider In stale
                _lastProviderSignature.Remove(knownProvider)
            Next
        End Sub

        ''' <summary>
        ''' Takes every registered control off the owner form without disposing it and clears the
        ''' cached state, so the next sync re-adds everything and lays it out again.
        ''' </summary>
        Public Sub RemoveAll()
            If _disposed Then Exit Sub

            For Each nativeControl In _registered
                If nativeControl Is Nothing OrElse nativeControl.IsDisposed Then Continue For
                If _owner Is Nothing OrElse _owner.IsDisposed Then Continue For

                If _owner.Controls.Contains(nativeControl) Then
                    _owner.Controls.Remove(nativeControl)
                End If
            Next

            _registered.Clear()
            _lastNativeActive.Clear()
            _lastProviderSignature.Clear()
            _alive.Clear()
        End Sub

        Private Sub SyncControlRecursive(ctrl As ControlsBase,
                                         ctx As ThemeContext,
                                         alive As HashSet(Of Control),
                                         parentAvailable As Boolean)
            If ctrl Is Nothing OrElse alive Is Nothing Then Exit Sub

            Dim isActive = ctrl.Visible AndAlso ctrl.Enabled

            ' A subtree is available only if every ancestor is visible and enabled: when
            ' parentAvailable is False the result is False whatever this control's state,
            ' otherwise it is this control's own state.
            Dim effectiveParentAvailable = If(parentAvailable = False, False, isActive)
            Dim provider = TryCast(ctrl, IMASWinFormsNativeControlHost)
            If provider IsNot Nothing Then
                SyncProvider(provider, ctx, alive, effectiveParentAvailable)
            End If

            ' Both the regular children and the child layer are walked, each receiving this
            ' control's availability.
            Dim children = ctrl.GetChildrenSnapshotInternal()
            For Each child In children
                SyncControlRecursive(child, ctx, alive, effectiveParentAvailable)
            Next

            If ctrl.HasChildLayerInternal() Then
                Dim layer = ctrl.ChildLayerInternal.GetSnapshot()
                For Each child In layer
                    SyncControlRecursive(child, ctx, alive, effectiveParentAvailable)
                Next
            End If
        End Sub

        Private Sub SyncProvider(provider As IMASWinFormsNativeControlHost,
                                 ctx As ThemeContext,
                                 alive As HashSet(Of Control),
                                 isActive As Boolean)
            If provider Is Nothing OrElse ctx Is Nothing OrElse alive Is Nothing Then Exit Sub

            ' A provider is marked as seen even when inactive or when its getter throws, so its
            ' stored signature survives the prune.
            _seenProviders.Add(provider)

            Dim controls As IEnumerable(Of Control) = Nothing

            ' A getter that throws counts as no controls for this pass, so that provider's
            ' previously registered controls are removed at the end of the pass.
            Try
                controls = provider.NativeControls
            Catch
                controls = Nothing
            End Try

            Dim hasNewNativeControl = False

            If controls IsNot Nothing Then
                For Each nativeControl In controls
                    If nativeControl Is Nothing OrElse nativeControl.IsDisposed Then
                        Continue For
                    End If

                    ' Controls are marked alive whether active or not, so an inactive control
                    ' stays on the form, only hidden and disabled.
                    alive.Add(nativeControl)

                    If EnsureRegistered(nativeControl) Then
                        hasNewNativeControl = True
                    End If

                    Dim previousActive As Boolean = False
                    ' The properties are written the first time a control is seen or when its
                    ' state flips, and either case also forces a layout update below.
                    If Not _lastNativeActive.TryGetValue(nativeControl, previousActive) _
                    OrElse previousActive <> isActive Then
                        nativeControl.Visible = isActive
                        nativeControl.Enabled = isActive
                        _lastNativeActive(nativeControl) = isActive
                        hasNewNativeControl = True
                    End If
                Next
            End If

            ' Inactive providers get no layout call and keep their old signature; when one becomes
            ' active again, the state flip forces a relayout even if its bounds are unchanged.
            If Not isActive Then Exit Sub

            Dim signature = BuildProviderSignature(provider, ctx)
            Dim previousSignature As Integer = 0
            Dim hasPreviousSignature = _lastProviderSignature.TryGetValue(provider, previousSignature)

            ' Layout is skipped only when nothing new appeared, a signature was stored and it
            ' matches, so the first active pass always lays out.
            If Not hasNewNativeControl _
            AndAlso hasPreviousSignature _
            AndAlso previousSignature = signature Then
                Exit Sub
            End If

            Try
                provider.UpdateNativeControlLayout(ctx, _hostSurface)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "SyncProvider")
            End Try

            ' Stored even when the layout call threw, so a failed layout is not retried until the
            ' signature or native state changes.
            _lastProviderSignature(provider) = signature
        End Sub

        ''' <summary>
        ''' Returns True only the first time a control is seen; the control is added to the form
        ''' only if it is not already there, then raised to the top of the owner's z-order.
        ''' </summary>
        Private Function EnsureRegistered(nativeControl As Control) As Boolean
            If nativeControl Is Nothing OrElse nativeControl.IsDisposed Then Return False
            If _owner Is Nothing OrElse _owner.IsDisposed Then Return False

            If _registered.Contains(nativeControl) Then Return False

            _registered.Add(nativeControl)
            If Not _owner.Controls.Contains(nativeControl) Then
                _owner.Controls.Add(nativeControl)
                nativeControl.BringToFront()
            End If

            Return True
        End Function

        ''' <summary>
        ''' Folds the host client size, the DPI and the provider's logical bounds and flags into one
        ''' hash; masking the Long product to 31 bits keeps CInt in range, e.g. 17*31=527, and 527
        ''' Xor a width of 800 gives 303.
        ''' </summary>
        Private Function BuildProviderSignature(provider As IMASWinFormsNativeControlHost,
                                                ctx As ThemeContext) As Integer
            Dim hash = 17

            hash = CInt((hash * 31L) And &H7FFFFFFFL) Xor _hostSurface.ClientSize.Width
            hash = CInt((hash * 31L) And &H7FFFFFFFL) Xor _hostSurface.ClientSize.Height
            ' Fractional values are scaled by 100 before rounding, so a Dpi of 1.5 contributes 150
            ' and changes below about 0.01 may leave the signature unchanged.
            hash = CInt((hash * 31L) And &H7FFFFFFFL) Xor CInt(ctx.Dpi * 100.0F)

            Dim ctrl = TryCast(provider, ControlsBase)
            If ctrl IsNot Nothing Then
                Dim bounds = ctrl.BoundsLogical
                hash = CInt((hash * 31L) And &H7FFFFFFFL) Xor CInt(bounds.Left * 100.0F)
                hash = CInt((hash * 31L) And &H7FFFFFFFL) Xor CInt(bounds.Top * 100.0F)
                hash = CInt((hash * 31L) And &H7FFFFFFFL) Xor CInt(bounds.Right * 100.0F)
                hash = CInt((hash * 31L) And &H7FFFFFFFL) Xor CInt(bounds.Bottom * 100.0F)
                hash = CInt((hash * 31L) And &H7FFFFFFFL) Xor If(ctrl.Visible, 1, 0)
                hash = CInt((hash * 31L) And &H7FFFFFFFL) Xor If(ctrl.Enabled, 1, 0)
            End If

            Return hash
        End Function

        Private Sub RemoveDeadNativeControls(alive As HashSet(Of Control))
            ' With nothing registered, or no alive set, there is nothing to prune.
            If alive Is Nothing OrElse _registered.Count = 0 Then Exit Sub

            Dim toRemove As New List(Of Control)()

            ' Entries are gathered first because a HashSet cannot change while it is being
            ' enumerated; disposed controls are forgotten but are not removed from the form.
            For Each nativeControl In _registered
                If nativeControl Is Nothing OrElse nativeControl.IsDisposed Then
                    toRemove.Add(nativeControl)
                    Continue For
                End If

                If Not alive.Contains(nativeControl) Then
                    toRemove.Add(nativeControl)
                End If
            Next

            For Each nativeControl In toRemove
                If nativeControl IsNot Nothing AndAlso Not nativeControl.IsDisposed AndAlso _owner IsNot Nothing AndAlso Not _owner.IsDisposed AndAlso _owner.Controls.Contains(nativeControl) Then
                    _owner.Controls.Remove(nativeControl)
                End If

                _registered.Remove(nativeControl)
                _lastNativeActive.Remove(nativeControl)
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Exit Sub

            ' RemoveAll runs before _disposed is set because it returns early once disposed;
            ' neither the owner nor the native controls are disposed here.
            Try
                RemoveAll()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Dispose")
            End Try

            _disposed = True
        End Sub

    End Class
End Namespace
