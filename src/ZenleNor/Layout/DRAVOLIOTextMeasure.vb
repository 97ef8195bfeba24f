' Measures text for layout in logical units. The gateway builds a request from a context and text
' arguments and passes it to the context's measurer. The default measurer creates a typography
' paint from the theme, measures a single line in physical units and divides by the theme Dpi.
' With no theme or paint it uses a fixed per-character estimate instead. Wrapping is approximated
' by dividing line width by available width, not by breaking at words. Requests and results clamp
' bad numbers in their constructors and set fields nowhere else.
Imports ZenleNor.Theming
Imports ZenleNor.Values.DRAVOLIOTypography
Imports ZenleNor.TextRendering
Imports SkiaSharp

Namespace ZenleNor.Layout
    Friend NotInheritable Class DRAVOLIOTextMeasureRequest
        Private _Text As String
        Private _Style As DRAVOLIOTextStyle
        Private _MaxWidth As Single
        Private _AllowWrap As Boolean
        Private _ThemeContext As JalriRexContext

        Friend ReadOnly Property Text As String
            Get
                Return _Text
            End Get
        End Property

        Friend ReadOnly Property Style As DRAVOLIOTextStyle
            Get
                Return _Style
            End Get
        End Property

        Friend ReadOnly Property MaxWidth As Single
            Get
                Return _MaxWidth
            End Get
        End Property

        Friend ReadOnly Property AllowWrap As Boolean
            Get
                Return _AllowWrap
            End Get
        End Property

        Friend ReadOnly Property ThemeContext As JalriRexContext
            Get
                Return _ThemeContext
            End Get
        End Property

        Friend Sub New(text As String, style As DRAVOLIOTextStyle, maxWidth As Single, allowWrap As Boolean, themeContext As JalriRexContext)
            ' Nothing becomes an empty string, so measurers can read Text without a null check.
            _Text = If(text, String.Empty)
            _Style = style
            _MaxWidth = SanitizeMaxWidth(maxWidth)
            _AllowWrap = allowWrap
            _ThemeContext = themeContext
        End Sub

        ''' <summary>
        ''' Zero, negative, NaN and negative infinity all mean unconstrained and become positive
        ''' infinity; -5 becomes infinity, while 200 stays 200.
        ''' </summary>
        Private Shared Function SanitizeMaxWidth(value As Single) As Single
            If Single.IsNaN(value) OrElse value <= 0 OrElse Single.IsNegativeInfinity(value) Then
                Return Single.PositiveInfinity
            End If
            Return value
        End Function
    End Class

    Friend NotInheritable Class DRAVOLIOTextMeasureResult
        Private _Size As SKSize
        Private _Baseline As Single
        Private _LineCount As Integer

        Friend Shared ReadOnly Property Empty As DRAVOLIOTextMeasureResult
            Get
                ' A new empty result is built on each access.
                Return New DRAVOLIOTextMeasureResult(SKSize.Empty, 0.0F, 0)
            End Get
        End Property

        Friend ReadOnly Property Size As SKSize
            Get
                Return _Size
            End Get
        End Property

        Friend ReadOnly Property Baseline As Single
            Get
                Return _Baseline
            End Get
        End Property

        Friend ReadOnly Property LineCount As Integer
            Get
                Return _LineCount
            End Get
        End Property

        Friend Sub New(size As SKSize, baseline As Single, lineCount As Integer)
            _Size = DRAVOLIOSizeResult.SanitizeSize(size, False)
            ' A baseline that is NaN or infinite becomes 0, and a negative line count becomes 0.
            _Baseline = If(Single.IsNaN(baseline) OrElse Single.IsInfinity(baseline), 0.0F, baseline)
            _LineCount = Math.Max(0, lineCount)
        End Sub
    End Class

    Friend NotInheritable Class DRAVOLIOTypographyTextMeasureContract
        Implements IMASTextMeasureContract

        Public Function MeasureText(request As DRAVOLIOTextMeasureRequest) As DRAVOLIOTextMeasureResult Implements IMASTextMeasureContract.MeasureText
            ' Empty or missing text returns a zero size with zero lines before any theme or paint
            ' work.
            If request Is Nothing OrElse String.IsNullOrEmpty(request.Text) Then Return DRAVOLIOTextMeasureResult.Empty
            If request.ThemeContext Is Nothing OrElse request.ThemeContext.Typography Is Nothing Then
                Return EstimateWithoutTheme(request)
            End If

            ' The paint is disposed at End Using on every return path; only its text metrics are
            ' used, not its colour.
            Using paint = request.ThemeContext.Typography.CreatePaint(request.Style, SKColors.Black)
                If paint Is Nothing Then Return EstimateWithoutTheme(request)

                ' Paint metrics are treated as physical units, so the max width is scaled up by
                ' Dpi and every result is divided back down.
                Dim dpi = NormalizeDpi(request.ThemeContext.Dpi)
                Dim maxPhysicalWidth = If(Single.IsInfinity(request.MaxWidth), Single.PositiveInfinity, request.MaxWidth * dpi)
                Dim facts = DRAVOLIOTextMetrics.Measure(request.Text, paint)
                ' Height has a floor of 1, so wrapped heights and single-line results never report
                ' a zero-height line.
                Dim singleLineHeight = Math.Max(1.0F, facts.Height)
                Dim singleLineWidth = Math.Max(0.0F, facts.Width)

                ' A single line is returned when wrapping is off, the width is unconstrained, or
                ' the text already fits. With wrapping off, an over-long line is clipped to the
                ' max width.
                If Not request.AllowWrap OrElse Single.IsInfinity(maxPhysicalWidth) OrElse maxPhysicalWidth <= 0.0F OrElse singleLineWidth <= maxPhysicalWidth Then
                    Dim visualWidth = If(Single.IsInfinity(maxPhysicalWidth), singleLineWidth, Math.Min(singleLineWidth, maxPhysicalWidth))
                    Return New DRAVOLIOTextMeasureResult(New SKSize(visualWidth / dpi, singleLineHeight / dpi), facts.Baseline / dpi, 1)
                End If

                ' A 250 width against a 100 max gives Ceiling(2.5) = 3 lines.
                Dim lineCount = Math.Max(1, CInt(Math.Ceiling(CDbl(singleLineWidth) / CDbl(Math.Max(1.0F, maxPhysicalWidth)))))
                ' Wrapped lines use 1.25 times the single-line height, so 16 becomes 20 and three
                ' lines total 60 before division by Dpi.
                Dim wrappedHeight = Math.Max(1.0F, singleLineHeight * 1.25F)
                ' The reported width is the full max width, not the widest line, and the baseline
                ' is the single-line value.
                Return New DRAVOLIOTextMeasureResult(New SKSize(maxPhysicalWidth / dpi, (wrappedHeight * lineCount) / dpi), facts.Baseline / dpi, lineCount)
            End Using
        End Function

        Private Shared Function NormalizeDpi(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return 1.0F
            Return value
        End Function

        ''' <summary>
        ''' Assumes 7 units per character, a 16-unit line and a baseline of 12, with no Dpi scaling.
        ''' 30 characters at max width 100 are 210 wide, which gives 3 lines, width 100 and height
        ''' 48.
        ''' </summary>
        Private Shared Function EstimateWithoutTheme(request As DRAVOLIOTextMeasureRequest) As DRAVOLIOTextMeasureResult
            Dim textLength = If(request Is Nothing OrElse request.Text Is Nothing, 0, request.Text.Length)
            If textLength <= 0 Then Return DRAVOLIOTextMeasureResult.Empty

            Dim width = textLength * 7.0F
            Dim height = 16.0F
            Dim maxWidth = If(request Is Nothing, Single.PositiveInfinity, request.MaxWidth)
            Dim lineCount = 1

            If request IsNot Nothing AndAlso request.AllowWrap AndAlso Not Single.IsInfinity(maxWidth) AndAlso maxWidth > 0.0F AndAlso width > maxWidth Then
                lineCount = Math.Max(1, CInt(Math.Ceiling(CDbl(width) / CDbl(maxWidth))))
                width = maxWidth
            End If

            Return New DRAVOLIOTextMeasureResult(New SKSize(width, height * lineCount), 12.0F, lineCount)
        End Function
    End Class

    ''' <summary>
    ''' SizeLayout text measurement gateway.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOLayoutTextMeasureGateway
        ''' <summary>
        ''' One shared instance serves every context that was given no measurer.
        ''' </summary>
        Private Shared ReadOnly _defaultTextMeasurer As New DRAVOLIOTypographyTextMeasureContract()

        Private Sub New()
        End Sub

        Friend Shared ReadOnly Property DefaultTextMeasurer As IMASTextMeasureContract
            Get
                Return _defaultTextMeasurer
            End Get
        End Property

        ''' <summary>
        ''' A Nothing context falls back to Empty, whose theme is Nothing, so the default measurer
        ''' returns the fixed estimate.
        ''' </summary>
        Friend Shared Function Measure(context As DRAVOLIOSizeLayoutIntegrationContext, text As String, style As DRAVOLIOTextStyle, maxWidth As Single, allowWrap As Boolean) As DRAVOLIOTextMeasureResult
            Dim resolvedContext = If(context, DRAVOLIOSizeLayoutIntegrationContext.Empty)
            Dim request As New DRAVOLIOTextMeasureRequest(text, style, maxWidth, allowWrap, resolvedContext.ThemeContext)
            Return resolvedContext.TextMeasurer.MeasureText(request)
        End Function
    End Class
End Namespace
