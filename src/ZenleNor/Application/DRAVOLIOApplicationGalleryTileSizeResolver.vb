' Maps a gallery tile-size preset to its base width and height, taken from the size tokens in
' DRAVOLIOApplicationLayoutSizeTokens. The returned size is unscaled; the gallery builder scales
' it for the active size profile.
Imports ZenleNor.Layout
Imports SkiaSharp

Namespace ZenleNor.Application
    Friend NotInheritable Class DRAVOLIOApplicationGalleryTileSizeResolver
        ''' <summary>
        ''' The private constructor blocks instantiation, since the class only exposes shared
        ''' members.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Default has no case of its own: it and any undefined value reach Case Else and get the
        ''' default tile token.
        ''' </summary>
        Friend Shared Function ResolveBase(size As DRAVOLIOApplicationGalleryTileSize) As SKSize
            Select Case Normalize(size)
                Case DRAVOLIOApplicationGalleryTileSize.Compact
                    Return DRAVOLIOApplicationLayoutSizeTokens.GalleryCompactTileSize()
                Case DRAVOLIOApplicationGalleryTileSize.Large
                    Return DRAVOLIOApplicationLayoutSizeTokens.GalleryLargeTileSize()
                Case DRAVOLIOApplicationGalleryTileSize.Preview
                    Return DRAVOLIOApplicationLayoutSizeTokens.GalleryPreviewTileSize()
                Case DRAVOLIOApplicationGalleryTileSize.Hero
                    Return DRAVOLIOApplicationLayoutSizeTokens.GalleryHeroTileSize()
                Case Else
                    Return DRAVOLIOApplicationLayoutSizeTokens.GalleryDefaultTileSize()
            End Select
        End Function

        ''' <summary>
        ''' This repeats the builder's own normalization, so callers other than the builder also get
        ''' the Default fallback.
        ''' </summary>
        Private Shared Function Normalize(size As DRAVOLIOApplicationGalleryTileSize) As DRAVOLIOApplicationGalleryTileSize
            If [Enum].IsDefined(GetType(DRAVOLIOApplicationGalleryTileSize), size) Then Return size
            Return DRAVOLIOApplicationGalleryTileSize.[Default]
        End Function
    End Class
End Namespace
