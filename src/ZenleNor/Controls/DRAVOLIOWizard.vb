' Implements a wizard control that composes a stepper with one optional content control per step
' and shows only the current step's content. Step edits and navigation go through the stepper; the
' wizard keeps a list of content controls, indexed like the stepper's steps, and reacts to the
' stepper's CurrentStepChanged event by updating visibility, re-laying out children and raising
' its own event. Layout comes from a responsive plan built from the logical bounds, which pads the
' area and places the stepper above or beside a content body. Intrinsic measurement returns fixed
' token sizes, and rendering draws only a card surface. A small readiness manifest reports fixed
' flow-policy flags.
Option Strict On
Option Explicit On

Imports SkiaSharp

Imports ZenleNor.Architecture
Imports ZenleNor.Composition
Imports ZenleNor.Diagnostics
Imports ZenleNor.General
Imports ZenleNor.Layout
Imports ZenleNor.Rendering
Imports ZenleNor.Theming

Namespace ZenleNor.Controls
    Public NotInheritable Class DRAVOLIOWizard
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant
        Implements IMASIntrinsicSizeContract

        ''' <summary>
        ''' Resolved once for the type when the class is initialised; Render asserts it is
        ''' consumable before drawing and passes it to the card painter.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOWizard))

        Private ReadOnly _primitives As New DRAVOLIOVisualPrimitivesPainter()
        Private ReadOnly _stepper As DRAVOLIOStepper
        ''' <summary>
        ''' Holds one entry per stepper step at the same index, with Nothing for steps without
        ''' content; AddStep, RemoveStep and ClearSteps change both lists together so the indices
        ''' stay aligned.
        ''' </summary>
        Private ReadOnly _contents As New List(Of DRAVOLIOControlBase)()
        Private _disposedLocal As Boolean

        Public Sub New()
            MyBase.New()
            ' The stepper is created once with a normalised orientation, subscribed to, and added
            ' as a child, so it exists before any property or step call touches it.
            _stepper = DRAVOLIOStepper.Create(DRAVOLIOWizardFlowPolicy.NormalizeOrientation(DRAVOLIOStepperOrientation.Horizontal))
            AddHandler _stepper.CurrentStepChanged, AddressOf OnStepperCurrentStepChanged
            ChildLayerInternal.Add(_stepper)
        End Sub

        Public Shared Function Create(Optional orientation As DRAVOLIOStepperOrientation = DRAVOLIOStepperOrientation.Horizontal) As DRAVOLIOWizard
            Return New DRAVOLIOWizard() With {
                .Orientation = orientation
            }
        End Function

        Friend Shared Function [Default]() As DRAVOLIOWizard
            Return Create(DRAVOLIOStepperOrientation.Horizontal)
        End Function

        Public Property Orientation As DRAVOLIOStepperOrientation
            Get
                ' The orientation lives only on the stepper, so the wizard has no separate copy
                ' that could drift out of sync.
                Return _stepper.Orientation
            End Get
            Set(value As DRAVOLIOStepperOrientation)
                ' Setting the orientation can change the split between stepper and content, so the
                ' setter requests a size refresh, re-lays out the children and repaints.
                _stepper.Orientation = DRAVOLIOWizardFlowPolicy.NormalizeOrientation(value)
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOWizard.Orientation")
                ApplyChildLayout()
                InvalidateVisual()
            End Set
        End Property

        Public ReadOnly Property CurrentIndex As Integer
            Get
                Return _stepper.CurrentIndex
            End Get
        End Property

        Public ReadOnly Property StepCount As Integer
            Get
                Return _stepper.StepCount
            End Get
        End Property

        ''' <summary>
        ''' Both navigation checks delegate to the flow policy with the stepper's current index and
        ''' step count.
        ''' </summary>
        Public ReadOnly Property CanMoveNext As Boolean
            Get
                Return DRAVOLIOWizardFlowPolicy.CanMoveNext(CurrentIndex, StepCount)
            End Get
        End Property

        Public ReadOnly Property CanMovePrevious As Boolean
            Get
                Return DRAVOLIOWizardFlowPolicy.CanMovePrevious(CurrentIndex, StepCount)
            End Get
        End Property

        Public Event CurrentStepChanged As EventHandler

        Public Function AddStep(title As String, Optional description As String = Nothing, Optional content As DRAVOLIOControlBase = Nothing) As DRAVOLIOWizard
            ' A Nothing placeholder is appended straight after the stepper adds its step, so
            ' SetStepContent's index check against _contents succeeds for the new index.
            Dim index As Integer = _stepper.AddStep(title, description)
            _contents.Add(Nothing)

            ' Content is attached only when given; either way visibility and layout are
            ' recomputed, since the new step could change the layout.
            If content IsNot Nothing Then SetStepContent(index, content)
            UpdateContentVisibilityAndLayout()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOWizard.AddStep")
            InvalidateVisual()
            Return Me
        End Function

        Public Function SetStepContent(index As Integer, content As DRAVOLIOControlBase) As DRAVOLIOWizard
            ValidateIndex(index)

            ' The replaced control is removed from the child layer before the new one is stored,
            ' so a step never leaves a stale child attached.
            Dim previous As DRAVOLIOControlBase = _contents(index)
            If previous IsNot Nothing AndAlso HasChildLayerInternal() Then
                ChildLayerInternal.Remove(previous)
            End If

            _contents(index) = content
            ' The new control joins the child layer; UpdateContentVisibilityAndLayout then shows
            ' it only if its index is the current step.
            If content IsNot Nothing Then ChildLayerInternal.Add(content)

            UpdateContentVisibilityAndLayout()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOWizard.SetStepContent")
            InvalidateVisual()
            Return Me
        End Function

        Public Function GetStepContent(index As Integer) As DRAVOLIOControlBase
            ValidateIndex(index)
            Return _contents(index)
        End Function

        Public Function RemoveStep(index As Integer) As DRAVOLIOWizard
            ValidateIndex(index)

            ' The content is detached and removed from _contents before the stepper removes the
            ' step, so later steps shift down by one in both lists together.
            Dim content As DRAVOLIOControlBase = _contents(index)
            If content IsNot Nothing AndAlso HasChildLayerInternal() Then
                ChildLayerInternal.Remove(content)
            End If

            _contents.RemoveAt(index)
            _stepper.RemoveStep(index)
            UpdateContentVisibilityAndLayout()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOWizard.RemoveStep")
            InvalidateVisual()
            Return Me
        End Function

        Public Function ClearSteps() As DRAVOLIOWizard
            ' When both lists are already empty, the call returns early and skips the layout
            ' refresh and repaint.
            If _contents.Count = 0 AndAlso _stepper.StepCount = 0 Then Return Me

            For Each content As DRAVOLIOControlBase In _contents
                If content IsNot Nothing AndAlso HasChildLayerInternal() Then ChildLayerInternal.Remove(content)
            Next

            _contents.Clear()
            _stepper.ClearSteps()
            UpdateContentVisibilityAndLayout()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOWizard.ClearSteps")
            InvalidateVisual()
            Return Me
        End Function

        ''' <summary>
        ''' Navigation goes only through the stepper; content visibility is updated in
        ''' OnStepperCurrentStepChanged when the stepper raises its event, not here.
        ''' </summary>
        Public Sub SetCurrentStep(index As Integer)
            _stepper.SetCurrentStep(index)
        End Sub

        Public Sub MoveNext()
            _stepper.MoveNext()
        End Sub

        Public Sub MovePrevious()
            _stepper.MovePrevious()
        End Sub

        Public Function WithOrientation(value As DRAVOLIOStepperOrientation) As DRAVOLIOWizard
            Orientation = value
            Return Me
        End Function

        Public Function WithCurrentStep(index As Integer) As DRAVOLIOWizard
            SetCurrentStep(index)
            Return Me
        End Function

        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOWizard
            SetSize(sizeIntent)
            Return Me
        End Function

        ''' <summary>
        ''' Both layout-participant queries run the full intrinsic measurement and differ only in
        ''' whether they take the desired or the minimum size.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim sizeContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            ' The preferred and minimum sizes are fixed tokens, independent of step count or
            ' content, and the maximum is unbounded in both directions.
            Dim preferred As New SKSize(Values.StepperTokens.WizardDefaultWidthDip, Values.StepperTokens.WizardDefaultHeightDip)
            Dim minimum As New SKSize(Values.StepperTokens.WizardMinWidthDip, Values.StepperTokens.WizardMinHeightDip)
            Dim padding As New DRAVOLIOLayoutInset(Values.StepperTokens.WizardPaddingLeftDip, Values.StepperTokens.WizardPaddingTopDip, Values.StepperTokens.WizardPaddingRightDip, Values.StepperTokens.WizardPaddingBottomDip)

            Return DRAVOLIOSizeResolver.FromMeasured(preferred, minimum, New SKSize(Single.PositiveInfinity, Single.PositiveInfinity), DRAVOLIOSize.Normalize(intent), sizeContext, True, True, padding, DRAVOLIOLayoutInset.Empty, DRAVOLIOLayoutInset.Empty, False)
        End Function

        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            ' A missing measure context is replaced by the metrics helper's default context
            ' instead of being dereferenced.
            If context Is Nothing Then Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            Return context.ToSizeContext()
        End Function

        Protected Overrides Sub OnBoundsChanged()
            MyBase.OnBoundsChanged()
            ApplyChildLayout()
        End Sub

        Private Sub ApplyChildLayout()
            Dim rect As SKRect = BoundsLogical
            ' Bounds of one DIP or less collapse the stepper and every content control to empty,
            ' so no child keeps an outdated layout.
            If rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then
                _stepper.SetLocalLayoutBoundsInternal(SKRect.Empty)
                ClearContentBounds()
                Return
            End If

            ' The plan is resolved from the current logical size, so padding, gaps and the
            ' stacking choice follow the responsive mode each time the layout is applied.
            Dim plan As DRAVOLIOWizardLayoutPlan = DRAVOLIOWizardLayoutPlan.CreateForLogical(New SKSize(rect.Width, rect.Height), SizeIntent)
            Dim contentRect As New SKRect(rect.Left + plan.PaddingLeftDip, rect.Top + plan.PaddingTopDip, rect.Right - plan.PaddingRightDip, rect.Bottom - plan.PaddingBottomDip)
            If contentRect.Width <= 1.0F OrElse contentRect.Height <= 1.0F Then
                _stepper.SetLocalLayoutBoundsInternal(SKRect.Empty)
                ClearContentBounds()
                Return
            End If

            Dim stepperRect As SKRect
            Dim contentBodyRect As SKRect
            ' Vertical orientation places the stepper to the left of the content unless the plan
            ' forces stacking, so compact modes stack even when the orientation is vertical.
            If _stepper.Orientation = DRAVOLIOStepperOrientation.Vertical AndAlso Not plan.ForceStacked Then
                ' For a 400 DIP content width: 0.42 × 400 = 168, max(96, 168) = 168, and the
                ' plan's vertical width caps it if that is smaller.
                Dim stepperWidth As Single = Math.Min(plan.VerticalStepperWidthDip, Math.Max(96.0F, contentRect.Width * 0.42F))
                stepperRect = New SKRect(contentRect.Left, contentRect.Top, contentRect.Left + stepperWidth, contentRect.Bottom)
                contentBodyRect = New SKRect(stepperRect.Right + plan.ContentGapDip, contentRect.Top, contentRect.Right, contentRect.Bottom)
            Else
                ' For a 300 DIP content height: 0.34 × 300 = 102, max(44, 102) = 102, then capped
                ' by the plan's slot height.
                Dim stepperHeight As Single = Math.Min(plan.StepperSlotHeightDip, Math.Max(44.0F, contentRect.Height * 0.34F))
                stepperRect = New SKRect(contentRect.Left, contentRect.Top, contentRect.Right, contentRect.Top + stepperHeight)
                contentBodyRect = New SKRect(contentRect.Left, stepperRect.Bottom + plan.ContentGapDip, contentRect.Right, contentRect.Bottom)
            End If

            ' In collapsed mode the stepper keeps its slot, but the content body is emptied, so
            ' the size check below clears every content bound.
            If plan.HideContent Then
                contentBodyRect = SKRect.Empty
            End If

            _stepper.SetLocalLayoutBoundsInternal(stepperRect)
            ' The gap can leave no usable body; then every content control gets empty bounds while
            ' the stepper keeps its rectangle.
            If contentBodyRect.Width <= 1.0F OrElse contentBodyRect.Height <= 1.0F Then
                ClearContentBounds()
                Return
            End If

            For index As Integer = 0 To _contents.Count - 1
                Dim content As DRAVOLIOControlBase = _contents(index)
                If content Is Nothing Then Continue For
                ' Only the current step's content gets the body rectangle; every other content
                ' control is given empty bounds.
                If index = _stepper.CurrentIndex Then
                    content.SetLocalLayoutBoundsInternal(contentBodyRect)
                Else
                    content.SetLocalLayoutBoundsInternal(SKRect.Empty)
                End If
            Next
        End Sub

        Private Sub ClearContentBounds()
            For Each content As DRAVOLIOControlBase In _contents
                If content IsNot Nothing Then content.SetLocalLayoutBoundsInternal(SKRect.Empty)
            Next
        End Sub

        Protected Overrides Sub Render(canvas As SKCanvas, ctx As JalriRexContext, pixelBounds As SKRect)
            ' Nothing is drawn without a canvas, a context or bounds larger than one pixel.
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

            _contract.AssertConsumable()

            ' The bounds are snapped to device pixels for the current DPI and checked again,
            ' because snapping can shrink them to one pixel or less.
            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            Dim bounds As SKRect = PixelSnap.SnapRect(pixelBounds, dpi)
            If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Return

            _primitives.DrawCardSurface(canvas, ctx, bounds, dpi, _contract, DRAVOLIOCardVisualStyle.Secondary)
        End Sub

        ''' <summary>
        ''' Visibility and layout are updated before the wizard raises its own event, so handlers
        ''' see the new current content already laid out.
        ''' </summary>
        Private Sub OnStepperCurrentStepChanged(sender As Object, e As EventArgs)
            UpdateContentVisibilityAndLayout()
            RaiseCurrentStepChangedSafe()
        End Sub

        Private Sub UpdateContentVisibilityAndLayout()
            For index As Integer = 0 To _contents.Count - 1
                Dim content As DRAVOLIOControlBase = _contents(index)
                If content Is Nothing Then Continue For
                ' Visibility is set only on existing content; steps without content have nothing
                ' to hide.
                content.Visible = index = _stepper.CurrentIndex
            Next

            ApplyChildLayout()
        End Sub

        Friend Function CreateWizardReadinessManifest() As DRAVOLIOWizardReadinessManifest
            Return DRAVOLIOWizardReadinessManifest.CreateCurrent()
        End Function

        Private Sub ValidateIndex(index As Integer)
            ' Indices are checked against _contents, which AddStep and RemoveStep keep the same
            ' length as the stepper's step list.
            If index < 0 OrElse index >= _contents.Count Then Throw New ArgumentOutOfRangeException(NameOf(index))
        End Sub

        Private Sub RaiseCurrentStepChangedSafe()
            ' A handler's exception is passed to the silencer as diagnostic-only, so a failing
            ' subscriber cannot break the stepper's change notification.
            Try
                RaiseEvent CurrentStepChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "DRAVOLIOWizard.CurrentStepChanged", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            End Try
        End Sub

        ''' <summary>
        ''' The wizard itself takes neither keyboard nor pointer focus.
        ''' </summary>
        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return False
        End Function

        Protected Overrides Function WantsPointerFocus() As Boolean
            Return False
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            ' The flag makes Dispose idempotent, so the handler is removed and the painter
            ' released at most once.
            If _disposedLocal Then Return
            _disposedLocal = True

            If disposing Then
                Try
                    ' Each cleanup step has its own try block, so a failure removing the handler
                    ' still lets the painter be disposed and the base dispose run.
                    RemoveHandler _stepper.CurrentStepChanged, AddressOf OnStepperCurrentStepChanged
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing)
                End Try

                Try
                    _primitives.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing)
                End Try
            End If

            MyBase.Dispose(disposing)
        End Sub

    End Class

    ''' <summary>
    ''' Maps the responsive profile to the wizard's padding, gap and slot sizes in DIP, plus the
    ''' flags that force stacking and hide content.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOWizardLayoutPlan

        ''' <summary>
        ''' These breakpoints belong to the wizard and are separate from the stepper plan's
        ''' thresholds, so the two controls can change mode at different sizes.
        ''' </summary>
        Friend Shared ReadOnly Thresholds As New DRAVOLIOResponsiveLayoutThresholds(560.0F, 420.0F, 430.0F, 320.0F, 310.0F, 230.0F, 190.0F, 130.0F)

        Private Sub New(profile As DRAVOLIOResponsiveLayoutProfile)
            Dim currentProfile As DRAVOLIOResponsiveLayoutProfile = If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty, SKSize.Empty, DRAVOLIOSize.Default, Thresholds))
            ' The scale ranges differ slightly from the stepper plan's, with chrome up to 1.26 and
            ' content up to 1.22.
            Dim chromeScale As Single = Clamp(currentProfile.ChromeScale, 0.64F, 1.26F)
            Dim gapScale As Single = Clamp(currentProfile.GapScale, 0.5F, 1.2F)
            Dim contentScale As Single = Clamp(currentProfile.ContentScale, 0.64F, 1.22F)
            Me.ResponsiveProfile = currentProfile
            Me.PaddingLeftDip = Values.StepperTokens.WizardPaddingLeftDip * chromeScale
            Me.PaddingTopDip = Values.StepperTokens.WizardPaddingTopDip * chromeScale
            Me.PaddingRightDip = Values.StepperTokens.WizardPaddingRightDip * chromeScale
            Me.PaddingBottomDip = Values.StepperTokens.WizardPaddingBottomDip * chromeScale
            Me.ContentGapDip = Values.StepperTokens.WizardContentGapDip * gapScale
            Me.StepperSlotHeightDip = Values.StepperTokens.WizardStepperSlotHeightDip * contentScale
            Me.VerticalStepperWidthDip = Values.StepperTokens.WizardVerticalStepperWidthDip * contentScale
            ' Compact, Minimal and Collapsed modes all force the stepper above the content,
            ' whatever the orientation.
            Me.ForceStacked = currentProfile.Mode = DRAVOLIOResponsiveLayoutMode.Compact OrElse currentProfile.Mode = DRAVOLIOResponsiveLayoutMode.Minimal OrElse currentProfile.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed
            Me.HideContent = currentProfile.IsCollapsed
        End Sub

#Disable Warning CA1021
        Friend Shared Function CreateForLogical(availableSizeDip As SKSize, sizeIntent As DRAVOLIOSize) As DRAVOLIOWizardLayoutPlan
#Enable Warning CA1021
            Dim integrationContext As DRAVOLIOSizeLayoutIntegrationContext = DRAVOLIOSizeLayoutIntegrationGateway.Create(CType(Nothing, JalriRexContext), DRAVOLIORuntimeSizeProfileService.Current, 1.0F, CType(Nothing, IMASTextMeasureContract))
            Return New DRAVOLIOWizardLayoutPlan(DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(integrationContext, availableSizeDip, sizeIntent, Thresholds))
        End Function

        Private Shared Function Clamp(value As Single, minValue As Single, maxValue As Single) As Single
            ' Invalid or non-positive scales become a neutral 1.0 and all others are bounded; 1.5
            ' for chrome becomes 1.26.
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return 1.0F
            If value < minValue Then Return minValue
            If value > maxValue Then Return maxValue
            Return value
        End Function

        Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
        Friend ReadOnly Property PaddingLeftDip As Single
        Friend ReadOnly Property PaddingTopDip As Single
        Friend ReadOnly Property PaddingRightDip As Single
        Friend ReadOnly Property PaddingBottomDip As Single
        Friend ReadOnly Property ContentGapDip As Single
        Friend ReadOnly Property StepperSlotHeightDip As Single
        Friend ReadOnly Property VerticalStepperWidthDip As Single
        Friend ReadOnly Property ForceStacked As Boolean
        Friend ReadOnly Property HideContent As Boolean

    End Class

    Friend NotInheritable Class DRAVOLIOWizardReadinessManifest

        Private Sub New(status As DRAVOLIOWizardReadinessStatus, composesOfficialStepper As Boolean, hasFocusScopeBoundary As Boolean, publicWizardPageAbsent As Boolean, workflowServiceAbsent As Boolean, actionOrValidationOwnerAbsent As Boolean)
            Me.Status = status
            Me.ComposesOfficialStepper = composesOfficialStepper
            Me.HasFocusScopeBoundary = hasFocusScopeBoundary
            Me.PublicWizardPageAbsent = publicWizardPageAbsent
            Me.WorkflowServiceAbsent = workflowServiceAbsent
            Me.ActionOrValidationOwnerAbsent = actionOrValidationOwnerAbsent
        End Sub

        Friend ReadOnly Property Status As DRAVOLIOWizardReadinessStatus
        Friend ReadOnly Property ComposesOfficialStepper As Boolean
        Friend ReadOnly Property HasFocusScopeBoundary As Boolean
        Friend ReadOnly Property PublicWizardPageAbsent As Boolean
        Friend ReadOnly Property WorkflowServiceAbsent As Boolean
        Friend ReadOnly Property ActionOrValidationOwnerAbsent As Boolean

        ''' <summary>
        ''' The wizard is ready only when the status is Ready and all five flags are true; a single
        ''' false flag makes it not ready.
        ''' </summary>
        Friend ReadOnly Property IsReady As Boolean
            Get
                Return Status = DRAVOLIOWizardReadinessStatus.Ready AndAlso ComposesOfficialStepper AndAlso HasFocusScopeBoundary AndAlso PublicWizardPageAbsent AndAlso WorkflowServiceAbsent AndAlso ActionOrValidationOwnerAbsent
            End Get
        End Property

        Friend Shared Function CreateCurrent() As DRAVOLIOWizardReadinessManifest
            ' The flags are read from the flow policy each time a manifest is created, while the
            ' status is always Ready.
            Return New DRAVOLIOWizardReadinessManifest(DRAVOLIOWizardReadinessStatus.Ready, DRAVOLIOWizardFlowPolicy.ComposesOfficialStepper, DRAVOLIOWizardFlowPolicy.HasFocusScopeBoundary, DRAVOLIOWizardFlowPolicy.HasNoPublicWizardPage, DRAVOLIOWizardFlowPolicy.HasNoWorkflowService, DRAVOLIOWizardFlowPolicy.HasNoActionOrValidationOwner)
        End Function

    End Class
End Namespace
