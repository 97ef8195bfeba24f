' Fluent wrappers over the list box's own item, selection, bounds, size and event members. Each
' method forwards to one of those members and returns the same instance, so calls can be chained
' after Create. No state lives here. WithItems replaces the whole item list, while Add and
' AddRange append to it.
Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace ZenleNor.Components
    Partial Public NotInheritable Class DRAVOLIOListBox

        Public Shared Function Create() As DRAVOLIOListBox
            Return New DRAVOLIOListBox()
        End Function

        Friend Shared Function [Default]() As DRAVOLIOListBox
            Return Create()
        End Function

        Friend Function SetBounds(bounds As SKRect) As DRAVOLIOListBox
            SetLocalLayoutBoundsInternal(bounds)
            Return Me
        End Function

        Friend Function WithBounds(bounds As SKRect) As DRAVOLIOListBox
            Return SetBounds(bounds)
        End Function

        Friend Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOListBox
            ' A negative width or height is clamped to zero, so WithBounds(10, 20, -5, 30) gives a
            ' zero-width rect from (10,20) to (10,50) instead of an inverted one.
            SetLocalLayoutBoundsInternal(New SKRect(x, y, x + Math.Max(0.0F, width), y + Math.Max(0.0F, height)))
            Return Me
        End Function

        Public Function WithItems(items As IEnumerable(Of String)) As DRAVOLIOListBox
            ' Clearing first resets hover, press, selection and any scroll interaction, and raises
            ' SelectionChanged if something was selected, before the new items are appended.
            ClearItems()
            AddItems(items)
            Return Me
        End Function

        Public Function Add(text As String) As DRAVOLIOListBox
            AddItem(text)
            Return Me
        End Function

        Public Function AddRange(items As IEnumerable(Of String)) As DRAVOLIOListBox
            AddItems(items)
            Return Me
        End Function

        Public Function Clear() As DRAVOLIOListBox
            ClearItems()
            Return Me
        End Function

        Public Function SelectIndex(index As Integer) As DRAVOLIOListBox
            SelectedIndex = index
            Return Me
        End Function

        Public Function SelectFirstItem() As DRAVOLIOListBox
            SelectFirst()
            Return Me
        End Function

        Public Function ClearSelection() As DRAVOLIOListBox
            SelectNone()
            Return Me
        End Function

        Friend Function OnSelectionChanged(handler As EventHandler) As DRAVOLIOListBox
            ' A Nothing handler is ignored rather than subscribed.
            If handler IsNot Nothing Then
                AddHandler SelectionChanged, handler
            End If

            Return Me
        End Function

        Friend Function OnSelectionChanged(action As Action(Of DRAVOLIOListBox, Integer, String)) As DRAVOLIOListBox
            If action Is Nothing Then
                Return Me
            End If

            ' The lambda reads SelectedIndex and SelectedItem when the event fires, not when it is
            ' subscribed, so the action sees the selection after the change. When nothing is
            ' selected that is -1 and an empty string.
            AddHandler SelectionChanged, Sub(sender, e) action(Me, Me.SelectedIndex, Me.SelectedItem)
            Return Me
        End Function

        Public Function WithSize(sizeIntent As ZenleNor.Layout.DRAVOLIOSize) As DRAVOLIOListBox
            SetSize(sizeIntent)
            Return Me
        End Function

    End Class
End Namespace
