' Plain mutable holder for the pixel geometry, wrapped text lines, element sizes and scroll
' figures of one message box layout. Every rectangle starts as SKRect.Empty, every number as zero
' and every list as a new empty list, so unassigned regions read as blank geometry rather than
' Nothing.
Imports SkiaSharp

Namespace ZenleNor.Rendering

Friend NotInheritable Class MessageBoxLayoutResult

    Friend Sub New()
    End Sub

    Friend Property PanelRect As SKRect = SKRect.Empty
    Friend Property CompanyIconRect As SKRect = SKRect.Empty
    Friend Property HeaderRect As SKRect = SKRect.Empty
    Friend Property IconRect As SKRect = SKRect.Empty
    Friend Property CloseRect As SKRect = SKRect.Empty
    Friend Property TitleRect As SKRect = SKRect.Empty
    Friend Property ContentRect As SKRect = SKRect.Empty
    Friend Property ContentViewportRect As SKRect = SKRect.Empty
    Friend Property ContentScrollHostRect As SKRect = SKRect.Empty
    Friend Property ContentScrollRailRect As SKRect = SKRect.Empty
    Friend Property MessageRect As SKRect = SKRect.Empty
    Friend Property DetailRect As SKRect = SKRect.Empty
    Friend Property ButtonsBlockRect As SKRect = SKRect.Empty
    Friend Property ButtonsRowRect As SKRect = SKRect.Empty
    ''' <summary>
    ''' Each instance gets its own list, so it is never Nothing unless replaced; entries are
    ''' positional, one rectangle per button slot.
    ''' </summary>
    Friend Property ButtonRects As New List(Of SKRect)

    Friend Property TitleLines As New List(Of String)
    Friend Property MessageLines As New List(Of String)
    Friend Property DetailLines As New List(Of String)

    Friend Property TextLeft As Single = 0.0F
    Friend Property TextRight As Single = 0.0F
    Friend Property HeaderHeight As Single = 0.0F
    Friend Property MessageIconSize As Single = 0.0F
    Friend Property CompanyIconSize As Single = 0.0F
    Friend Property CloseButtonSize As Single = 0.0F
    Friend Property ButtonsRowCount As Integer = 0
    ''' <summary>
    ''' The scroll flag and maximum offset describe the same overflow: a positive offset with the
    ''' flag set means content taller than its viewport.
    ''' </summary>
    Friend Property HasScrollableContent As Boolean
    Friend Property MaxContentScrollOffsetY As Single
    Friend Property CheckBoxRowRect As SKRect = SKRect.Empty
    Friend Property CheckBoxBoxRect As SKRect = SKRect.Empty
    Friend Property CheckBoxTextRect As SKRect = SKRect.Empty

    Friend Property ShellContentRect As SKRect = SKRect.Empty
    ''' <summary>
    ''' Stays Nothing until a shell result is assigned, so readers must check it before use.
    ''' </summary>
    Friend Property ShellResult As DRAVOLIOPanelShellResult = Nothing

End Class

End Namespace
