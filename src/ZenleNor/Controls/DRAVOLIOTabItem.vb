' Holds one tab's label, optional key and enabled flag, with fluent setters that return the same
' instance for chaining. The constructor, WithText and WithKey turn Nothing into an empty string,
' while the public auto-property setters store whatever they are given.
Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Controls
    Public NotInheritable Class DRAVOLIOTabItem

        Public Sub New(text As String,
                       Optional key As String = "",
                       Optional enabled As Boolean = True)
            Me.Text = If(text, String.Empty)
            Me.Key = If(key, String.Empty)
            Me.Enabled = enabled
        End Sub

        Public Property Text As String
        Public Property Key As String
        ''' <summary>
        ''' The tab control reads this flag to decide whether the item may be selected. Disabled
        ''' items are skipped by keyboard navigation and ignored on click.
        ''' </summary>
        Public Property Enabled As Boolean = True

        Public Shared Function Create(text As String,
                                       Optional key As String = "",
                                       Optional enabled As Boolean = True) As DRAVOLIOTabItem
            Return New DRAVOLIOTabItem(text, key, enabled)
        End Function

        Public Function WithText(text As String) As DRAVOLIOTabItem
            Me.Text = If(text, String.Empty)
            Return Me
        End Function

        Public Function WithKey(key As String) As DRAVOLIOTabItem
            Me.Key = If(key, String.Empty)
            Return Me
        End Function

        Public Function EnabledItem(Optional value As Boolean = True) As DRAVOLIOTabItem
            Me.Enabled = value
            Return Me
        End Function

        Public Function DisabledItem() As DRAVOLIOTabItem
            Me.Enabled = False
            Return Me
        End Function

    End Class
End Namespace
