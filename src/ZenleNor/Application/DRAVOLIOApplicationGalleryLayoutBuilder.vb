' Builds the layout for a gallery of tiles. The builder is a chain of setters: each one changes
' private state and returns the same instance. BuildNode reads that state for a given size profile
' and passes it to DRAVOLIOLayoutBuilder.TileGrid in the EqualSize sizing mode. CollectControls
' walks the same entries to gather their controls. A custom tile size applies only when both of
' its dimensions are positive, and picking a preset clears it, so the last of these calls wins.
Imports System.ComponentModel
Imports ZenleNor.Controls
Imports ZenleNor.Layout
Imports SkiaSharp

Namespace ZenleNor.Application
    Public NotInheritable Class DRAVOLIOApplicationGalleryLayoutBuilder
        ''' <summary>
        ''' Entries are kept in the order they were added, and that order is used by both BuildNode
        ''' and CollectControls.
        ''' </summary>
        Private ReadOnly _children As List(Of DRAVOLIOApplicationLayoutControlEntry)
        Private _gap As Single
        Private _padding As DRAVOLIOLayoutInset
        Private _tileSize As DRAVOLIOApplicationGalleryTileSize
        ''' <summary>
        ''' Zero means no custom size is set. ResolveTileSize uses the custom size only when both
        ''' this field and _customTileHeight are greater than zero.
        ''' </summary>
        Private _customTileWidth As Single
        Private _customTileHeight As Single
        Private _minColumns As Integer
        ''' <summary>
        ''' Zero is what Wrap stores. MinColumns and MaxColumns never raise a zero maximum to match
        ''' the minimum; they only reconcile a positive maximum.
        ''' </summary>
        Private _maxColumns As Integer
        Private _alignment As DRAVOLIOApplicationGalleryAlignment

        ''' <summary>
        ''' Defaults are a Small gap, empty padding, the Default preset, at least 1 column, a
        ''' maximum of 0 (the field's implicit value) and Start alignment.
        ''' </summary>
        Friend Sub New()
            _children = New List(Of DRAVOLIOApplicationLayoutControlEntry)()
            _gap = DRAVOLIOLayoutSpacingResolver.ResolveBase(DRAVOLIOLayoutSpacing.Small)
            _padding = DRAVOLIOLayoutInset.Empty
            _tileSize = DRAVOLIOApplicationGalleryTileSize.[Default]
            _minColumns = 1
            _alignment = DRAVOLIOApplicationGalleryAlignment.Start
        End Sub

        ''' <summary>
        ''' An undefined enum value falls back to Default. Clearing the custom dimensions lets a
        ''' preset override an earlier TileSize(width, height) call.
        ''' </summary>
        Public Function TileSize(value As DRAVOLIOApplicationGalleryTileSize) As DRAVOLIOApplicationGalleryLayoutBuilder
            _tileSize = NormalizeTileSize(value)
            _customTileWidth = 0F
            _customTileHeight = 0F
            Return Me
        End Function

        Public Function CompactTiles() As DRAVOLIOApplicationGalleryLayoutBuilder
            Return TileSize(DRAVOLIOApplicationGalleryTileSize.Compact)
        End Function

        Public Function DefaultTiles() As DRAVOLIOApplicationGalleryLayoutBuilder
            Return TileSize(DRAVOLIOApplicationGalleryTileSize.[Default])
        End Function

        Public Function LargeTiles() As DRAVOLIOApplicationGalleryLayoutBuilder
            Return TileSize(DRAVOLIOApplicationGalleryTileSize.Large)
        End Function

        Public Function PreviewTiles() As DRAVOLIOApplicationGalleryLayoutBuilder
            Return TileSize(DRAVOLIOApplicationGalleryTileSize.Preview)
        End Function

        Public Function HeroTiles() As DRAVOLIOApplicationGalleryLayoutBuilder
            Return TileSize(DRAVOLIOApplicationGalleryTileSize.Hero)
        End Function

        ''' <summary>
        ''' _tileSize is left unchanged, so it stays as the fallback. For example, TileSize(200, 0)
        ''' stores a height of 0, and ResolveTileSize then ignores both values and uses the preset.
        ''' </summary>
        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Function TileSize(width As Single, height As Single) As DRAVOLIOApplicationGalleryLayoutBuilder
            _customTileWidth = DRAVOLIOApplicationLayoutPageBuilder.SafeNonNegative(width)
            _customTileHeight = DRAVOLIOApplicationLayoutPageBuilder.SafeNonNegative(height)
            Return Me
        End Function

        ''' <summary>
        ''' Only the unscaled base value is stored. BuildNode scales it by the profile through
        ''' ScaleLength, and the same is done for a gap set with the Single overload.
        ''' </summary>
        Public Function Gap(value As DRAVOLIOLayoutSpacing) As DRAVOLIOApplicationGalleryLayoutBuilder
            _gap = DRAVOLIOLayoutSpacingResolver.ResolveBase(value)
            Return Me
        End Function

        Public Function Spacing(value As DRAVOLIOLayoutSpacing) As DRAVOLIOApplicationGalleryLayoutBuilder
            Return Gap(value)
        End Function

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Function Gap(value As Single) As DRAVOLIOApplicationGalleryLayoutBuilder
            _gap = DRAVOLIOApplicationLayoutPageBuilder.SafeNonNegative(value)
            Return Me
        End Function

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Function Spacing(value As Single) As DRAVOLIOApplicationGalleryLayoutBuilder
            Return Gap(value)
        End Function

        ''' <summary>
        ''' As with the gap, the inset stored here is a base value, and ScaleInset applies the size
        ''' profile later in BuildNode.
        ''' </summary>
        Public Function Padding(value As DRAVOLIOLayoutSpacing) As DRAVOLIOApplicationGalleryLayoutBuilder
            _padding = DRAVOLIOLayoutSpacingResolver.ResolveInsetBase(value)
            Return Me
        End Function

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Function Padding(all As Single) As DRAVOLIOApplicationGalleryLayoutBuilder
            _padding = New DRAVOLIOLayoutInset(all)
            Return Me
        End Function

        ''' <summary>
        ''' The four sides are stored as given and are scaled together with the other padding
        ''' overloads when the node is built.
        ''' </summary>
        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Function Padding(left As Single, top As Single, right As Single, bottom As Single) As DRAVOLIOApplicationGalleryLayoutBuilder
            _padding = New DRAVOLIOLayoutInset(left, top, right, bottom)
            Return Me
        End Function

        ''' <summary>
        ''' Values below 1 become 1. A positive maximum that is now too small is raised to match:
        ''' with a maximum of 3, MinColumns(5) leaves both at 5.
        ''' </summary>
        Public Function MinColumns(value As Integer) As DRAVOLIOApplicationGalleryLayoutBuilder
            _minColumns = Math.Max(1, value)
            If _maxColumns > 0 AndAlso _maxColumns < _minColumns Then _maxColumns = _minColumns
            Return Me
        End Function

        ''' <summary>
        ''' Negative values become 0. A positive value below the current minimum is raised to it:
        ''' with a minimum of 4, MaxColumns(2) stores 4.
        ''' </summary>
        Public Function MaxColumns(value As Integer) As DRAVOLIOApplicationGalleryLayoutBuilder
            _maxColumns = Math.Max(0, value)
            If _maxColumns > 0 AndAlso _maxColumns < _minColumns Then _maxColumns = _minColumns
            Return Me
        End Function

        ''' <summary>
        ''' Sets both bounds to the same count, which pins the grid to exactly that many columns.
        ''' Columns(0) and negative values become 1.
        ''' </summary>
        Public Function Columns(value As Integer) As DRAVOLIOApplicationGalleryLayoutBuilder
            Dim columnCount As Integer
            columnCount = Math.Max(1, value)
            _minColumns = columnCount
            _maxColumns = columnCount
            Return Me
        End Function

        ''' <summary>
        ''' Only the upper bound is cleared; the minimum column count stays as set.
        ''' </summary>
        Public Function Wrap() As DRAVOLIOApplicationGalleryLayoutBuilder
            _maxColumns = 0
            Return Me
        End Function

        Public Function AlignStart() As DRAVOLIOApplicationGalleryLayoutBuilder
            _alignment = DRAVOLIOApplicationGalleryAlignment.Start
            Return Me
        End Function

        Public Function AlignCenter() As DRAVOLIOApplicationGalleryLayoutBuilder
            _alignment = DRAVOLIOApplicationGalleryAlignment.Center
            Return Me
        End Function

        Public Function AlignEnd() As DRAVOLIOApplicationGalleryLayoutBuilder
            _alignment = DRAVOLIOApplicationGalleryAlignment.[End]
            Return Me
        End Function

        ''' <summary>
        ''' Unlike the AlignStart, AlignCenter and AlignEnd shortcuts, this setter accepts any
        ''' value, so undefined ones are normalized to Start.
        ''' </summary>
        Public Function Align(value As DRAVOLIOApplicationGalleryAlignment) As DRAVOLIOApplicationGalleryLayoutBuilder
            _alignment = NormalizeAlignment(value)
            Return Me
        End Function

        ''' <summary>
        ''' A Nothing control is skipped without error. Every entry is added with Stretch cross
        ''' alignment and whatever size intent the caller passed, which is Nothing by default.
        ''' </summary>
        Public Function Add(control As DRAVOLIOControlBase, Optional sizeIntent As DRAVOLIOSize = Nothing) As DRAVOLIOApplicationGalleryLayoutBuilder
            If control IsNot Nothing Then _children.Add(New DRAVOLIOApplicationLayoutControlEntry(control, sizeIntent, DRAVOLIOLayoutCrossAlignment.Stretch))
            Return Me
        End Function

        ''' <summary>
        ''' A Nothing array is ignored. Nothing elements inside it are dropped by Add, so the rest
        ''' of the array is still added.
        ''' </summary>
        Public Function AddRange(ParamArray controls() As DRAVOLIOControlBase) As DRAVOLIOApplicationGalleryLayoutBuilder
            Dim control As DRAVOLIOControlBase
            If controls IsNot Nothing Then
                For Each control In controls
                    Add(control, Nothing)
                Next
            End If
            Return Me
        End Function

        ''' <summary>
        ''' Each call builds child nodes again from the stored entries and resolves every size
        ''' against the normalized profile, so one builder can produce nodes for different profiles.
        ''' </summary>
        Friend Function BuildNode(Optional sizeProfile As DRAVOLIOSizeProfile = Nothing) As DRAVOLIOLayoutNode
            Dim profile As DRAVOLIOSizeProfile
            Dim childNodes As List(Of DRAVOLIOLayoutNode)
            Dim resolvedTileSize As SKSize
            Dim child As DRAVOLIOApplicationLayoutControlEntry
            profile = DRAVOLIOSizeProfile.Normalize(sizeProfile)
            childNodes = New List(Of DRAVOLIOLayoutNode)()
            For Each child In _children
                childNodes.Add(child.BuildNode())
            Next
            resolvedTileSize = ResolveTileSize(profile)
            ' The gallery alignment is mapped to a main-axis alignment. The gap and padding are
            ' scaled here, while the tile size was already scaled in ResolveTileSize.
            Return DRAVOLIOLayoutBuilder.TileGrid(childNodes, _minColumns, _maxColumns, resolvedTileSize.Width, resolvedTileSize.Height, DRAVOLIOLayoutSpacingResolver.ScaleLength(_gap, profile), DRAVOLIOLayoutSpacingResolver.ScaleInset(_padding, profile), ResolveMainAlignment(_alignment), DRAVOLIOLayoutGroupSizingMode.EqualSize)
        End Function

        Friend Sub CollectControls(target As IList(Of DRAVOLIOControlBase))
            Dim child As DRAVOLIOApplicationLayoutControlEntry
            ' A Nothing target returns silently instead of throwing.
            If target Is Nothing Then Exit Sub
            For Each child In _children
                child.CollectControls(target)
            Next
        End Sub

        ''' <summary>
        ''' Both branches scale width and height separately through the profile. For example, a
        ''' custom 200×0 tile fails the check and falls through to the preset's base size.
        ''' </summary>
        Private Function ResolveTileSize(profile As DRAVOLIOSizeProfile) As SKSize
            Dim baseSize As SKSize
            If _customTileWidth > 0F AndAlso _customTileHeight > 0F Then Return New SKSize(DRAVOLIOLayoutSpacingResolver.ScaleWidth(_customTileWidth, profile), DRAVOLIOLayoutSpacingResolver.ScaleHeight(_customTileHeight, profile))
            baseSize = DRAVOLIOApplicationGalleryTileSizeResolver.ResolveBase(_tileSize)
            Return New SKSize(DRAVOLIOLayoutSpacingResolver.ScaleWidth(baseSize.Width, profile), DRAVOLIOLayoutSpacingResolver.ScaleHeight(baseSize.Height, profile))
        End Function

        ''' <summary>
        ''' Keeps _tileSize a defined member so the tile size resolver always gets a known preset.
        ''' </summary>
        Private Shared Function NormalizeTileSize(value As DRAVOLIOApplicationGalleryTileSize) As DRAVOLIOApplicationGalleryTileSize
            If [Enum].IsDefined(GetType(DRAVOLIOApplicationGalleryTileSize), value) Then Return value
            Return DRAVOLIOApplicationGalleryTileSize.[Default]
        End Function

        Private Shared Function NormalizeAlignment(value As DRAVOLIOApplicationGalleryAlignment) As DRAVOLIOApplicationGalleryAlignment
            If [Enum].IsDefined(GetType(DRAVOLIOApplicationGalleryAlignment), value) Then Return value
            Return DRAVOLIOApplicationGalleryAlignment.Start
        End Function

        ''' <summary>
        ''' The value is normalized again here, so any undefined alignment, together with Start
        ''' itself, maps to Start.
        ''' </summary>
        Private Shared Function ResolveMainAlignment(value As DRAVOLIOApplicationGalleryAlignment) As DRAVOLIOLayoutMainAlignment
            Select Case NormalizeAlignment(value)
                Case DRAVOLIOApplicationGalleryAlignment.Center
                    Return DRAVOLIOLayoutMainAlignment.Center
                Case DRAVOLIOApplicationGalleryAlignment.[End]
                    Return DRAVOLIOLayoutMainAlignment.[End]
                Case Else
                    Return DRAVOLIOLayoutMainAlignment.Start
            End Select
        End Function
    End Class
End Namespace
