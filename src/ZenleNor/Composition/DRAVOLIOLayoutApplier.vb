' Applies an arrange result to a ControlsLayer. It checks the placements, then compares them
' against the controls this applier added earlier: it removes controls that are no longer wanted,
' adds new ones, and pushes each placement's slot and clip into its control. It requests one
' invalidate when anything changed. A shared dictionary, guarded by a lock, maps each control to
' the applier that owns it, which stops two appliers from placing the same control. The
' per-instance _owned set records what this applier added. Dispose releases those ownership
' entries and clears _owned without touching the layer, and any later Apply fails.
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports SkiaSharp
Imports ZenleNor.Controls
Imports ZenleNor.Layout

Namespace ZenleNor.Composition
    Friend NotInheritable Class DRAVOLIOLayoutApplier
        Inherits Object
        Implements IDisposable

        ''' <summary>
        ''' Shared by all instances; every read and write happens under _globalLock.
        ''' </summary>
        Private Shared ReadOnly _globalOwners As Dictionary(Of DRAVOLIOControlBase, DRAVOLIOLayoutApplier) = New Dictionary(Of DRAVOLIOControlBase, DRAVOLIOLayoutApplier)()
        Private Shared ReadOnly _globalLock As Object = New Object()

        ''' <summary>
        ''' Controls this applier added to a layer and registered in _globalOwners. Apply keeps the
        ''' two in step, and Dispose clears both.
        ''' </summary>
        Private ReadOnly _owned As HashSet(Of DRAVOLIOControlBase) = New HashSet(Of DRAVOLIOControlBase)()
        Private _disposed As Boolean

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Returns False and records an error code for each failed precondition, leaving the layer
        ''' untouched. When no bag is passed, a private one is created, so the caller only sees the
        ''' Boolean.
        ''' </summary>
        Friend Function Apply(target As DRAVOLIOLayoutApplyTarget, arrangeResult As DRAVOLIOLayoutArrangeResult, Optional diagnostics As DRAVOLIOLayoutDiagnosticBag = Nothing) As Boolean
            If diagnostics Is Nothing Then
                diagnostics = New DRAVOLIOLayoutDiagnosticBag()
            End If

            If _disposed Then
                diagnostics.AddError("DRAVOLIOLayout.ApplyAfterDispose", "DRAVOLIOLayoutApplier failed: Apply was called after dispose.", "")
                Return False
            End If
            If target Is Nothing OrElse target.ControlsLayer Is Nothing Then
                diagnostics.AddError("DRAVOLIOLayout.MissingApplyTarget", "DRAVOLIOLayoutApplier failed: the target ControlsLayer is missing.", "")
                Return False
            End If
            If arrangeResult Is Nothing Then
                diagnostics.AddError("DRAVOLIOLayout.MissingArrangeResult", "DRAVOLIOLayoutApplier failed: arrange result is missing.", "")
                Return False
            End If
            ' A caller's bag that already holds errors from an earlier stage also aborts before
            ' any change.
            If diagnostics.HasErrors Then
                Return False
            End If

            Dim placements As DRAVOLIOLayoutPlacement() = arrangeResult.Placements
            ' The order matters. ValidateOwnership reads placement.Control without a null check,
            ' so it relies on the duplicate check having rejected empty placements first. On
            ' success it also claims global ownership of every placement.
            If Not ValidateNoDuplicateControls(placements, diagnostics) OrElse Not ValidateOwnership(target, placements, diagnostics) Then
                Return False
            End If

            If diagnostics.HasErrors Then
                Return False
            End If

            Dim desired As HashSet(Of DRAVOLIOControlBase) = New HashSet(Of DRAVOLIOControlBase)(From placement In placements Select placement.Control)
            Dim changed As Boolean = False

            ' Begin and End bracket all removals and additions. The Finally ensures the layer's
            ' update scope closes even if an add, a remove or a placement update throws.
            target.ControlsLayer.BeginUpdateInternal()
            Try
                ' Iterates a copy, because _owned is modified inside the loop.
                For Each previous In _owned.ToArray()
                    If Not desired.Contains(previous) Then
                        target.ControlsLayer.Remove(previous)
                        UnregisterOwner(previous)
                        _owned.Remove(previous)
                        changed = True
                    End If
                Next

                ' Taken after the removals, so it reflects what the layer holds now.
                Dim existing As HashSet(Of DRAVOLIOControlBase) = New HashSet(Of DRAVOLIOControlBase)(target.ControlsLayer.GetSnapshot())
                For Each placement In placements
                    If placement Is Nothing OrElse placement.Control Is Nothing Then
                        Continue For
                    End If

                    If Not _owned.Contains(placement.Control) Then
                        target.ControlsLayer.Add(placement.Control)
                        RegisterOwner(placement.Control)
                        _owned.Add(placement.Control)
                        existing.Add(placement.Control)
                        changed = True
                    ElseIf Not existing.Contains(placement.Control) Then
                        target.ControlsLayer.Add(placement.Control)
                        existing.Add(placement.Control)
                        changed = True
                    End If

                    ' Compared before the new values are set, so only a real slot or clip change
                    ' counts as a change; the placement is written either way.
                    If Not IsSamePlacement(placement.Control.LastLayoutSlotInternal, placement.Slot, placement.Control.ClipBoundsLogicalInternal, placement.ClipLogical) Then
                        changed = True
                    End If
                    placement.Control.SetLayoutPlacementInternal(placement.Slot, placement.ClipLogical)
                Next
            Finally
                target.ControlsLayer.EndUpdateInternal()
            End Try

            ' The invalidate runs at most once per Apply, and only when a control was added,
            ' removed or moved.
            If changed AndAlso target.RequestInvalidate IsNot Nothing Then
                target.RequestInvalidate.Invoke()
            End If

            Return Not diagnostics.HasErrors
        End Function

        Private Shared Function IsSamePlacement(currentSlot As DRAVOLIOLayoutSlot, newSlot As DRAVOLIOLayoutSlot, currentClip As SKRect?, newClip As SKRect?) As Boolean
            If Not IsSameSlot(currentSlot, newSlot) Then
                Return False
            End If

            Return IsSameNullableRect(currentClip, newClip)
        End Function

        ''' <summary>
        ''' Two Nothing slots match; one Nothing slot does not. Otherwise all six rectangles and the
        ''' baseline are compared within 0.01, while z-order and navigation order must match
        ''' exactly.
        ''' </summary>
        Private Shared Function IsSameSlot(left As DRAVOLIOLayoutSlot, right As DRAVOLIOLayoutSlot) As Boolean
            If left Is Nothing AndAlso right Is Nothing Then
                Return True
            End If
            If left Is Nothing OrElse right Is Nothing Then
                Return False
            End If

            Return IsSameRect(left.OuterBounds, right.OuterBounds) AndAlso
                   IsSameRect(left.VisualBounds, right.VisualBounds) AndAlso
                   IsSameRect(left.ContentBounds, right.ContentBounds) AndAlso
                   IsSameRect(left.HitBounds, right.HitBounds) AndAlso
                   IsSameRect(left.FocusBounds, right.FocusBounds) AndAlso
                   IsSameRect(left.FloatAnchorBounds, right.FloatAnchorBounds) AndAlso
                   Math.Abs(left.Baseline - right.Baseline) <= 0.01F AndAlso
                   left.ZOrderHint = right.ZOrderHint AndAlso
                   left.NavigationOrder = right.NavigationOrder
        End Function

        Private Shared Function IsSameNullableRect(left As SKRect?, right As SKRect?) As Boolean
            If left.HasValue <> right.HasValue Then
                Return False
            End If
            If Not left.HasValue Then
                Return True
            End If

            Return IsSameRect(left.Value, right.Value)
        End Function

        ''' <summary>
        ''' Each edge may differ by up to 0.01. For example, a Left of 10.004 and one of 10.0 count
        ''' as the same, which avoids invalidating for float noise.
        ''' </summary>
        Private Shared Function IsSameRect(left As SKRect, right As SKRect) As Boolean
            Return Math.Abs(left.Left - right.Left) <= 0.01F AndAlso
                   Math.Abs(left.Top - right.Top) <= 0.01F AndAlso
                   Math.Abs(left.Right - right.Right) <= 0.01F AndAlso
                   Math.Abs(left.Bottom - right.Bottom) <= 0.01F
        End Function

        ''' <summary>
        ''' Stops at the first problem with a single error, whether it is an empty placement or the
        ''' same control listed twice.
        ''' </summary>
        Private Function ValidateNoDuplicateControls(placements As DRAVOLIOLayoutPlacement(), diagnostics As DRAVOLIOLayoutDiagnosticBag) As Boolean
            Dim seen As HashSet(Of DRAVOLIOControlBase) = New HashSet(Of DRAVOLIOControlBase)()
            For Each placement In placements
                If placement Is Nothing OrElse placement.Control Is Nothing Then
                    diagnostics.AddError("DRAVOLIOLayout.NullPlacement", "DRAVOLIOLayoutApplier failed: arrange result contains an empty placement.", "")
                    Return False
                End If
                If seen.Contains(placement.Control) Then
                    diagnostics.AddError("DRAVOLIOLayout.DuplicateControl", "The same control instance was added more than once to the active composition.", "")
                    Return False
                End If
                seen.Add(placement.Control)
            Next
            Return True
        End Function

        ''' <summary>
        ''' Rejects a control that another applier owns, or one that is already in the layer without
        ''' having been added by this applier. Ownership is claimed only after every placement
        ''' passes, so a failure claims nothing. The layer snapshot is taken before the lock is
        ''' entered.
        ''' </summary>
        Private Function ValidateOwnership(target As DRAVOLIOLayoutApplyTarget, placements As DRAVOLIOLayoutPlacement(), diagnostics As DRAVOLIOLayoutDiagnosticBag) As Boolean
            Dim existing As HashSet(Of DRAVOLIOControlBase) = New HashSet(Of DRAVOLIOControlBase)(target.ControlsLayer.GetSnapshot())
            SyncLock _globalLock
                For Each placement In placements
                    Dim control As DRAVOLIOControlBase = placement.Control
                    If _globalOwners.ContainsKey(control) AndAlso Not Object.ReferenceEquals(_globalOwners(control), Me) Then
                        diagnostics.AddError("DRAVOLIOLayout.ControlAlreadyOwned", "DRAVOLIOLayoutApplier failed: the control is already owned by another active composition.", "")
                        Return False
                    End If
                    If existing.Contains(control) AndAlso Not _owned.Contains(control) Then
                        diagnostics.AddError("DRAVOLIOLayout.ControlAlreadyAttached", "DRAVOLIOLayoutApplier failed: the control is already attached to the target ControlsLayer outside this composition.", "")
                        Return False
                    End If
                Next
                For Each placement In placements
                    _globalOwners(placement.Control) = Me
                Next
            End SyncLock

            Return True
        End Function

        Private Sub RegisterOwner(control As DRAVOLIOControlBase)
            If control Is Nothing Then
                Return
            End If

            SyncLock _globalLock
                _globalOwners(control) = Me
            End SyncLock
        End Sub

        ''' <summary>
        ''' Removes the entry only if it still points to this instance, so it never erases another
        ''' applier's claim.
        ''' </summary>
        Private Sub UnregisterOwner(control As DRAVOLIOControlBase)
            If control Is Nothing Then
                Return
            End If

            SyncLock _globalLock
                If _globalOwners.ContainsKey(control) AndAlso Object.ReferenceEquals(_globalOwners(control), Me) Then
                    _globalOwners.Remove(control)
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' Repeated calls return early. Controls stay in the layer; only ownership records are
        ''' released.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then
                Return
            End If
            _disposed = True

            For Each control In _owned.ToArray()
                UnregisterOwner(control)
            Next
            _owned.Clear()
        End Sub
    End Class
End Namespace
