' Maintains the tree of parent and child controls. RegisterChild links a child, copies this
' control's focus callback and runtime services into it, and attaches it at once when this control
' is already attached; UnregisterChild undoes those steps in reverse. Each change to the list
' discards the cached child array and marks the cached native-host answer dirty in every ancestor,
' so both are rebuilt the next time they are read. Attach and Detach recurse through the children
' and the optional child layer. The child layer is created on first access and gets the same host,
' invalidate action, focus forwarder and services.
Imports ZenleNor.Controls
Imports ZenleNor.Diagnostics
Imports ZenleNor.Host
Imports ZenleNor.Layout
Imports ZenleNor.Theming
Imports System.Runtime.CompilerServices
Imports System.Windows.Forms

Namespace ZenleNor.Controls
    Partial Public MustInherit Class DRAVOLIOControlBase
        'Focus delegate injected by the composite or root host.
        Private _requestFocus As Action(Of DRAVOLIOControlBase)

        'Direct child tree is owned by parent controls for event forwarding and recursive attach/detach.
        Private ReadOnly _children As New List(Of DRAVOLIOControlBase)
        ''' <summary>
        ''' Set by every add or remove; the snapshot array is rebuilt only while this is true, so
        ''' traversals between changes share one array.
        ''' </summary>
        Private _childrenSnapshotDirty As Boolean = True
        ''' <summary>
        ''' Starts as an empty array, so a snapshot read before any registration is zero-length
        ''' rather than Nothing.
        ''' </summary>
        Private _childrenSnapshotCache() As DRAVOLIOControlBase = Array.Empty(Of DRAVOLIOControlBase)()
        ''' <summary>
        ''' Forces ComputeMayContainWinFormsNativeControlHostsInternal to run again on the next
        ''' query; cleared once that result is stored in the field below.
        ''' </summary>
        Private _nativeHostContainmentDirty As Boolean = True
        Private _mayContainNativeControlHost As Boolean
        ''' <summary>
        ''' Direct owner set by RegisterChild. It carries dirty marks upward and is used to reject a
        ''' child that is already owned by another control.
        ''' </summary>
        Private _parentControl As DRAVOLIOControlBase

        ''' <summary>
        ''' Does nothing after dispose. The parent link is set first, then the list entry, then the
        ''' callbacks, so that a child attached here already has focus and services in place.
        ''' </summary>
        Protected Sub RegisterChild(child As DRAVOLIOControlBase)
            If _disposed Then Return
            If child Is Nothing Then Throw New ArgumentNullException(NameOf(child))
            If Object.ReferenceEquals(child, Me) Then Throw New InvalidOperationException("A control cannot be its own child.")
            ' A repeat registration returns before touching the parent link or the list.
            If _children.Contains(child) Then Return
            ' A child whose parent already refers to this control but which isn't in the list
            ' passes this check and is added again.
            If child._parentControl IsNot Nothing AndAlso Not Object.ReferenceEquals(child._parentControl, Me) Then _
                Throw New InvalidOperationException("Child already belongs to another parent control.")

            child.SetParentControlInternal(Me)
            _children.Add(child)
            MarkChildrenSnapshotDirtyInternal()

            'Children inherit the current parent runtime services even when attached after registration.
            child.SetFocusRequestCallbackInternal(_requestFocus)
            child.SetRuntimeServicesInternal(_runtimeServices)
            ' When this control is not attached yet, the child is attached later by the loop in
            ' Attach.
            If _isAttached Then child.Attach(_host, _invalidate)
        End Sub

        ''' <summary>
        ''' Ignores a null or unlisted child. Focus is dropped first, so LostFocus fires while the
        ''' child still has its host and callbacks. The child is detached before its callbacks,
        ''' services and parent link are cleared, and it is removed from the list last.
        ''' </summary>
        Protected Sub UnregisterChild(child As DRAVOLIOControlBase)
            If child Is Nothing OrElse Not _children.Contains(child) Then Return
            If child._hasKeyboardFocus Then child.SetKeyboardFocusInternal(False)
            If child._isAttached Then child.Detach()
            child.SetFocusRequestCallbackInternal(Nothing)
            child.SetRuntimeServicesInternal(Nothing)
            child.SetParentControlInternal(Nothing)
            _children.Remove(child)
            MarkChildrenSnapshotDirtyInternal()
        End Sub

        ''' <summary>
        ''' Returns a copy, so a caller that changes the array cannot alter the cache shared by
        ''' render and layout traversal.
        ''' </summary>
        Protected Function GetChildrenSnapshot() As DRAVOLIOControlBase()
            Return CType(GetChildrenSnapshotInternal().Clone(), DRAVOLIOControlBase())
        End Function

        'Returns the live immutable child snapshot for hot render/layout traversal without cloning.
        Friend Function GetChildrenSnapshotInternal() As DRAVOLIOControlBase()
            ' After dispose this returns an empty array whatever the cache holds.
            If _disposed Then Return Array.Empty(Of DRAVOLIOControlBase)()
            If _childrenSnapshotDirty OrElse _childrenSnapshotCache Is Nothing Then
                ' Later changes assign a new array instead of editing this one, so a loop over an
                ' earlier snapshot is not disturbed when a child is added or removed during the
                ' loop.
                _childrenSnapshotCache = _children.ToArray()
                _childrenSnapshotDirty = False
            End If
            Return _childrenSnapshotCache
        End Function

        'Reports whether this subtree can contain host-owned WinForms native controls.
        Friend Function MayContainWinFormsNativeControlHostsInternal() As Boolean
            If _disposed Then Return False
            ' Each child answers from its own cache, so only the branches that were marked dirty
            ' are recomputed.
            If _nativeHostContainmentDirty Then
                _mayContainNativeControlHost = ComputeMayContainWinFormsNativeControlHostsInternal()
                _nativeHostContainmentDirty = False
            End If
            Return _mayContainNativeControlHost
        End Function

        'Computes subtree containment from direct children and this control-owned child layer.
        Private Function ComputeMayContainWinFormsNativeControlHostsInternal() As Boolean
            ' A control that is itself a native host returns True without scanning its children.
            If TypeOf Me Is IMASWinFormsNativeControlHost Then Return True

            Dim children As DRAVOLIOControlBase() = GetChildrenSnapshotInternal()
            For Each child As DRAVOLIOControlBase In children
                If child Is Nothing Then Continue For
                ' Example: A holds B and B holds C, where C implements the native host interface.
                ' Registering C marks B and A dirty. A's query then asks B, B asks C, and C
                ' returns True from its type check.
                If child.MayContainWinFormsNativeControlHostsInternal() Then Return True
            Next

            ' The child layer is checked only after every direct child has answered False.
            If _childLayer IsNot Nothing AndAlso _childLayer.MayContainWinFormsNativeControlHostsInternal() Then
                Return True
            End If

            Return False
        End Function

        'Marks this subtree and all realized ancestors so per-frame native host scans can stay selective.
        Private Sub MarkChildrenSnapshotDirtyInternal()
            ' Replacing the cache with an empty array drops references to children that were
            ' removed. Containment is marked dirty as well because a new set of children can
            ' change that answer.
            _childrenSnapshotDirty = True
            _childrenSnapshotCache = Array.Empty(Of DRAVOLIOControlBase)()
            MarkNativeHostContainmentDirtyInternal()
        End Sub

        'Marks cached subtree containment dirty through realized control ancestors.
        Friend Sub MarkNativeHostContainmentDirtyInternal()
            ' Recurses through every ancestor, even when an ancestor is already dirty, so each
            ' mark costs as many steps as the tree is deep.
            _nativeHostContainmentDirty = True
            If _parentControl IsNot Nothing Then _parentControl.MarkNativeHostContainmentDirtyInternal()
        End Sub

        Protected Sub RequestFocus()
            RequestFocus(Me)
        End Sub

        ''' <summary>
        ''' Does nothing until a callback has been injected. Exceptions thrown by the callback are
        ''' swallowed as diagnostics.
        ''' </summary>
        Protected Sub RequestFocus(target As DRAVOLIOControlBase)
            If _disposed OrElse target Is Nothing Then Return
            Try
                _requestFocus?.Invoke(target)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex)
            End Try
        End Sub

        'Wires the focus callback into children and any previously realized control-owned child layer.
        Friend Sub SetFocusRequestCallbackInternal(callback As Action(Of DRAVOLIOControlBase))
            ' The callback may be Nothing; UnregisterChild passes Nothing to unhook a whole
            ' subtree.
            _requestFocus = callback
            For Each child As DRAVOLIOControlBase In _children
                If child Is Nothing Then Continue For
                child.SetFocusRequestCallbackInternal(callback)
            Next

            If _childLayer IsNot Nothing Then
                _childLayer.SetFocusForwarder(callback)
            End If
        End Sub

        'Re-propagates runtime services when a parent assigns its explicit service bundle.
        Friend Sub SetRuntimeServicesInternal(runtimeServices As DRAVOLIOControlRuntimeServices)
            ' The early return means neither the consumer binding nor the recursion into children
            ' runs again when the same bundle is passed twice.
            If Object.ReferenceEquals(_runtimeServices, runtimeServices) Then Return
            _runtimeServices = runtimeServices

            Dim runtimeConsumer As IMASControlRuntimeServicesConsumer =
                TryCast(Me, IMASControlRuntimeServicesConsumer)
            If runtimeConsumer IsNot Nothing Then
                Try
                    ' A failing consumer is swallowed, so propagation still reaches the children
                    ' and the child layer.
                    runtimeConsumer.BindControlRuntimeServices(runtimeServices)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOControlBase.RuntimeServices")
                End Try
            End If

            For Each child As DRAVOLIOControlBase In _children
                If child Is Nothing Then Continue For
                child.SetRuntimeServicesInternal(runtimeServices)
            Next

            If _childLayer IsNot Nothing Then
                _childLayer.SetRuntimeServices(runtimeServices)
            End If
        End Sub

        'Lazily creates an internal child layer for controls that need pixel-first dispatch.
        Friend ReadOnly Property ChildLayerInternal As ControlsLayer
            Get
                ' When this runs before Attach, the invalidate action, host and forwarder are
                ' Nothing here; Attach passes them to the layer afterwards.
                If _childLayer Is Nothing Then
                    'Child layers are realized only when a container control asks for pixel-first dispatch.
                    _childLayer = New ControlsLayer(_invalidate, Me)
                    _childLayer.SetFocusForwarder(_requestFocus)
                    _childLayer.SetRuntimeServices(_runtimeServices)
                    _childLayer.SetHost(_host)
                    ' A new layer can hold native hosts, so this control and its ancestors drop
                    ' their cached containment answers.
                    MarkNativeHostContainmentDirtyInternal()
                End If

                Return _childLayer
            End Get
        End Property

        'Exposes whether a container actually forwarded lifecycle work into its child layer.
        Friend Function HasChildLayerInternal() As Boolean
            ' A layer that exists but is empty counts as no layer.
            Return _childLayer IsNot Nothing AndAlso _childLayer.Count > 0
        End Function

        ''' <summary>
        ''' Sets this control's state, invalidates its layout slot, and runs OnAttached before any
        ''' child is attached. It then attaches the children and the layer and requests one repaint.
        ''' </summary>
        Friend Sub Attach(sharedHost As ThemeHost, invalidate As Action)
            If _disposed Then Return
            If sharedHost Is Nothing Then Throw New ArgumentNullException(NameOf(sharedHost))
            ' Attaching to the same host again only refreshes the invalidate route; a different
            ' host throws, so Detach must come first.
            If _isAttached Then
                If Object.ReferenceEquals(_host, sharedHost) Then
                    RefreshSameHostAttachmentRouteInternal(sharedHost, invalidate)
                    Return
                End If
                Throw New InvalidOperationException("Control is already attached to a host.")
            End If

            _host = sharedHost
            _invalidate = invalidate
            _isAttached = True
            ' The cached slot was built without a host context; the next read rebuilds it with
            ' one.
            InvalidateLayoutSlotInternal()
            OnAttached()
            For Each child As DRAVOLIOControlBase In _children
                If child Is Nothing Then Continue For
                child.Attach(sharedHost, invalidate)
            Next

            If _childLayer IsNot Nothing Then
                _childLayer.SetInvalidate(invalidate)
                _childLayer.SetHost(sharedHost)
                _childLayer.SetFocusForwarder(_requestFocus)
            End If
            ' Requests a repaint now that an invalidate action is present.
            InvalidateVisual()
        End Sub

        'Repairs route generation when a control is already attached to the same host.
        Private Sub RefreshSameHostAttachmentRouteInternal(sharedHost As ThemeHost, invalidate As Action)
            If _disposed OrElse sharedHost Is Nothing OrElse Not _isAttached Then Return
            If Not Object.ReferenceEquals(_host, sharedHost) Then Return

            _invalidate = invalidate
            ' For an attached child on the same host, Attach comes back into this method, so the
            ' new invalidate action reaches the whole subtree. A child that is not attached yet
            ' gets a full attach instead.
            For Each child As DRAVOLIOControlBase In _children
                If child Is Nothing Then Continue For
                child.Attach(sharedHost, invalidate)
            Next

            If _childLayer IsNot Nothing Then
                _childLayer.SetInvalidate(invalidate)
                _childLayer.SetHost(sharedHost)
                _childLayer.SetFocusForwarder(_requestFocus)
            End If
        End Sub

        ''' <summary>
        ''' Repeat calls do nothing. Children are detached in reverse order of registration.
        ''' OnDetached runs while the host and invalidate action are still set, and the slot is
        ''' invalidated only after they are cleared.
        ''' </summary>
        Public Sub Detach()
            If _disposed OrElse Not _isAttached Then Return
            If _hasKeyboardFocus Then SetKeyboardFocusInternal(False)
            For index As Integer = _children.Count - 1 To 0 Step -1
                Dim child As DRAVOLIOControlBase = _children(index)
                If child Is Nothing Then Continue For
                child.Detach()
            Next

            If _childLayer IsNot Nothing Then
                _childLayer.SetHost(Nothing)
                _childLayer.SetInvalidate(Nothing)
                _childLayer.SetFocusForwarder(Nothing)
            End If
            OnDetached()
            _host = Nothing
            _invalidate = Nothing
            _isAttached = False
            InvalidateLayoutSlotInternal()
        End Sub
    End Class
End Namespace
