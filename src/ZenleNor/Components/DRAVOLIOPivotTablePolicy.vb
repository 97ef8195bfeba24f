' Provides stateless helpers the pivot table uses to clean up text and keys, format numbers and
' summaries, keep selection and scroll indexes in range, pick colors from a theme context, and
' report fixed ownership answers. Every member is Shared and the private constructor blocks
' instances, so calls share no state and may run in any order. Text helpers trim, fall back,
' flatten line breaks and tabs, and cap length. Index helpers turn out-of-range inputs into usable
' positions, and palette helpers fall back from theme values to fixed colors.
Option Strict On
Option Explicit On

#Region "Used Library"

Imports System.Globalization
Imports SkiaSharp
Imports ZenleNor.Diagnostics
Imports ZenleNor.Localization
Imports ZenleNor.Theming
Imports ZenleNor.Values

#End Region

Namespace ZenleNor.Components

    ''' <summary>Pure normalization and ownership rules for DRAVOLIOPivotTable.</summary>
    Friend NotInheritable Class DRAVOLIOPivotTablePolicy

        #Region "Constructor"

        Private Sub New()
        End Sub

        #End Region

        #Region "Text And Value"

        ''' <summary>
        ''' Titles use the general text rules with a 96-character cap, and blank input falls back to
        ''' "Pivot table".
        ''' </summary>
        Friend Shared Function NormalizeTitle(value As String) As String
            Dim normalized As String = NormalizeText(value, "Pivot table", 96)
            If normalized.Length = 0 Then Return "Pivot table"
            Return normalized
        End Function

        Friend Shared Function NormalizeColumnHeader(value As String) As String
            Return NormalizeText(value, "Column", 72)
        End Function

        Friend Shared Function NormalizeRowLabel(value As String) As String
            Return NormalizeText(value, "Row", 96)
        End Function

        ''' <summary>
        ''' Blank keys become the prefix plus an index of at least 1, so "col" with index 0 gives
        ''' "col1". Unlike NormalizeText, repeated spaces are kept.
        ''' </summary>
        Friend Shared Function NormalizeKey(value As String,
                                            fallbackPrefix As String,
                                            fallbackIndex As Integer) As String
            Dim normalized As String = If(value, String.Empty).Trim()
            If normalized.Length = 0 Then
                normalized = fallbackPrefix & Math.Max(1, fallbackIndex).ToString(CultureInfo.InvariantCulture)
            End If

            normalized = normalized.Replace(ChrW(13), " "c).Replace(ChrW(10), " "c).Replace(ChrW(9), " "c)
            ' Keys longer than 64 characters are cut, so two keys that differ only after that
            ' point come out equal.
            If normalized.Length > 64 Then
                normalized = normalized.Substring(0, 64)
            End If

            Return normalized
        End Function

        ''' <summary>
        ''' CR, LF and tab become spaces before runs of spaces are collapsed, and the length cap is
        ''' applied last. For example, "  Sales\r\n\tQ1  " becomes "Sales Q1". A maxLength of 0 or
        ''' less means no cap.
        ''' </summary>
        Friend Shared Function NormalizeText(value As String,
                                             fallback As String,
                                             maxLength As Integer) As String
            Dim normalized As String = If(value, String.Empty).Trim()
            If normalized.Length = 0 Then normalized = If(fallback, String.Empty)
            normalized = normalized.Replace(ChrW(13), " "c).Replace(ChrW(10), " "c).Replace(ChrW(9), " "c)
            Do While normalized.Contains("  ")
                normalized = normalized.Replace("  ", " ")
            Loop

            If maxLength > 0 AndAlso normalized.Length > maxLength Then
                normalized = normalized.Substring(0, maxLength)
            End If

            Return normalized
        End Function

        ''' <summary>
        ''' Whole values print with no decimals, so 5.00 prints as "5". Other values are rounded to
        ''' two places, for example 12.5 becomes "12.50". Group and decimal separators follow the
        ''' current culture.
        ''' </summary>
        Friend Shared Function FormatValue(value As Decimal) As String
            If value = Decimal.Truncate(value) Then
                Return value.ToString("N0", CultureInfo.CurrentCulture)
            End If
            Return value.ToString("N2", CultureInfo.CurrentCulture)
        End Function

        ''' <summary>
        ''' An empty list gives -1. Otherwise the index is pinned into 0 to count-1, so -3 with
        ''' count 5 gives 0 and 9 gives 4.
        ''' </summary>
        Friend Shared Function ClampIndex(index As Integer, count As Integer) As Integer
            If count <= 0 Then Return -1
            If index < 0 Then Return 0
            If index >= count Then Return count - 1
            Return index
        End Function

        ''' <summary>
        ''' Returns the top index that keeps the selection inside a window of maxVisible items. With
        ''' 20 items, window 6 and current top 10, the top can be at most 14. Selecting 17 moves the
        ''' top to 12, selecting 3 moves it to 3, and no selection (-1) keeps 10.
        ''' </summary>
        Friend Shared Function EnsureVisibleIndex(selectedIndex As Integer,
                                                  currentTopIndex As Integer,
                                                  itemCount As Integer,
                                                  maxVisible As Integer) As Integer
            ' An empty list gives top 0, not the -1 that ClampIndex returns.
            If itemCount <= 0 Then Return 0

            Dim maxTopIndex As Integer = Math.Max(0, itemCount - maxVisible)
            Dim safeTop As Integer = Math.Max(0, Math.Min(currentTopIndex, maxTopIndex))
            If selectedIndex < 0 Then Return safeTop
            If selectedIndex < safeTop Then Return Math.Max(0, selectedIndex)
            If selectedIndex >= safeTop + maxVisible Then
                Return Math.Max(0, Math.Min(maxTopIndex, selectedIndex - maxVisible + 1))
            End If
            Return safeTop
        End Function

        ''' <summary>
        ''' Any exception from the localization lookup is handed to the silencer, and the layout is
        ''' treated as left-to-right.
        ''' </summary>
        Friend Shared Function ResolveRightToLeft() As Boolean
            Try
                Return DRAVOLIOLocalization.IsCurrentRightToLeft()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(
                    ex,
                    "DRAVOLIOPivotTablePolicy.ResolveRightToLeft",
                    "ResolveRightToLeft")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Produces text such as "3 rows • 1 column • total 1,234.50". Counts use current-culture
        ''' digits, but the words stay fixed English.
        ''' </summary>
        Friend Shared Function BuildSummary(rowCount As Integer,
                                            columnCount As Integer,
                                            grandTotal As Decimal) As String
            Dim rowText As String = If(rowCount = 1,
                                       "1 row",
                                       rowCount.ToString(CultureInfo.CurrentCulture) & " rows")
            Dim columnText As String = If(columnCount = 1,
                                          "1 column",
                                          columnCount.ToString(CultureInfo.CurrentCulture) & " columns")
            Return rowText & " • " & columnText & " • total " & FormatValue(grandTotal)
        End Function

        #End Region

        #Region "Palette"

        ''' <summary>
        ''' Prefers the brand primary color, then the semantic info color, then a fixed RGB blue
        ''' when there is no context or neither theme is set.
        ''' </summary>
        Friend Shared Function ResolveAccentColor(ctx As JalriRexContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then Return ctx.BrandTheme.BrandPrimary
            If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then Return ctx.SemanticTheme.Info
            Return New SKColor(64, 132, 246)
        End Function

        ''' <summary>
        ''' The token alpha replaces whatever alpha the theme color had. Without a text theme, the
        ''' static primary text color is used.
        ''' </summary>
        Friend Shared Function ResolvePrimaryTextColor(ctx As JalriRexContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
                Return ctx.TextColorTheme.PrimaryText.WithAlpha(PivotTableTokens.TextAlpha)
            End If
            Return Color.Text.Primary.WithAlpha(PivotTableTokens.TextAlpha)
        End Function

        ''' <summary>
        ''' Mirrors ResolvePrimaryTextColor, using the secondary text color and the muted alpha
        ''' token.
        ''' </summary>
        Friend Shared Function ResolveMutedTextColor(ctx As JalriRexContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
                Return ctx.TextColorTheme.SecondaryText.WithAlpha(PivotTableTokens.MutedTextAlpha)
            End If
            Return Color.Text.Secondary.WithAlpha(PivotTableTokens.MutedTextAlpha)
        End Function

        #End Region

        #Region "Ownership Gates"

        ''' <summary>
        ''' Each gate returns a constant. DRAVOLIOPivotTableReadinessManifest.CreateDefault reads the
        ''' first six to set its status.
        ''' </summary>
        Friend Shared Function HasNoDatabasePath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoQueryEnginePath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoExcelEnginePath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoOlapEnginePath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoExternalProviderPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoDataGridWrapperPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasMouseFocusRingSuppressed() As Boolean
            Return True
        End Function

        #End Region

    End Class

End Namespace
