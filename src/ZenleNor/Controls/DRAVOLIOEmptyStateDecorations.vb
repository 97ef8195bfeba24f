' Lays out and colors an empty-state block (illustration, title, description) and draws a
' loading-skeleton placeholder control with SkiaSharp. DRAVOLIOEmptyStateContentPolicy normalizes
' text with fallbacks, wraps and ellipsizes it to a line budget, picks colors from the theme
' context with fixed fallbacks, and computes a vertically centered DRAVOLIOEmptyStateContentPlan
' of rectangles. DRAVOLIOLoadingSkeleton measures itself from its row count, line count and mode,
' then renders a card surface, a tinted wash and rows of rounded pills placed by
' DRAVOLIOLoadingSkeletonVisualPolicy.BuildLayoutPlan. Measuring and drawing both take row height
' from ResolveRowHeightDip, with the same 14 dip row gap and 18 dip inset, so the measured height
' matches the drawn rows. The readiness manifest and the constant-True methods return fixed flags
' and keep no runtime state.
Imports SkiaSharp
Imports ZenleNor.General
Imports ZenleNor.Icons
Imports ZenleNor.Theming
Imports ZenleNor.Values

Namespace ZenleNor.Controls
''' <summary>
''' Shared-only helpers for empty-state content. The private constructor blocks instances, and no
''' member keeps state between calls.
''' </summary>
Friend NotInheritable Class DRAVOLIOEmptyStateContentPolicy

    ''' <summary>
    ''' Line caps for title and description, exposed as constants for callers.
    ''' </summary>
    Friend Const MaxTitleLines As Integer = 2
    Friend Const MaxDescriptionLines As Integer = 3

    ''' <summary>
    ''' Appended by EllipsizeToWidth. Its measured width decides whether any truncated text can be
    ''' shown at all.
    ''' </summary>
    Private Const EllipsisText As String = "..."
    Private Sub New()
        ' Static policy class. Not intended for instance-based usage.
    End Sub

    ''' <summary>
    ''' Turns null into empty and trims the ends. The resolvers and ResolveSafeText all start here,
    ''' so null, empty and padded input behave the same.
    ''' </summary>
    Friend Shared Function NormalizeText(value As String) As String
        Return If(value, String.Empty).Trim()
    End Function

    ''' <summary>
    ''' Returns the trimmed title, or a fixed phrase when nothing visible remains. For example, "
    ''' Inbox  " gives "Inbox", while "   " or Nothing gives the fallback.
    ''' </summary>
    Friend Shared Function ResolveTitleText(value As String) As String
        Dim normalized As String = NormalizeText(value)

        ' Short fallback is acceptable for empty-state content.
        If Not String.IsNullOrWhiteSpace(normalized) Then
            Return normalized
        End If

        Return "Nothing here yet"
    End Function

    ''' <summary>
    ''' Uses the same rule as the title with a sentence-length fallback, so the result is never
    ''' empty.
    ''' </summary>
    Friend Shared Function ResolveDescriptionText(value As String) As String
        Dim normalized As String = NormalizeText(value)

        If Not String.IsNullOrWhiteSpace(normalized) Then
            Return normalized
        End If

        Return "Content will appear here when it is available."
    End Function

    Friend Shared Function ResolveIllustrationKind() As DRAVOLIOIconKind
        ' Empty-state needs a contextual placeholder, not an action-specific icon.
        Return DRAVOLIOIconKind.Search
    End Function

    ''' <summary>
    ''' One right-to-left string is enough to mark the whole block as right-to-left, even when the
    ''' other string is left-to-right.
    ''' </summary>
    Friend Shared Function ResolveTextIsRtl(titleText As String, descriptionText As String) As Boolean
        Return ContainsRtlText(titleText) OrElse ContainsRtlText(descriptionText)
    End Function

    ''' <summary>
    ''' Falls back in order: brand primary, then semantic Info, then a fixed opaque color. A Nothing
    ''' context goes straight to the fixed color.
    ''' </summary>
    Friend Shared Function ResolveAccentColor(ctx As JalriRexContext) As SKColor
        If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then
            Return ctx.BrandTheme.BrandPrimary
        End If

        If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then
            Return ctx.SemanticTheme.Info
        End If

        Return New SKColor(70, 128, 220, 255)
    End Function

    ''' <summary>
    ''' Both branches apply the same title alpha token, so only the base color depends on whether a
    ''' text theme is present.
    ''' </summary>
    Friend Shared Function ResolveTitleColor(ctx As JalriRexContext) As SKColor
        If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
            Return ctx.TextColorTheme.PrimaryText.WithAlpha(EmptyStateTokens.TitleTextAlpha)
        End If

        Return Values.Color.Text.Primary.WithAlpha(EmptyStateTokens.TitleTextAlpha)
    End Function

    ''' <summary>
    ''' Mirrors ResolveTitleColor with the secondary text color and the description alpha token.
    ''' </summary>
    Friend Shared Function ResolveDescriptionColor(ctx As JalriRexContext) As SKColor
        If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
            Return ctx.TextColorTheme.SecondaryText.WithAlpha(EmptyStateTokens.DescriptionTextAlpha)
        End If

        Return Values.Color.Text.Secondary.WithAlpha(EmptyStateTokens.DescriptionTextAlpha)
    End Function
    ''' <summary>
    ''' Greedy word wrap. Words are added to the current line while the measured width fits. A word
    ''' wider than the limit still starts its own line and is never split. Once the cap is reached
    ''' the last line goes through EllipsizeToWidth. The result is empty only when paint is Nothing;
    ''' otherwise it holds at least one entry.
    ''' </summary>
    Friend Shared Function BuildWrappedLines(
    text As String,
    paint As SKPaint,
    maxWidthPx As Single,
    maxLines As Integer) As List(Of String)

        Dim lines As New List(Of String)()
        ' Nothing can be measured without a paint, so the caller gets an empty list rather than a
        ' blank line.
        If paint Is Nothing Then Return lines

        Dim safeText As String = ResolveSafeText(text)
        ' A cap of zero or less is treated as a single line.
        Dim safeMaxLines As Integer = Math.Max(1, maxLines)
        ' NaN or infinite widths become unlimited, so all text lands on one line. A finite width
        ' below 1 px becomes 1 px, which puts each word on its own line.
        Dim safeWidth As Single = If(Single.IsNaN(maxWidthPx) OrElse Single.IsInfinity(maxWidthPx),
                                   Single.PositiveInfinity,
                                   Math.Max(1.0F, maxWidthPx))

        ' Blank input still yields one empty line, so callers can rely on at least one entry.
        If String.IsNullOrWhiteSpace(safeText) Then
            lines.Add(String.Empty)
            Return lines
        End If

        ' Line breaks were already turned into spaces, and RemoveEmptyEntries collapses runs of
        ' separators into single breaks.
        Dim words As String() = safeText.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
        If words.Length = 0 Then
            lines.Add(safeText)
            Return lines
        End If

        Dim currentLine As String = String.Empty

        For Each word As String In words
            ' Words are rejoined with exactly one space, whatever whitespace separated them
            ' originally.
            Dim candidate As String = If(String.IsNullOrEmpty(currentLine), word, currentLine & " " & word)

            ' The OrElse keeps an overlong first word on its own line instead of emitting an empty
            ' line ahead of it.
            If paint.MeasureText(candidate) <= safeWidth OrElse String.IsNullOrEmpty(currentLine) Then
                currentLine = candidate
            Else
                lines.Add(currentLine)

                ' Once the cap is reached, the word that did not fit and every word after it are
                ' dropped. Example with cap 2 and room for one word per line: "a b c" yields "a",
                ' "b", and "c" is discarded.
                If lines.Count >= safeMaxLines Then
                    Exit For
                End If

                currentLine = word
            End If
        Next

        ' Flushes the pending line only if the cap still has room.
        If lines.Count < safeMaxLines AndAlso Not String.IsNullOrEmpty(currentLine) Then
            lines.Add(currentLine)
        End If

        ' Guarantees at least one entry even if the loop produced none.
        If lines.Count = 0 Then
            lines.Add(safeText)
        End If

        ' Only the last line is passed through EllipsizeToWidth, and only when the cap was hit.
        ' Earlier lines are returned exactly as wrapped.
        If lines.Count >= safeMaxLines Then
            Dim lastIndex As Integer = lines.Count - 1
            lines(lastIndex) = EllipsizeToWidth(lines(lastIndex), paint, safeWidth)
        End If

        Return lines
    End Function
    ''' <summary>
    ''' Stacks the illustration, a gap, the title block, a section gap and the description block,
    ''' and centers the stack vertically on content. The text column is centered horizontally and
    ''' capped at MaxTextWidthDip. Line counts below 1 count as 1, so each text rect reserves at
    ''' least one line.
    ''' </summary>
    Friend Shared Function BuildContentPlan(content As SKRect,
                           dpi As Single,
                           showIllustration As Boolean,
                           titleLineCount As Integer,
                           descriptionLineCount As Integer) As DRAVOLIOEmptyStateContentPlan

        ' Every dip token below is scaled by this one DPI value.
        Dim safeDpi As Single = PixelSnap.SafeDpi(dpi)

        Dim safeTitleLines As Integer = Math.Max(1, titleLineCount)
        Dim safeDescLines As Integer = Math.Max(1, descriptionLineCount)

        Dim illustrationSize As Single = If(showIllustration, EmptyStateTokens.IllustrationDiameterDip * safeDpi, 0.0F)
        Dim illustrationGap As Single = If(showIllustration, EmptyStateTokens.IllustrationTextGapDip * safeDpi, 0.0F)

        Dim titleLineHeight As Single = EmptyStateTokens.TitleLineHeightDip * safeDpi
        Dim descLineHeight As Single = EmptyStateTokens.DescriptionLineHeightDip * safeDpi
        Dim sectionGap As Single = EmptyStateTokens.TitleDescriptionGapDip * safeDpi

        Dim totalHeight As Single =
        illustrationSize +
        illustrationGap +
        titleLineHeight * safeTitleLines +
        sectionGap +
        descLineHeight * safeDescLines

        ' Puts the stack's middle at content.MidY. For example, MidY 200 with a total height of
        ' 240 starts the stack at 80. A stack taller than content extends past both edges.
        Dim contentY As Single = content.MidY - totalHeight / 2.0F
        Dim illustrationRect As SKRect = SKRect.Empty

        If showIllustration Then
            ' Keeps the illustration square and no larger than the shorter side of content.
            Dim size As Single = Math.Min(illustrationSize,
                                      Math.Min(content.Width, content.Height))

            illustrationRect = New SKRect(
            content.MidX - size / 2.0F,
            contentY,
            content.MidX + size / 2.0F,
            contentY + size)

            ' Text starts below the actual, possibly shrunken, illustration rather than below the
            ' token size.
            contentY = illustrationRect.Bottom + illustrationGap
        End If

        ' Title and description share these left and right edges. The column is the narrower of
        ' content width and the scaled max text width.
        Dim textWidth As Single = Math.Min(content.Width, EmptyStateTokens.MaxTextWidthDip * safeDpi)
        Dim textLeft As Single = content.MidX - textWidth / 2.0F
        Dim textRight As Single = content.MidX + textWidth / 2.0F

        Dim titleRect As New SKRect(
        textLeft,
        contentY,
        textRight,
        contentY + titleLineHeight * safeTitleLines)

        ' Each text rect's height is its line height times the line count passed in, so callers
        ' should pass counts from their wrapped lines.
        Dim descRect As New SKRect(
        textLeft,
        titleRect.Bottom + sectionGap,
        textRight,
        titleRect.Bottom + sectionGap + descLineHeight * safeDescLines)

        Return New DRAVOLIOEmptyStateContentPlan(
        illustrationRect,
        titleRect,
        descRect,
        titleLineHeight,
        descLineHeight,
        showIllustration)
    End Function
    ''' <summary>
    ''' Constant flag with no inputs or state. The two methods that follow work the same way.
    ''' </summary>
    Friend Shared Function HasNoActionSlotRoute() As Boolean
        Return True
    End Function

    Friend Shared Function HasNoSeparateIllustrationSystemRoute() As Boolean
        Return True
    End Function

    Friend Shared Function HasLoadingSkeletonHandoffBoundary() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Trims, then turns every CR, LF and tab into a space. A CRLF therefore becomes two spaces,
    ''' which the word split in BuildWrappedLines collapses.
    ''' </summary>
    Private Shared Function ResolveSafeText(value As String) As String
        Dim normalized As String = NormalizeText(value)
        If String.IsNullOrEmpty(normalized) Then Return String.Empty

        Return normalized.Replace(vbCr, " ").
                          Replace(vbLf, " ").
                          Replace(vbTab, " ")
    End Function

    ''' <summary>
    ''' Returns the value unchanged if it fits, and empty if even the ellipsis alone is too wide.
    ''' Otherwise it cuts characters from the end until text plus ellipsis fits. Example: "Hello
    ''' world" shrinks to "Hello w", then "Hello " is trimmed to "Hello", giving "Hello..." if that
    ''' fits.
    ''' </summary>
    Private Shared Function EllipsizeToWidth(value As String,
                                         paint As SKPaint,
                                         maxWidthPx As Single) As String
        If paint Is Nothing OrElse String.IsNullOrEmpty(value) Then
            Return value
        End If

        If paint.MeasureText(value) <= maxWidthPx Then
            Return value
        End If

        ' If the ellipsis alone overflows, no truncation can fit, so nothing is shown.
        If paint.MeasureText(EllipsisText) > maxWidthPx Then
            Return String.Empty
        End If

        ' Trailing whitespace is removed up front so the ellipsis never follows a space.
        Dim trimmed As String = value.TrimEnd()

        While trimmed.Length > 0 AndAlso
          paint.MeasureText(trimmed & EllipsisText) > maxWidthPx

            ' The cut point comes from DRAVOLIOTextCore.KeepSurrogatePairWhole for the last index.
            ' TrimEnd then drops any whitespace the cut exposes.
            trimmed = trimmed.Substring(0, DRAVOLIOTextCore.KeepSurrogatePairWhole(trimmed, trimmed.Length - 1)).TrimEnd()
        End While

        ' If every character had to go, the bare ellipsis is returned. It already passed the width
        ' check above.
        If String.IsNullOrEmpty(trimmed) Then
            Return EllipsisText
        End If

        Return trimmed & EllipsisText
    End Function

    ''' <summary>
    ''' Compares each UTF-16 code unit against three fixed ranges and returns True on the first
    ''' match.
    ''' </summary>
    Private Shared Function ContainsRtlText(value As String) As Boolean
        If String.IsNullOrEmpty(value) Then Return False

        For Each ch As Char In value
            Dim code As Integer = AscW(ch)

            If (code >= &H590 AndAlso code <= &H8FF) OrElse
           (code >= &HFB1D AndAlso code <= &HFDFF) OrElse
           (code >= &HFE70 AndAlso code <= &HFEFF) Then

                Return True
            End If
        Next

        Return False
    End Function

End Class

''' <summary>
''' Immutable result of BuildContentPlan. All fields are set once in the constructor and exposed
''' only through read-only properties.
''' </summary>
Friend NotInheritable Class DRAVOLIOEmptyStateContentPlan

    Private _IllustrationRect As SKRect
    Private _TitleRect As SKRect
    Private _DescriptionRect As SKRect

    Private _TitleLineHeightPx As Single
    Private _DescriptionLineHeightPx As Single
    ''' <summary>
    ''' When False, IllustrationRect is SKRect.Empty, as built in BuildContentPlan.
    ''' </summary>
    Private _HasIllustration As Boolean

    Friend Sub New(
    illustrationRect As SKRect,
    titleRect As SKRect,
    descriptionRect As SKRect,
    titleLineHeightPx As Single,
    descriptionLineHeightPx As Single,
    hasIllustration As Boolean)
        _IllustrationRect = illustrationRect
        _TitleRect = titleRect
        _DescriptionRect = descriptionRect
        ' Floors line heights at 1 px, so a zero or negative value passed in is never stored.
        _TitleLineHeightPx = Math.Max(1.0F, titleLineHeightPx)
        _DescriptionLineHeightPx = Math.Max(1.0F, descriptionLineHeightPx)
        _HasIllustration = hasIllustration
    End Sub

    Friend ReadOnly Property IllustrationRect As SKRect
        Get
            Return _IllustrationRect
        End Get
    End Property

    Friend ReadOnly Property TitleRect As SKRect
        Get
            Return _TitleRect
        End Get
    End Property

    Friend ReadOnly Property DescriptionRect As SKRect
        Get
            Return _DescriptionRect
        End Get
    End Property

    Friend ReadOnly Property TitleLineHeightPx As Single
        Get
            Return _TitleLineHeightPx
        End Get
    End Property

    Friend ReadOnly Property DescriptionLineHeightPx As Single
        Get
            Return _DescriptionLineHeightPx
        End Get
    End Property

    Friend ReadOnly Property HasIllustration As Boolean
        Get
            Return _HasIllustration
        End Get
    End Property
End Class

'' Internal readiness manifest for System-3 DRAVOLIOEmptyState official-grade closure.
'' Declaration-only. No runtime state. No controller API.
Friend NotInheritable Class DRAVOLIOEmptyStateReadinessManifest

    ''' <summary>
    ''' Each field mirrors one constructor argument and has no setter, so an instance never changes
    ''' after construction.
    ''' </summary>
    Private _Status As DRAVOLIOEmptyStateReadinessStatus
    Private _HasContentPolicy As Boolean
    Private _HasIllustrationPolicy As Boolean
    Private _HasWrappingPolicy As Boolean
    Private _HasRtlTextPolicy As Boolean
    Private _HasLoadingSkeletonHandoffBoundary As Boolean
    Private _ParallelEmptyStateRouteAbsent As Boolean

    Friend Sub New(
        status As DRAVOLIOEmptyStateReadinessStatus,
        hasContentPolicy As Boolean,
        hasIllustrationPolicy As Boolean,
        hasWrappingPolicy As Boolean,
        hasRtlTextPolicy As Boolean,
        hasLoadingSkeletonHandoffBoundary As Boolean,
        parallelEmptyStateRouteAbsent As Boolean)

        _Status = status
        _HasContentPolicy = hasContentPolicy
        _HasIllustrationPolicy = hasIllustrationPolicy
        _HasWrappingPolicy = hasWrappingPolicy
        _HasRtlTextPolicy = hasRtlTextPolicy
        _HasLoadingSkeletonHandoffBoundary = hasLoadingSkeletonHandoffBoundary
        _ParallelEmptyStateRouteAbsent = parallelEmptyStateRouteAbsent
    End Sub

    Friend ReadOnly Property Status As DRAVOLIOEmptyStateReadinessStatus
        Get
            Return _Status
        End Get
    End Property

    Friend ReadOnly Property HasContentPolicy As Boolean
        Get
            Return _HasContentPolicy
        End Get
    End Property

    Friend ReadOnly Property HasIllustrationPolicy As Boolean
        Get
            Return _HasIllustrationPolicy
        End Get
    End Property

    Friend ReadOnly Property HasWrappingPolicy As Boolean
        Get
            Return _HasWrappingPolicy
        End Get
    End Property

    Friend ReadOnly Property HasRtlTextPolicy As Boolean
        Get
            Return _HasRtlTextPolicy
        End Get
    End Property

    Friend ReadOnly Property HasLoadingSkeletonHandoffBoundary As Boolean
        Get
            Return _HasLoadingSkeletonHandoffBoundary
        End Get
    End Property

    Friend ReadOnly Property ParallelEmptyStateRouteAbsent As Boolean
        Get
            Return _ParallelEmptyStateRouteAbsent
        End Get
    End Property

    ''' <summary>
    ''' Takes no input and returns a new instance with status Ready and every flag True, so all
    ''' calls produce equal values.
    ''' </summary>
    Friend Shared Function CreateCurrent() As DRAVOLIOEmptyStateReadinessManifest
        Return New DRAVOLIOEmptyStateReadinessManifest(
            DRAVOLIOEmptyStateReadinessStatus.Ready,
            True,
            True,
            True,
            True,
            True,
            True)
    End Function

End Class

''' <summary>
''' Static placeholder control made of rounded bars. The row count, line count and mode (text rows,
''' avatar plus text, or solid blocks) drive both its measured size and its drawing.
''' </summary>
Public NotInheritable Class DRAVOLIOLoadingSkeleton
    Inherits DRAVOLIOControlBase
    Implements ZenleNor.Composition.IMASLayoutParticipant
    Implements ZenleNor.Layout.IMASIntrinsicSizeContract
    ''' <summary>
    ''' Owned by this control and disposed in Dispose.
    ''' </summary>
    Private ReadOnly _primitives As New ZenleNor.Rendering.DRAVOLIOVisualPrimitivesPainter()
    ''' <summary>
    ''' Shared across all instances, so it is resolved once for the type. Both the card surface and
    ''' the wash radius use it.
    ''' </summary>
    Private Shared ReadOnly _contract As ZenleNor.Architecture.DRAVOLIOResolvedComponentContract =
        ZenleNor.Architecture.DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOLoadingSkeleton))

#Region "State"
    ''' <summary>
    ''' Defaults of 4 rows and 3 lines match the defaults of Create and WithRows.
    ''' </summary>
    Private _rowCount As Integer = 4
    Private _lineCount As Integer = 3
    Private _avatarVisible As Boolean
    ''' <summary>
    ''' Has no public property. Only the With* methods change it.
    ''' </summary>
    Private _blockMode As Boolean
    ''' <summary>
    ''' Makes repeated Dispose calls do nothing.
    ''' </summary>
    Private _disposedLocal As Boolean
#End Region

#Region "Properties"

    Public Sub New()
    End Sub
    ''' <summary>
    ''' Writes the field directly, bypassing the RowCount setter, so no layout refresh or repaint is
    ''' requested. The value is still clamped to 1..12.
    ''' </summary>
    Public Shared Function Create(Optional rowCount As Integer = 4) As DRAVOLIOLoadingSkeleton
        Return New DRAVOLIOLoadingSkeleton() With {
            ._rowCount = DRAVOLIOLoadingSkeletonVisualPolicy.NormalizeRowCount(rowCount)
        }
    End Function

    Public Property RowCount As Integer
        Get
            Return _rowCount
        End Get
        Set(value As Integer)
            ' Normalizes before comparing. Setting 20 when the count is already 12 yields 12, so
            ' no refresh or repaint happens.
            Dim safeValue As Integer = DRAVOLIOLoadingSkeletonVisualPolicy.NormalizeRowCount(value)
            If _rowCount <> safeValue Then
                _rowCount = safeValue
                RequestSizeLayoutRefreshForSizeAffectingChange(
                    "DRAVOLIOLoadingSkeleton.RowCount")
                InvalidateVisual()
            End If
        End Set
    End Property

    Public Property LineCount As Integer
        Get
            Return _lineCount
        End Get
        Set(value As Integer)
            ' Clamped to 1..6, and a refresh is requested only when the clamped value differs.
            Dim safeValue As Integer = DRAVOLIOLoadingSkeletonVisualPolicy.NormalizeLineCount(value)
            If _lineCount <> safeValue Then
                _lineCount = safeValue
                RequestSizeLayoutRefreshForSizeAffectingChange(
                    "DRAVOLIOLoadingSkeleton.LineCount")
                InvalidateVisual()
            End If
        End Set
    End Property

    Public Property AvatarVisible As Boolean
        Get
            Return _avatarVisible
        End Get
        Set(value As Boolean)
            ' Changes row height through ResolveRowHeightDip, so a change requests a size refresh
            ' as well as a repaint.
            If _avatarVisible <> value Then
                _avatarVisible = value
                RequestSizeLayoutRefreshForSizeAffectingChange(
                    "DRAVOLIOLoadingSkeleton.AvatarVisible")
                InvalidateVisual()
            End If
        End Set
    End Property

    ''' <summary>
    ''' The property setters refresh only on their own changes. The explicit refresh at the end also
    ''' covers a change to _blockMode alone, which has no setter.
    ''' </summary>
    Public Function WithRows(Optional rowCount As Integer = 4) As DRAVOLIOLoadingSkeleton
        _blockMode = False
        AvatarVisible = False
        Me.RowCount = rowCount
        ' Resets lines to 3 whatever they were before, undoing an earlier WithBlock.
        LineCount = 3
        RequestSizeLayoutRefreshForSizeAffectingChange(
            "DRAVOLIOLoadingSkeleton.WithRows")
        InvalidateVisual()
        Return Me
    End Function

    Public Function WithCard(Optional lineCount As Integer = 3) As DRAVOLIOLoadingSkeleton
        _blockMode = False
        AvatarVisible = False
        ' One row holding the requested number of text lines.
        RowCount = 1
        Me.LineCount = lineCount
        RequestSizeLayoutRefreshForSizeAffectingChange(
            "DRAVOLIOLoadingSkeleton.WithCard")
        InvalidateVisual()
        Return Me
    End Function

    Public Function WithAvatarText(Optional lineCount As Integer = 3) As DRAVOLIOLoadingSkeleton
        _blockMode = False
        ' Avatar mode with one row. LineCount sets how tall the text stack next to the avatar is.
        AvatarVisible = True
        RowCount = 1
        Me.LineCount = lineCount
        RequestSizeLayoutRefreshForSizeAffectingChange(
            "DRAVOLIOLoadingSkeleton.WithAvatarText")
        InvalidateVisual()
        Return Me
    End Function

    Public Function WithBlock(Optional blockCount As Integer = 1) As DRAVOLIOLoadingSkeleton
        _blockMode = True
        AvatarVisible = False
        ' The block count goes through the RowCount setter and is clamped to 1..12. LineCount 1
        ' does not affect height, because block rows are a fixed 58 dip.
        RowCount = blockCount
        LineCount = 1
        RequestSizeLayoutRefreshForSizeAffectingChange(
            "DRAVOLIOLoadingSkeleton.WithBlock")
        InvalidateVisual()
        Return Me
    End Function

    ''' <summary>
    ''' Fluent wrapper around SetSize that returns this control for chaining.
    ''' </summary>
    Public Function WithSize(sizeIntent As ZenleNor.Layout.DRAVOLIOSize) As DRAVOLIOLoadingSkeleton
        SetSize(sizeIntent)
        Return Me
    End Function

    ''' <summary>
    ''' Runs a full intrinsic measure and keeps only the desired size. GetMinLayoutSize below keeps
    ''' only the minimum.
    ''' </summary>
    Friend Function GetPreferredLayoutSize(context As ZenleNor.Composition.DRAVOLIOLayoutMeasureContext) As SKSize Implements ZenleNor.Composition.IMASLayoutParticipant.GetPreferredLayoutSize
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
    End Function

    Friend Function GetMinLayoutSize(context As ZenleNor.Composition.DRAVOLIOLayoutMeasureContext) As SKSize Implements ZenleNor.Composition.IMASLayoutParticipant.GetMinLayoutSize
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
    End Function

    ''' <summary>
    ''' Computes sizes in dip. Example with defaults (4 text rows, 3 lines): the row height is
    ''' max(44, 3*10+2*8) = 46, the body is 4*46+3*14 = 226, and the desired size is 520 by 262. The
    ''' minimum is 220 by 82, which is one row plus the insets.
    ''' </summary>
    Friend Function MeasureIntrinsicSize(
        context As ZenleNor.Layout.DRAVOLIOSizeContext,
        intent As ZenleNor.Layout.DRAVOLIOSize) As ZenleNor.Layout.DRAVOLIOSizeResult Implements ZenleNor.Layout.IMASIntrinsicSizeContract.MeasureIntrinsicSize

        Dim safeContext As ZenleNor.Layout.DRAVOLIOSizeContext =
        ZenleNor.Layout.DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)

        Dim rowHeight As Single = ResolveRowHeightDip()
        ' There is one gap fewer than rows. The Max guard keeps the gap count at zero or more.
        Dim bodyHeight As Single =
        _rowCount * rowHeight +
        Math.Max(0, _rowCount - 1) * 14.0F

        Dim desiredWidth As Single = 520.0F
        Dim desiredHeight As Single = 18.0F + bodyHeight + 18.0F

        Dim minSize As New SKSize(220.0F, 18.0F + rowHeight + 18.0F)

        ' An 18 dip inset on every side, the same inset DrawRows applies before laying out rows.
        Dim contentChrome As New ZenleNor.Layout.DRAVOLIOLayoutInset(
        18.0F, 18.0F, 18.0F, 18.0F)

        ' Reports an unbounded maximum. DRAVOLIOSizeResolver resolves the measured sizes against
        ' the intent and context.
        Return ZenleNor.Layout.DRAVOLIOSizeResolver.FromMeasured(
        New SKSize(desiredWidth, desiredHeight),
        minSize,
        New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
        intent,
        safeContext,
        True,
        False,
        contentChrome,
        ZenleNor.Layout.DRAVOLIOLayoutInset.Empty,
        ZenleNor.Layout.DRAVOLIOLayoutInset.Empty,
        False)
    End Function

    Private Function ResolveRowHeightDip() As Single
        Return DRAVOLIOLoadingSkeletonVisualPolicy.ResolveRowHeightDip(
            _blockMode,
            _avatarVisible,
            _lineCount)
    End Function

    Private Shared Function CreateSizeContext(
        context As ZenleNor.Composition.DRAVOLIOLayoutMeasureContext) _
        As ZenleNor.Layout.DRAVOLIOSizeContext

        ' A Nothing context falls back to EnsureContext(Nothing) instead of being dereferenced.
        If context Is Nothing Then
            Return ZenleNor.Layout.DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
        End If

        Return context.ToSizeContext()
    End Function

#End Region

#Region "Render"

    Protected Overrides Sub Render(
    canvas As SKCanvas,
    ctx As JalriRexContext,
    pixelBounds As SKRect)

        If canvas Is Nothing OrElse ctx Is Nothing Then Return

        ' Size is checked before and after snapping, so slivers at or below 1 px are never
        ' painted.
        If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

        Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
        Dim bounds As SKRect = PixelSnap.SnapRect(pixelBounds, dpi)

        If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Return

        ' Paint order sets the layering: card surface first, then the accent wash, then the rows
        ' on top.
        _primitives.DrawCardSurface(
        canvas,
        ctx,
        bounds,
        dpi,
        _contract,
        DRAVOLIOCardVisualStyle.Secondary)

        DrawSurfaceWash(canvas, ctx, bounds, dpi)
        DrawRows(canvas, ctx, bounds, dpi)

    End Sub

    Private Sub DrawSurfaceWash(
    canvas As SKCanvas,
    ctx As JalriRexContext,
    bounds As SKRect,
    dpi As Single)

        ' The radius comes from the shared contract and the current bounds, and SafeRadius adjusts
        ' it before use.
        Dim radius As Single =
        ZenleNor.Rendering.DRAVOLIOVisualPrimitivesPainter.ResolveSurfaceRadiusPx(_contract, bounds, dpi)

        radius = PixelSnap.SafeRadius(radius)

        Using washPaint As New SKPaint()
            washPaint.IsAntialias = True
            washPaint.Style = SKPaintStyle.Fill
            ' The accent color at a low token alpha tints the whole card.
            washPaint.Color = ResolveAccentColor(ctx).WithAlpha(LoadingSkeletonTokens.SurfaceWashAlpha)

            canvas.DrawRoundRect(bounds, radius, radius, washPaint)
        End Using
    End Sub

    Private Sub DrawRows(
    canvas As SKCanvas,
    ctx As JalriRexContext,
    bounds As SKRect,
    dpi As Single)

        ' The 18 dip inset scaled to pixels matches the contentChrome used in measuring.
        Dim content As New SKRect(
        bounds.Left + 18.0F * dpi,
        bounds.Top + 18.0F * dpi,
        bounds.Right - 18.0F * dpi,
        bounds.Bottom - 18.0F * dpi)

        ' Bounds 37 px wide at scale 1 leave 1 px of content, so no rows are drawn.
        If content.Width <= 1.0F OrElse content.Height <= 1.0F Then Return

        Dim layoutPlan As DRAVOLIOLoadingSkeletonLayoutPlan =
            DRAVOLIOLoadingSkeletonVisualPolicy.BuildLayoutPlan(
                content,
                _rowCount,
                _lineCount,
                _blockMode,
                _avatarVisible,
                dpi)

        ' The plan can hold fewer rects than _rowCount when content is short, so the loop follows
        ' the array. Block mode takes precedence over avatar mode, and avatar mode over plain
        ' text.
        For rowIndex As Integer = 0 To layoutPlan.RowRects.Length - 1
            Dim rowRect As SKRect = layoutPlan.RowRects(rowIndex)

            If rowRect.Height > 1.0F Then
                If _blockMode Then
                    DrawBlockRow(canvas, ctx, rowRect, dpi)
                ElseIf _avatarVisible Then
                    DrawAvatarTextRow(canvas, ctx, rowRect, dpi)
                Else
                    DrawTextRow(canvas, ctx, rowRect, dpi, rowIndex)
                End If
            End If

        Next
    End Sub

    Private Sub DrawTextRow(
    canvas As SKCanvas,
    ctx As JalriRexContext,
    rowRect As SKRect,
    dpi As Single,
    rowIndex As Integer)

        ' The 10 dip lines and 8 dip gaps match the text stack in ResolveRowHeightDip. Three lines
        ' take 46 dip, which fits a row measured for 3 lines.
        Dim lineHeight As Single = 10.0F * dpi
        Dim lineGap As Single = 8.0F * dpi
        Dim totalHeight As Single = _lineCount * lineHeight + Math.Max(0, _lineCount - 1) * lineGap
        ' Centers the line stack vertically inside the row.
        Dim y As Single = rowRect.MidY - totalHeight / 2.0F

        For lineIndex As Integer = 0 To _lineCount - 1
            ' Passing rowIndex varies the line widths from row to row.
            Dim widthRatio As Single = DRAVOLIOLoadingSkeletonVisualPolicy.ResolveLineWidthRatio(rowIndex, lineIndex, _lineCount)

            Dim lineRect As New SKRect(
                rowRect.Left,
                y,
                rowRect.Left + rowRect.Width * widthRatio,
                y + lineHeight)

            ' Passing lineIndex alternates the fill between the base and accent colors.
            DrawSkeletonPill(canvas, ctx, lineRect, dpi, lineIndex)
            y += lineHeight + lineGap
        Next
    End Sub

    Private Sub DrawAvatarTextRow(
    canvas As SKCanvas,
    ctx As JalriRexContext,
    rowRect As SKRect,
    dpi As Single)

        ' 34 dip matches the minimum avatar-row height in ResolveRowHeightDip.
        Dim avatarSize As Single = 34.0F * dpi

        Dim avatarRect As New SKRect(
            rowRect.Left,
            rowRect.MidY - avatarSize / 2.0F,
            rowRect.Left + avatarSize,
            rowRect.MidY + avatarSize / 2.0F)

        DrawAvatar(canvas, ctx, avatarRect, dpi)

        Dim textLeft As Single = avatarRect.Right + 12.0F * dpi

        ' If the avatar and its 12 dip gap fill the row, only the avatar is drawn.
        If textLeft >= rowRect.Right Then Return

        Dim textBounds As New SKRect(
            textLeft,
            rowRect.Top,
            rowRect.Right,
            rowRect.Bottom)

        ' Passes row 0, so avatar rows always use the first-row width pattern.
        DrawTextRow(canvas, ctx, textBounds, dpi, 0)

    End Sub

    Private Sub DrawBlockRow(
    canvas As SKCanvas,
    ctx As JalriRexContext,
    rowRect As SKRect,
    dpi As Single)

        ' One pill fills the whole row. Index 0 selects the base fill color.
        DrawSkeletonPill(canvas, ctx, rowRect, dpi, 0)
    End Sub

    Private Sub DrawAvatar(
    canvas As SKCanvas,
    ctx As JalriRexContext,
    bounds As SKRect,
    dpi As Single)

        If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Return

        ' Half the width as corner radius makes a circle when the bounds are square.
        Dim radius As Single = Math.Max(1.0F, bounds.Width * 0.5F)

        Using paint As New SKPaint()
            paint.IsAntialias = True
            paint.Style = SKPaintStyle.Fill
            paint.Color = ResolveBaseColor(ctx).WithAlpha(LoadingSkeletonTokens.AvatarAlpha)

            canvas.DrawRoundRect(bounds, radius, radius, paint)
        End Using
    End Sub

    Private Sub DrawSkeletonPill(
    canvas As SKCanvas,
    ctx As JalriRexContext,
    bounds As SKRect,
    dpi As Single,
    lineIndex As Integer)

        ' Each pill is snapped again at its own bounds, independent of the row snapping.
        Dim safeBounds As SKRect = PixelSnap.SnapRect(bounds, dpi)

        If safeBounds.Width <= 1.0F OrElse safeBounds.Height <= 1.0F Then Return

        ' Half the height gives fully rounded ends, capped at 7 dip. A 10 dip line at scale 1 gets
        ' min(5, 7) = 5.
        Dim radius As Single = Math.Min(safeBounds.Height / 2.0F, 7.0F * dpi)
        radius = PixelSnap.SafeRadius(radius)

        Dim baseColor As SKColor = ResolveBaseColor(ctx).WithAlpha(LoadingSkeletonTokens.BarBaseAlpha)
        Dim accentColor As SKColor = ResolveAccentColor(ctx).WithAlpha(LoadingSkeletonTokens.BarAccentAlpha)

        ' Even line indexes use the base color, and odd ones use the accent.
        Using fillPaint As New SKPaint() With {
            .IsAntialias = True,
            .Style = SKPaintStyle.Fill,
            .Color = If(lineIndex Mod 2 = 0, baseColor, accentColor)
        }
            canvas.DrawRoundRect(safeBounds, radius, radius, fillPaint)
        End Using

        Using strokePaint As New SKPaint()
            strokePaint.IsAntialias = True
            strokePaint.Style = SKPaintStyle.Stroke
            ' The stroke never goes below 1 px at low DPI.
            strokePaint.StrokeWidth = Math.Max(1.0F, 1.0F * dpi)
            strokePaint.Color = ResolveBaseColor(ctx).WithAlpha(LoadingSkeletonTokens.StrokeAlpha)

            canvas.DrawRoundRect(safeBounds, radius, radius, strokePaint)
        End Using
    End Sub
    ''' <summary>
    ''' Forwards to the shared policy so the colors live in one place.
    ''' </summary>
    Private Shared Function ResolveBaseColor(ctx As JalriRexContext) As SKColor
        Return DRAVOLIOLoadingSkeletonVisualPolicy.ResolveBaseColor(ctx)
    End Function

    Private Shared Function ResolveAccentColor(ctx As JalriRexContext) As SKColor
        Return DRAVOLIOLoadingSkeletonVisualPolicy.ResolveAccentColor(ctx)
    End Function
#End Region

#Region "Lifecycle"

    ''' <summary>
    ''' The guard makes repeated calls return early. The painter is disposed only on managed
    ''' disposal, and its exceptions go to the silencer so MyBase.Dispose still runs.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If _disposedLocal Then Return
        _disposedLocal = True

        If disposing Then
            Try
                _primitives.Dispose()
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                ex,
                Nothing,
                "Dispose")
            End Try
        End If

        MyBase.Dispose(disposing)
    End Sub

#End Region

    ''' <summary>
    ''' Reads no instance state and returns whatever the manifest type's CreateCurrent builds.
    ''' </summary>
    Friend Function CreateLoadingSkeletonReadinessManifest() As DRAVOLIOLoadingSkeletonReadinessManifest
        Return DRAVOLIOLoadingSkeletonReadinessManifest.CreateCurrent()
    End Function

End Class

''' <summary>
''' Shared-only sizing, layout and color rules for DRAVOLIOLoadingSkeleton. The private constructor
''' prevents instances.
''' </summary>
Friend NotInheritable Class DRAVOLIOLoadingSkeletonVisualPolicy
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Clamps to 1..12. For example, 0 becomes 1 and 15 becomes 12.
    ''' </summary>
    Friend Shared Function NormalizeRowCount(value As Integer) As Integer
        If value < 1 Then Return 1
        If value > 12 Then Return 12
        Return value
    End Function

    ''' <summary>
    ''' Clamps to 1..6.
    ''' </summary>
    Friend Shared Function NormalizeLineCount(value As Integer) As Integer
        If value < 1 Then Return 1
        If value > 6 Then Return 6
        Return value
    End Function

    ''' <summary>
    ''' Examples: block mode gives 58. Text with 1 line gives max(44, 10) = 44, and with 6 lines
    ''' gives 60+40 = 100. Avatar with 2 lines gives max(34, 28) = 34, and with 3 lines gives 46.
    ''' </summary>
    Friend Shared Function ResolveRowHeightDip(
    blockMode As Boolean,
    avatarVisible As Boolean,
    lineCount As Integer) As Single

        If blockMode Then Return 58.0F

        Dim safeLineCount As Integer = NormalizeLineCount(lineCount)
        Dim textStackHeight As Single = safeLineCount * 10.0F + Math.Max(0, safeLineCount - 1) * 8.0F

        If avatarVisible Then
            Return Math.Max(34.0F, textStackHeight)
        End If

        Return Math.Max(44.0F, textStackHeight)
    End Function

    ''' <summary>
    ''' Stacks rows from content.Top with a fixed gap. A row that overruns the bottom is clipped,
    ''' rows starting at or past the bottom are skipped, and rows of 1 px or less are dropped.
    ''' Example: 100 px tall at scale 1 with 46 px rows gives 0–46 and 60–100, and the third row
    ''' would start at 120, so it stops.
    ''' </summary>
    Friend Shared Function BuildLayoutPlan(
    content As SKRect,
    rowCount As Integer,
    lineCount As Integer,
    blockMode As Boolean,
    avatarVisible As Boolean,
    dpi As Single) As DRAVOLIOLoadingSkeletonLayoutPlan

        Dim safeDpi As Single = PixelSnap.SafeDpi(dpi)
        Dim safeRowCount As Integer = NormalizeRowCount(rowCount)
        Dim rowHeight As Single = ResolveRowHeightDip(blockMode, avatarVisible, lineCount) * safeDpi
        Dim rowGap As Single = 14.0F * safeDpi
        Dim rowRects As New List(Of SKRect)()
        Dim y As Single = content.Top

        For rowIndex As Integer = 0 To safeRowCount - 1
            If y >= content.Bottom Then Exit For

            Dim rowRect As New SKRect(content.Left, y, content.Right, Math.Min(content.Bottom, y + rowHeight))
            If rowRect.Width > 1.0F AndAlso rowRect.Height > 1.0F Then
                rowRects.Add(rowRect)
            End If

            y += rowHeight + rowGap
        Next

        ' The plan carries the unclipped row height and gap, not the clipped heights of individual
        ' rows.
        Return New DRAVOLIOLoadingSkeletonLayoutPlan(rowRects.ToArray(), rowHeight, rowGap)
    End Function

    Friend Shared Function ResolveLineWidthRatio(
    rowIndex As Integer,
    lineIndex As Integer,
    lineCount As Integer) As Single

        ' VB Mod keeps the sign of the dividend, so Abs keeps negative indexes within 0..4.
        Dim seed As Integer = Math.Abs((rowIndex * 3 + lineIndex) Mod 5)
        Dim ratio As Single

        Select Case seed
            Case 0
                ratio = 0.92F
            Case 1
                ratio = 0.74F
            Case 2
                ratio = 0.58F
            Case 3
                ratio = 0.84F
            Case Else
                ratio = 0.66F
        End Select

        If NormalizeLineCount(lineCount) > 1 AndAlso lineIndex = NormalizeLineCount(lineCount) - 1 Then
            ratio = Math.Min(ratio, 0.62F)
        End If

        Return Math.Max(0.24F, Math.Min(0.96F, ratio))
    End Function

    ''' <summary>
    ''' Uses the theme's secondary text color, or a fixed opaque color when no text theme is
    ''' present.
    ''' </summary>
    Friend Shared Function ResolveBaseColor(ctx As JalriRexContext) As SKColor
        If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
            Return ctx.TextColorTheme.SecondaryText
        End If

        Return New SKColor(126, 126, 126, 255)
    End Function

    Friend Shared Function ResolveAccentColor(ctx As JalriRexContext) As SKColor
        ' Same fallback order as ResolveAccentColor in DRAVOLIOEmptyStateContentPolicy: brand,
        ' then semantic Info, then a fixed blue. Keep the two in step.
        If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then
            Return ctx.BrandTheme.BrandPrimary
        End If

        If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then
            Return ctx.SemanticTheme.Info
        End If

        Return New SKColor(70, 128, 220, 255)
    End Function

    ''' <summary>
    ''' Constant flag with no inputs or state. The two methods that follow work the same way.
    ''' </summary>
    Friend Shared Function HasReducedMotionStableRenderPolicy() As Boolean
        Return True
    End Function

    Friend Shared Function HasNoClockOrMotionRoute() As Boolean
        Return True
    End Function

    Friend Shared Function HasNoDataLoadingRoute() As Boolean
        Return True
    End Function

End Class
End Namespace
