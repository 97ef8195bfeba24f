' Shared, stateless helpers that lay out a file drop zone, clean up its text, filter dropped files
' by extension and pick its colors. ResolveLayout pads the drop area and, when there is room and
' rows to show, splits it into a primary region above a preview list that is centered and anchored
' to the bottom. The text helpers trim input, use a fallback when it is blank and cut long text
' with an ellipsis. The extension helpers produce lowercase, dot-prefixed entries that
' ContainsText compares without regard to case. The color resolvers use the context's themes first
' and fixed colors otherwise.
Imports System.Globalization
Imports SkiaSharp
Imports ZenleNor.Theming
Imports ZenleNor.Localization
Imports ZenleNor.Diagnostics

Namespace ZenleNor.Components
''' <summary>
''' The private constructor below prevents instances, so every member is called through the class.
''' </summary>
Friend NotInheritable Class DRAVOLIOFileDropZonePolicy
    ''' <summary>
    ''' Limits count characters before the ellipsis is added, so a cut title is 81 characters: 80
    ''' kept plus "…".
    ''' </summary>
    Friend Const MaxTitleLength As Integer = 80
    Friend Const MaxDescriptionLength As Integer = 180
    Friend Const MaxButtonLength As Integer = 32

    Private Sub New()
    End Sub

    ''' <summary>
    ''' A rect of 1 pixel or less in either dimension gets the default layout, with empty rects,
    ''' zero rows and both flags False.
    ''' </summary>
    Friend Shared Function ResolveLayout(dropRect As SKRect, rowCount As Integer, dpi As Single) As FileDropZoneLayout
        Dim layout As New FileDropZoneLayout()
        If dropRect.Width <= 1.0F OrElse dropRect.Height <= 1.0F Then
            Return layout
        End If

        ' Clamping keeps a zero or negative dpi from collapsing every scaled token to zero or
        ' below.
        Dim normalizedDpi As Single = Math.Max(0.01F, dpi)
        ' The layout is compact when either side is below its preview minimum at this dpi, and a
        ' compact layout never gets a preview.
        Dim compactThreshold As Boolean = dropRect.Width < ZenleNor.Values.FileDropZoneTokens.PreviewEnabledMinWidthDip * normalizedDpi OrElse dropRect.Height < ZenleNor.Values.FileDropZoneTokens.PreviewEnabledMinHeightDip * normalizedDpi
        Dim padding As Single = If(compactThreshold, ZenleNor.Values.FileDropZoneTokens.CompactContentPaddingDip * normalizedDpi, ZenleNor.Values.FileDropZoneTokens.ContentPaddingDip * normalizedDpi)
        ' Inset returns SKRect.Empty when the padding uses up the rect, and the size check below
        ' then ends the method.
        Dim contentRect As SKRect = Inset(dropRect, padding)
        layout.ContentRect = contentRect
        layout.PrimaryRect = contentRect
        layout.PreviewRect = SKRect.Empty
        layout.RowCapacity = 0
        layout.IsCompact = compactThreshold
        layout.HasPreview = False

        ' From here on, an early return leaves PrimaryRect equal to the whole content area with no
        ' preview.
        If rowCount <= 0 OrElse compactThreshold OrElse contentRect.Width <= 1.0F OrElse contentRect.Height <= 1.0F Then
            Return layout
        End If

        Dim rowHeight As Single = ZenleNor.Values.FileDropZoneTokens.RowHeightDip * normalizedDpi
        Dim rowGap As Single = ZenleNor.Values.FileDropZoneTokens.RowGapDip * normalizedDpi
        Dim minimumPrimaryHeight As Single = ZenleNor.Values.FileDropZoneTokens.PreviewPrimaryMinimumHeightDip * normalizedDpi
        Dim previewGap As Single = ZenleNor.Values.FileDropZoneTokens.PreviewGapDip * normalizedDpi
        ' This is the height left for preview rows after reserving the minimum primary height and
        ' the gap.
        Dim availablePreviewHeight As Single = contentRect.Height - minimumPrimaryHeight - previewGap
        If availablePreviewHeight < rowHeight Then
            Return layout
        End If

        ' n rows need n*h + (n-1)*g, so n <= (avail + g) / (h + g). For example, avail 100, h 28
        ' and g 8 give floor(108/36) = 3.
        Dim maxRows As Integer = Math.Max(1, CInt(Math.Floor((availablePreviewHeight + rowGap) / (rowHeight + rowGap))))
        ' Capacity is the smallest of the token maximum, the rows supplied and the rows that fit.
        Dim rowCapacity As Integer = Math.Min(ZenleNor.Values.FileDropZoneTokens.MaxPreviewRows, Math.Min(rowCount, maxRows))
        ' This is reached only if the MaxPreviewRows token is zero or negative, because rowCount
        ' and maxRows are both at least 1 here.
        If rowCapacity <= 0 Then
            Return layout
        End If

        ' For example, 3 rows of height 28 with gaps of 8 give 84 + 16 = 100.
        Dim previewHeight As Single = rowCapacity * rowHeight + Math.Max(0, rowCapacity - 1) * rowGap
        Dim previewWidth As Single = Math.Min(contentRect.Width, ZenleNor.Values.FileDropZoneTokens.PreviewMaxWidthDip * normalizedDpi)
        Dim previewLeft As Single = contentRect.MidX - previewWidth * 0.5F
        Dim previewTop As Single = contentRect.Bottom - previewHeight
        Dim previewRect As New SKRect(previewLeft, previewTop, previewLeft + previewWidth, contentRect.Bottom)
        ' The primary region spans the full content width and stops one previewGap above the
        ' preview.
        Dim primaryRect As New SKRect(contentRect.Left, contentRect.Top, contentRect.Right, previewRect.Top - previewGap)
        ' The primary region may shrink to 72% of its minimum before the preview is dropped in
        ' favour of the earlier layout.
        If primaryRect.Height < minimumPrimaryHeight * 0.72F Then
            Return layout
        End If

        layout.PrimaryRect = primaryRect
        layout.PreviewRect = previewRect
        layout.RowCapacity = rowCapacity
        ' IsCompact is recomputed here, so a layout with a preview is still compact when its
        ' primary region is under 160 DIP at this dpi.
        layout.IsCompact = primaryRect.Height < 160.0F * normalizedDpi
        layout.HasPreview = True
        Return layout
    End Function

    Friend Shared Function NormalizeTitle(value As String) As String
        Return NormalizeText(value, "Drop files here", MaxTitleLength)
    End Function

    Friend Shared Function NormalizeDescription(value As String) As String
        Return NormalizeText(value, "Add application-owned files with AcceptDroppedFile(...) or open your own picker from BrowseRequested.", MaxDescriptionLength)
    End Function

    Friend Shared Function NormalizeBrowseText(value As String) As String
        Return NormalizeText(value, "Browse files", MaxButtonLength)
    End Function

    ''' <summary>
    ''' Nothing becomes empty and blank text becomes the fallback. The fallback is also cut if it is
    ''' longer than maxLength. TrimEnd keeps the ellipsis from following a space.
    ''' </summary>
    Friend Shared Function NormalizeText(value As String, fallback As String, maxLength As Integer) As String
        Dim normalized As String = If(value, String.Empty).Trim()
        If normalized.Length = 0 Then
            normalized = fallback
        End If
        If normalized.Length > maxLength Then
            normalized = normalized.Substring(0, maxLength).TrimEnd() & "…"
        End If
        Return normalized
    End Function

    ''' <summary>
    ''' Returns the trimmed path, or an empty string for Nothing or whitespace.
    ''' </summary>
    Friend Shared Function NormalizeFilePath(path As String) As String
        If String.IsNullOrWhiteSpace(path) Then
            Return String.Empty
        End If
        Return path.Trim()
    End Function

    ''' <summary>
    ''' For example, " PNG " becomes ".png", and both "*" and ".*" become the wildcard "*".
    ''' </summary>
    Friend Shared Function NormalizeExtension(extension As String) As String
        Dim normalized As String = If(extension, String.Empty).Trim().ToLowerInvariant()
        If normalized.Length = 0 Then
            Return String.Empty
        End If
        If String.Equals(normalized, "*", StringComparison.Ordinal) OrElse String.Equals(normalized, ".*", StringComparison.Ordinal) Then
            Return "*"
        End If
        If Not normalized.StartsWith(".", StringComparison.Ordinal) Then
            normalized = "." & normalized
        End If
        Return normalized
    End Function

    ''' <summary>
    ''' Blank entries are dropped and duplicates are compared without case, so the first spelling of
    ''' each extension is kept in input order. Nothing gives an empty list.
    ''' </summary>
    Friend Shared Function NormalizeExtensions(values As IEnumerable(Of String)) As List(Of String)
        Dim result As New List(Of String)()
        If values Is Nothing Then
            Return result
        End If

        For Each item As String In values
            Dim normalized As String = NormalizeExtension(item)
            If normalized.Length <> 0 AndAlso Not ContainsText(result, normalized) Then
                result.Add(normalized)
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' A missing or empty list, or one containing "*", admits every path. Otherwise a path without
    ''' an extension is rejected. Entries must be dot-prefixed as NormalizeExtensions produces them,
    ''' so "Photo.JPG" matches ".jpg" but not "jpg".
    ''' </summary>
    Friend Shared Function IsExtensionAllowed(path As String, allowedExtensions As IReadOnlyList(Of String)) As Boolean
        If allowedExtensions Is Nothing OrElse allowedExtensions.Count = 0 Then
            Return True
        End If
        If ContainsText(allowedExtensions, "*") Then
            Return True
        End If

        Dim extension As String = NormalizeExtension(System.IO.Path.GetExtension(NormalizeFilePath(path)))
        If extension.Length = 0 Then
            Return False
        End If
        Return ContainsText(allowedExtensions, extension)
    End Function

    ''' <summary>
    ''' When GetFileName throws or yields nothing, as with a trailing separator, the trimmed path
    ''' itself is returned.
    ''' </summary>
    Friend Shared Function FileName(path As String) As String
        Dim normalizedPath As String = NormalizeFilePath(path)
        If normalizedPath.Length = 0 Then
            Return String.Empty
        End If

        Try
            Dim name As String = System.IO.Path.GetFileName(normalizedPath)
            If Not String.IsNullOrWhiteSpace(name) Then
                Return name
            End If
        Catch
        End Try
        Return normalizedPath
    End Function

    ''' <summary>
    ''' Entries are joined as given, with no normalization, deduplication or sorting.
    ''' </summary>
    Friend Shared Function BuildAllowedExtensionsText(allowedExtensions As IReadOnlyList(Of String)) As String
        If allowedExtensions Is Nothing OrElse allowedExtensions.Count = 0 Then
            Return "All file types"
        End If
        If ContainsText(allowedExtensions, "*") Then
            Return "All file types"
        End If
        Return String.Join(", ", allowedExtensions)
    End Function

    ''' <summary>
    ''' The order is brand primary, then the semantic Info color, then a fixed blue.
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
    ''' The text alpha token applies whether the theme color or the default color is used.
    ''' </summary>
    Friend Shared Function ResolveTextColor(ctx As JalriRexContext) As SKColor
        If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
            Return ctx.TextColorTheme.PrimaryText.WithAlpha(ZenleNor.Values.FileDropZoneTokens.TextAlpha)
        End If
        Return ZenleNor.Values.Color.Text.Primary.WithAlpha(ZenleNor.Values.FileDropZoneTokens.TextAlpha)
    End Function

    Friend Shared Function ResolveMutedTextColor(ctx As JalriRexContext) As SKColor
        If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
            Return ctx.TextColorTheme.SecondaryText.WithAlpha(ZenleNor.Values.FileDropZoneTokens.MutedTextAlpha)
        End If
        Return ZenleNor.Values.Color.Text.Secondary.WithAlpha(ZenleNor.Values.FileDropZoneTokens.MutedTextAlpha)
    End Function

    ''' <summary>
    ''' The danger color is used with the rejected-text alpha, or a fixed red with the same alpha
    ''' when there is no semantic theme.
    ''' </summary>
    Friend Shared Function ResolveRejectedColor(ctx As JalriRexContext) As SKColor
        If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then
            Return ctx.SemanticTheme.Danger.WithAlpha(ZenleNor.Values.FileDropZoneTokens.RejectedTextAlpha)
        End If
        Return New SKColor(234, 86, 86, ZenleNor.Values.FileDropZoneTokens.RejectedTextAlpha)
    End Function

    ''' <summary>
    ''' A non-blank rejection reason replaces the count. Negative counts act as zero, and digits use
    ''' invariant culture, so 1 gives "1 file ready" and 3 gives "3 files ready".
    ''' </summary>
    Friend Shared Function BuildSummaryText(fileCount As Integer, rejectedReason As String) As String
        If Not String.IsNullOrWhiteSpace(rejectedReason) Then
            Return rejectedReason.Trim()
        End If

        Dim normalizedCount As Integer = Math.Max(0, fileCount)
        If normalizedCount <= 0 Then
            Return "No files selected yet"
        End If
        Return normalizedCount.ToString(CultureInfo.InvariantCulture) & If(normalizedCount = 1, " file ready", " files ready")
    End Function

    ''' <summary>
    ''' Any exception goes to the silencer and left-to-right is assumed.
    ''' </summary>
    Friend Shared Function ResolveRightToLeft() As Boolean
        Try
            Return DRAVOLIOLocalization.IsCurrentRightToLeft()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOFileDropZonePolicy.ResolveRightToLeft")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Padding that meets or exceeds half a dimension gives an empty rect. For example, a width of
    ''' 20 with an amount of 10 returns SKRect.Empty.
    ''' </summary>
    Private Shared Function Inset(rect As SKRect, amount As Single) As SKRect
        If rect.Width <= amount * 2.0F OrElse rect.Height <= amount * 2.0F Then
            Return SKRect.Empty
        End If
        Return New SKRect(rect.Left + amount, rect.Top + amount, rect.Right - amount, rect.Bottom - amount)
    End Function

    ''' <summary>
    ''' Like the other Has* flags in this class, this returns a constant True rather than checking
    ''' anything at runtime.
    ''' </summary>
    Friend Shared Function HasNoFilePickerWrapper() As Boolean
        Return True
    End Function

    Friend Shared Function HasUploadTransportBoundary() As Boolean
        Return True
    End Function

    Friend Shared Function HasHostDragDropBoundary() As Boolean
        Return True
    End Function

    Friend Shared Function HasNoBackgroundTransferPath() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Matching is ordinal and ignores case, and a Nothing sequence contains nothing.
    ''' </summary>
    Private Shared Function ContainsText(values As IEnumerable(Of String), value As String) As Boolean
        If values Is Nothing Then
            Return False
        End If
        For Each item As String In values
            If String.Equals(item, value, StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
        Next
        Return False
    End Function

    Friend Shared Function HasMouseFocusRingSuppressed() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' The default value of this structure is exactly the layout that ResolveLayout returns early
    ''' for a degenerate drop rect.
    ''' </summary>
    Friend Structure FileDropZoneLayout
        Friend ContentRect As SKRect
        Friend PrimaryRect As SKRect
        Friend PreviewRect As SKRect
        Friend RowCapacity As Integer
        Friend IsCompact As Boolean
        Friend HasPreview As Boolean
    End Structure

End Class
End Namespace
