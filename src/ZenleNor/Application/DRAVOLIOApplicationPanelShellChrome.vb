' Turns a panel shell spec into pixel rectangles by calling DRAVOLIOPanelShellRenderer, either to
' measure only or to draw onto a canvas using a scene context's theme and DPI. Both entry points
' normalize the DPI first and convert the renderer's result into a
' DRAVOLIOApplicationPanelShellChromeResult. They fall back to the shared Empty result when an
' argument or the renderer's result is null. That result then answers hit tests for the header and
' the close button in the same pixel space.
#Region "Usings"
Imports System
Imports System.ComponentModel
Imports SkiaSharp
Imports ZenleNor.Rendering

#End Region

Namespace ZenleNor.Application
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOApplicationPanelShellChrome
        ''' <summary>
        ''' A private constructor, because the class holds only shared members.
        ''' </summary>
        Private Sub New()
        End Sub

#Region "API Methods"
        ''' <summary>
        ''' Needs no canvas or theme. The given DPI is normalized before it reaches the renderer, so
        ''' 0 or NaN becomes 1.
        ''' </summary>
        Friend Shared Function Measure(ByVal dpi As Single,
                                       ByVal spec As ZenleNor.Rendering.DRAVOLIOPanelShellSpec) As DRAVOLIOApplicationPanelShellChromeResult
            If spec Is Nothing Then
                Return DRAVOLIOApplicationPanelShellChromeResult.Empty
            End If

            Return FromCoreResult(
                ZenleNor.Rendering.DRAVOLIOPanelShellRenderer.Measure(
                    NormalizeDpi(dpi),
                    spec))
        End Function

        ''' <summary>
        ''' Any null argument returns Empty without drawing. The context's Dpi, already floored at
        ''' 1, is normalized again here, which also catches a NaN that Math.Max lets through the
        ''' context.
        ''' </summary>
        Friend Shared Function Draw(ByVal canvas As SKCanvas,
                                    ByVal context As DRAVOLIOApplicationLayeredSceneContext,
                                    ByVal spec As ZenleNor.Rendering.DRAVOLIOPanelShellSpec) As DRAVOLIOApplicationPanelShellChromeResult
            If canvas Is Nothing Then
                Return DRAVOLIOApplicationPanelShellChromeResult.Empty
            End If

            If context Is Nothing Then
                Return DRAVOLIOApplicationPanelShellChromeResult.Empty
            End If

            If spec Is Nothing Then
                Return DRAVOLIOApplicationPanelShellChromeResult.Empty
            End If

            Return FromCoreResult(
                ZenleNor.Rendering.DRAVOLIOPanelShellRenderer.Draw(
                    canvas,
                    context.ThemeContextCore,
                    NormalizeDpi(context.Dpi),
                    spec))
        End Function

        ''' <summary>
        ''' Copies the renderer's rectangles and maps its HeaderCloseRectPx to CloseButtonRectPx. A
        ''' null result maps to Empty.
        ''' </summary>
        Private Shared Function FromCoreResult(ByVal coreResult As ZenleNor.Rendering.DRAVOLIOPanelShellResult) As DRAVOLIOApplicationPanelShellChromeResult
            If coreResult Is Nothing Then
                Return DRAVOLIOApplicationPanelShellChromeResult.Empty
            End If

            Return New DRAVOLIOApplicationPanelShellChromeResult(
                coreResult.BaseRectPx,
                coreResult.HeaderRectPx,
                coreResult.ContentRectPx,
                coreResult.HeaderCloseRectPx,
                coreResult.RadiusPx,
                coreResult.HasHeader)
        End Function

        ''' <summary>
        ''' Zero, negative, NaN and infinite values become 1. Any other value is floored at 0.75, so
        ''' 0.5 gives 0.75 and 1.25 stays 1.25.
        ''' </summary>
        Private Shared Function NormalizeDpi(ByVal value As Single) As Single
            If value <= 0.0F OrElse Single.IsNaN(value) OrElse Single.IsInfinity(value) Then
                Return 1.0F
            End If

            Return Math.Max(0.75F, value)
        End Function
#End Region
    End Class

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOApplicationPanelShellChromeResult
        Private _BaseRectPx As SKRect
        Private _HeaderRectPx As SKRect
        Private _ContentRectPx As SKRect
        Private _CloseButtonRectPx As SKRect
        Private _RadiusPx As Single
        Private _HasHeader As Boolean

#Region "Constants"
        ''' <summary>
        ''' Shared zero result returned for null inputs. All its rectangles are empty and HasHeader
        ''' is False, so HasContent, HasCloseButton and both hit tests report False.
        ''' </summary>
        Public Shared ReadOnly Empty As New DRAVOLIOApplicationPanelShellChromeResult(SKRect.Empty,
                                                                                 SKRect.Empty,
                                                                                 SKRect.Empty,
                                                                                 SKRect.Empty,
                                                                                 0.0F,
                                                                                 False)
#End Region

#Region "Properties"
        Friend ReadOnly Property BaseRectPx As SKRect
            Get
                Return _BaseRectPx
            End Get
        End Property

        Friend ReadOnly Property HeaderRectPx As SKRect
            Get
                Return _HeaderRectPx
            End Get
        End Property

        Friend ReadOnly Property ContentRectPx As SKRect
            Get
                Return _ContentRectPx
            End Get
        End Property

        Friend ReadOnly Property CloseButtonRectPx As SKRect
            Get
                Return _CloseButtonRectPx
            End Get
        End Property

        Friend ReadOnly Property RadiusPx As Single
            Get
                Return _RadiusPx
            End Get
        End Property

        Friend ReadOnly Property HasHeader As Boolean
            Get
                Return _HasHeader
            End Get
        End Property
#End Region

#Region "Constructors"
        ''' <summary>
        ''' The radius is floored at 0, while the rectangles are stored exactly as given.
        ''' </summary>
        Friend Sub New(ByVal baseRectPx As SKRect,
                       ByVal headerRectPx As SKRect,
                       ByVal contentRectPx As SKRect,
                       ByVal closeButtonRectPx As SKRect,
                       ByVal radiusPx As Single,
                       ByVal hasHeader As Boolean)
            _BaseRectPx = baseRectPx
            _HeaderRectPx = headerRectPx
            _ContentRectPx = contentRectPx
            _CloseButtonRectPx = closeButtonRectPx
            _RadiusPx = Math.Max(0.0F, radiusPx)
            _HasHeader = hasHeader
        End Sub
#End Region

#Region " Has Methods"
        ''' <summary>
        ''' A rectangle counts only when both of its sides exceed half a pixel. A content area 0.4
        ''' px wide therefore reports no content.
        ''' </summary>
        Friend ReadOnly Property HasContent As Boolean
            Get
                Return ContentRectPx.Width > 0.5F AndAlso
                       ContentRectPx.Height > 0.5F
            End Get
        End Property

        Friend ReadOnly Property HasCloseButton As Boolean
            Get
                Return CloseButtonRectPx.Width > 0.5F AndAlso
                       CloseButtonRectPx.Height > 0.5F
            End Get
        End Property
#End Region

#Region "Is Methods"
        ''' <summary>
        ''' Returns False when the close rectangle is half a pixel or less in either dimension,
        ''' before containment is tested.
        ''' </summary>
        Friend Function IsInsideCloseButton(ByVal pointPx As SKPoint) As Boolean
            If Not HasCloseButton Then Return False

            Return CloseButtonRectPx.Contains(pointPx.X,
                                              pointPx.Y)
        End Function

        ''' <summary>
        ''' Requires HasHeader and a header larger than half a pixel in each dimension. When
        ''' includeCloseButton is False, a point inside the close button counts as outside the
        ''' header.
        ''' </summary>
        Friend Function IsInsideHeader(ByVal pointPx As SKPoint,
                                       Optional ByVal includeCloseButton As Boolean = True) As Boolean
            If Not HasHeader Then Return False
            If HeaderRectPx.Width <= 0.5F OrElse HeaderRectPx.Height <= 0.5F Then Return False
            If Not includeCloseButton AndAlso IsInsideCloseButton(pointPx) Then Return False

            Return HeaderRectPx.Contains(pointPx.X,
                                         pointPx.Y)
        End Function
#End Region

    End Class
End Namespace
