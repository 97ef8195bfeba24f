Imports System.Globalization
Imports SkiaSharp
Imports ZenleNor.Theming
Imports ZenleNor.Values
Namespace ZenleNor.Components
''' <summary>
''' Defines the implemented DRAVOLIONavigationRail policy set: state normalization,
''' readiness helpers, theme binding, and visual invariants.
''' </summary>
Friend NotInheritable Class DRAVOLIONavigationRailPolicy

    Private Sub New()
    End Sub

#Region "State"

    ''' <summary>
    '''
    ''' Internal API: NormalizeTitle.
    ''' 
    ''' Parameters:
    ''' - value: String.
    ''' Returns:
    ''' - String.
    ''' Example: NormalizeTitle(value)
    ''' </summary>
    ''' <param name="value">Input value applied to the current operation.</param>
    ''' <returns>String.</returns>
    Friend Shared Function NormalizeTitle(value As String) As String
        ' Empty or whitespace-only titles become "Navigation". Titles longer than 56 characters
        ' are cut to 55 plus an ellipsis.
        Dim resolved = NormalizeText(value)
        If resolved.Length = 0 Then Return "Navigation"
        Return ClampText(resolved, 56)
    End Function
    ''' <summary>
    '''
    ''' Internal API: NormalizeLabel.
    ''' 
    ''' Parameters:
    ''' - value: String.
    ''' Returns:
    ''' - String.
    ''' Example: NormalizeLabel(value)
    ''' </summary>
    ''' <param name="value">Input value applied to the current operation.</param>
    ''' <returns>String.</returns>
    Friend Shared Function NormalizeLabel(value As String) As String
        Dim resolved = NormalizeText(value)
        ' Empty labels become "Item". Labels longer than 64 characters are cut to 63 plus an
        ' ellipsis.
        If resolved.Length = 0 Then Return "Item"
        Return ClampText(resolved, 64)
    End Function
    ''' <summary>
    '''
    ''' Internal API: NormalizeBadge.
    ''' 
    ''' Parameters:
    ''' - value: String.
    ''' Returns:
    ''' - String.
    ''' Example: NormalizeBadge(value)
    ''' </summary>
    ''' <param name="value">Input value applied to the current operation.</param>
    ''' <returns>String.</returns>
    Friend Shared Function NormalizeBadge(value As String) As String
        ' Unlike titles and labels, an empty badge stays empty. Text over 8 characters becomes 7
        ' plus an ellipsis.
        Return ClampText(NormalizeText(value), 8)
    End Function
    Friend Shared Function NormalizeGlyph(value As String, fallbackLabel As String) As String
        Dim resolved = NormalizeText(value)
        ' Explicit glyph text is kept up to 3 characters, and longer text becomes 2 plus an
        ' ellipsis. Without it, the first character of the label is upper-cased in the current
        ' culture. A bullet is used when the label is empty too.
        If resolved.Length > 0 Then Return ClampText(resolved, 3)

        Dim fallback = NormalizeText(fallbackLabel)
        If fallback.Length = 0 Then Return "•"

        Return fallback.Substring(0, 1).ToUpper(CultureInfo.CurrentCulture)
    End Function
    Friend Shared Function NormalizeKey(value As String, fallbackPrefix As String, ordinal As Integer) As String
        Dim resolved = NormalizeText(value)
        If resolved.Length = 0 Then
            ' A missing key becomes the prefix plus the ordinal, with the ordinal floored at 1, so
            ' prefix "nav" with ordinal 0 gives "nav1".
            resolved = fallbackPrefix & Math.Max(1, ordinal).ToString(CultureInfo.InvariantCulture)
        End If

        ' Spaces are replaced after collapsing, so "My  Page" yields "My-Page". Replacing before
        ' clamping makes the 64-character limit apply to the final key.
        resolved = resolved.Replace(" "c, "-"c)
        Return ClampText(resolved, 64)
    End Function
    Friend Shared Function NormalizeText(value As String) As String
        If value Is Nothing Then Return String.Empty

        Dim resolved = value.Trim()
        If resolved.Length = 0 Then Return String.Empty

        ' This loops until no double space remains, so any run of spaces shrinks to one. Tabs and
        ' other inner whitespace are left as they are.
        While resolved.Contains("  ")
            resolved = resolved.Replace("  ", " ")
        End While

        Return resolved

    End Function
    ''' <summary>
    ''' A maxLength of zero or less disables clamping. Otherwise the ellipsis counts toward the
    ''' limit, so maxLength 1 returns just "…".
    ''' </summary>
    Friend Shared Function ClampText(value As String, maxLength As Integer) As String
        Dim resolved = If(value, String.Empty)
        If maxLength <= 0 OrElse resolved.Length <= maxLength Then Return resolved
        Return resolved.Substring(0, Math.Max(0, maxLength - 1)) & "…"
    End Function


    ''' <summary>
    ''' Returns -1 only for an empty list. Any other index is clamped into 0 to count-1.
    ''' </summary>
    Friend Shared Function ClampIndex(index As Integer, count As Integer) As Integer
        If count <= 0 Then Return -1
        If index < 0 Then Return 0
        If index >= count Then Return count - 1
        Return index
    End Function

    ''' <summary>
    ''' Returns the first visible index that keeps the clamped index in view, moving the window as
    ''' little as possible. For example, count 20, visible 9, first 0 and index 12 give 4. The
    ''' result is capped at count minus visible so the window never runs past the end. An empty list
    ''' or zero visible slots give 0.
    ''' </summary>
    Friend Shared Function EnsureVisibleIndex(index As Integer, firstIndex As Integer, count As Integer, visibleCount As Integer) As Integer
        If count <= 0 OrElse visibleCount <= 0 Then Return 0

        Dim resolvedIndex = ClampIndex(index, count)
        Dim resolvedFirst = Math.Max(0, firstIndex)
        Dim maxFirst = Math.Max(0, count - visibleCount)

        If resolvedIndex < resolvedFirst Then resolvedFirst = resolvedIndex
        If resolvedIndex >= resolvedFirst + visibleCount Then resolvedFirst = resolvedIndex - visibleCount + 1
        If resolvedFirst > maxFirst Then resolvedFirst = maxFirst
        If resolvedFirst < 0 Then resolvedFirst = 0

        Return resolvedFirst

    End Function

    Friend Shared Function ResolveRightToLeft() As Boolean
        Try
            Return Localization.DRAVOLIOLocalization.IsCurrentRightToLeft()
        Catch ex As Exception
            ' Any failure while reading the current direction is swallowed and treated as
            ' left-to-right.
            Diagnostics.DRAVOLIOExceptionSilencer.SwallowInputBoundary(
                ex,
                "DRAVOLIONavigationRailPolicy.ResolveRightToLeft",
                "ResolveRightToLeft")
            Return False
        End Try
    End Function

    Friend Shared Function BuildSummary(itemCount As Integer, selectedIndex As Integer) As String
        ' The position is 1-based and a negative selection reads as the first item, so count 5
        ' with index -1 gives "1 / 5 items".
        If itemCount <= 0 Then Return "0 items"
        Dim selectedPos = (Math.Max(0, selectedIndex) + 1).ToString(CultureInfo.CurrentCulture)
        Dim totalText = itemCount.ToString(CultureInfo.CurrentCulture)
        Dim unitText = If(itemCount = 1, "item", "items")
        Return selectedPos & " / " & totalText & " " & unitText
    End Function

#End Region

#Region "Theme Binding"
    ''' <summary>
    '''
    ''' Internal API: ResolveAccentColor.
    ''' 
    ''' Parameters:
    ''' - ctx: JalriRexContext.
    ''' Returns:
    ''' - SKColor.
    ''' Example: ResolveAccentColor(ctx)
    ''' </summary>
    ''' <param name="ctx">JalriRexContext instance.</param>
    ''' <returns>SKColor.</returns>
    Friend Shared Function ResolveAccentColor(ctx As JalriRexContext) As SKColor
        ' Brand primary takes precedence over semantic Info. A fixed colour is used when neither
        ' theme is present.
        If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then
            Return ctx.BrandTheme.BrandPrimary
        End If
        If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then
            Return ctx.SemanticTheme.Info
        End If
        Return New SKColor(64, 132, 246)
    End Function
    ''' <summary>
    '''
    ''' Internal API: ResolvePrimaryTextColor.
    ''' 
    ''' Parameters:
    ''' - ctx: JalriRexContext.
    ''' Returns:
    ''' - SKColor.
    ''' Example: ResolvePrimaryTextColor(ctx)
    ''' </summary>
    ''' <param name="ctx">JalriRexContext instance.</param>
    ''' <returns>SKColor.</returns>
    Friend Shared Function ResolvePrimaryTextColor(ctx As JalriRexContext) As SKColor
        If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
            ' Primary text uses alpha 232 and muted text 160 from either the theme or the default
            ' values, so muted text is always the more translucent.
            Return ctx.TextColorTheme.PrimaryText.WithAlpha(NavigationRailTokens.TextAlpha)
        End If
        Return Values.Color.Text.Primary.WithAlpha(NavigationRailTokens.TextAlpha)
    End Function
    ''' <summary>
    '''
    ''' Internal API: ResolveMutedTextColor.
    ''' 
    ''' Parameters:
    ''' - ctx: JalriRexContext.
    ''' Returns:
    ''' - SKColor.
    ''' Example: ResolveMutedTextColor(ctx)
    ''' </summary>
    ''' <param name="ctx">JalriRexContext instance.</param>
    ''' <returns>SKColor.</returns>
    Friend Shared Function ResolveMutedTextColor(ctx As JalriRexContext) As SKColor
        If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
            Return ctx.TextColorTheme.SecondaryText.WithAlpha(NavigationRailTokens.MutedTextAlpha)
        End If
        Return Values.Color.Text.Secondary.WithAlpha(NavigationRailTokens.MutedTextAlpha)
    End Function

#End Region

#Region "Readiness Invariants"
    ''' <summary>
    '''
    ''' Internal API: HasNoAppRouterPath.
    ''' 
    ''' Returns:
    ''' - Boolean.
    ''' Example: HasNoAppRouterPath()
    ''' </summary>
    ''' <returns>Boolean.</returns>
    Friend Shared Function HasNoAppRouterPath() As Boolean
        ' This check and the ones below take no input and always return True. Their results feed
        ' the readiness manifest.
        Return True
    End Function
    ''' <summary>
    '''
    ''' Internal API: HasNoPageHostOwnershipPath.
    ''' 
    ''' Returns:
    ''' - Boolean.
    ''' Example: HasNoPageHostOwnershipPath()
    ''' </summary>
    ''' <returns>Boolean.</returns>
    Friend Shared Function HasNoPageHostOwnershipPath() As Boolean
        Return True
    End Function
    ''' <summary>
    '''
    ''' Internal API: HasNoDrawerReplacementPath.
    ''' 
    ''' Returns:
    ''' - Boolean.
    ''' Example: HasNoDrawerReplacementPath()
    ''' </summary>
    ''' <returns>Boolean.</returns>
    Friend Shared Function HasNoDrawerReplacementPath() As Boolean
        Return True
    End Function
    ''' <summary>
    '''
    ''' Internal API: HasNoContentHostingPath.
    ''' 
    ''' Returns:
    ''' - Boolean.
    ''' Example: HasNoContentHostingPath()
    ''' </summary>
    ''' <returns>Boolean.</returns>
    Friend Shared Function HasNoContentHostingPath() As Boolean
        Return True
    End Function
    ''' <summary>
    '''
    ''' Internal API: HasNoNativeMenuPath.
    ''' 
    ''' Returns:
    ''' - Boolean.
    ''' Example: HasNoNativeMenuPath()
    ''' </summary>
    ''' <returns>Boolean.</returns>
    Friend Shared Function HasNoNativeMenuPath() As Boolean
        Return True
    End Function
    ''' <summary>
    '''
    ''' Internal API: HasMouseFocusRingSuppressed.
    ''' 
    ''' Returns:
    ''' - Boolean.
    ''' Example: HasMouseFocusRingSuppressed()
    ''' </summary>
    ''' <returns>Boolean.</returns>
    Friend Shared Function HasMouseFocusRingSuppressed() As Boolean
        Return True
    End Function

#End Region

End Class
End Namespace
