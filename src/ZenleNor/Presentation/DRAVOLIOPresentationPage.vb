' Wraps an application layout page builder in a fluent builder that chooses presentation size
' intents and forwards each control to the wrapped builder in the order the calls are made. Begin
' configures the page as an application page before wrapping it, while BeginPreconfigured wraps a
' page the caller has already set up. Single controls are forwarded full width with a size from
' DRAVOLIOPresentationPageMetrics. The narrative methods open a split pane with a Spacious gap,
' add narratives first and then surfaces, stacks or grids. Null controls are skipped and Me is
' returned so calls can be chained; Grid is the one method that hands back the layout grid builder
' instead.
Imports ZenleNor.Application
Imports ZenleNor.Controls
Imports ZenleNor.Layout

Namespace ZenleNor.Presentation

Friend NotInheritable Class DRAVOLIOPresentationPage

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The kind argument is passed to ApplicationPage as is; only page and shell are checked for
    ''' null, and the page is configured before the builder exists.
    ''' </summary>
    Friend Shared Function Begin(page As DRAVOLIOApplicationLayoutPageBuilder, kind As DRAVOLIOApplicationPageLayoutKind, shell As DRAVOLIOApplicationWindowShell) As DRAVOLIOPresentationPageBuilder
        If page Is Nothing Then
            Throw New ArgumentNullException(NameOf(page))
        End If
        If shell Is Nothing Then
            Throw New ArgumentNullException(NameOf(shell))
        End If

        page.ApplicationPage(kind, shell)
        Return New DRAVOLIOPresentationPageBuilder(page)
    End Function

    ''' <summary>
    ''' No ApplicationPage call is made here, so any page-level setup must already have been done on
    ''' the page.
    ''' </summary>
    Friend Shared Function BeginPreconfigured(page As DRAVOLIOApplicationLayoutPageBuilder) As DRAVOLIOPresentationPageBuilder
        If page Is Nothing Then
            Throw New ArgumentNullException(NameOf(page))
        End If
        Return New DRAVOLIOPresentationPageBuilder(page)
    End Function

    Friend Shared Function EvaluateReadiness() As DRAVOLIOPresentationReadinessReport
        Return DRAVOLIOPresentationReadinessGate.Evaluate()
    End Function

End Class

''' <summary>
''' Appends to one wrapped page builder; there is no undo, so each call permanently adds to the
''' page.
''' </summary>
Friend NotInheritable Class DRAVOLIOPresentationPageBuilder

    ''' <summary>
    ''' Never Nothing after construction, because the constructor throws on a null page.
    ''' </summary>
    Private ReadOnly _page As DRAVOLIOApplicationLayoutPageBuilder

    Friend Sub New(page As DRAVOLIOApplicationLayoutPageBuilder)
        If page Is Nothing Then
            Throw New ArgumentNullException(NameOf(page))
        End If
        _page = page
    End Sub

    ''' <summary>
    ''' Places the title before the description. The title is offset by 44 and the description by
    ''' 12. Passing Nothing for both adds nothing.
    ''' </summary>
    Public Function Header(title As DRAVOLIOTitle, Optional description As DRAVOLIOLabel = Nothing) As DRAVOLIOPresentationPageBuilder
        If title IsNot Nothing Then
            _page.FullWidth(title, DRAVOLIOPresentationPageMetrics.HeaderTitleSize())
        End If
        If description IsNot Nothing Then
            _page.FullWidth(description, DRAVOLIOPresentationPageMetrics.HeaderDescriptionSize())
        End If
        Return Me
    End Function

    Public Function SectionIntro(heading As DRAVOLIOLabel, Optional description As DRAVOLIOLabel = Nothing) As DRAVOLIOPresentationPageBuilder
        If heading IsNot Nothing Then
            _page.FullWidth(heading, DRAVOLIOPresentationPageMetrics.SectionHeadingSize())
        End If
        If description IsNot Nothing Then
            _page.FullWidth(description, DRAVOLIOPresentationPageMetrics.SectionDescriptionSize())
        End If
        Return Me
    End Function

    Public Function FullWidth(control As DRAVOLIOControlBase, Optional sizeIntent As DRAVOLIOSize = Nothing) As DRAVOLIOPresentationPageBuilder
        If control IsNot Nothing Then
            ' When sizeIntent is omitted or Nothing, the plain FillWidth body size is used.
            _page.FullWidth(control, If(sizeIntent, DRAVOLIOPresentationPageMetrics.BodyFullWidthSize()))
        End If
        Return Me
    End Function

    ''' <summary>
    ''' Leaves sizing to the control's own size instead of taking an intent from the metrics class.
    ''' </summary>
    Friend Function FullWidthUsingControlSize(control As DRAVOLIOControlBase) As DRAVOLIOPresentationPageBuilder
        If control IsNot Nothing Then
            _page.FullWidthUsingControlSize(control)
        End If
        Return Me
    End Function

    Public Function Surface(control As DRAVOLIOControlBase, kind As DRAVOLIOPresentationSurfaceKind) As DRAVOLIOPresentationPageBuilder
        If control IsNot Nothing Then
            ' The size comes from the application layout policy for the mapped kind, so every
            ' surface of the same kind gets the same size intent.
            _page.FullWidth(control, DRAVOLIOPresentationPageMetrics.BodySurfaceSize(kind))
        End If
        Return Me
    End Function

    Public Function SelectionListSurface(control As DRAVOLIOControlBase) As DRAVOLIOPresentationPageBuilder
        Return Surface(control, DRAVOLIOPresentationSurfaceKind.SelectionList)
    End Function

    Public Function CollectionPairSurface(control As DRAVOLIOControlBase) As DRAVOLIOPresentationPageBuilder
        Return Surface(control, DRAVOLIOPresentationSurfaceKind.CollectionPair)
    End Function

    Public Function TreeSurface(control As DRAVOLIOControlBase) As DRAVOLIOPresentationPageBuilder
        Return Surface(control, DRAVOLIOPresentationSurfaceKind.Tree)
    End Function

    Public Function TileGallerySurface(control As DRAVOLIOControlBase) As DRAVOLIOPresentationPageBuilder
        Return Surface(control, DRAVOLIOPresentationSurfaceKind.TileGallery)
    End Function

    Public Function DataGridSurface(control As DRAVOLIOControlBase) As DRAVOLIOPresentationPageBuilder
        Return Surface(control, DRAVOLIOPresentationSurfaceKind.DataGrid)
    End Function

    Public Function NarrativeSurface(narrative As DRAVOLIOControlBase, surface As DRAVOLIOControlBase, kind As DRAVOLIOPresentationSurfaceKind) As DRAVOLIOPresentationPageBuilder
        Return NarrativeSurface(narrative, Nothing, surface, kind)
    End Function

    ''' <summary>
    ''' Three cases. With no narratives, this reduces to Surface, which also skips a null surface.
    ''' With a null surface, the narratives are stacked full width without a split. Otherwise a
    ''' split pane is built. For example, narrative A with no secondary narrative and a DataGrid
    ''' surface G gives one split holding A and then G.
    ''' </summary>
    Public Function NarrativeSurface(narrative As DRAVOLIOControlBase, secondaryNarrative As DRAVOLIOControlBase, surface As DRAVOLIOControlBase, kind As DRAVOLIOPresentationSurfaceKind) As DRAVOLIOPresentationPageBuilder
        If narrative Is Nothing AndAlso secondaryNarrative Is Nothing Then
            Return Me.Surface(surface, kind)
        End If

        If surface Is Nothing Then
            If narrative IsNot Nothing Then
                ' These go through this builder's FullWidth, so the narrative pane size overrides
                ' the default body size.
                FullWidth(narrative, DRAVOLIOPresentationPageMetrics.NarrativePaneSize())
            End If
            If secondaryNarrative IsNot Nothing Then
                FullWidth(secondaryNarrative, DRAVOLIOPresentationPageMetrics.NarrativePaneSize())
            End If
            Return Me
        End If

        ' Same setup as CreateNarrativeSplit for two narratives: a Spacious gap, then narratives
        ' in argument order, then the surface at its kind's body size.
        Dim split As DRAVOLIOApplicationSplitPaneLayoutBuilder = _page.SplitPane()
        split.Gap(DRAVOLIOLayoutSpacing.Spacious)
        If narrative IsNot Nothing Then
            split.AddNarrative(narrative, DRAVOLIOPresentationPageMetrics.NarrativePaneSize())
        End If
        If secondaryNarrative IsNot Nothing Then
            split.AddNarrative(secondaryNarrative, DRAVOLIOPresentationPageMetrics.NarrativePaneSize())
        End If
        split.AddSurface(surface, DRAVOLIOPresentationPageMetrics.BodySurfaceSize(kind))
        Return Me
    End Function

    Public Function NarrativeSelectionListSurface(narrative As DRAVOLIOControlBase, secondaryNarrative As DRAVOLIOControlBase, surface As DRAVOLIOControlBase) As DRAVOLIOPresentationPageBuilder
        Return NarrativeSurface(narrative, secondaryNarrative, surface, DRAVOLIOPresentationSurfaceKind.SelectionList)
    End Function

    Public Function NarrativeCollectionPairSurface(narrative As DRAVOLIOControlBase, secondaryNarrative As DRAVOLIOControlBase, surface As DRAVOLIOControlBase) As DRAVOLIOPresentationPageBuilder
        Return NarrativeSurface(narrative, secondaryNarrative, surface, DRAVOLIOPresentationSurfaceKind.CollectionPair)
    End Function

    Public Function NarrativeCollectionPairSurface(narrative As DRAVOLIOControlBase, secondaryNarrative As DRAVOLIOControlBase, tertiaryNarrative As DRAVOLIOControlBase, firstSurface As DRAVOLIOControlBase, secondSurface As DRAVOLIOControlBase) As DRAVOLIOPresentationPageBuilder
        ' The two surfaces go into a two-column grid inside the split, below up to three
        ' narratives.
        Return NarrativeSurfaceGrid(narrative, secondaryNarrative, tertiaryNarrative, DRAVOLIOPresentationSurfaceKind.CollectionPair, 2, firstSurface, secondSurface)
    End Function

    Public Function NarrativeDataGridSurface(narrative As DRAVOLIOControlBase, secondaryNarrative As DRAVOLIOControlBase, surfaceHeader As DRAVOLIOControlBase, gridSurface As DRAVOLIOControlBase) As DRAVOLIOPresentationPageBuilder
        ' surfaceHeader takes the first stack slot and gets the header size; gridSurface takes the
        ' second slot and gets the DataGrid body size.
        Return NarrativeSurfaceStack(narrative, secondaryNarrative, DRAVOLIOPresentationSurfaceKind.DataGrid, surfaceHeader, gridSurface)
    End Function

    ''' <summary>
    ''' The split is created even when no narrative or control is given. Controls use
    ''' DRAVOLIOSize.Default rather than a surface-kind size, and null entries are skipped.
    ''' </summary>
    Public Function NarrativeControlInspectionSurface(narrative As DRAVOLIOControlBase, secondaryNarrative As DRAVOLIOControlBase, tertiaryNarrative As DRAVOLIOControlBase, ParamArray controls As DRAVOLIOControlBase()) As DRAVOLIOPresentationPageBuilder
        Dim split As DRAVOLIOApplicationSplitPaneLayoutBuilder = BeginNarrativeControlInspectionSplit(narrative, secondaryNarrative, tertiaryNarrative)
        If controls IsNot Nothing Then
            For Each control As DRAVOLIOControlBase In controls
                If control IsNot Nothing Then
                    split.AddSurface(control, DRAVOLIOSize.Default)
                End If
            Next
        End If
        Return Me
    End Function

    ''' <summary>
    ''' Returns the open split so that callers in this assembly can add further surfaces to it
    ''' themselves.
    ''' </summary>
    Friend Function BeginNarrativeControlInspectionSplit(narrative As DRAVOLIOControlBase, secondaryNarrative As DRAVOLIOControlBase, tertiaryNarrative As DRAVOLIOControlBase) As DRAVOLIOApplicationSplitPaneLayoutBuilder
        Return CreateNarrativeSplit(narrative, secondaryNarrative, tertiaryNarrative)
    End Function

    Private Function NarrativeSurfaceGrid(narrative As DRAVOLIOControlBase, secondaryNarrative As DRAVOLIOControlBase, tertiaryNarrative As DRAVOLIOControlBase, kind As DRAVOLIOPresentationSurfaceKind, columns As Integer, ParamArray surfaces As DRAVOLIOControlBase()) As DRAVOLIOPresentationPageBuilder
        ' A columns value of 0 or less is clamped to 1. The surfaces array is passed to
        ' AddSurfaceGrid without filtering, and the kind is mapped here rather than converted to a
        ' size.
        CreateNarrativeSplit(narrative, secondaryNarrative, tertiaryNarrative).AddSurfaceGrid(Math.Max(1, columns), ToApplicationSurfaceKind(kind), surfaces)
        Return Me
    End Function

    Private Function NarrativeSurfaceStack(narrative As DRAVOLIOControlBase, secondaryNarrative As DRAVOLIOControlBase, kind As DRAVOLIOPresentationSurfaceKind, ParamArray surfaces As DRAVOLIOControlBase()) As DRAVOLIOPresentationPageBuilder
        Dim split As DRAVOLIOApplicationSplitPaneLayoutBuilder = CreateNarrativeSplit(narrative, secondaryNarrative, Nothing)
        If surfaces IsNot Nothing Then
            Dim bodySize As DRAVOLIOSize = DRAVOLIOPresentationPageMetrics.BodySurfaceSize(kind)
            Dim index As Integer = 0
            ' The position in the array decides the size: slot 0 is the header and every later
            ' slot uses the body size. The index advances even past null slots, so for (Nothing,
            ' grid) the grid keeps the body size and is not promoted to header.
            For Each surface As DRAVOLIOControlBase In surfaces
                If surface IsNot Nothing Then
                    If index = 0 Then
                        split.AddSurface(surface, DRAVOLIOPresentationPageMetrics.SurfaceHeaderSize())
                    Else
                        split.AddSurface(surface, bodySize)
                    End If
                End If
                index += 1
            Next
        End If
        Return Me
    End Function

    Private Function CreateNarrativeSplit(narrative As DRAVOLIOControlBase, secondaryNarrative As DRAVOLIOControlBase, tertiaryNarrative As DRAVOLIOControlBase) As DRAVOLIOApplicationSplitPaneLayoutBuilder
        ' The split is created and given its gap even when all three narratives are Nothing, so
        ' callers always get a split to add surfaces to.
        Dim split As DRAVOLIOApplicationSplitPaneLayoutBuilder = _page.SplitPane()
        split.Gap(DRAVOLIOLayoutSpacing.Spacious)
        If narrative IsNot Nothing Then
            split.AddNarrative(narrative, DRAVOLIOPresentationPageMetrics.NarrativePaneSize())
        End If
        If secondaryNarrative IsNot Nothing Then
            split.AddNarrative(secondaryNarrative, DRAVOLIOPresentationPageMetrics.NarrativePaneSize())
        End If
        If tertiaryNarrative IsNot Nothing Then
            split.AddNarrative(tertiaryNarrative, DRAVOLIOPresentationPageMetrics.NarrativePaneSize())
        End If
        Return split
    End Function

    ''' <summary>
    ''' Must stay in step with the copy in DRAVOLIOPresentationPageMetrics, so grid surfaces and single
    ''' surfaces resolve the same kind. Unlisted kinds map to Standard.
    ''' </summary>
    Private Shared Function ToApplicationSurfaceKind(kind As DRAVOLIOPresentationSurfaceKind) As DRAVOLIOApplicationControlSurfaceSizeKind
        Select Case kind
            Case DRAVOLIOPresentationSurfaceKind.SelectionList
                Return DRAVOLIOApplicationControlSurfaceSizeKind.SelectionList
            Case DRAVOLIOPresentationSurfaceKind.CollectionPair
                Return DRAVOLIOApplicationControlSurfaceSizeKind.CollectionPair
            Case DRAVOLIOPresentationSurfaceKind.Tree
                Return DRAVOLIOApplicationControlSurfaceSizeKind.TreeSurface
            Case DRAVOLIOPresentationSurfaceKind.TileGallery
                Return DRAVOLIOApplicationControlSurfaceSizeKind.TileGallery
            Case DRAVOLIOPresentationSurfaceKind.DataGrid
                Return DRAVOLIOApplicationControlSurfaceSizeKind.DataGrid
            Case DRAVOLIOPresentationSurfaceKind.Document
                Return DRAVOLIOApplicationControlSurfaceSizeKind.Document
            Case DRAVOLIOPresentationSurfaceKind.Inspector
                Return DRAVOLIOApplicationControlSurfaceSizeKind.Inspector
            Case Else
                Return DRAVOLIOApplicationControlSurfaceSizeKind.Standard
        End Select
    End Function

    Public Function Grid(columns As Integer, Optional gap As DRAVOLIOLayoutSpacing = DRAVOLIOLayoutSpacing.Large) As DRAVOLIOApplicationLayoutGridBuilder
        ' The column count is passed through unchecked, unlike NarrativeSurfaceGrid, which clamps
        ' it. The returned grid builder ends the chain on this builder.
        Dim layoutGrid As DRAVOLIOApplicationLayoutGridBuilder = _page.Grid(columns)
        layoutGrid.Gap(gap)
        Return layoutGrid
    End Function

    Public Function Actions(configure As Action(Of DRAVOLIOApplicationActionGroupLayoutBuilder)) As DRAVOLIOPresentationPageBuilder
        ' Unlike the control methods, which skip Nothing, a missing configure delegate throws.
        If configure Is Nothing Then
            Throw New ArgumentNullException(NameOf(configure))
        End If
        _page.ActionGroup(configure)
        Return Me
    End Function

    Public Function FooterAction(control As DRAVOLIOControlBase, Optional sizeIntent As DRAVOLIOSize = Nothing) As DRAVOLIOPresentationPageBuilder
        If control IsNot Nothing Then
            ' Falls back to the footer size, which is based on Large rather than FillWidth.
            _page.FullWidth(control, If(sizeIntent, DRAVOLIOPresentationPageMetrics.FooterActionSize()))
        End If
        Return Me
    End Function

End Class

End Namespace
