' One undo entry: the edit kind plus the state before and after it. AfterSnapshot and
' LastMergedTick stay writable so that merging consecutive typing can extend an existing entry.
' The constructor rejects missing snapshots.
Option Strict On
Option Explicit On

Namespace JalriRex.TextInput
Friend NotInheritable Class DRAVOLIOTextUndoUnit
    Public ReadOnly Property Kind As DRAVOLIOTextEditKind
    Public ReadOnly Property BeforeSnapshot As DRAVOLIOTextInputSnapshot
    Public Property AfterSnapshot As DRAVOLIOTextInputSnapshot
    Public ReadOnly Property CreatedTick As Integer
    Public Property LastMergedTick As Integer

    Public Sub New(kind As DRAVOLIOTextEditKind,
                   beforeSnapshot As DRAVOLIOTextInputSnapshot,
                   afterSnapshot As DRAVOLIOTextInputSnapshot)
        If beforeSnapshot Is Nothing Then Throw New ArgumentNullException(NameOf(beforeSnapshot))
        If afterSnapshot Is Nothing Then Throw New ArgumentNullException(NameOf(afterSnapshot))
        Me.Kind = kind
        Me.BeforeSnapshot = beforeSnapshot
        Me.AfterSnapshot = afterSnapshot
        ' Both ticks start at creation time; only LastMergedTick is advanced later by merges.
        Me.CreatedTick = Environment.TickCount
        Me.LastMergedTick = Me.CreatedTick
    End Sub
End Class
End Namespace
