' Keeps undo and redo history for a DRAVOLIOTextInputState as units, each holding a snapshot from
' before and after one edit. Execute snapshots the state and runs the caller's action. It records
' a unit only when the action reports success and the snapshots differ. A Typing edit that
' continues the previous one within the merge window extends the top unit instead of adding a new
' one. Undo and Redo pop a unit from one stack, apply its before or after snapshot, and push it
' onto the other. A newly recorded edit empties the redo stack. The merge fields are set by
' Execute and reset by BreakMerge, which Undo, Redo and the programmatic paths call before
' touching the stacks.
Option Strict On
Option Explicit On

Imports System

#Region " Private Classes "
Namespace ZenleNor.TextInput

Friend NotInheritable Class DRAVOLIOTextUndoManager

#Region " Constants "

    ''' <summary>
    ''' The most units kept; once a push takes the count to 257, TrimUndoStackIfNeeded drops the
    ''' oldest.
    ''' </summary>
    Private Const HISTORY_LIMIT As Integer = 256

    ' Keep this merge window tight so undo does not merge typed text too aggressively.
    Private Const MERGE_TIMEOUT_MS As Integer = 900

#End Region

#Region " Fields "

    Private ReadOnly _undoStack As New Stack(Of DRAVOLIOTextUndoUnit)
    Private ReadOnly _redoStack As New Stack(Of DRAVOLIOTextUndoUnit)

    ''' <summary>
    ''' True only after Execute records a Typing edit; while it is false, the next edit cannot
    ''' merge.
    ''' </summary>
    Private _mergeOpen As Boolean
    ''' <summary>
    ''' Starts as Programmatic, so the very first Typing edit never merges.
    ''' </summary>
    Private _lastEditKind As DRAVOLIOTextEditKind = DRAVOLIOTextEditKind.Programmatic
    ''' <summary>
    ''' Environment.TickCount of the last recorded edit. It is 0 after BreakMerge, which has no
    ''' effect on merging because _mergeOpen is then false.
    ''' </summary>
    Private _lastEditTick As Integer

#End Region

#Region " Properties "

    Friend ReadOnly Property CanUndo As Boolean
        Get
            Return _undoStack.Count > 0
        End Get
    End Property

    Friend ReadOnly Property CanRedo As Boolean
        Get
            Return _redoStack.Count > 0
        End Get
    End Property

    Friend ReadOnly Property UndoCount As Integer
        Get
            Return _undoStack.Count
        End Get
    End Property

    Friend ReadOnly Property RedoCount As Integer
        Get
            Return _redoStack.Count
        End Get
    End Property

#End Region

#Region " Friend Methods "

    ''' <summary>
    ''' Ends any open typing run, so the next Typing edit starts its own unit.
    ''' </summary>
    Friend Sub BreakMerge()

        _mergeOpen = False
        _lastEditKind = DRAVOLIOTextEditKind.Programmatic
        _lastEditTick = 0

    End Sub

    Friend Sub Clear()

        _undoStack.Clear()
        _redoStack.Clear()
        BreakMerge()

    End Sub

    Friend Function Execute(state As DRAVOLIOTextInputState,
                            kind As DRAVOLIOTextEditKind,
                            action As Func(Of Boolean)) As Boolean

        If state Is Nothing Then
            Return False
        End If

        If action Is Nothing Then
            Return False
        End If

        ' Snapshots are taken around the action so the unit can restore either side.
        Dim beforeSnapshot As DRAVOLIOTextInputSnapshot = CreateSnapshot(state)
        Dim beforeVersion As Integer = state.Version

        ' A failed action leaves both stacks and the merge state untouched.
        If Not action() Then
            Return False
        End If

        Dim afterSnapshot As DRAVOLIOTextInputSnapshot = CreateSnapshot(state)
        ' An action that reports success but changes nothing records nothing and returns False.
        If beforeSnapshot.Equals(afterSnapshot) Then
            Return False
        End If

        ' Merging rewrites the top unit's after snapshot; otherwise a new unit is pushed.
        If Not TryMerge(kind, beforeSnapshot, afterSnapshot) Then
            PushUndoUnit(New DRAVOLIOTextUndoUnit(kind, beforeSnapshot, afterSnapshot))
        End If

        ' A new edit invalidates the redo branch, so the redo stack is cleared.
        _redoStack.Clear()
        _mergeOpen = CanContinueMerge(kind)
        _lastEditKind = kind
        _lastEditTick = Environment.TickCount

        Return True

    End Function

    Friend Function Undo(state As DRAVOLIOTextInputState) As Boolean

        If state Is Nothing Then
            Return False
        End If

        If _undoStack.Count <= 0 Then
            Return False
        End If

        BreakMerge()

        ' The popped unit goes intact onto the redo stack, so Redo later reapplies its after
        ' snapshot.
        Dim unit As DRAVOLIOTextUndoUnit = _undoStack.Pop()
        RestoreSnapshot(state, unit.BeforeSnapshot)

        _redoStack.Push(unit)

        Return True

    End Function

    Friend Function Redo(state As DRAVOLIOTextInputState) As Boolean

        If state Is Nothing Then
            Return False
        End If

        If _redoStack.Count <= 0 Then
            Return False
        End If

        BreakMerge()

        Dim unit As DRAVOLIOTextUndoUnit = _redoStack.Pop()
        RestoreSnapshot(state, unit.AfterSnapshot)

        _undoStack.Push(unit)

        Return True

    End Function

    ''' <summary>
    ''' Starts a fresh unit for a programmatic change. Programmatic edits never merge, because
    ''' ShouldMerge requires Typing.
    ''' </summary>
    Friend Function ExecuteProgrammatic(state As DRAVOLIOTextInputState,
                                        action As Func(Of Boolean)) As Boolean

        BreakMerge()
        Return Execute(state, DRAVOLIOTextEditKind.Programmatic, action)

    End Function

    Friend Sub PushProgrammaticSnapshot(state As DRAVOLIOTextInputState)

        If state Is Nothing Then
            Return
        End If

        BreakMerge()
        ' Chains from the top unit's after snapshot, so changes made outside Execute become one
        ' unit. With an empty stack, both sides are taken from the current state. The redo stack
        ' is cleared either way.
        Dim before As DRAVOLIOTextInputSnapshot = If(_undoStack.Count > 0, _undoStack.Peek().AfterSnapshot, CreateSnapshot(state))
        PushUndoUnit(New DRAVOLIOTextUndoUnit(DRAVOLIOTextEditKind.Programmatic,
                                         before,
                                         CreateSnapshot(state)))
        _redoStack.Clear()

    End Sub

#End Region

#Region " Private Methods "

    Private Function TryMerge(kind As DRAVOLIOTextEditKind,
                              before As DRAVOLIOTextInputSnapshot,
                              afterSnap As DRAVOLIOTextInputSnapshot) As Boolean

        If _undoStack.Count <= 0 Then
            Return False
        End If

        If Not ShouldMerge(kind, before, afterSnap) Then
            Return False
        End If

        ' The top unit keeps its before snapshot, so one Undo reverts the whole typed run.
        Dim top As DRAVOLIOTextUndoUnit = _undoStack.Peek()
        top.AfterSnapshot = afterSnap
        top.LastMergedTick = Environment.TickCount

        Return True

    End Function

    Private Function ShouldMerge(kind As DRAVOLIOTextEditKind,
                                 before As DRAVOLIOTextInputSnapshot,
                                 afterSnap As DRAVOLIOTextInputSnapshot) As Boolean

        If kind <> DRAVOLIOTextEditKind.Typing Then
            Return False
        End If

        ' Typing merge only covers the narrow legacy-compatible case:
        ' append at current caret without active selection.
        If Not _mergeOpen Then
            Return False
        End If

        If _lastEditKind <> DRAVOLIOTextEditKind.Typing Then
            Return False
        End If

        If _undoStack.Count <= 0 Then
            Return False
        End If

        ' The value is widened to Long so the subtraction cannot overflow when TickCount wraps; a
        ' negative delta after the wrap ends the run. Example: if the last edit was at tick 1000,
        ' an edit at 1850 gives 850 and may merge, while one at 1950 gives 950 and does not.
        Dim deltaMs As Long = CLng(Environment.TickCount) - _lastEditTick
        If deltaMs < 0 OrElse deltaMs > MERGE_TIMEOUT_MS Then
            Return False
        End If

        Dim stackTop As DRAVOLIOTextUndoUnit = _undoStack.Peek()
        ' Only extends a unit that was itself recorded as Typing.
        If stackTop.Kind <> DRAVOLIOTextEditKind.Typing Then
            Return False
        End If

        If stackTop.AfterSnapshot Is Nothing Then
            Return False
        End If

        ' Both sides must be selection-free snapshots for merge.
        If before.SelectionLength <> 0 Then
            Return False
        End If

        If stackTop.AfterSnapshot.SelectionLength <> 0 Then
            Return False
        End If

        ' If the current edit does not continue from the current top snapshot,
        ' do not attempt to merge.
        If Not stackTop.AfterSnapshot.Equals(before) Then
            Return False
        End If

        ' Simple append-typing contract:
        ' text grows and caret does not move backward.
        If afterSnap.Text.Length <= before.Text.Length Then
            Return False
        End If

        If afterSnap.CaretIndex < before.CaretIndex Then
            Return False
        End If

        ' Example: a top unit ending in "ab" with caret 2, followed by an edit producing "abc"
        ' with caret 3, passes every check and merges.
        Return True

    End Function

    Private Shared Function CanContinueMerge(kind As DRAVOLIOTextEditKind) As Boolean

        ' Only simple non-selection append typing keeps a merge window open.
        Return kind = DRAVOLIOTextEditKind.Typing

    End Function

    Private Sub PushUndoUnit(unit As DRAVOLIOTextUndoUnit)

        If unit Is Nothing Then
            Return
        End If

        ' A unit whose two sides compare equal would make Undo do nothing, so it is dropped.
        If unit.BeforeSnapshot.Equals(unit.AfterSnapshot) Then
            Return
        End If

        ' Avoid storing the same transition twice.
        If _undoStack.Count > 0 Then
            Dim top As DRAVOLIOTextUndoUnit = _undoStack.Peek()
            If top.BeforeSnapshot.Equals(unit.BeforeSnapshot) AndAlso
               top.AfterSnapshot.Equals(unit.AfterSnapshot) Then
                Return
            End If
        End If

        _undoStack.Push(unit)
        TrimUndoStackIfNeeded()

    End Sub

    Private Sub TrimUndoStackIfNeeded()

        If _undoStack.Count <= HISTORY_LIMIT Then
            Return
        End If

        ' ToArray lists the top first, so index 0 is the newest. With 257 units the loop pushes
        ' indexes 255 down to 0 and drops index 256, the oldest, leaving the newest on top again.
        Dim tempArray As DRAVOLIOTextUndoUnit() = _undoStack.ToArray()
        _undoStack.Clear()

        For i As Integer = Math.Min(HISTORY_LIMIT, tempArray.Length) - 1 To 0 Step -1
            _undoStack.Push(tempArray(i))
        Next

    End Sub

    Private Shared Function CreateSnapshot(state As DRAVOLIOTextInputState) As DRAVOLIOTextInputSnapshot

        ' Captures text, caret, selection start, selection length and anchor from the state.
        Return New DRAVOLIOTextInputSnapshot(state.Text,
                                        state.CaretIndex,
                                        state.SelectionStart,
                                        state.SelectionLength,
                                        state.SelectionAnchor,
                                        0.0F)

    End Function

    Private Shared Sub RestoreSnapshot(state As DRAVOLIOTextInputState,
                                       snapshot As DRAVOLIOTextInputSnapshot)

        ' A null state or snapshot is ignored; otherwise the state applies the snapshot itself.
        If state Is Nothing OrElse snapshot Is Nothing Then
            Return
        End If

        state.ApplySnapshot(snapshot)

    End Sub

    <System.Diagnostics.Conditional("DEBUG")>
    Private Sub ValidateStacks()

        For Each unit As DRAVOLIOTextUndoUnit In _undoStack
        Next

    End Sub

#End Region

End Class

''' <summary>
''' One recorded transition. BeforeSnapshot is fixed at construction, while AfterSnapshot stays
''' writable so TryMerge can extend the unit.
''' </summary>
Friend NotInheritable Class DRAVOLIOTextUndoUnit

#Region " Properties "

    Friend ReadOnly Property Kind As DRAVOLIOTextEditKind

    Friend ReadOnly Property BeforeSnapshot As DRAVOLIOTextInputSnapshot

    Friend Property AfterSnapshot As DRAVOLIOTextInputSnapshot

    Friend ReadOnly Property CreatedTick As Integer

    Friend Property LastMergedTick As Integer

#End Region

#Region " Constructor "

    Friend Sub New(kind As DRAVOLIOTextEditKind,
                   beforeSnapshot As DRAVOLIOTextInputSnapshot,
                   afterSnapshot As DRAVOLIOTextInputSnapshot)

        ' Both snapshots are required; a null throws ArgumentNullException instead of creating a
        ' unit that could not be undone or redone.
        If beforeSnapshot Is Nothing Then
            Throw New ArgumentNullException(NameOf(beforeSnapshot))
        End If

        If afterSnapshot Is Nothing Then
            Throw New ArgumentNullException(NameOf(afterSnapshot))
        End If

        Me.Kind = kind
        Me.BeforeSnapshot = beforeSnapshot
        Me.AfterSnapshot = afterSnapshot

        ' CreatedTick and LastMergedTick start equal; only TryMerge moves LastMergedTick forward.
        Me.CreatedTick = Environment.TickCount
        Me.LastMergedTick = Me.CreatedTick

    End Sub

#End Region

End Class

End Namespace
#End Region
