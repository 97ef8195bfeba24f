' Holds the panel's state and public API: an ordered notification list, the panel texts and flags,
' and the hover and press indices used while rendering. Property setters and read-state operations
' normalize their input and return without side effects when nothing would change. Changes to the
' item count or the title also request a size layout refresh. List and read-state changes raise
' NotificationsChanged through the safe helper, while text properties raise TextChanged instead.
' The With* methods and the list operations return the panel so calls can be chained.
Imports System
Imports System.Collections.Generic
Imports ZenleNor.Architecture
Imports ZenleNor.General
Imports ZenleNor.Layout
Imports ZenleNor.Rendering
Imports ZenleNor.Theming
Imports ZenleNor.Values
Imports SkiaSharp

Namespace ZenleNor.Controls

    ''' <summary>
    ''' Theme-aware notification center surface with a unified header, empty state, and moderate-density list.
    ''' </summary>
    Partial Public NotInheritable Class DRAVOLIONotificationPanel
        Inherits DRAVOLIOControlBase

        ''' <summary>
        ''' Resolved once when the type initializes, so a failure to resolve surfaces as a type
        ''' initialization exception on first use of the class.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIONotificationPanel))
        ''' <summary>
        ''' List order is display order; API indices and hit indices both refer to positions in this
        ''' list.
        ''' </summary>
        Private ReadOnly _items As New List(Of NotificationInfo)()
        ''' <summary>
        ''' Rebuilt on every render and read by the mouse handlers.
        ''' </summary>
        Private ReadOnly _hits As New List(Of NotificationRowHit)()
        Private ReadOnly _primitives As New DRAVOLIOVisualPrimitivesPainter()
        Private _title As String = "Notifications"
        ''' <summary>
        ''' -1 means no row; any other value is an index into _items.
        ''' </summary>
        Private _hoverIndex As Integer = -1
        Private _pressedIndex As Integer = -1
        Private _emptyTitle As String = "All clear"
        Private _emptyMessage As String = "No notifications to show"
        Private _showTimestamps As Boolean = True
        Private _disposedLocal As Boolean
        ''' <summary>
        ''' Writes the normalized title straight to the field, so no TextChanged, layout request or
        ''' repaint happens during construction.
        ''' </summary>
        Public Shared Function Create(Optional title As String = Nothing) As DRAVOLIONotificationPanel
            Dim ret As New DRAVOLIONotificationPanel()
            ret._title = DRAVOLIONotificationPanelContentPolicy.NormalizeTitle(title, "Notifications")
            Return ret
        End Function

#Region "Properties"

        Public Property Title As String
            Get
                Return _title
            End Get
            Set(value As String)
                Dim normalized As String = NormalizeText(value, "Notifications")
                ' The ordinal comparison treats a change in letter case as a real change.
                If String.Equals(_title, normalized, StringComparison.Ordinal) Then Return
                _title = normalized
                RaiseTextChanged()
                ' Only the title requests a size layout refresh; the empty-state texts below only
                ' repaint.
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIONotificationPanel.Title")
                InvalidateVisual()
            End Set
        End Property

        Public Property EmptyTitle As String
            Get
                Return _emptyTitle
            End Get
            Set(value As String)
                Dim normalized As String = NormalizeText(value, "All clear")
                If String.Equals(_emptyTitle, normalized, StringComparison.Ordinal) Then Return
                _emptyTitle = normalized
                RaiseTextChanged()
                InvalidateVisual()
            End Set
        End Property

        Public Property EmptyMessage As String
            Get
                Return _emptyMessage
            End Get
            Set(value As String)
                Dim normalized As String = NormalizeText(value, "No notifications to show")
                If String.Equals(_emptyMessage, normalized, StringComparison.Ordinal) Then Return
                _emptyMessage = normalized
                RaiseTextChanged()
                InvalidateVisual()
            End Set
        End Property

        Public Property ShowTimestamps As Boolean
            Get
                Return _showTimestamps
            End Get
            Set(value As Boolean)
                If _showTimestamps = value Then Return
                _showTimestamps = value
                InvalidateVisual()
            End Set
        End Property

        Public ReadOnly Property NotificationCount As Integer
            Get
                Return _items.Count
            End Get
        End Property

        ''' <summary>
        ''' Recounted on every read, skipping null entries.
        ''' </summary>
        Public ReadOnly Property UnreadCount As Integer
            Get
                Dim count As Integer = 0
                For Each info As NotificationInfo In _items
                    If info IsNot Nothing AndAlso info.IsUnread Then count += 1
                Next
                Return count
            End Get
        End Property

#End Region

#Region "Public API"
        ''' <summary>
        ''' Returns the new item's index, which stays valid only until an earlier item is removed.
        ''' </summary>
        Public Function AddNotification(title As String, message As String, Optional tone As DRAVOLIOToastTone = DRAVOLIOToastTone.Info, Optional timestampText As String = Nothing, Optional actionText As String = Nothing, Optional isUnread As Boolean = True) As Integer
            Dim item As New NotificationInfo(title, message, tone, timestampText, actionText, isUnread)
            _items.Add(item)
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIONotificationPanel.AddNotification")
            InvalidateVisual()
            RaiseNotificationsChangedSafe()
            Return _items.Count - 1
        End Function

        ''' <summary>
        ''' Items after the removed one move down one index.
        ''' </summary>
        Public Function RemoveNotification(index As Integer) As DRAVOLIONotificationPanel
            ValidateIndex(index)
            _items.RemoveAt(index)
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIONotificationPanel.RemoveNotification")
            InvalidateVisual()
            RaiseNotificationsChangedSafe()
            Return Me
        End Function

        ''' <summary>
        ''' Clearing an already empty list raises no event.
        ''' </summary>
        Public Function ClearNotifications() As DRAVOLIONotificationPanel
            If _items.Count = 0 Then Return Me
            _items.Clear()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIONotificationPanel.ClearNotifications")
            InvalidateVisual()
            RaiseNotificationsChangedSafe()
            Return Me
        End Function

        ''' <summary>
        ''' Raises one event for the whole batch, or none if nothing was unread. No layout refresh
        ''' is requested because the row count is unchanged.
        ''' </summary>
        Public Function MarkAllRead() As DRAVOLIONotificationPanel
            Dim changed As Boolean = False
            For Each item As NotificationInfo In _items
                If item Is Nothing OrElse Not item.IsUnread Then Continue For
                item.IsUnread = False
                changed = True
            Next
            If changed Then
                InvalidateVisual()
                RaiseNotificationsChangedSafe()
            End If
            Return Me
        End Function

        Public Function MarkRead(index As Integer) As DRAVOLIONotificationPanel
            Return SetNotificationRead(index, True)
        End Function

        ''' <summary>
        ''' read True means IsUnread False; when the item is already in that state, no repaint or
        ''' event happens.
        ''' </summary>
        Public Function SetNotificationRead(index As Integer, read As Boolean) As DRAVOLIONotificationPanel
            ValidateIndex(index)
            Dim targetUnread As Boolean = Not read
            If _items(index).IsUnread = targetUnread Then Return Me
            _items(index).IsUnread = targetUnread
            InvalidateVisual()
            RaiseNotificationsChangedSafe()
            Return Me
        End Function

        ''' <summary>
        ''' Each getter throws through ValidateIndex for positions outside the list.
        ''' </summary>
        Public Function GetNotificationTitle(index As Integer) As String
            ValidateIndex(index)
            Return _items(index).Title
        End Function

        Public Function GetNotificationMessage(index As Integer) As String
            ValidateIndex(index)
            Return _items(index).Message
        End Function

        Public Function GetNotificationTone(index As Integer) As DRAVOLIOToastTone
            ValidateIndex(index)
            Return _items(index).Tone
        End Function

        Public Function GetNotificationTimestampText(index As Integer) As String
            ValidateIndex(index)
            Return _items(index).TimestampText
        End Function

        Public Function GetNotificationActionText(index As Integer) As String
            ValidateIndex(index)
            Return _items(index).ActionText
        End Function

        Public Function GetNotificationIsUnread(index As Integer) As Boolean
            ValidateIndex(index)
            Return _items(index).IsUnread
        End Function

        Public Function WithTitle(value As String) As DRAVOLIONotificationPanel
            Title = value
            Return Me
        End Function

        Public Function WithEmptyText(title As String, message As String) As DRAVOLIONotificationPanel
            EmptyTitle = title
            EmptyMessage = message
            Return Me
        End Function

        Public Function WithTimestamps(Optional value As Boolean = True) As DRAVOLIONotificationPanel
            ShowTimestamps = value
            Return Me
        End Function

        ''' <summary>
        ''' Shadows the base method so chained calls keep the panel type.
        ''' </summary>
        Public Shadows Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIONotificationPanel
            SetSize(sizeIntent)
            Return Me
        End Function

#End Region


    End Class


End Namespace
