' Attaches the controls named in an arrange result to a target ControlsLayer and copies each
' placement's bounds and clip onto its control. Each applier keeps its own set of the controls it
' added, and a dictionary shared by all instances, guarded by one lock, records which applier has
' claimed each control, so two appliers cannot drive the same control. Apply validates its inputs,
' rejects duplicate, foreign-claimed or externally attached controls, then removes owned controls
' that are no longer placed, adds and claims new ones, updates bounds and finally requests an
' invalidate. Dispose releases the claims but leaves the controls in the layer.
Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports System.Linq
Imports JalriRex.Controls

Namespace JalriRex.Composition

    Friend NotInheritable Class DRAVOLIOLayoutApplier
        Implements IDisposable

        ''' <summary>
        ''' Maps each claimed control to the applier that claimed it, across every instance; it is
        ''' read and written only inside SyncLock _globalLock.
        ''' </summary>
        Private Shared ReadOnly _globalOwners As New Dictionary(Of ControlsBase, DRAVOLIOLayoutApplier)()
        Private Shared ReadOnly _globalLock As New Object()

        ''' <summary>
        ''' Controls this applier has added to the layer; only these are removed when they drop out
        ''' of a later arrange result.
        ''' </summary>
        Private ReadOnly _owned As New HashSet(Of ControlsBase)()
        Private _disposed As Boolean

        ''' <summary>
        ''' Any failed check returns False before the layer is touched. The result is Not
        ''' diagnostics.HasErrors, so a caller-supplied bag that already holds errors makes Apply
        ''' return False even after a successful apply; without a bag, the caller gets only the
        ''' Boolean.
        ''' </summary>
        Friend Function Apply(
            target As DRAVOLIOLayoutApplyTarget,
            arrangeResult As DRAVOLIOLayoutArrangeResult,
            Optional diagnostics As DRAVOLIOLayoutDiagnosticBag = Nothing) As Boolean

            If diagnostics Is Nothing Then
                diagnostics = New DRAVOLIOLayoutDiagnosticBag()
            End If

            If _disposed Then
                diagnostics.AddError(
                    "DRAVOLIOLayout.ApplyAfterDispose",
                    "DRAVOLIOLayoutApplier failed: Apply was called after dispose.",
                    "")
                Return False
            End If

            If target Is Nothing OrElse target.ControlsLayer Is Nothing Then
                diagnostics.AddError(
                    "DRAVOLIOLayout.MissingApplyTarget",
                    "DRAVOLIOLayoutApplier failed: the target ControlsLayer is missing.",
                    "")
                Return False
            End If

            If arrangeResult Is Nothing Then
                diagnostics.AddError(
                    "DRAVOLIOLayout.MissingArrangeResult",
                    "DRAVOLIOLayoutApplier failed: arrange result is missing.",
                    "")
                Return False
            End If

            Dim placements As DRAVOLIOLayoutPlacement() = arrangeResult.Placements

            ' The duplicate and null check must run first because ValidateOwnership reads
            ' placement.Control without testing it for Nothing.
            If Not ValidateNoDuplicateControls(placements, diagnostics) Then
                Return False
            End If

            ' Once this passes, every placed control is already claimed for this applier in the
            ' shared map, before any of them is added to the layer.
            If Not ValidateOwnership(target, placements, diagnostics) Then
                Return False
            End If

            Dim activeControls As New HashSet(Of ControlsBase)(
                placements.Select(Function(p) p.Control))

            ' ToArray takes a snapshot because _owned is changed inside the loop; for example,
            ' owned {A, B} and placements {B, C} remove and unclaim A here, then add C below, and
            ' B and C both get new bounds.
            For Each control In _owned.ToArray()
                If Not activeControls.Contains(control) Then
                    target.ControlsLayer.Remove(control)
                    UnregisterOwner(control)
                    _owned.Remove(control)
                End If
            Next

            For Each placement In placements
                If placement Is Nothing OrElse placement.Control Is Nothing Then
                    Continue For
                End If

                ' A control that is already owned is not added again; only its bounds and clip are
                ' refreshed.
                If Not _owned.Contains(placement.Control) Then
                    target.ControlsLayer.Add(placement.Control)
                    RegisterOwner(placement.Control)
                    _owned.Add(placement.Control)
                End If

                ' Bounds and clip are written on every Apply, even when they have not changed.
                placement.Control.BoundsLogical = placement.BoundsLogical
                placement.Control.ClipBoundsLogicalInternal = placement.ClipLogical
            Next

            If target.RequestInvalidate IsNot Nothing Then
                target.RequestInvalidate.Invoke()
            End If

            Return Not diagnostics.HasErrors
        End Function

        ''' <summary>
        ''' Stops at the first null placement or the first control seen twice, with one error, so
        ''' later problems in the same array are not reported.
        ''' </summary>
        Private Function ValidateNoDuplicateControls(
            placements As DRAVOLIOLayoutPlacement(),
            diagnostics As DRAVOLIOLayoutDiagnosticBag) As Boolean

            Dim seen As New HashSet(Of ControlsBase)()

            For Each placement In placements
                If placement Is Nothing OrElse placement.Control Is Nothing Then
                    diagnostics.AddError(
                        "DRAVOLIOLayout.NullPlacement",
                        "DRAVOLIOLayoutApplier failed: arrange result contains an empty placement.",
                        "")
                    Return False
                End If

                If seen.Contains(placement.Control) Then
                    diagnostics.AddError(
                        "DRAVOLIOLayout.DuplicateControl",
                        "The same control instance was added more than once to the active composition.",
                        "")
                    Return False
                End If

                seen.Add(placement.Control)
            Next

            Return True
        End Function

        Private Function ValidateOwnership(
            target As DRAVOLIOLayoutApplyTarget,
            placements As DRAVOLIOLayoutPlacement(),
            diagnostics As DRAVOLIOLayoutDiagnosticBag) As Boolean

            ' The layer's children are snapshotted before the lock is taken, so the attached check
            ' sees the layer as it was at this moment.
            Dim existingChildren As New HashSet(Of ControlsBase)(target.ControlsLayer.GetSnapshot())

            SyncLock _globalLock
                For Each placement In placements
                    Dim control As ControlsBase = placement.Control

                    ' A control claimed by this same applier passes, which lets repeated Apply
                    ' calls keep their own controls.
                    If _globalOwners.ContainsKey(control) AndAlso
                       Not Object.ReferenceEquals(_globalOwners(control), Me) Then

                        diagnostics.AddError(
                            "DRAVOLIOLayout.ControlAlreadyOwned",
                            "DRAVOLIOLayoutApplier failed: the control is already owned by another active composition.",
                            "")
                        Return False
                    End If

                    ' A control already in the layer but missing from _owned was put there by
                    ' something other than this applier.
                    If existingChildren.Contains(control) AndAlso
                       Not _owned.Contains(control) Then

                        diagnostics.AddError(
                            "DRAVOLIOLayout.ControlAlreadyAttached",
                            "DRAVOLIOLayoutApplier failed: the control is already attached to the target ControlsLayer outside this composition.",
                            "")
                        Return False
                    End If
                Next

                ' Claims are taken under the same lock as the checks, so no other applier can
                ' pass the checks for these controls in between.
                For Each placement In placements
                    ' Claims are written only after every placement passes, so a failed check
                    ' leaves no partial claims behind.
                    _globalOwners(placement.Control) = Me
                Next
            End SyncLock

            Return True
        End Function

        ''' <summary>
        ''' Overwrites any existing claim for the control without checking who held it.
        ''' </summary>
        Private Sub RegisterOwner(control As ControlsBase)
            If control Is Nothing Then
                Return
            End If

            SyncLock _globalLock
                _globalOwners(control) = Me
            End SyncLock
        End Sub

        ''' <summary>
        ''' Removes the claim only when this applier holds it, so another applier's claim is left
        ''' alone.
        ''' </summary>
        Private Sub UnregisterOwner(control As ControlsBase)
            If control Is Nothing Then
                Return
            End If

            SyncLock _globalLock
                If _globalOwners.ContainsKey(control) AndAlso
                   Object.ReferenceEquals(_globalOwners(control), Me) Then
                    _globalOwners.Remove(control)
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' A second Dispose does nothing. After Dispose, Apply fails with ApplyAfterDispose, and
        ''' the owned controls stay in the layer but are no longer claimed.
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
