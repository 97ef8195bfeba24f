' Shared helpers the kanban board uses to clean the text it shows, keep selections and scroll
' positions in range, and choose colors and reading direction. Every text value goes through
' NormalizeText (trim, fallback, flatten whitespace, truncate), and each wrapper supplies its own
' fallback and length cap. The EnsureVisible methods here size their windows from the fixed
' KanbanBoardTokens limits, whereas the layout plan's versions use limits chosen by mode. The
' class holds no state and its constructor is private, so every member is called on the type.
Option Strict On
Option Explicit On

Imports System.Globalization
Imports ZenleNor.Diagnostics
Imports ZenleNor.Localization
Imports ZenleNor.Theming
Imports ZenleNor.Values

Namespace ZenleNor.Components
    ''' <summary>
    '''     Internal board-domain policy for <see cref="DRAVOLIOKanbanBoard"/>: item normalization,
    '''     visible-window calculations, board summary text, guardrail constants, and no-provider
    '''     readiness helpers. The policy intentionally contains no layout, painting, IME, or
    '''     Ribbon ownership.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOKanbanBoardPolicy

        ''' <summary>
        ''' The private constructor blocks instances, since every member is Shared.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The title falls back to "Kanban board" and is capped at 96 characters. If normalization
        ''' still ends up empty, the length check returns the same fallback, so the title is never
        ''' empty.
        ''' </summary>
        Friend Shared Function NormalizeTitle(ByVal value As String) As String
            Dim resolved As String = NormalizeText(value, "Kanban board", 96)
            If resolved.Length = 0 Then
                Return "Kanban board"
            End If
            Return resolved
        End Function

        Friend Shared Function NormalizeColumnTitle(ByVal value As String) As String
            Return NormalizeText(value, "Column", 72)
        End Function

        Friend Shared Function NormalizeCardTitle(ByVal value As String) As String
            Return NormalizeText(value, "Untitled card", 96)
        End Function

        ''' <summary>
        ''' Detail and badge text fall back to an empty string, so a missing value shows nothing
        ''' rather than placeholder text.
        ''' </summary>
        Friend Shared Function NormalizeCardDetail(ByVal value As String) As String
            Return NormalizeText(value, String.Empty, 128)
        End Function

        Friend Shared Function NormalizeBadgeText(ByVal value As String) As String
            Return NormalizeText(value, String.Empty, 24)
        End Function

        ''' <summary>
        ''' Keys are only trimmed and cut to 64 characters, not whitespace-collapsed. A blank key
        ''' becomes the prefix plus a number of at least 1, so the prefix "col" with index 0 gives
        ''' "col1".
        ''' </summary>
        Friend Shared Function NormalizeKey(ByVal value As String, ByVal fallbackPrefix As String, ByVal fallbackIndex As Integer) As String
            Dim resolved As String = (If(value, String.Empty)).Trim()
            If resolved.Length = 0 Then
                resolved = fallbackPrefix & Math.Max(1, fallbackIndex).ToString(CultureInfo.InvariantCulture)
            End If

            If resolved.Length > 64 Then
                resolved = resolved.Substring(0, 64)
            End If

            Return resolved
        End Function

        Friend Shared Function NormalizeText(ByVal value As String,
                                             ByVal fallback As String,
                                             ByVal maxLength As Integer) As String
            Dim resolved As String = (If(value, String.Empty)).Trim()
            If resolved.Length = 0 Then
                ' The fallback is then normalized and truncated exactly like a supplied value.
                resolved = If(fallback, String.Empty)
            End If

            ' Carriage returns, line feeds and tabs become spaces, and the loop then collapses
            ' each run of spaces to one. A line break followed by a double space between words
            ' therefore ends up as single spaces.
            resolved = resolved.Replace(ChrW(13), " "c).Replace(ChrW(10), " "c).Replace(ChrW(9), " "c)
            Do While resolved.Contains("  ")
                resolved = resolved.Replace("  ", " ")
            Loop

            ' Truncation runs last, so a cut can end on a space. A maxLength of 0 or less turns
            ' truncation off.
            If maxLength > 0 AndAlso resolved.Length > maxLength Then
                resolved = resolved.Substring(0, maxLength)
            End If

            Return resolved
        End Function

        ''' <summary>
        ''' Returns -1 for an empty list, meaning no selection, and otherwise clamps the index to
        ''' the range 0 to count − 1.
        ''' </summary>
        Friend Shared Function ClampIndex(ByVal index As Integer, ByVal count As Integer) As Integer
            If count <= 0 Then Return -1
            If index < 0 Then Return 0
            If index >= count Then Return count - 1
            Return index
        End Function

        ''' <summary>
        ''' Uses the same window rule as the layout plan, but the capacity is the KanbanBoardTokens
        ''' maximum with no lower bound of 1 applied.
        ''' </summary>
        Friend Shared Function EnsureVisibleColumnIndex(ByVal selectedIndex As Integer,
                                                        ByVal currentLeftIndex As Integer,
                                                        ByVal columnCount As Integer) As Integer
            If columnCount <= 0 Then Return 0

            Dim maxLeftIndex As Integer = Math.Max(0, columnCount - KanbanBoardTokens.MaxVisibleColumns)
            Dim normalizedLeft As Integer = Math.Max(0, Math.Min(currentLeftIndex, maxLeftIndex))
            If selectedIndex < 0 Then Return normalizedLeft

            If selectedIndex < normalizedLeft Then
                Return Math.Max(0, selectedIndex)
            End If

            If selectedIndex >= normalizedLeft + KanbanBoardTokens.MaxVisibleColumns Then
                Return Math.Max(0, Math.Min(maxLeftIndex, selectedIndex - KanbanBoardTokens.MaxVisibleColumns + 1))
            End If

            Return normalizedLeft
        End Function

        Friend Shared Function EnsureVisibleCardIndex(ByVal selectedIndex As Integer,
                                                      ByVal currentTopIndex As Integer,
                                                      ByVal cardCount As Integer) As Integer
            If cardCount <= 0 Then Return 0

            Dim maxTopIndex As Integer = Math.Max(0, cardCount - KanbanBoardTokens.MaxVisibleCardsPerColumn)
            Dim normalizedTop As Integer = Math.Max(0, Math.Min(currentTopIndex, maxTopIndex))
            If selectedIndex < 0 Then Return normalizedTop

            If selectedIndex < normalizedTop Then
                Return Math.Max(0, selectedIndex)
            End If

            If selectedIndex >= normalizedTop + KanbanBoardTokens.MaxVisibleCardsPerColumn Then
                Return Math.Max(0, Math.Min(maxTopIndex, selectedIndex - KanbanBoardTokens.MaxVisibleCardsPerColumn + 1))
            End If

            Return normalizedTop
        End Function

        ''' <summary>
        ''' Any exception from the localization lookup is reported to DRAVOLIOExceptionSilencer, and
        ''' the board falls back to left-to-right.
        ''' </summary>
        Friend Shared Function ResolveRightToLeft() As Boolean
            Try
                Return DRAVOLIOLocalization.IsCurrentRightToLeft()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(
                    ex,
                    NameOf(DRAVOLIOKanbanBoardPolicy) & "." & NameOf(ResolveRightToLeft),
                    NameOf(ResolveRightToLeft),
                    "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Data\KanbanBoard\DRAVOLIOKanbanBoardPolicy.vb",
                    106)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Any count other than exactly 1 takes the plural, including 0, so (1, 0) gives "1 column
        ''' • 0 cards". Numbers are formatted with the current culture.
        ''' </summary>
        Friend Shared Function BuildSummary(ByVal columnCount As Integer,
                                            ByVal cardCount As Integer) As String
            Dim columnText As String = If(columnCount = 1,
                                          "1 column",
                                          columnCount.ToString(CultureInfo.CurrentCulture) & " columns")
            Dim cardText As String = If(cardCount = 1,
                                        "1 card",
                                        cardCount.ToString(CultureInfo.CurrentCulture) & " cards")
            Return columnText & " • " & cardText
        End Function

        ''' <summary>
        ''' The brand primary color wins over the semantic Info color, and with neither theme
        ''' present a fixed RGB color is used.
        ''' </summary>
        Friend Shared Function ResolveAccentColor(ByVal ctx As JalriRexContext) As SkiaSharp.SKColor
            If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then
                Return ctx.BrandTheme.BrandPrimary
            End If

            If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then
                Return ctx.SemanticTheme.Info
            End If

            Return New SkiaSharp.SKColor(64, 132, 246)
        End Function

        ''' <summary>
        ''' Both text-color resolvers apply the token alpha whether the color comes from the theme
        ''' or from the static Color.Text fallback.
        ''' </summary>
        Friend Shared Function ResolvePrimaryTextColor(ByVal ctx As JalriRexContext) As SkiaSharp.SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
                Return ctx.TextColorTheme.PrimaryText.WithAlpha(KanbanBoardTokens.TextAlpha)
            End If

            Return Color.Text.Primary.WithAlpha(KanbanBoardTokens.TextAlpha)
        End Function

        Friend Shared Function ResolveMutedTextColor(ByVal ctx As JalriRexContext) As SkiaSharp.SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
                Return ctx.TextColorTheme.SecondaryText.WithAlpha(KanbanBoardTokens.MutedTextAlpha)
            End If

            Return Color.Text.Secondary.WithAlpha(KanbanBoardTokens.MutedTextAlpha)
        End Function

        ''' <summary>
        ''' Each of these Has... functions takes no input and returns a constant True.
        ''' </summary>
        Friend Shared Function HasNoTaskPersistencePath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoWorkflowEnginePath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoRemoteProviderPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoOsDragDropRuntimePath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoBackgroundSyncPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoDataGridOrListViewWrapperPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasMouseFocusRingSuppressed() As Boolean
            Return True
        End Function

    End Class

End Namespace
