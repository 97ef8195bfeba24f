' Manages an ordered list of expander sections stacked vertically. Sections enter and leave only
' through the accordion, which subscribes to each section's ExpandedChanged event and mirrors the
' section into its child layer. After any change to membership, expansion policy or expansion
' state, it requests a size-layout refresh, reruns ApplySectionLayout to give each section a
' full-width rectangle stacked from the top with plan-scaled gaps, and invalidates its visual.
' When multiple expansion is off, EnforceSingleExpandedPolicy collapses the other expanded
' sections while a guard flag makes the event handler ignore the collapses it causes. Layout
' queries go through MeasureIntrinsicSize, which builds a DRAVOLIOAccordionLayoutPlan from the
' available size and sums the measured section heights. The plan class turns a responsive profile
' into clamped header-height and gap values.
Imports SkiaSharp
Imports ZenleNor.Composition
Imports ZenleNor.Architecture
Imports ZenleNor.Diagnostics
Imports ZenleNor.Layout
Imports ZenleNor.Theming

Namespace ZenleNor.Controls
    ''' <summary>
    ''' DRAVOLIOAccordion is a vertically stacked collection of DRAVOLIOExpander sections.
    '''
    ''' Layering:
    ''' - DRAVOLIOAccordion owns public section management, expansion policy and bounds distribution.
    ''' - DRAVOLIOExpander owns individual section expansion/collapse behavior and its own rendering.
    '''
    ''' Layout:
    ''' - Accordion bounds distribution uses DRAVOLIOAccordionLayoutPlan and measures each section through
    '''   its IMASIntrinsicSizeContract.
    ''' - The plan clamps unstable scale values for header height and section gaps.
    '''
    ''' Expanded policy:
    ''' - AllowMultipleExpanded=False is the default and preserves accordion-style single-section behavior.
    ''' - AllowMultipleExpanded=True lets consumers intentionally keep any number of sections expanded.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOAccordion
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant
        Implements IMASIntrinsicSizeContract

        ''' <summary>
        ''' Resolved once for the type when the class is first initialized and shared by every
        ''' instance; Render asserts it on each paint pass.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOAccordion))

        ''' <summary>
        ''' Stacking order is list order, and this index space is the one used by GetSection,
        ''' ExpandSection, CollapseSection, ToggleSection and ExpandedIndex. Entries are added only
        ''' by AddSection, which also subscribes to their ExpandedChanged event.
        ''' </summary>
        Private ReadOnly _sections As New List(Of DRAVOLIOExpander)()
        ''' <summary>
        ''' Holds the plan from the most recent ApplySectionLayout that ran with usable bounds, and
        ''' is reset to Nothing when the bounds become too small.
        ''' </summary>
        Private _lastLayoutPlan As DRAVOLIOAccordionLayoutPlan
        Private _allowMultipleExpanded As Boolean
        ''' <summary>
        ''' True only while EnforceSingleExpandedPolicy is collapsing sections.
        ''' OnSectionExpandedChanged then ignores the ExpandedChanged events those collapses may
        ''' raise, which avoids recursive enforcement, a relayout per collapse and extra
        ''' ExpandedSectionChanged notifications.
        ''' </summary>
        Private _synchronizingSections As Boolean
        ''' <summary>
        ''' Makes Dispose idempotent, so unsubscription and base disposal run at most once.
        ''' </summary>
        Private _disposedLocal As Boolean

        ''' <summary>
        ''' The object initializer writes the backing field directly and skips the property setter's
        ''' enforcement and refresh. Neither is needed because a new accordion has no sections yet.
        ''' </summary>
        Public Shared Function Create(Optional allowMultipleExpanded As Boolean = False) As DRAVOLIOAccordion
            Return New DRAVOLIOAccordion() With {
                ._allowMultipleExpanded = DRAVOLIOAccordionSectionPolicy.NormalizeAllowMultiple(allowMultipleExpanded)
            }
        End Function

        ''' <summary>
        ''' Shorthand for the single-expanded accordion.
        ''' </summary>
        Friend Shared Function [Default]() As DRAVOLIOAccordion
            Return Create(False)
        End Function

        ''' <summary>
        ''' Leaves _allowMultipleExpanded at False, which is the same single-expanded default that
        ''' Create uses.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Raised only when the expansion state of any section actually changes.
        ''' </summary>
        Public Event ExpandedSectionChanged As EventHandler

        ''' <summary>
        ''' Allows multiple expanded sections when True. The default keeps the
        ''' familiar classic accordion behavior where expanding one section collapses
        ''' any other expanded section.
        ''' </summary>
        Public Property AllowMultipleExpanded As Boolean
            Get
                Return Me._allowMultipleExpanded
            End Get
            Set(ByVal value As Boolean)
                ' The normalized value is what gets stored and compared, so setting the same
                ' effective value again returns before any enforcement or relayout.
                Dim normalized As Boolean = DRAVOLIOAccordionSectionPolicy.NormalizeAllowMultiple(value)

                If Me._allowMultipleExpanded = normalized Then
                    Return
                End If

                Me._allowMultipleExpanded = normalized

                ' Switching to single mode passes Nothing as the preferred section. The
                ' enforcement then works from preferred index -1 and the first currently expanded
                ' index.
                If Not value Then
                    Me.EnforceSingleExpandedPolicy(Nothing)
                End If

                ' Expansion changes alter section heights, so the size layout, the section
                ' rectangles and the visual are refreshed in that order. AddSection,
                ' RemoveSection, ClearSections and OnSectionExpandedChanged follow the same
                ' sequence.
                Me.RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOAccordion.AllowMultipleExpanded")
                Me.ApplySectionLayout()
                Me.InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' Number of managed sections.
        ''' </summary>
        Public ReadOnly Property SectionCount As Integer
            Get
                Return Me._sections.Count
            End Get
        End Property

        ''' <summary>
        ''' Gets the first expanded section index.
        ''' Returns -1 when no section is expanded.
        ''' </summary>
        Public ReadOnly Property ExpandedIndex As Integer
            Get
                ' Scans in stacking order and returns the first expanded section. With multiple
                ' expansion on, later expanded sections are not reported: if sections 1 and 3 are
                ' expanded, the result is 1. Nothing entries are skipped.
                For index As Integer = 0 To DRAVOLIOAccordionSectionPolicy.NormalizeSectionCount(Me._sections.Count) - 1
                    If Me._sections(index) IsNot Nothing AndAlso Me._sections(index).IsExpanded Then
                        Return index
                    End If
                Next

                Return -1
            End Get
        End Property

        ''' <summary>
        ''' Creates a section and connects it to the accordion layout and supported
        ''' expansion policy.
        ''' </summary>
        ''' <param name="title">Section title.</param>
        ''' <param name="expanded">Initial expanded state. Defaults to True so the first content is visible.</param>
        ''' <param name="configure">Optional consumer-owned configuration callback.</param>
        ''' <returns>The created section so callers can configure its SectionContent.</returns>
        Public Function AddSection(title As String,
                                   Optional expanded As Boolean = True,
                                   Optional configure As Action(Of DRAVOLIOExpander) = Nothing) As DRAVOLIOExpander

            ' The title is normalized by the section policy before the expander is created. The
            ' configure callback runs before the section is listed, subscribed or added to the
            ' child layer, so any expansion change it makes does not reach
            ' OnSectionExpandedChanged.
            Dim section As DRAVOLIOExpander = DRAVOLIOExpander.Create(DRAVOLIOAccordionSectionPolicy.NormalizeSectionTitle(title), expanded)

            If configure IsNot Nothing Then
                configure(section)
            End If

            ' The list, the event subscription and the child layer are updated together, and
            ' RemoveSection and ClearSections undo all three.
            Me._sections.Add(section)
            AddHandler section.ExpandedChanged, AddressOf Me.OnSectionExpandedChanged
            Me.ChildLayerInternal.Add(section)

            ' A section that starts expanded (the default) is passed to the single-expanded policy
            ' as the preferred section. The policy's collapses run under the guard, so no
            ' ExpandedSectionChanged is raised for them.
            If section.IsExpanded AndAlso Not Me._allowMultipleExpanded Then
                Me.EnforceSingleExpandedPolicy(section)
            End If

            Me.RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOAccordion.AddSection")
            Me.ApplySectionLayout()
            Me.InvalidateVisual()
            Return section
        End Function

        ''' <summary>
        ''' Gets the section at the specified zero-based index.
        ''' </summary>
        Public Function GetSection(index As Integer) As DRAVOLIOExpander
            ' The index is checked against the list count, so -1 or SectionCount throw
            ' ArgumentOutOfRangeException. ExpandSection, CollapseSection and ToggleSection
            ' inherit this check.
            If index < 0 OrElse index >= Me._sections.Count Then Throw New ArgumentOutOfRangeException(NameOf(index))
            Return Me._sections(index)
        End Function

        ''' <summary>
        ''' Expands the section at the specified zero-based index.
        ''' The selected expansion policy is preserved by the section expand path.
        ''' </summary>
        Public Sub ExpandSection(index As Integer)
            ' The change is made on the section itself, and any ExpandedChanged it raises reaches
            ' OnSectionExpandedChanged. That handler applies the single-expanded policy, the
            ' relayout and the public event.
            Me.GetSection(index).Expand()
        End Sub

        ''' <summary>
        ''' Collapses the section at the specified zero-based index.
        ''' </summary>
        Public Sub CollapseSection(index As Integer)
            Me.GetSection(index).Collapse()
        End Sub

        ''' <summary>
        ''' Toggles the section at the specified zero-based index.
        ''' Toggle-open uses the same selected expansion policy as Expand / AddSection.
        ''' </summary>
        Public Sub ToggleSection(index As Integer)
            Me.GetSection(index).Toggle()
        End Sub

        ''' <summary>
        ''' Removes a managed section, unsubscribes event handling, and removes it
        ''' from the internal layer and layout.
        ''' </summary>
        Public Function RemoveSection(section As DRAVOLIOExpander) As DRAVOLIOAccordion
            ' Returns the accordion unchanged for Nothing or for a section it does not manage, so
            ' fluent chaining still works.
            If section Is Nothing Then Return Me

            If Me._sections.Remove(section) Then
                ' RemoveHandler uses the same AddressOf target as AddSection, so the delegate
                ' matches and the subscription is detached. Removing an expanded section raises no
                ' ExpandedSectionChanged.
                RemoveHandler section.ExpandedChanged, AddressOf Me.OnSectionExpandedChanged

                If Me.HasChildLayerInternal() Then
                    Me.ChildLayerInternal.Remove(section)
                End If

                Me.RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOAccordion.RemoveSection")
                Me.ApplySectionLayout()
                Me.InvalidateVisual()
            End If

            Return Me
        End Function

        ''' <summary>
        ''' Removes all managed sections and unsubscribes their event handling.
        ''' </summary>
        Public Function ClearSections() As DRAVOLIOAccordion
            ' An empty accordion returns early without a layout refresh.
            If Me._sections.Count = 0 Then Return Me

            ' Every section is detached from OnSectionExpandedChanged before the list is cleared.
            For Each section As DRAVOLIOExpander In Me._sections.ToArray()
                If section IsNot Nothing Then
                    RemoveHandler section.ExpandedChanged, AddressOf Me.OnSectionExpandedChanged
                End If
            Next

            Me._sections.Clear()

            If Me.HasChildLayerInternal() Then
                ' The child layer is cleared as a whole rather than section by section.
                Me.ChildLayerInternal.Clear()
            End If

            Me.RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOAccordion.ClearSections")
            Me.ApplySectionLayout()
            Me.InvalidateVisual()
            Return Me
        End Function

        ''' <summary>
        ''' Routes through the property, so normalization and single-expanded enforcement apply just
        ''' as they do for direct assignment.
        ''' </summary>
        Public Function WithAllowMultipleExpanded(value As Boolean) As DRAVOLIOAccordion
            Me.AllowMultipleExpanded = value
            Return Me
        End Function

        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOAccordion
            Me.SetSize(sizeIntent)
            Return Me
        End Function

        ''' <summary>
        ''' Both layout-participant queries run the full intrinsic measurement and keep one part of
        ''' it, so each call measures every section again.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return Me.MeasureIntrinsicSize(CreateSizeContext(context), Me.SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return Me.MeasureIntrinsicSize(CreateSizeContext(context), Me.SizeIntent).MinSize
        End Function

        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim contextualSize As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            ' The plan is built from the available size, not the assigned bounds. Header height
            ' and gap here can therefore differ from the ones ApplySectionLayout computes once
            ' bounds are set.
            Dim plan As DRAVOLIOAccordionLayoutPlan = DRAVOLIOAccordionLayoutPlan.CreateForLogical(contextualSize.AvailableSize, intent)
            Dim desired As SKSize = Me.MeasureSections(contextualSize, plan)
            ' With no sections, the minimum height is the empty-height token; otherwise it is one
            ' header height. The minimum width is the min-width token and the maximum is unbounded
            ' in both directions.
            Dim minHeight As Single = If(Me._sections.Count = 0, Values.AccordionTokens.EmptyHeightDip, plan.HeaderHeightDip)

            Return DRAVOLIOSizeResolver.FromMeasured(
                desired,
                New SKSize(Values.AccordionTokens.MinWidthDip, minHeight),
                New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                DRAVOLIOSize.Normalize(intent),
                contextualSize,
                True,
                True,
                DRAVOLIOLayoutInset.Empty,
                DRAVOLIOIntrinsicControlSizeMetrics.DefaultVisualOverflowInset,
                DRAVOLIOLayoutInset.Empty,
                False)
        End Function

        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            ' When no layout context is given, a context from EnsureContext(Nothing) is used;
            ' otherwise the layout context converts itself.
            Return If(context Is Nothing, DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing), context.ToSizeContext())
        End Function

        ''' <summary>
        ''' Every section is measured at the same finite width. Heights add up with one plan gap
        ''' between consecutive list entries. Example: heights 42, 180 and 42 with a gap of 8 give
        ''' 42+8+180+8+42 = 280.
        ''' </summary>
        Private Function MeasureSections(context As DRAVOLIOSizeContext, plan As DRAVOLIOAccordionLayoutPlan) As SKSize
            Dim width As Single = ResolveFiniteAvailableWidth(context)
            Dim maxWidth As Single = Values.AccordionTokens.MinWidthDip
            Dim totalHeight As Single = 0.0F

            If Me._sections.Count = 0 Then
                Return New SKSize(maxWidth, Values.AccordionTokens.EmptyHeightDip)
            End If

            For index As Integer = 0 To Me._sections.Count - 1
                Dim section As DRAVOLIOExpander = Me._sections(index)
                If section Is Nothing Then Continue For

                Dim sectionSize As SKSize = MeasureSection(section, context, width, plan)
                maxWidth = Math.Max(maxWidth, sectionSize.Width)

                If index > 0 Then
                    totalHeight += plan.SectionGapDip
                End If

                totalHeight += sectionSize.Height
            Next

            ' The height floor of 42 is the same base header height that the layout plan
            ' multiplies by ChromeScale.
            Return New SKSize(maxWidth, Math.Max(totalHeight, 42.0F))
        End Function

        Private Shared Function MeasureSection(section As DRAVOLIOExpander,
                                               context As DRAVOLIOSizeContext,
                                               availableWidth As Single,
                                               plan As DRAVOLIOAccordionLayoutPlan) As SKSize
            If section Is Nothing Then Return SKSize.Empty

            ' Width is raised to the min-width token and height is left infinite, so the section
            ' is asked for its natural height.
            Dim sectionWidth As Single = Math.Max(Values.AccordionTokens.MinWidthDip, availableWidth)
            Dim sectionContext As DRAVOLIOSizeContext = If(context, DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing))
            ' A fresh context is built for each section that carries over only the integration
            ' context, without a diagnostic bag.
            Dim sectionAvailable As New DRAVOLIOSizeContext(
                New SKSize(sectionWidth, Single.PositiveInfinity),
                sectionContext.IntegrationContext,
                CType(Nothing, DRAVOLIOSizeLayoutDiagnosticBag))
            ' Expanders that implement the size contract report their own size. A Nothing result,
            ' or one without a usable desired size, falls through to the fixed fallback below.
            Dim contract As IMASIntrinsicSizeContract = TryCast(section, IMASIntrinsicSizeContract)

            If contract IsNot Nothing Then
                Dim sectionResult As DRAVOLIOSizeResult = contract.MeasureIntrinsicSize(sectionAvailable, section.SizeIntent)
                If sectionResult IsNot Nothing AndAlso sectionResult.HasUsableDesiredSize Then Return sectionResult.DesiredSize
            End If

            ' In the fallback, an expanded section takes the larger of the header height and 180,
            ' and a collapsed one takes the header height. With a header of 42 that gives 180 and
            ' 42.
            Dim expandedHeight As Single = Math.Max(plan.HeaderHeightDip, 180.0F)
            Return New SKSize(sectionWidth, If(section.IsExpanded, expandedHeight, plan.HeaderHeightDip))
        End Function

        Private Shared Function ResolveFiniteAvailableWidth(context As DRAVOLIOSizeContext) As Single
            If context Is Nothing Then Return Values.AccordionTokens.MinWidthDip

            Dim width As Single = context.AvailableSize.Width
            ' NaN, infinite, zero and negative widths fall back to the min-width token. Finite
            ' widths are raised to it, so any width below the token yields the token.
            If Single.IsNaN(width) OrElse Single.IsInfinity(width) OrElse width <= 0 Then Return Values.AccordionTokens.MinWidthDip
            Return Math.Max(width, Values.AccordionTokens.MinWidthDip)
        End Function

        ''' <summary>
        ''' Section rectangles depend on the accordion's own bounds, so every bounds change reruns
        ''' the layout.
        ''' </summary>
        Protected Overrides Sub OnBoundsChanged()
            MyBase.OnBoundsChanged()
            Me.ApplySectionLayout()
        End Sub

        Private Sub ApplySectionLayout()
            If Me._sections.Count = 0 Then Return

            Dim bounds As SKRect = Me.BoundsLogical

            ' If either side is 1 or smaller, every section rectangle and the stored plan are
            ' cleared instead of laying out into a degenerate area.
            If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then
                Me.ClearSectionBounds()
                Return
            End If

            Dim plan As DRAVOLIOAccordionLayoutPlan = DRAVOLIOAccordionLayoutPlan.CreateForLogical(New SKSize(bounds.Width, bounds.Height), Me.SizeIntent)
            Me._lastLayoutPlan = plan
            ' Sections stack from the top edge across the full width. Their heights are not
            ' limited to the bounds, so the stack can extend past the bottom edge.
            Dim y As Single = bounds.Top
            ' The context is built from the bounds width with default density, scale 1 and no
            ' render context, whereas MeasureIntrinsicSize uses the caller's context.
            Dim availableContext As New DRAVOLIOSizeContext(New SKSize(bounds.Width, Single.PositiveInfinity), DRAVOLIOControlDensity.Default, 1.0F, CType(Nothing, JalriRexContext))
            For index As Integer = 0 To Me._sections.Count - 1
                Dim section As DRAVOLIOExpander = Me._sections(index)
                If section Is Nothing Then Continue For

                If index > 0 Then
                    y += plan.SectionGapDip
                End If

                Dim sectionSize As SKSize = MeasureSection(section, availableContext, bounds.Width, plan)
                ' Each rectangle is at least one header tall. Example: top 0, gap 8 and measured
                ' heights 42 and 180 give rectangles from 0 to 42 and from 50 to 230.
                Dim sectionIdealHeight As Single = Math.Max(sectionSize.Height, plan.HeaderHeightDip)

                section.SetLocalLayoutBoundsInternal(New SKRect(bounds.Left, y, bounds.Right, y + sectionIdealHeight))
                y += sectionIdealHeight
            Next
        End Sub

        Private Sub ClearSectionBounds()
            Me._lastLayoutPlan = Nothing

            For Each section As DRAVOLIOExpander In Me._sections
                If section IsNot Nothing Then
                    section.SetLocalLayoutBoundsInternal(SKRect.Empty)
                End If
            Next
        End Sub


        Protected Overrides Sub Render(canvas As SKCanvas, ctx As JalriRexContext, pixelBounds As SKRect)
            ' A Nothing canvas or context returns before the contract assertion.
            If Object.ReferenceEquals(canvas, Nothing) OrElse ctx Is Nothing Then Return

            ' Accordion has no paint pass of its own; the sections render themselves.
            _contract.AssertConsumable()
        End Sub

        Private Sub OnSectionExpandedChanged(sender As Object, e As EventArgs)
            ' Events raised by the policy's own collapses stop here. Every caller of
            ' EnforceSingleExpandedPolicy refreshes the layout afterwards, and
            ' ExpandedSectionChanged fires once for the triggering change rather than once per
            ' collapsed section.
            If Me._synchronizingSections Then Return

            Dim section As DRAVOLIOExpander = TryCast(sender, DRAVOLIOExpander)

            ' Only an expansion triggers enforcement, with the sender as the preferred section; a
            ' collapse only relayouts. A sender that is not an expander skips enforcement but
            ' still relayouts and raises the event.
            If section IsNot Nothing AndAlso section.IsExpanded AndAlso Not Me._allowMultipleExpanded Then
                Me.EnforceSingleExpandedPolicy(section)
            End If

            Me.RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOAccordion.SectionExpandedChanged")
            Me.ApplySectionLayout()
            Me.InvalidateVisual()
            ' Raised last, so subscribers see the updated layout and expansion state.
            Me.RaiseExpandedSectionChangedSafe()
        End Sub

        Private Sub EnforceSingleExpandedPolicy(preferred As DRAVOLIOExpander)
            If Me._allowMultipleExpanded OrElse Me._sections.Count = 0 Then Return

            ' A preferred section that is Nothing or not managed gives index -1. The scan below
            ' records only the first expanded section, and the section policy decides from these
            ' two indices and the count which one stays open.
            Dim preferredIndex As Integer = If(preferred Is Nothing, -1, Me._sections.IndexOf(preferred))
            Dim currentExpandedIndex As Integer = -1

            For index As Integer = 0 To Me._sections.Count - 1
                Dim section As DRAVOLIOExpander = Me._sections(index)
                If section IsNot Nothing AndAlso section.IsExpanded Then
                    currentExpandedIndex = index
                    Exit For
                End If
            Next

            Dim keepIndex As Integer = DRAVOLIOAccordionSectionPolicy.ResolveKeepExpandedIndex(preferredIndex, currentExpandedIndex, Me._sections.Count)
            ' A negative keep index leaves every section as it is; otherwise all other expanded
            ' sections are collapsed.
            If keepIndex < 0 Then Return

            ' The guard is reset in Finally, so an exception from Collapse cannot leave
            ' OnSectionExpandedChanged ignoring every later event.
            Me._synchronizingSections = True
            Try
                For index As Integer = 0 To Me._sections.Count - 1
                    Dim section As DRAVOLIOExpander = Me._sections(index)
                    If section Is Nothing OrElse index = keepIndex OrElse Not section.IsExpanded Then Continue For
                    section.Collapse()
                Next
            Finally
                Me._synchronizingSections = False
            End Try
        End Sub

        Friend Function CreateAccordionReadinessManifest() As DRAVOLIOAccordionReadinessManifest
            ' The manifest comes from CreateCurrent and does not depend on this instance's
            ' sections or state.
            Return DRAVOLIOAccordionReadinessManifest.CreateCurrent()
        End Function


        Private Sub RaiseExpandedSectionChangedSafe()
            Try
                ' Exceptions thrown by subscribers are caught and passed to the silencer as
                ' diagnostic-only, so they do not escape the section's event raise. A throwing
                ' subscriber still stops any later subscribers in the invocation list.
                RaiseEvent ExpandedSectionChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "DRAVOLIOAccordion.ExpandedSectionChanged",
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    NameOf(RaiseExpandedSectionChangedSafe))
            End Try
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            ' With disposing True, each section is detached inside its own Try, so one failing
            ' RemoveHandler does not stop the rest. This happens before the base lifecycle runs.
            If Not Me._disposedLocal Then
                Me._disposedLocal = True

                If disposing Then
                    ' Unsubscribe section events before the base lifecycle runs.
                    For Each section As DRAVOLIOExpander In Me._sections
                        If section IsNot Nothing Then
                            Try
                                RemoveHandler section.ExpandedChanged, AddressOf Me.OnSectionExpandedChanged
                            Catch ex As Exception
                                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
                            End Try
                        End If
                    Next
                End If

                MyBase.Dispose(disposing)
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Immutable result holding the header height, section gap and collapsed flag derived from a
    ''' responsive profile. A new plan is created for each measurement and for each layout pass.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOAccordionLayoutPlan

        ''' <summary>
        ''' Breakpoints passed to the responsive resolver, shared by every plan and by the fallback
        ''' profile below.
        ''' </summary>
        Friend Shared ReadOnly Thresholds As New DRAVOLIOResponsiveLayoutThresholds(320.0F, 260.0F, 240.0F, 190.0F, 160.0F, 110.0F, 84.0F, 44.0F)

        Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
        Friend ReadOnly Property HeaderHeightDip As Single
        Friend ReadOnly Property SectionGapDip As Single
        Friend ReadOnly Property IsCollapsed As Boolean

        Private Sub New(profile As DRAVOLIOResponsiveLayoutProfile)

            ' A Nothing profile is replaced by one resolved from an empty size and the default
            ' intent with the same thresholds, so the properties below always get a profile.
            Dim resolvedProfile As DRAVOLIOResponsiveLayoutProfile =
                    If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
                           DRAVOLIOSizeLayoutIntegrationContext.Empty, SKSize.Empty, DRAVOLIOSize.Default, Thresholds))
            Me._ResponsiveProfile = resolvedProfile
            ' Header height is 42 times ChromeScale clamped to the range 0.64 to 1.26, with a
            ' floor of 22. Examples: scale 0.5 gives 42 × 0.64 = 26.88, scale 2 gives 42 × 1.26 =
            ' 52.92, and NaN gives 42.
            Me._HeaderHeightDip = Math.Max(22.0F, 42.0F * Clamp(resolvedProfile.ChromeScale, 0.64F, 1.26F))
            ' The gap is the theme gap token times GapScale clamped to the range 0.5 to 1.2, so a
            ' scale of 0.3 gives half the token.
            Me._SectionGapDip = Values.AccordionTokens.SectionGapDip * Clamp(resolvedProfile.GapScale, 0.5F, 1.2F)
            Me._IsCollapsed = resolvedProfile.IsCollapsed
        End Sub

        Friend Shared Function CreateForLogical(availableSizeDip As SKSize, sizeIntent As DRAVOLIOSize) As DRAVOLIOAccordionLayoutPlan
            ' The integration context has no render context or text measurer, uses the current
            ' runtime size profile and has scale 1, so the plan is resolved from the size, the
            ' intent and that profile.
            Dim integrationContext As DRAVOLIOSizeLayoutIntegrationContext =
                    DRAVOLIOSizeLayoutIntegrationGateway.Create(CType(Nothing, JalriRexContext), DRAVOLIORuntimeSizeProfileService.Current, 1.0F, CType(Nothing, IMASTextMeasureContract))

            Return New DRAVOLIOAccordionLayoutPlan(
                    DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(integrationContext, availableSizeDip, sizeIntent, Thresholds))
        End Function


        Private Shared Function Clamp(value As Single, minValue As Single, maxValue As Single) As Single

            ' Unusable scales (NaN, infinity, zero or negative) map to 1 rather than to the
            ' minimum, which yields unscaled values. For example, Clamp(0, 0.64, 1.26) is 1, while
            ' Clamp(0.1, 0.64, 1.26) is 0.64.
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0 Then Return 1.0F
            If value < minValue Then Return minValue
            If value > maxValue Then Return maxValue
            Return value
        End Function

    End Class

End Namespace
