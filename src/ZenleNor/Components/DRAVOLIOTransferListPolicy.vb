' Shared helpers for the transfer list. They clean titles and item text, keep indices and the
' scroll top in range, remove items by text, and pick colors and labels from the current context.
' Every member is Shared and the class cannot be instantiated, so callers pass in each list, index
' and context the helpers act on. Color lookups fall back from the context's themes to fixed
' defaults, so a missing context still yields a color.
Imports SkiaSharp
Imports ZenleNor.Localization

Imports ZenleNor.Theming
Imports ZenleNor.Values

Namespace ZenleNor.Components
    ''' <summary>
    ''' Static normalization and resolution rules for the TransferList subsystem.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTransferListPolicy
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Only the value is trimmed; the fallback is returned exactly as given, including Nothing.
        ''' </summary>
        Friend Shared Function NormalizeTitle(value As String, fallback As String) As String
            Dim normalized = If(value, String.Empty).Trim()
            Return If(normalized.Length = 0, fallback, normalized)
        End Function

        Friend Shared Function NormalizeItem(value As String) As String
            Dim normalized = If(value, String.Empty).Trim()
            Return If(normalized.Length = 0, String.Empty, normalized)
        End Function

        ''' <summary>
        ''' Blank items are skipped before the cap is checked, so they never use up a slot, and
        ''' duplicates are kept. Once MaxStoredItems entries are stored, the rest of the input is
        ''' not read.
        ''' </summary>
        Friend Shared Function NormalizeItems(values As IEnumerable(Of String)) As List(Of String)
            Dim result As New List(Of String)()
            If values Is Nothing Then Return result
            For Each value In values
                Dim normalized = NormalizeItem(value)
                If normalized.Length = 0 Then Continue For
                If result.Count >= TransferListTokens.MaxStoredItems Then Exit For
                result.Add(normalized)
            Next
            Return result
        End Function

        ''' <summary>
        ''' Returns -1 for an empty list or any negative index and pins a too-large index to the
        ''' last item; e.g. index 9 with 5 items gives 4.
        ''' </summary>
        Friend Shared Function ClampIndex(index As Integer, count As Integer) As Integer
            If count <= 0 Then Return -1
            If index < 0 Then Return -1
            If index >= count Then Return count - 1
            Return index
        End Function

        ''' <summary>
        ''' Matching ignores case under the current culture, and only the first match is removed.
        ''' Returning right after RemoveAt means the loop never walks over shifted indices.
        ''' </summary>
        Friend Shared Function RemoveFirstByText(source As List(Of String), text As String) As Boolean
            If source Is Nothing OrElse String.IsNullOrEmpty(text) Then Return False
            For i As Integer = 0 To source.Count - 1
                If String.Equals(source(i), text, StringComparison.CurrentCultureIgnoreCase) Then
                    source.RemoveAt(i)
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Moves the top row just enough to bring the selection into a window of MaxVisibleRows
        ''' rows. For an 8-row window and 20 items, maxTop is 12. Selection 15 from top 0 gives
        ''' 15-8+1=8, selection 2 from top 5 gives 2, and no selection only clamps the current top
        ''' into 0..12.
        ''' </summary>
        Friend Shared Function EnsureVisibleTopIndex(selectedIndex As Integer,
                                                     currentTopIndex As Integer,
                                                     itemCount As Integer) As Integer
            If itemCount <= 0 Then Return 0
            Dim visibleRows = TransferListTokens.MaxVisibleRows
            Dim maxTop = Math.Max(0, itemCount - visibleRows)
            Dim top = Math.Max(0, Math.Min(currentTopIndex, maxTop))
            If selectedIndex < 0 Then Return top
            If selectedIndex < top Then Return Math.Max(0, selectedIndex)
            If selectedIndex >= top + visibleRows Then
                Return Math.Max(0, Math.Min(maxTop, selectedIndex - visibleRows + 1))
            End If
            Return top
        End Function

        ''' <summary>
        ''' Any exception from the localization lookup is passed to the silencer, and the layout is
        ''' then treated as left-to-right.
        ''' </summary>
        Friend Shared Function ResolveRightToLeft() As Boolean
            Try
                Return DRAVOLIOLocalization.IsCurrentRightToLeft()
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOTransferListPolicy.ResolveRightToLeft", "ResolveRightToLeft")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Only exactly 1 is singular, so 0 reads "0 items"; the number uses current-culture
        ''' formatting.
        ''' </summary>
        Friend Shared Function BuildCountText(count As Integer) As String
            Return If(count = 1, "1 item", count.ToString(Globalization.CultureInfo.CurrentCulture) & " items")
        End Function

        ''' <summary>
        ''' The brand primary color wins over the semantic Info color; when neither is available, a
        ''' fixed opaque blue is used.
        ''' </summary>
        Friend Shared Function ResolveAccentColor(ctx As JalriRexContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then
                Return ctx.BrandTheme.BrandPrimary
            End If
            If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then
                Return ctx.SemanticTheme.Info
            End If
            Return New SKColor(64, 132, 246)
        End Function

        ''' <summary>
        ''' Both text colors apply the token alpha to either the context's theme color or the static
        ''' default, so transparency is the same with or without a theme.
        ''' </summary>
        Friend Shared Function ResolvePrimaryTextColor(ctx As JalriRexContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
                Return ctx.TextColorTheme.PrimaryText.WithAlpha(TransferListTokens.TextAlpha)
            End If
            Return Color.Text.Primary.WithAlpha(TransferListTokens.TextAlpha)
        End Function

        Friend Shared Function ResolveMutedTextColor(ctx As JalriRexContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
                Return ctx.TextColorTheme.SecondaryText.WithAlpha(TransferListTokens.MutedTextAlpha)
            End If
            Return Color.Text.Secondary.WithAlpha(TransferListTokens.MutedTextAlpha)
        End Function

        ''' <summary>
        ''' These checks return constants; DRAVOLIOTransferListReadinessManifest.CreateDefault reads
        ''' five of them.
        ''' </summary>
        Friend Shared Function HasNoBindingEnginePath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoPermissionModelPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoDragDropRuntimePath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoVirtualizationSubsystemPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoDualListBoxWrapperPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasMouseFocusRingSuppressed() As Boolean
            Return True
        End Function
    End Class
End Namespace
