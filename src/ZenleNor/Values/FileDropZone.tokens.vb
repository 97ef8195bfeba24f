' Gathers fixed sizes, compact variants, preview thresholds, row metrics, storage limits, alphas
' and default texts for a file drop zone as compile-time constants. Code that reads them gets each
' value inlined, and the private constructor leaves the type as a holder for these values only.
Option Strict On
Option Explicit On

Namespace ZenleNor.Values
    '''<summary>
    '''Named layout and alpha values for <c>FileDropZone</c>.
    '''</summary>
    Friend NotInheritable Class FileDropZoneTokens
        Friend Const MinWidthDip As Single = 340
        Friend Const PreferredWidthDip As Single = 620
        Friend Const MaxWidthDip As Single = 980
        Friend Const MinHeightDip As Single = 220
        Friend Const PreferredHeightDip As Single = 300
        ''' <summary>
        ''' PreferredHeightWithFilesDip is 18 dip taller than PreferredHeightDip (318 versus 300),
        ''' and both are above the 220 minimum.
        ''' </summary>
        Friend Const PreferredHeightWithFilesDip As Single = 318
        Friend Const PaddingDip As Single = 18
        Friend Const ContentPaddingDip As Single = 18
        ''' <summary>
        ''' Each compact value is smaller than its full counterpart: padding is 12 against 18, gap
        ''' is 6 against 10, and icon is 34 against 44.
        ''' </summary>
        Friend Const CompactContentPaddingDip As Single = 12
        Friend Const ContentGapDip As Single = 10
        Friend Const CompactContentGapDip As Single = 6
        Friend Const IconSizeDip As Single = 44
        Friend Const CompactIconSizeDip As Single = 34
        Friend Const BorderStrokeDip As Single = 1.25
        Friend Const FocusStrokeDip As Single = 2
        ''' <summary>
        ''' A dash length of 7 plus a gap of 5 gives a pattern that repeats every 12 dip.
        ''' </summary>
        Friend Const DashLengthDip As Single = 7
        Friend Const DashGapDip As Single = 5
        Friend Const ButtonHeightDip As Single = 32
        Friend Const ButtonMinWidthDip As Single = 108
        Friend Const ButtonRadiusDip As Single = 12
        Friend Const SummaryHeightDip As Single = 22
        Friend Const PreviewEnabledMinWidthDip As Single = 300
        Friend Const PreviewEnabledMinHeightDip As Single = 210
        Friend Const PreviewPrimaryMinimumHeightDip As Single = 136
        Friend Const PreviewGapDip As Single = 12
        Friend Const PreviewMaxWidthDip As Single = 560
        Friend Const RowHeightDip As Single = 24
        Friend Const RowGapDip As Single = 4
        Friend Const RowInsetDip As Single = 10
        Friend Const RowIconSizeDip As Single = 16
        Friend Const RowCloseBoxDip As Single = 18
        Friend Const RowRadiusDip As Single = 9
        ''' <summary>
        ''' With MaxPreviewRows at 4, rows of 24 and gaps of 4 only between rows, four rows take 4 ×
        ''' 24 + 3 × 4 = 108 dip. MaxStoredFiles at 64 is a separate, larger cap.
        ''' </summary>
        Friend Const MaxPreviewRows As Integer = 4
        Friend Const MaxStoredFiles As Integer = 64
        Friend Const SurfaceAlpha As Byte = 32
        Friend Const DropHaloAlpha As Byte = 38
        Friend Const BorderAlpha As Byte = 72
        Friend Const BorderHoverAlpha As Byte = 110
        Friend Const BorderRejectedAlpha As Byte = 142
        Friend Const ButtonAlpha As Byte = 36
        Friend Const ButtonHoverAlpha As Byte = 58
        Friend Const ButtonPressedAlpha As Byte = 82
        Friend Const RowFillAlpha As Byte = 26
        Friend Const RowHoverFillAlpha As Byte = 44
        Friend Const RowStrokeAlpha As Byte = 54
        Friend Const CloseFillAlpha As Byte = 42
        Friend Const CloseHoverFillAlpha As Byte = 76
        Friend Const TextAlpha As Byte = 230
        Friend Const MutedTextAlpha As Byte = 168
        Friend Const RejectedTextAlpha As Byte = 214
        Friend Const DefaultTitle As String = "Drop files here"
        ''' <summary>
        ''' The description names AcceptDroppedFile and BrowseRequested only as text. Nothing here
        ''' checks that those members exist, so renaming them leaves this string out of date.
        ''' </summary>
        Friend Const DefaultDescription As String = "Add application-owned files with AcceptDroppedFile(...) or open your own picker from BrowseRequested."
        Friend Const DefaultBrowseActionText As String = "Browse files"
        Friend Const NoFilesText As String = "No files selected yet"

        Private Sub New()
        End Sub
    End Class
End Namespace
