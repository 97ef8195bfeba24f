' Cleans and clamps group box settings, namely title text, surface source, border recipe and
' strength, padding, title lift and rectangles, and derives header height and content bounds from
' them. Every member is shared and the constructor is private, so the class acts only as a set of
' helper functions. ResolveContentBounds passes each edge through NormalizePadding, and
' ResolveHeaderHeight uses NormalizeTitle to decide whether an empty title takes header space. The
' constant True properties are what DRAVOLIOGroupBoxReadinessManifest.CreateCurrent puts into the
' manifest.
Option Strict On
Option Explicit On
Option Infer Off

Imports System
Imports SkiaSharp
Imports ZenleNor.Rendering

Namespace ZenleNor.Controls

Friend NotInheritable Class DRAVOLIOGroupBoxSurfacePolicy
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Nothing becomes an empty string, and trimming happens before the 96-character cap, so a
    ''' 100-character title with 4 leading spaces keeps 96 characters starting at the first
    ''' non-space.
    ''' </summary>
    Friend Shared Function NormalizeTitle(ByVal value As String) As String
        Dim title As String = If(value, String.Empty).Trim()
        If title.Length > 96 Then title = title.Substring(0, 96)
        Return title
    End Function

    ''' <summary>
    ''' Render titles get the same normalization as stored titles, so the drawn text matches what
    ''' NormalizeTitle returns.
    ''' </summary>
    Friend Shared Function ResolveRenderTitle(ByVal value As String) As String
        Return NormalizeTitle(value)
    End Function

    Friend Shared Function NormalizeSurfaceMaterial(ByVal value As String) As String
        Return DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.NormalizeForStorage(value)
    End Function

    Friend Shared Function NormalizeSurfaceSource(ByVal value As DRAVOLIOGroupBoxSurfaceSource) As DRAVOLIOGroupBoxSurfaceSource
        Select Case value
            Case DRAVOLIOGroupBoxSurfaceSource.Acrylic, DRAVOLIOGroupBoxSurfaceSource.Plain, DRAVOLIOGroupBoxSurfaceSource.TransparentFrame
                Return value
            Case Else
                ' Any value other than the known sources, including an undefined cast, falls
                ' back to Acrylic.
                Return DRAVOLIOGroupBoxSurfaceSource.Acrylic
        End Select
    End Function

    Friend Shared Function NormalizeBorderRecipe(ByVal value As DRAVOLIOGroupBoxBorderRecipe) As DRAVOLIOGroupBoxBorderRecipe
        Select Case value
            Case DRAVOLIOGroupBoxBorderRecipe.ListSurface, DRAVOLIOGroupBoxBorderRecipe.AcrylicSurface
                Return value
            Case Else
                Return DRAVOLIOGroupBoxBorderRecipe.ListSurface
        End Select
    End Function

    ''' <summary>
    ''' Unknown strengths, including undefined casts, fall back to Level5 and not to the lowest
    ''' level.
    ''' </summary>
    Friend Shared Function NormalizeBorderStrength(ByVal value As DRAVOLIOGroupBoxBorderStrength) As DRAVOLIOGroupBoxBorderStrength
        Select Case value
            Case DRAVOLIOGroupBoxBorderStrength.Level1, DRAVOLIOGroupBoxBorderStrength.Level2, DRAVOLIOGroupBoxBorderStrength.Level3, DRAVOLIOGroupBoxBorderStrength.Level4, DRAVOLIOGroupBoxBorderStrength.Level5, DRAVOLIOGroupBoxBorderStrength.Level6
                Return value
            Case Else
                Return DRAVOLIOGroupBoxBorderStrength.Level5
        End Select
    End Function

    Friend Shared Function NormalizePadding(ByVal value As Single) As Single
        ' NaN, infinity and negative values all become 0, and large values are capped at 96; for
        ' example -3 gives 0 and 120 gives 96.
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then Return 0.0F
        Return Math.Min(96.0F, value)
    End Function

    Friend Shared Function NormalizeTitleLift(ByVal value As Single) As Single
        ' Non-finite input takes the token default rather than a clamp, while finite input is
        ' clamped into 0..1, so 1.5 gives 1 and -0.2 gives 0.
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return Values.GroupBoxTokens.FloatingTitleDefaultLift
        Return Math.Max(0.0F, Math.Min(1.0F, value))
    End Function

    Friend Shared Function NormalizeRelativeBounds(ByVal value As SKRect) As SKRect
        If Single.IsNaN(value.Left) OrElse Single.IsNaN(value.Top) OrElse
           Single.IsNaN(value.Right) OrElse Single.IsNaN(value.Bottom) OrElse
           Single.IsInfinity(value.Left) OrElse Single.IsInfinity(value.Top) OrElse
           Single.IsInfinity(value.Right) OrElse Single.IsInfinity(value.Bottom) Then
            Return SKRect.Empty
        End If

        ' Using min and max turns a flipped rectangle such as (10,20,0,5) into (0,5,10,20) instead
        ' of rejecting it; only a result with zero width or zero height becomes Empty.
        Dim left As Single = Math.Min(value.Left, value.Right)
        Dim top As Single = Math.Min(value.Top, value.Bottom)
        Dim right As Single = Math.Max(value.Left, value.Right)
        Dim bottom As Single = Math.Max(value.Top, value.Bottom)
        If right <= left OrElse bottom <= top Then Return SKRect.Empty
        Return New SKRect(left, top, right, bottom)
    End Function

    Friend Shared Function ResolveHeaderHeight(ByVal title As String, ByVal reserveHeaderWhenEmpty As Boolean) As Single
        ' When the caller reserves the header, the height is the token value even for a blank
        ' title; otherwise a title that trims to nothing collapses the header to 0.
        If reserveHeaderWhenEmpty Then Return Values.GroupBoxTokens.HeaderHeight
        If NormalizeTitle(title).Length = 0 Then Return 0.0F
        Return Values.GroupBoxTokens.HeaderHeight
    End Function

    Friend Shared Function ResolveContentBounds(
        ByVal bounds As SKRect,
        ByVal headerHeight As Single,
        ByVal paddingLeft As Single,
        ByVal paddingTop As Single,
        ByVal paddingRight As Single,
        ByVal paddingBottom As Single) As SKRect
        ' Bounds of one pixel or less in either direction give Empty before any padding is
        ' applied.
        If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Return SKRect.Empty

        Dim left As Single = bounds.Left + NormalizePadding(paddingLeft)
        ' A negative header height counts as 0, so it cannot pull content above the bounds.
        ' Example: bounds (0,0,200,100), header 24 and padding 8 on every side give (8,32,192,92).
        Dim top As Single = bounds.Top + Math.Max(0.0F, headerHeight) + NormalizePadding(paddingTop)
        Dim right As Single = bounds.Right - NormalizePadding(paddingRight)
        Dim bottom As Single = bounds.Bottom - NormalizePadding(paddingBottom)
        Dim contentBounds As New SKRect(left, top, right, bottom)
        ' Padding that pushes an edge past the opposite edge makes the width or height negative,
        ' and this check turns that into Empty as well.
        If contentBounds.Width <= 1.0F OrElse contentBounds.Height <= 1.0F Then Return SKRect.Empty
        Return contentBounds
    End Function

    ''' <summary>
    ''' This property and the four below always return True, and CreateCurrent passes their values
    ''' into the readiness manifest.
    ''' </summary>
    Friend Shared ReadOnly Property HasSurfaceMaterialRoute As Boolean
        Get
            Return True
        End Get
    End Property

    Friend Shared ReadOnly Property HasChildSlotPolicy As Boolean
        Get
            Return True
        End Get
    End Property

    Friend Shared ReadOnly Property HasTitlePlatePolicy As Boolean
        Get
            Return True
        End Get
    End Property

    Friend Shared ReadOnly Property HasNoNativeGroupBoxWrapper As Boolean
        Get
            Return True
        End Get
    End Property

    Friend Shared ReadOnly Property HasNoParallelSurfaceRoute As Boolean
        Get
            Return True
        End Get
    End Property

End Class

End Namespace
