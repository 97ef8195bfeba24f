Option Strict On
Option Explicit On

Namespace ZenleNor.Values
    ''' <summary>
    ''' A NotInheritable holder of Const values for sizes, zoom, alphas and strings.
    ''' </summary>
    Friend NotInheritable Class ImageViewerTokens
        Friend Const EmptyGlyphSizeDip As Single = 48
        Friend Const PanKeyboardStepDip As Single = 22
        ''' <summary>
        ''' From DefaultZoom 1, eleven steps of 1.2 reach about 7.43. A twelfth gives about 8.92,
        ''' past MaxZoom 8.
        ''' </summary>
        Friend Const ZoomStep As Single = 1.2
        Friend Const DefaultZoom As Single = 1
        ''' <summary>
        ''' MaxZoom 8 is 400 times MinUsefulScale 0.02.
        ''' </summary>
        Friend Const MaxZoom As Single = 8
        ''' <summary>
        ''' 0.02 is a 1:50 scale.
        ''' </summary>
        Friend Const MinUsefulScale As Single = 0.02
        ''' <summary>
        ''' 232 of 255 is about 91 percent, and the muted 184 is about 72 percent.
        ''' </summary>
        Friend Const TextAlpha As Byte = 232
        Friend Const MutedTextAlpha As Byte = 184
        Friend Const ImageShadowAlpha As Byte = 24
        Friend Const ImageShadowOffsetDip As Single = 2
        ''' <summary>
        ''' The border alpha of 58 is more than twice ImageShadowAlpha 24.
        ''' </summary>
        Friend Const ImageBorderAlpha As Byte = 58
        Friend Const ImageBorderStrokeDip As Single = 1
        Friend Const HeaderTitle As String = "Preview"
        Friend Const DefaultTitle As String = "Image viewer"
        Friend Const EmptyText As String = "No image loaded"
        Friend Const EmptyDetail As String = "Drop in a preview image or load one from the host application."

        Private Sub New()
        End Sub
    End Class
End Namespace
