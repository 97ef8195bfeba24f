' Holds one measured MessageBox layout: panel and header sizes, icon and close-button sizes, the
' height and wrapped lines of the title, message and detail text, button block sizes and rows, and
' content scroll limits and flags. It has no logic of its own, so every value is whatever the
' measuring code assigned.
Imports ZenleNor.Components

Namespace ZenleNor.Rendering

    '''<summary>
    ''' Layout engine output consumed by MessageBox render and hit-test stages.
    ''' </summary>
    Friend NotInheritable Class MessageBoxMeasureResult
        Friend Property PanelWidth As Single
        Friend Property PanelHeight As Single
        Friend Property HeaderHeight As Single
        Friend Property CompanyIconSize As Single
        Friend Property MessageIconSize As Single
        Friend Property CloseButtonSize As Single
        Friend Property TitleHeight As Single
        Friend Property MessageHeight As Single
        Friend Property DetailHeight As Single
        ''' <summary>
        ''' Line counts are stored apart from the line lists below, so nothing here keeps them equal
        ''' to those lists' Count.
        ''' </summary>
        Friend Property TitleLineCount As Integer
        Friend Property MessageLineCount As Integer
        Friend Property DetailLineCount As Integer
        Friend Property ContentWidthUsed As Single
        Friend Property ButtonsBlockWidth As Single
        Friend Property ButtonsBlockHeight As Single
        Friend Property ButtonRowsCount As Integer
        Friend Property EffectiveButtonsTopGap As Single
        Friend Property ContentNaturalHeight As Single
        Friend Property ContentViewportHeight As Single
        ''' <summary>
        ''' Largest vertical scroll offset the content can take, alongside the viewport and natural
        ''' content heights above.
        ''' </summary>
        Friend Property MaxContentScrollOffsetY As Single
        Friend Property HasScrollableContent As Boolean
        Friend Property IsHeightClamped As Boolean
        Friend Property ContentOverflowY As Boolean
        Friend Property RequiresScroll As Boolean
        Friend Property WasTitleTrimmed As Boolean
        ''' <summary>
        ''' The four lists start empty, not Nothing, so they can be read or appended to without a
        ''' null check unless a caller assigns Nothing.
        ''' </summary>
        Friend Property TitleLines As New List(Of String)()
        Friend Property MessageLines As New List(Of String)()
        Friend Property DetailLines As New List(Of String)()
        ''' <summary>
        ''' Widths of the buttons, kept as a list apart from the single ButtonsBlockWidth total.
        ''' </summary>
        Friend Property ButtonWidths As New List(Of Single)()
        Friend Property CheckBoxBlockHeight As Single

    End Class

End Namespace
