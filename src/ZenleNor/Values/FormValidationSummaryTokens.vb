Option Strict On
Option Explicit On
Option Infer Off

Imports System

Namespace ZenleNor.Values
''' <summary>
''' FormValidationSummaryTokens
''' Chat-safe visual truth for the DRAVOLIO FormValidationSummary contract.
'''
''' Owns only validation-summary geometry, tones, scroll math, row dimensions,
''' empty-state values, and display limits. The application owns validation rules,
''' setting, clearing, focusing, messages, and submit/close behavior.
''' </summary>
Friend NotInheritable Class FormValidationSummaryTokens
    ''' <summary>
    ''' Private constructor so this class is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    Friend Const MinWidthDip As Single = 320.0F
    Friend Const PreferredWidthDip As Single = 560.0F
    Friend Const MaxWidthDip As Single = 900.0F
    ' The same widths under the names the control's size measure uses.
    Friend Const MinimumWidthDip As Single = MinWidthDip
    Friend Const DesiredWidthDip As Single = PreferredWidthDip
    Friend Const MaximumWidthDip As Single = MaxWidthDip
    Friend Const MinHeightDip As Single = 136.0F
    Friend Const PreferredHeightDip As Single = 180.0F
    Friend Const PaddingDip As Single = 12.0F
    Friend Const HeaderHeightDip As Single = 34.0F
    Friend Const MetricsHeightDip As Single = 32.0F
    Friend Const MessagesTopGapDip As Single = 6.0F
    Friend Const MessagesFooterGapDip As Single = 8.0F
    Friend Const FooterHeightDip As Single = 20.0F
    Friend Const RowHeightDip As Single = 28.0F
    Friend Const RowGapDip As Single = 5.0F
    Friend Const RowRadiusDip As Single = 10.0F
    Friend Const ChipRadiusDip As Single = 9.0F
    Friend Const ChipGapDip As Single = 8.0F
    Friend Const ToneRailWidthDip As Single = 3.0F
    Friend Const ScrollTrackWidthDip As Single = 4.0F
    Friend Const ScrollThumbMinHeightDip As Single = 18.0F
    Friend Const MaxMessages As Integer = 24
    Friend Const MaxVisibleMessages As Integer = 4
    Friend Const TextAlpha As Byte = 232
    Friend Const MutedTextAlpha As Byte = 158
    Friend Const EmptyTextAlpha As Byte = 132
    Friend Const RowFillAlpha As Byte = 24
    Friend Const RowStrokeAlpha As Byte = 42
    Friend Const ToneFillAlpha As Byte = 78
    Friend Const ChipFillAlpha As Byte = 34
    Friend Const DefaultTitle As String = "Validation summary"
    Friend Const EmptySummaryText As String = "No validation messages"
    Friend Const BoundaryText As String = "Visual summary only • FormValidationSystem owns rules and submit state"

    ''' <summary>
    ''' Clamps to the range 1..MaxVisibleMessages. For example, 0 → 1, 3 → 3, 10 → 4. Zero or
    ''' negative counts still reserve one row.
    ''' </summary>
    Friend Shared Function ResolveVisibleMessageRows(messageCount As Integer) As Integer
        Return Math.Max(1, Math.Min(MaxVisibleMessages, Math.Max(1, messageCount)))
    End Function

    ''' <summary>
    ''' Rows plus the gaps between them. For example, 4 rows → 4 × 28 + 3 × 5 = 127 dip; 0 or
    ''' negative is treated as 1 row → 28 dip.
    ''' </summary>
    Friend Shared Function ResolveRowsHeightDip(visibleRows As Integer) As Single
        Dim safeRows As Integer = Math.Max(1, visibleRows)
        Return safeRows * RowHeightDip + Math.Max(0, safeRows - 1) * RowGapDip
    End Function

    Friend Shared Function ResolveDesiredHeightDip(messageCount As Integer) As Single
        Dim rows As Single = ResolveRowsHeightDip(ResolveVisibleMessageRows(messageCount))
        ' With one row the result is 24 + 34 + 32 + 6 + 28 + 8 + 20 = 152 dip; with four rows it
        ' is 251 dip.
        Return PaddingDip * 2.0F + HeaderHeightDip + MetricsHeightDip + MessagesTopGapDip + rows + MessagesFooterGapDip + FooterHeightDip
    End Function
End Class
End Namespace
