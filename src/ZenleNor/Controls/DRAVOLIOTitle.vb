' Provides a title control that cannot be clicked and draws normalized text, with an optional
' divider, through a TitleSeparator instance that it owns. The Text and DrawDivider setters
' compare the new value first and call InvalidateVisual only when it changes, and the With and
' SetBounds helpers return the same instance so calls can be chained. Both IMASLayoutParticipant
' methods route into MeasureIntrinsicSize, which measures the text in the Title style without a
' width limit and lets the divider flag shape the desired size, minimum size and content inset.
' Render and Dispose share the _disposed flag, so a disposed title draws nothing.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Drawing
Imports ZenleNor.Composition
Imports SkiaSharp
Imports ZenleNor.Rendering
Imports ZenleNor.Theming
Imports ZenleNor.Theming.Compositing
Imports ZenleNor.Layout
Imports ZenleNor.Values.DRAVOLIOTypography
Imports ZenleNor.Diagnostics

Namespace ZenleNor.Controls

Public NotInheritable Class DRAVOLIOTitle
    Inherits DRAVOLIOControlBase
    Implements IMASLayoutParticipant, IMASIntrinsicSizeContract

    Public Shared Function Create(ByVal text As String) As DRAVOLIOTitle
        Return New DRAVOLIOTitle(text)
    End Function

    ''' <summary>
    ''' Created in the parameterless constructor and disposed in Dispose; all drawing goes through
    ''' it.
    ''' </summary>
    Private ReadOnly _renderer As TitleSeparator
    Private _text As String = String.Empty
    Private _drawDivider As Boolean = True
    Private _disposed As Boolean

    Public Sub New()
        _renderer = New TitleSeparator()
        Name = "DRAVOLIOTitle"
    End Sub

    ''' <summary>
    ''' Chains to the parameterless constructor first so the renderer and Name exist, then stores
    ''' the normalized text directly without calling InvalidateVisual.
    ''' </summary>
    Public Sub New(ByVal text As String)
        Me.New()
        _text = DRAVOLIOTitleTypographyPolicy.NormalizeTitleText(text)
    End Sub

    Public Property Text As String
        Get
            Return _text
        End Get
        Set(ByVal value As String)
            Dim nextText As String = DRAVOLIOTitleTypographyPolicy.NormalizeTitleText(value)
            ' The comparison happens after normalization and is ordinal, so a value that
            ' normalizes to the current text causes no redraw, while a change in case alone does
            ' cause one.
            If String.Equals(_text, nextText, StringComparison.Ordinal) Then Return
            _text = nextText
            InvalidateVisual()
        End Set
    End Property

    Public Property DrawDivider As Boolean
        Get
            Return _drawDivider
        End Get
        Set(ByVal value As Boolean)
            If _drawDivider = value Then Return
            _drawDivider = value
            InvalidateVisual()
        End Set
    End Property

    Friend Function SetBounds(ByVal bounds As SKRect) As DRAVOLIOTitle
        SetLocalLayoutBoundsInternal(bounds)
        Return Me
    End Function

    ''' <summary>
    ''' Width and height become the right and bottom edges, so (10, 5, 100, 20) gives the rectangle
    ''' (10, 5, 110, 25).
    ''' </summary>
    Friend Function SetBounds(ByVal x As Single, ByVal y As Single, ByVal width As Single, ByVal height As Single) As DRAVOLIOTitle
        SetLocalLayoutBoundsInternal(New SKRect(x, y, x + width, y + height))
        Return Me
    End Function

    ''' <summary>
    ''' Both WithBounds overloads forward to the matching SetBounds and behave the same way.
    ''' </summary>
    Friend Function WithBounds(ByVal bounds As SKRect) As DRAVOLIOTitle
        Return SetBounds(bounds)
    End Function

    Friend Function WithBounds(ByVal x As Single, ByVal y As Single, ByVal width As Single, ByVal height As Single) As DRAVOLIOTitle
        Return SetBounds(x, y, width, height)
    End Function

    Public Function WithText(ByVal text As String) As DRAVOLIOTitle
        Me.Text = text
        Return Me
    End Function

    Public Function WithDivider(ByVal value As Boolean) As DRAVOLIOTitle
        DrawDivider = value
        Return Me
    End Function

    ''' <summary>
    ''' Each layout query builds a size context and runs a full intrinsic measure before keeping one
    ''' field, so every call measures the text again.
    ''' </summary>
    Friend Function GetPreferredLayoutSize(ByVal context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
    End Function

    Friend Function GetMinLayoutSize(ByVal context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
    End Function

    Friend Function MeasureIntrinsicSize(ByVal context As DRAVOLIOSizeContext, ByVal intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
        Dim sizeContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
        ' Positive infinity as the width limit measures the text without any width constraint.
        Dim textMeasure As DRAVOLIOTextMeasureResult = DRAVOLIOLayoutTextMeasureGateway.Measure(
            sizeContext.IntegrationContext,
            _text,
            DRAVOLIOTextStyle.Title,
            Single.PositiveInfinity,
            False)
        Dim desired As SKSize = DRAVOLIOIntrinsicControlSizeMetrics.ResolveTitleDesiredSize(textMeasure.Size, _drawDivider)
        Dim min As SKSize = DRAVOLIOIntrinsicControlSizeMetrics.ResolveTitleMinimumSize(textMeasure.Size, _drawDivider)
        ' The maximum size is unbounded in both directions, and only the content inset depends on
        ' the divider; the other two insets are empty.
        Return DRAVOLIOSizeResolver.FromMeasured(
            desired,
            min,
            New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
            intent,
            sizeContext,
            True,
            False,
            DRAVOLIOIntrinsicControlSizeMetrics.CreateTitleContentInset(_drawDivider),
            DRAVOLIOLayoutInset.Empty,
            DRAVOLIOLayoutInset.Empty,
            False)
    End Function

    Private Shared Function CreateSizeContext(ByVal context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
        ' A missing layout context still gives a usable size context through
        ' EnsureContext(Nothing).
        If context Is Nothing Then Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
        Return context.ToSizeContext()
    End Function

    Protected Overrides Sub Render(ByVal canvas As SKCanvas, ByVal ctx As JalriRexContext, ByVal pixelBounds As SKRect)
        ' Drawing is skipped after disposal, when there is no canvas or context, or when the pixel
        ' area is one pixel or less in either direction, so the renderer never gets a degenerate
        ' rectangle.
        If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing OrElse
           pixelBounds.IsEmpty OrElse pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

        ' Both colors start transparent and are handed to ResolveTitleColors before drawing;
        ' transparent is what remains if it leaves them unchanged.
        Dim primaryColor As SKColor = SKColors.Transparent
        Dim secondaryColor As SKColor = SKColors.Transparent
        DRAVOLIOTitleTypographyPolicy.ResolveTitleColors(ctx, primaryColor, secondaryColor)
        _renderer.DrawTitleWithSeparator(canvas, ctx, pixelBounds, ctx.Dpi, _text, primaryColor, secondaryColor, _drawDivider)
    End Sub

    Protected Overrides Function HitTest(ByVal ctx As JalriRexContext, ByVal ptPx As SKPoint) As Boolean
        ' Always False, so the title never reports a hit at any point.
        Return False
    End Function

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The flag is set before cleanup, so a repeated Dispose skips the renderer and Render
        ' stops drawing. An exception while disposing the renderer goes to the silencer instead of
        ' escaping, and the base Dispose still runs on every call.
        If Not _disposed Then
            _disposed = True
            If disposing Then
                Try
                    _renderer.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Reusable\TitleSeparator\DRAVOLIOTitle.vb", 174)
                End Try
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' Passes the intent to SetSize, then returns the same instance so calls can be chained.
    ''' </summary>
    Public Function WithSize(ByVal sizeIntent As DRAVOLIOSize) As DRAVOLIOTitle
        SetSize(sizeIntent)
        Return Me
    End Function

End Class

End Namespace
