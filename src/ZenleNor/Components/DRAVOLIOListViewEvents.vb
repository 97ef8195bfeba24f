' Event argument types that the list view hands to handlers when a context menu is requested on
' empty space or on an item, and when an inline rename is committed. The constructors are Friend,
' so only code in this assembly creates them. Position and anchor values are in pixels. The rename
' arguments carry Cancel and ErrorMessage as writable properties that a handler can set.
Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace ZenleNor.Components

    Public NotInheritable Class DRAVOLIOListViewEmptySpaceContextMenuRequestedEventArgs
        Inherits EventArgs

        Public ReadOnly Property PointPx As SKPoint
        Public ReadOnly Property AnchorRectPx As SKRect

        Friend Sub New(pointPx As SKPoint, anchorRectPx As SKRect)
            ' The properties are ReadOnly auto-properties, so the constructor assigns their
            ' backing fields directly.
            _PointPx = pointPx
            _AnchorRectPx = anchorRectPx
        End Sub

    End Class

    Public NotInheritable Class DRAVOLIOListViewItemContextMenuRequestedEventArgs
        Inherits EventArgs

        Public ReadOnly Property ItemIndex As Integer
        Public ReadOnly Property Item As DRAVOLIOListViewItem
        Public ReadOnly Property PointPx As SKPoint
        Public ReadOnly Property AnchorRectPx As SKRect

        Friend Sub New(itemIndex As Integer, item As DRAVOLIOListViewItem, pointPx As SKPoint, anchorRectPx As SKRect)
            _ItemIndex = itemIndex
            _Item = item
            _PointPx = pointPx
            _AnchorRectPx = anchorRectPx
        End Sub

    End Class

    Public NotInheritable Class DRAVOLIOListViewInlineRenameCommittedEventArgs
        Inherits EventArgs

        Public ReadOnly Property ItemIndex As Integer
        Public ReadOnly Property Item As DRAVOLIOListViewItem
        Public ReadOnly Property OriginalText As String
        Public ReadOnly Property NewText As String

        Public Property Cancel As Boolean
        Public Property ErrorMessage As String

        Friend Sub New(itemIndex As Integer, item As DRAVOLIOListViewItem, originalText As String, newText As String)
            _ItemIndex = itemIndex
            _Item = item
            ' Null texts are stored as empty strings, so handlers can compare OriginalText and
            ' NewText without null checks.
            _OriginalText = If(originalText, String.Empty)
            _NewText = If(newText, String.Empty)
            ' Handlers start with Cancel False and an empty ErrorMessage and may overwrite either.
            Me.Cancel = False
            Me.ErrorMessage = String.Empty
        End Sub

    End Class

End Namespace
