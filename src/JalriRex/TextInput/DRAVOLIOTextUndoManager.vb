' Records edits as before/after snapshot pairs on an undo stack. Execute snapshots the state, runs
' the edit and then either pushes a new unit or folds the edit into the top unit. Typing edits
' that append at the caret within 900 ms of the previous typing edit merge into one unit. Undo and
' Redo move units between the two stacks and restore the matching snapshot, breaking any merge
' first. Any newly recorded edit clears the redo stack, and history is capped at 256 units.
Option Strict On
Option Explicit On

Imports System.Diagnostics

Namespace JalriRex.TextInput
Friend NotInheritable Class DRAVOLIOTextUndoManager
    ''' <summary>
    ''' Beyond this many units, the oldest ones are discarded.
    ''' </summary>
    Private Const HISTORY_LIMIT As Integer = 256
    Private Const MERGE_TIMEOUT_MS As Integer = 900

    Private ReadOnly _undoStack As New Stack(Of DRAVOLIOTextUndoUnit)()
    Private ReadOnly _redoStack As New Stack(Of DRAVOLIOTextUndoUnit)()

    ''' <summary>
    ''' Merge state: whether the next typing edit may join the top unit, what kind of edit came last
    ''' and when it happened.
    ''' </summary>
    Private _mergeOpen As Boolean
    Private _lastEditKind As DRAVOLIOTextEditKind = DRAVOLIOTextEditKind.Programmatic
    Private _lastEditTick As Integer

    Public ReadOnly Property CanUndo As Boolean
        Get
            Return _undoStack.Count > 0
        End Get
    End Property

    Public ReadOnly Property CanRedo As Boolean
        Get
            Return _redoStack.Count > 0
        End Get
    End Property

    Public ReadOnly Property UndoCount As Integer
        Get
            Return _undoStack.Count
        End Get
    End Property

    Public ReadOnly Property RedoCount As Integer
        Get
            Return _redoStack.Count
        End Get
    End Property

    ''' <summary>
    ''' Forces the next edit to start a new unit.
    ''' </summary>
    Public Sub BreakMerge()
        _mergeOpen = False
        _lastEditKind = DRAVOLIOTextEditKind.Programmatic
        _lastEditTick = 0
    End Sub

    Public Sub Clear()
        _undoStack.Clear()
        _redoStack.Clear()
        BreakMerge()
    End Sub

    ''' <summary>
    ''' Nothing is recorded if the action returns False, even when it changed the state, or if the
    ''' before and after snapshots are equal.
    ''' </summary>
    Public Function Execute(state As DRAVOLIOTextInputState, kind As DRAVOLIOTextEditKind,
                            action As Func(Of Boolean)) As Boolean
        If state Is Nothing Then Return False
        If action Is Nothing Then Return False

        Dim before As DRAVOLIOTextInputSnapshot = CreateSnapshot(state)
        Dim v0 As Integer = state.Version

        If Not action() Then Return False

        Dim afterSnap As DRAVOLIOTextInputSnapshot = CreateSnapshot(state)

        If before.Equals(afterSnap) Then
            Return False
        End If

        If Not TryMerge(kind, before, afterSnap) Then
            PushUndoUnit(New DRAVOLIOTextUndoUnit(kind, before, afterSnap))
        End If

        _redoStack.Clear()
        ' Only Typing leaves merging open for the next edit.
        _mergeOpen = CanContinueMerge(kind)
        _lastEditKind = kind
        _lastEditTick = Environment.TickCount

        Return True
    End Function

    Public Function Undo(state As DRAVOLIOTextInputState) As Boolean
        If state Is Nothing Then Return False
        If _undoStack.Count <= 0 Then Return False

        BreakMerge()
        Dim unit As DRAVOLIOTextUndoUnit = _undoStack.Pop()
        RestoreSnapshot(state, unit.BeforeSnapshot)
        _redoStack.Push(unit)
        Return True
    End Function

    Public Function Redo(state As DRAVOLIOTextInputState) As Boolean
        If state Is Nothing Then Return False
        If _redoStack.Count <= 0 Then Return False

        BreakMerge()
        Dim unit As DRAVOLIOTextUndoUnit = _redoStack.Pop()
        RestoreSnapshot(state, unit.AfterSnapshot)
        _undoStack.Push(unit)
        Return True
    End Function

    Public Function ExecuteProgrammatic(state As DRAVOLIOTextInputState, action As Func(Of Boolean)) As Boolean
        ' Breaking first guarantees a programmatic edit never joins a typing unit.
        BreakMerge()
        Return Execute(state, DRAVOLIOTextEditKind.Programmatic, action)
    End Function

    ''' <summary>
    ''' Records a change made outside Execute, using the top unit's after snapshot as the "before".
    ''' With an empty stack, before and after are both the current state, so PushUndoUnit drops the
    ''' unit.
    ''' </summary>
    Public Sub PushProgrammaticSnapshot(state As DRAVOLIOTextInputState)
        If state Is Nothing Then Return

        BreakMerge()
        Dim before As DRAVOLIOTextInputSnapshot = If(_undoStack.Count > 0, _undoStack.Peek().AfterSnapshot, CreateSnapshot(state))
        PushUndoUnit(New DRAVOLIOTextUndoUnit(
            DRAVOLIOTextEditKind.Programmatic,
            before,
            CreateSnapshot(state)))
        _redoStack.Clear()
    End Sub

    Private Function TryMerge(kind As DRAVOLIOTextEditKind,
                              before As DRAVOLIOTextInputSnapshot,
                              afterSnap As DRAVOLIOTextInputSnapshot) As Boolean
        If _undoStack.Count <= 0 Then Return False
        If Not ShouldMerge(kind, before, afterSnap) Then Return False

        Dim top As DRAVOLIOTextUndoUnit = _undoStack.Peek()
        ' The top unit's AfterSnapshot is replaced in place while its BeforeSnapshot stays, so one
        ' undo reverts the whole merged run.
        top.AfterSnapshot = afterSnap
        top.LastMergedTick = Environment.TickCount
        Return True
    End Function

    Private Function ShouldMerge(kind As DRAVOLIOTextEditKind,
                                 before As DRAVOLIOTextInputSnapshot,
                                 afterSnap As DRAVOLIOTextInputSnapshot) As Boolean
        If kind <> DRAVOLIOTextEditKind.Typing Then Return False
        If Not _mergeOpen Then Return False
        If _lastEditKind <> DRAVOLIOTextEditKind.Typing Then Return False
        If _undoStack.Count <= 0 Then Return False

        ' Environment.TickCount wraps from Int32.MaxValue to MinValue. Across the wrap the
        ' difference goes negative and the merge is refused.
        Dim deltaTime As Long = CLng(Environment.TickCount) - _lastEditTick
        If deltaTime < 0 OrElse deltaTime > MERGE_TIMEOUT_MS Then Return False

        Dim top As DRAVOLIOTextUndoUnit = _undoStack.Peek()
        If top.Kind <> DRAVOLIOTextEditKind.Typing Then Return False
        If top.AfterSnapshot Is Nothing Then Return False
        ' Merges only plain insertions: no selection before this edit or at the end of the top
        ' unit, starting exactly where the top unit ended, with text growing and the caret not
        ' moving back. For example, "ab" with caret 2 becoming "abc" with caret 3 merges.
        If before.SelectionLength <> 0 Then Return False
        If top.AfterSnapshot.SelectionLength <> 0 Then Return False
        If Not top.AfterSnapshot.Equals(before) Then Return False
        If afterSnap.Text.Length <= before.Text.Length Then Return False
        If afterSnap.CaretIndex < before.CaretIndex Then Return False

        Return True
    End Function

    Private Shared Function CanContinueMerge(kind As DRAVOLIOTextEditKind) As Boolean
        Return (kind = DRAVOLIOTextEditKind.Typing)
    End Function

    Private Sub PushUndoUnit(unit As DRAVOLIOTextUndoUnit)
        If unit Is Nothing Then Return
        ' No-op units and exact duplicates of the top unit are not pushed.
        If unit.BeforeSnapshot.Equals(unit.AfterSnapshot) Then Return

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
        If _undoStack.Count <= HISTORY_LIMIT Then Return

        ' Stack.ToArray lists the top first, so pushing indexes HISTORY_LIMIT - 1 down to 0
        ' rebuilds the stack with the newest unit on top. With 257 units, arr(256), the oldest, is
        ' dropped.
        Dim arr As DRAVOLIOTextUndoUnit() = _undoStack.ToArray()
        _undoStack.Clear()
        For i As Integer = Math.Min(HISTORY_LIMIT, arr.Length) - 1 To 0 Step -1
            _undoStack.Push(arr(i))
        Next
    End Sub

    ''' <summary>
    ''' Captures text, caret, selection and anchor. The last argument is always 0 here.
    ''' </summary>
    Private Shared Function CreateSnapshot(state As DRAVOLIOTextInputState) As DRAVOLIOTextInputSnapshot
        Return New DRAVOLIOTextInputSnapshot(
            state.Text,
            state.CaretIndex,
            state.SelectionStart,
            state.SelectionLength,
            state.SelectionAnchor,
            0.0F)
    End Function

    Private Shared Sub RestoreSnapshot(state As DRAVOLIOTextInputState, snapshot As DRAVOLIOTextInputSnapshot)
        If state Is Nothing OrElse snapshot Is Nothing Then Return
        state.ApplySnapshot(snapshot)
    End Sub

    <Conditional("DEBUG")>
    Private Sub ValidateStacks()
        For Each unit As DRAVOLIOTextUndoUnit In _undoStack
        Next
    End Sub
End Class
End Namespace
