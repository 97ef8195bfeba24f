' Holds fixed layout sizes, alpha bytes, caption strings and count limits for an agenda view as
' compile-time constants, with no logic or state. Sizes carry the Dip suffix and alphas are Byte
' values on a 0 to 255 scale. The private constructor keeps the class from being created, so
' callers read every value through the type name.
Option Strict On
Option Explicit On
Option Infer Off

Namespace ZenleNor.Values

    Friend NotInheritable Class AgendaViewTokens
        Friend Const MinWidthDip As Single = 520.0F
        Friend Const PreferredWidthDip As Single = 760.0F
        Friend Const MaxWidthDip As Single = 1160.0F
        Friend Const MinHeightDip As Single = 340.0F
        ''' <summary>
        ''' A second, lower size floor next to MinWidthDip and MinHeightDip: 220 by 160, against 520
        ''' by 340.
        ''' </summary>
        Friend Const ContractMinWidthDip As Single = 220.0F
        Friend Const ContractMinHeightDip As Single = 160.0F
        Friend Const PreferredHeightDip As Single = 460.0F
        Friend Const PaddingDip As Single = 16.0F
        Friend Const HeaderHeightDip As Single = 54.0F
        Friend Const FooterHeightDip As Single = 26.0F
        Friend Const TimeRailWidthDip As Single = 86.0F
        Friend Const RowHeightDip As Single = 58.0F
        Friend Const RowGapDip As Single = 8.0F
        Friend Const EventRadiusDip As Single = 14.0F
        Friend Const TimePillWidthDip As Single = 72.0F
        Friend Const TimePillHeightDip As Single = 24.0F
        Friend Const TimePillRadiusDip As Single = 12.0F
        Friend Const NavButtonSizeDip As Single = 30.0F
        Friend Const FocusStrokeDip As Single = 2.0F
        ''' <summary>
        ''' Six rows of 58 with five gaps of 8 span 6×58 + 5×8 = 388, while up to 128 events may be
        ''' held.
        ''' </summary>
        Friend Const MaxVisibleEvents As Integer = 6
        Friend Const MaxEvents As Integer = 128
        Friend Const TextAlpha As Byte = 232
        Friend Const MutedTextAlpha As Byte = 164
        Friend Const EmptyTextAlpha As Byte = 132
        Friend Const DividerAlpha As Byte = 48
        ''' <summary>
        ''' Event alphas rise with interaction: fill 28, hover 50, pressed 74 and selected 92, each
        ''' out of 255.
        ''' </summary>
        Friend Const EventFillAlpha As Byte = 28
        Friend Const EventHoverAlpha As Byte = 50
        Friend Const EventPressedAlpha As Byte = 74
        Friend Const EventSelectedAlpha As Byte = 92
        Friend Const EventStrokeAlpha As Byte = 54
        Friend Const TimePillFillAlpha As Byte = 38
        Friend Const NavHoverAlpha As Byte = 36
        Friend Const NavPressedAlpha As Byte = 64
        Friend Const DefaultTitle As String = "Agenda"
        Friend Const EmptyAgendaText As String = "No events for this day"
        Friend Const DefaultEventTitle As String = "Untitled event"

        Private Sub New()
        End Sub
    End Class

End Namespace
