' Defines the constant dimensions, count limits, alpha bytes and fallback captions for a kanban
' board made of columns that hold cards. Nothing is computed here. The private constructor keeps
' the class from being created, which leaves only its shared constants.
Option Strict On
Option Explicit On
Option Infer Off

Namespace ZenleNor.Values

    Friend NotInheritable Class KanbanBoardTokens
        Friend Const MinWidthDip As Single = 560.0F
        Friend Const PreferredWidthDip As Single = 860.0F
        Friend Const MaxWidthDip As Single = 1280.0F
        ''' <summary>
        ''' Unlike several sibling token classes, this one defines no ContractMin size pair.
        ''' </summary>
        Friend Const MinHeightDip As Single = 320.0F
        Friend Const PreferredHeightDip As Single = 460.0F
        Friend Const PaddingDip As Single = 16.0F
        Friend Const HeaderHeightDip As Single = 42.0F
        Friend Const FooterHeightDip As Single = 26.0F
        ''' <summary>
        ''' Four visible columns with three gaps of 12 between them use 3×12 = 36 of the width for
        ''' gaps.
        ''' </summary>
        Friend Const ColumnGapDip As Single = 12.0F
        Friend Const ColumnPaddingDip As Single = 10.0F
        Friend Const ColumnHeaderHeightDip As Single = 34.0F
        Friend Const ColumnRadiusDip As Single = 18.0F
        Friend Const CardHeightDip As Single = 62.0F
        Friend Const CardGapDip As Single = 8.0F
        Friend Const CardRadiusDip As Single = 14.0F
        Friend Const BadgeWidthDip As Single = 46.0F
        Friend Const BadgeHeightDip As Single = 20.0F
        Friend Const BadgeRadiusDip As Single = 10.0F
        Friend Const MaxVisibleColumns As Integer = 4
        ''' <summary>
        ''' Five cards of 62 with four gaps of 8 stack to 5×62 + 4×8 = 342 inside one column.
        ''' </summary>
        Friend Const MaxVisibleCardsPerColumn As Integer = 5
        Friend Const MaxColumns As Integer = 12
        Friend Const MaxCards As Integer = 256
        Friend Const TextAlpha As Byte = 232
        Friend Const MutedTextAlpha As Byte = 164
        Friend Const EmptyTextAlpha As Byte = 132
        Friend Const ColumnFillAlpha As Byte = 20
        Friend Const ColumnStrokeAlpha As Byte = 48
        ''' <summary>
        ''' ColumnSelectedAlpha equals ColumnStrokeAlpha at 48. Card alphas step through 30, 52, 76
        ''' and 88 for fill, hover, pressed and selected.
        ''' </summary>
        Friend Const ColumnSelectedAlpha As Byte = 48
        Friend Const CardFillAlpha As Byte = 30
        Friend Const CardHoverAlpha As Byte = 52
        Friend Const CardPressedAlpha As Byte = 76
        Friend Const CardSelectedAlpha As Byte = 88
        Friend Const CardStrokeAlpha As Byte = 54
        Friend Const BadgeFillAlpha As Byte = 38
        Friend Const DefaultTitle As String = "Kanban board"
        Friend Const EmptyBoardText As String = "No columns yet"
        Friend Const EmptyColumnText As String = "No cards"
        Friend Const DefaultColumnTitle As String = "Column"
        Friend Const DefaultCardTitle As String = "Untitled card"

        Private Sub New()
        End Sub
    End Class

End Namespace
