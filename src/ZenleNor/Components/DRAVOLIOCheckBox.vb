' A checkbox control that holds a label and a checked flag, tracks hover, press and focus-visual
' flags from input callbacks, and passes them all to a CheckBoxPainter on each Render. A left
' press inside the hit area marks the box pressed and requests focus; a release inside the same
' area toggles it, and Space or Enter toggle it directly. Each visible state change calls
' InvalidateVisual, and changes to Checked raise CheckedChanged. Hit testing reuses the pixel
' bounds from the last Render and the layout helper the painter uses, so the clickable area
' matches what was drawn. DRAVOLIOCheckBoxInteractionPolicy holds the enable, key and toggle rules
' as shared functions.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Windows.Forms
Imports SkiaSharp

Imports ZenleNor.Architecture
Imports ZenleNor.Composition
Imports ZenleNor.Controls
Imports ZenleNor.Diagnostics
Imports ZenleNor.General
Imports ZenleNor.Layout
Imports ZenleNor.Theming
Imports ZenleNor.Values

Namespace ZenleNor.Components

    ''' <summary>
    ''' CheckBox kontrolü seçili durumdayken bir x veya check gibi bir işaret belirir bu işaret çizilir bir toggle gibi davranır bir checkbox diğerinden bağımsız çalışır bir radiobutton grup olarak davranır yoksa seçili olanı kapatıp yeniysini açma işlevi yapmaz . Yanına bir label yerleştirilmez ayrı bir componenttir label ayrı property ve metodlar üzerinden kontrolü halledilir. Outlined, Filled, Premium, Flat gibi stil yada tür bir değişken yoktur sabit ve kontratlardan gelen renkleri kullanır kendinden renk veya stil yoktur.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOCheckBox

        Inherits DRAVOLIOControlBase

        Implements IMASLayoutParticipant
        Implements IMASIntrinsicSizeContract

        ''' <summary>
        ''' Resolved once for the type and shared by every instance. It is passed to the painter on
        ''' every Render.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOCheckBox))
        ''' <summary>
        ''' Created in the constructor and owned by this control; released in Dispose(disposing).
        ''' </summary>
        Private ReadOnly _painter As CheckBoxPainter
        Private _text As String
        Private _checked As Boolean
        Private _isHover As Boolean
        Private _isPressed As Boolean
        ''' <summary>
        ''' Focus-ring flag. OnGotKeyboardFocus sets it, and it is cleared on keyboard focus loss,
        ''' on disable and on detach.
        ''' </summary>
        Private _hasFocusVisual As Boolean
        ''' <summary>
        ''' Pixel bounds from the most recent Render. PreciseHitTest prefers them and falls back to
        ''' GetPixelBounds while they are empty.
        ''' </summary>
        Private _lastRenderBoundsPx As SKRect

#Region "Ctor"
        Public Sub New()
            MyBase.New()
            _painter = New CheckBoxPainter()
            _text = String.Empty
            ' An empty rect means "not rendered yet", which sends hit tests to GetPixelBounds.
            _lastRenderBoundsPx = SKRect.Empty
        End Sub


        Public Sub New(text As String)
            Me.New()
            ' Goes through the Text setter, so a null argument becomes String.Empty and
            ' TextChanged fires.
            Me.Text = text
        End Sub
#End Region

#Region "Events"
        ''' <summary>
        ''' Raised only when the stored value actually changes, whether through the property,
        ''' Toggle, SetChecked, WithChecked or Create.
        ''' </summary>
        Public Event CheckedChanged As EventHandler
#End Region
        ''' <summary>
        ''' A null text leaves the label empty. Passing isChecked False to a new instance raises no
        ''' CheckedChanged because the value does not change.
        ''' </summary>
        Public Shared Function Create(Optional ByVal text As String = Nothing, Optional ByVal isChecked As Boolean = False) As DRAVOLIOCheckBox
            Dim cb As New DRAVOLIOCheckBox()
            If text IsNot Nothing Then cb.Text = text
            cb.Checked = isChecked
            Return cb
        End Function
#Region "Properties"
        Public Property Text As String
            Get
                Return _text
            End Get
            Set(value As String)
                ' Null is stored as String.Empty, so the getter never returns Nothing. Assigning
                ' the current text raises nothing and skips the repaint.
                Dim normalized As String = DRAVOLIOCheckBoxInteractionPolicy.NormalizeText(value)
                If _text = normalized Then
                    Return
                End If
                _text = normalized
                RaiseTextChanged()
                InvalidateVisual()
            End Set
        End Property


        Public Property [Checked] As Boolean
            Get
                Return _checked
            End Get
            Set(value As Boolean)
                ' Setting the same value returns early, so the event fires only on a real flip.
                Dim normalized As Boolean = DRAVOLIOCheckBoxInteractionPolicy.NormalizeChecked(value)
                If _checked = normalized Then
                    Return
                End If
                _checked = normalized
                RaiseEvent CheckedChanged(Me, EventArgs.Empty)
                InvalidateVisual()
            End Set
        End Property
#End Region

#Region "Fluent"
        Friend Overloads Sub SetBounds(bounds As SKRect)
            SetBounds(bounds.Left, bounds.Top, bounds.Width, bounds.Height)
        End Sub

        ''' <summary>
        ''' NaN or infinite coordinates become 0, and NaN, infinite or negative extents become 0.
        ''' For example, (5, NaN, -10, 20) yields a rect from (5, 0) to (5, 20).
        ''' </summary>
        Friend Overloads Sub SetBounds(x As Single, y As Single, width As Single, height As Single)
            Dim safeX As Single = NormalizeCoordinate(x)
            Dim safeY As Single = NormalizeCoordinate(y)
            SetLocalLayoutBoundsInternal(New SKRect(safeX, safeY, safeX + NormalizeExtent(width), safeY + NormalizeExtent(height)))
        End Sub

        Friend Function WithBounds(bounds As SKRect) As DRAVOLIOCheckBox
            SetBounds(bounds)
            Return Me
        End Function

        Friend Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOCheckBox
            SetBounds(x, y, width, height)
            Return Me
        End Function

        Public Function WithText(value As String) As DRAVOLIOCheckBox
            Text = value
            Return Me
        End Function


        Public Function WithChecked(Optional value As Boolean = True) As DRAVOLIOCheckBox
            [Checked] = value
            Return Me
        End Function
#End Region

#Region "State"
        ''' <summary>
        ''' Disabled or hidden controls ignore Toggle. Otherwise the flip goes through the Checked
        ''' setter, which raises the event and repaints.
        ''' </summary>
        Public Sub Toggle()
            If Not DRAVOLIOCheckBoxInteractionPolicy.CanInteract(Enabled, Visible) Then Return
            [Checked] = DRAVOLIOCheckBoxInteractionPolicy.ResolveNextChecked(_checked)
        End Sub

        Public Sub SetChecked(value As Boolean)
            [Checked] = value
        End Sub

        Public Sub SetFocusVisual(value As Boolean)
            ' Works through the base keyboard-focus mechanism instead of writing _hasFocusVisual
            ' directly.
            SetKeyboardFocusInternal(value)
        End Sub
#End Region

#Region "Layout"
        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            ' The preferred and minimum sizes come from the same measurement. A null measure
            ' context gets the defaults from CreateSizeContext.
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function


        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function
#End Region

#Region "Layout"
        ''' <summary>
        ''' The label is measured against a width budget computed from the available width and the
        ''' box, gap and right-pad tokens. Desired and minimum sizes are then assembled from the
        ''' same tokens plus the measured label. Null or whitespace text counts as having no label.
        ''' The maximum size is unbounded in both directions.
        ''' </summary>
        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim resolvedContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Dim hasLabel As Boolean = Not String.IsNullOrWhiteSpace(_text)
            Dim labelWidthBudget As Single = DRAVOLIOIntrinsicControlSizeMetrics.ResolveSelectionLabelAvailableWidth(resolvedContext.AvailableSize.Width, CheckBoxTokens.BoxSize, CheckBoxTokens.LabelGap, CheckBoxTokens.TextPadRight)
            Dim labelSize As SKSize = DRAVOLIOLayoutTextMeasureGateway.Measure(resolvedContext.IntegrationContext, _text, DRAVOLIOTypography.DRAVOLIOTextStyle.Body, labelWidthBudget, False).Size
            Dim desired As SKSize = DRAVOLIOIntrinsicControlSizeMetrics.ResolveChoiceControlDesiredSize(CheckBoxTokens.BoxSize, CheckBoxTokens.BoxSize, CheckBoxTokens.MinHeight, CheckBoxTokens.LabelGap, CheckBoxTokens.TextPadRight, CheckBoxTokens.VerticalTextSafetyPad, labelSize, hasLabel, resolvedContext.AvailableSize.Width)
            Dim minSize As SKSize = DRAVOLIOIntrinsicControlSizeMetrics.ResolveChoiceControlMinimumSize(CheckBoxTokens.BoxSize, CheckBoxTokens.BoxSize, CheckBoxTokens.MinHeight, CheckBoxTokens.LabelGap, CheckBoxTokens.TextPadRight, CheckBoxTokens.MinLabelWidth, CheckBoxTokens.VerticalTextSafetyPad, labelSize, hasLabel)
            Return DRAVOLIOSizeResolver.FromMeasured(desired, minSize, New SKSize(Single.PositiveInfinity, Single.PositiveInfinity), intent, resolvedContext, True, False, DRAVOLIOLayoutInset.Empty, DRAVOLIOIntrinsicControlSizeMetrics.DefaultVisualOverflowInset, DRAVOLIOIntrinsicControlSizeMetrics.CreateTouchHitOverflowInset(desired, resolvedContext.Density), False)
        End Function
#End Region

#Region "Focus / Rendering"
        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return DRAVOLIOCheckBoxInteractionPolicy.WantsKeyboardFocus(Enabled, Visible)
        End Function


        Protected Overrides Sub OnGotKeyboardFocus()
            If _hasFocusVisual Then
                Return
            End If
            _hasFocusVisual = True
            InvalidateVisual()
        End Sub


        Protected Overrides Sub OnLostKeyboardFocus()
            ' Losing focus also cancels a press in progress, so a later mouse up finds no press
            ' and does not toggle.
            Dim mustInvalidate As Boolean = _hasFocusVisual OrElse _isPressed
            _hasFocusVisual = False
            _isPressed = False
            If mustInvalidate Then
                InvalidateVisual()
            End If
        End Sub


        Protected Overrides Sub OnHostLostFocus(ctx As JalriRexContext)
            ' Losing host focus clears hover and press but keeps the focus-visual flag.
            ResetTransientState(clearFocus:=False)
        End Sub

        ''' <summary>
        ''' Space and Enter toggle immediately, even without a prior press, and consume the key.
        ''' Escape is consumed only while a press is active, and clearing the press means the next
        ''' mouse up will not toggle. All other keys pass through unhandled.
        ''' </summary>
        Protected Overrides Function OnKeyDown(ctx As JalriRexContext, keyCode As Keys) As Boolean
            If Not DRAVOLIOCheckBoxInteractionPolicy.CanInteract(Enabled, Visible) Then
                Return False
            End If

            If DRAVOLIOCheckBoxInteractionPolicy.ShouldToggleFromKey(keyCode) Then
                Toggle()
                Return True
            End If

            If DRAVOLIOCheckBoxInteractionPolicy.ShouldCancelFromKey(keyCode) AndAlso _isPressed Then
                _isPressed = False
                InvalidateVisual()
                Return True
            End If

            Return False
        End Function


        Protected Overrides Sub Render(canvas As SKCanvas, ctx As JalriRexContext, pixelBounds As SKRect)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then
                Return
            End If

            ' Stored before painting so that hit tests between frames use exactly the rectangle
            ' just drawn.
            _lastRenderBoundsPx = pixelBounds
            _painter.Draw(canvas, ctx, pixelBounds, _text, If(ctx IsNot Nothing, ctx.Dpi, 1.0F), _isHover, _isPressed, _hasFocusVisual, Enabled, _checked, _contract)
        End Sub
#End Region

#Region "Input"
        ''' <summary>
        ''' Only the left button counts, and only inside the interactive rect. Focus is requested
        ''' before the press flag is set, so the repaint can show both.
        ''' </summary>
        Protected Overrides Function OnMouseDown(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            If button <> CInt(MouseButtons.Left) Then Return False
            If Not DRAVOLIOCheckBoxInteractionPolicy.CanInteract(Enabled, Visible) Then Return False
            If Not PreciseHitTest(ctx, ptPx) Then Return False
            RequestFocus()
            _isPressed = True
            InvalidateVisual()
            Return True
        End Function

        ''' <summary>
        ''' Toggling needs a press that started on this control and a release inside the interactive
        ''' rect; a release outside only cancels the press. The result is True whenever a press was
        ''' in progress, so a cancelled click is still consumed.
        ''' </summary>
        Protected Overrides Function OnMouseUp(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            If button <> CInt(MouseButtons.Left) Then Return False
            Dim wasPressed As Boolean = _isPressed
            _isPressed = False
            If wasPressed AndAlso PreciseHitTest(ctx, ptPx) Then
                Toggle()
                Return True
            End If

            If wasPressed Then
                InvalidateVisual()
            End If
            Return wasPressed
        End Function

        Protected Overrides Sub OnMouseMove(ctx As JalriRexContext, ptPx As SKPoint)
            Dim hit As Boolean = PreciseHitTest(ctx, ptPx)
            ' Repaints only when the hover result flips, not on every move.
            If _isHover = hit Then
                Return
            End If
            _isHover = hit
            InvalidateVisual()
        End Sub


        ''' <summary>
        ''' Leaving the control also cancels a press, so re-entering and releasing will not toggle.
        ''' </summary>
        Protected Overrides Sub OnMouseLeave(ctx As JalriRexContext)
            If _isHover OrElse _isPressed Then
                _isHover = False
                _isPressed = False
                InvalidateVisual()
            End If
        End Sub


        Protected Overrides Sub OnMouseCancel(ctx As JalriRexContext)
            If Not _isPressed Then
                Return
            End If
            _isPressed = False
            InvalidateVisual()
        End Sub
#End Region

#Region "Lifecycle"
        ''' <summary>
        ''' Disabling clears hover, press and focus visual. The control always repaints because the
        ''' disabled colours differ.
        ''' </summary>
        Protected Overrides Sub OnEnabledChanged()
            If Not Enabled Then
                ResetTransientState(clearFocus:=True)
            End If
            InvalidateVisual()
        End Sub


        ''' <summary>
        ''' Forgets the last render bounds so that, after reattaching, hit tests use GetPixelBounds
        ''' until the next Render.
        ''' </summary>
        Protected Overrides Sub OnDetached()
            ResetTransientState(clearFocus:=True)
            _lastRenderBoundsPx = SKRect.Empty
            MyBase.OnDetached()
        End Sub


        ''' <summary>
        ''' The painter is released only when disposing managed resources. A failure there is
        ''' swallowed so that the base Dispose still runs.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then
                Try
                    _painter.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Inputs\CheckBox\DRAVOLIOCheckBox.vb", 390)
                End Try
            End If
            MyBase.Dispose(disposing)
        End Sub


        ''' <summary>
        ''' Repaints only if a flag that affects the frame actually changes. The focus visual is
        ''' cleared only when clearFocus is True.
        ''' </summary>
        Private Sub ResetTransientState(clearFocus As Boolean)
            Dim mustInvalidate As Boolean = _isHover OrElse _isPressed OrElse (clearFocus AndAlso _hasFocusVisual)
            _isHover = False
            _isPressed = False
            If clearFocus Then
                _hasFocusVisual = False
            End If
            If mustInvalidate Then InvalidateVisual()
        End Sub
#End Region

#Region "PrecisePass"
        ''' <summary>
        ''' Returns False for disabled or hidden controls and for zero-size bounds or interactive
        ''' rects. The point is tested against the same layout the painter builds.
        ''' </summary>
        Private Function PreciseHitTest(ctx As JalriRexContext, ptPx As SKPoint) As Boolean
            If Not DRAVOLIOCheckBoxInteractionPolicy.CanInteract(Enabled, Visible) Then Return False

            Dim bounds As SKRect = _lastRenderBoundsPx
            If bounds.Width <= 0.0F OrElse bounds.Height <= 0.0F Then
                bounds = GetPixelBounds(ctx)
            End If
            If bounds.Width <= 0.0F OrElse bounds.Height <= 0.0F Then Return False

            Dim layout As CheckBoxLayoutHelper.LayoutInfo = CheckBoxLayoutHelper.BuildLayout(ctx, bounds, _text)
            If layout.InteractiveRect.Width <= 0.0F OrElse layout.InteractiveRect.Height <= 0.0F Then Return False

            Return layout.InteractiveRect.Contains(ptPx)
        End Function


        ''' <summary>
        ''' With no measure context, the size context uses unbounded available space, default
        ''' density and a scale of 1.
        ''' </summary>
        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            If context Is Nothing Then
                Return New DRAVOLIOSizeContext(New SKSize(Single.PositiveInfinity, Single.PositiveInfinity), DRAVOLIOControlDensity.Default, 1.0F, Nothing)
            End If
            Return context.ToSizeContext()
        End Function


        Private Shared Function NormalizeExtent(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then Return 0.0F
            Return value
        End Function


        Private Shared Function NormalizeCoordinate(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 0.0F
            Return value
        End Function
        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOCheckBox
            SetSize(sizeIntent)
            Return Me
        End Function
#End Region

    End Class


    ''' <summary>
    ''' Holds the shared rules for text and checked normalisation, interaction and keyboard focus,
    ''' key mapping and the next checked value. It is never instantiated.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOCheckBoxInteractionPolicy
        Private Sub New()
        End Sub

        Friend Shared Function NormalizeText(value As String) As String
            Return If(value, String.Empty)
        End Function

        Friend Shared Function NormalizeChecked(value As Boolean) As Boolean
            Return value
        End Function

        Friend Shared Function CanInteract(isEnabled As Boolean, isVisible As Boolean) As Boolean
            Return isEnabled AndAlso isVisible
        End Function

        Friend Shared Function WantsKeyboardFocus(isEnabled As Boolean, isVisible As Boolean) As Boolean
            Return CanInteract(isEnabled, isVisible)
        End Function

        Friend Shared Function ShouldToggleFromKey(keyCode As Keys) As Boolean
            ' Space and Enter are the only toggle keys; Escape is handled separately as cancel.
            Return keyCode = Keys.Space OrElse keyCode = Keys.Enter
        End Function

        Friend Shared Function ShouldCancelFromKey(keyCode As Keys) As Boolean
            Return keyCode = Keys.Escape
        End Function

        Friend Shared Function ResolveNextChecked(currentValue As Boolean) As Boolean
            ' Each toggle flips the value, so there is no third, indeterminate state.
            Return Not currentValue
        End Function

        Friend Shared Function HasReadableLabel(text As String) As Boolean
            Return Not String.IsNullOrWhiteSpace(text)
        End Function
    End Class

End Namespace
