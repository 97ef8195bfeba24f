' Computes page-level layout values for application windows: where content starts below the top
' bar, the size used by each kind of control surface, and the padding, section spacing and maximum
' content width for each kind of page. Every size is resolved through
' DRAVOLIOLayoutSpacingResolver against a normalized size profile. The overloads that take a shell
' only check it for Nothing and then use DRAVOLIORuntimeSizeProfileService.Current. Results are
' returned as a DRAVOLIOApplicationPageLayoutProfile, whose constructor clamps the values.
Imports ZenleNor.Layout

Namespace ZenleNor.Application
    Friend NotInheritable Class DRAVOLIOApplicationLayoutPolicy
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The shell is only checked for Nothing; none of its state feeds into the result, which
        ''' depends only on the current runtime profile.
        ''' </summary>
        Friend Shared Function ResolveStandardTopBarContentTop(shell As DRAVOLIOApplicationWindowShell) As Single
            If shell Is Nothing Then Throw New ArgumentNullException("shell")
            Return ResolveStandardTopBarContentTop(DRAVOLIORuntimeSizeProfileService.Current)
        End Function

        ''' <summary>
        ''' The content top is the top bar's height for the profile plus the standard gap below it,
        ''' both resolved from the same normalized profile.
        ''' </summary>
        Friend Shared Function ResolveStandardTopBarContentTop(profile As DRAVOLIOSizeProfile) As Single
            Dim normalized As DRAVOLIOSizeProfile
            normalized = DRAVOLIOSizeProfile.Normalize(profile)
            Return DRAVOLIOComponentSizeContractTokens.ResolveApplicationTopBarHeight(normalized) + ResolveStandardTopBarContentGap(normalized)
        End Function

        ''' <summary>
        ''' The gap is the sum of two spacing tokens, Spacious plus Tight, each resolved separately
        ''' for the profile.
        ''' </summary>
        Friend Shared Function ResolveStandardTopBarContentGap(profile As DRAVOLIOSizeProfile) As Single
            Dim normalized As DRAVOLIOSizeProfile
            normalized = DRAVOLIOSizeProfile.Normalize(profile)
            Return DRAVOLIOLayoutSpacingResolver.Resolve(DRAVOLIOLayoutSpacing.Spacious, normalized) + DRAVOLIOLayoutSpacingResolver.Resolve(DRAVOLIOLayoutSpacing.Tight, normalized)
        End Function

        ''' <summary>
        ''' Height offsets are fixed token values and are not scaled by a size profile here.
        ''' TileGallery and Document share 168. Standard and undefined kinds get plain FillWidth.
        ''' </summary>
        Friend Shared Function ResolveControlSurfaceSize(kind As DRAVOLIOApplicationControlSurfaceSizeKind) As DRAVOLIOSize
            ' Each named kind pairs FillWidth with its own height-offset token. A kind added to
            ' the enum without a Case here falls through to plain FillWidth.
            Select Case NormalizeControlSurfaceSizeKind(kind)
                Case DRAVOLIOApplicationControlSurfaceSizeKind.SelectionList
                    Return DRAVOLIOSize.FillWidth.OffsetHeight(DRAVOLIOApplicationLayoutSizeTokens.ControlSurfaceSelectionListHeightOffsetDip)
                Case DRAVOLIOApplicationControlSurfaceSizeKind.CollectionPair
                    Return DRAVOLIOSize.FillWidth.OffsetHeight(DRAVOLIOApplicationLayoutSizeTokens.ControlSurfaceCollectionPairHeightOffsetDip)
                Case DRAVOLIOApplicationControlSurfaceSizeKind.TreeSurface
                    Return DRAVOLIOSize.FillWidth.OffsetHeight(DRAVOLIOApplicationLayoutSizeTokens.ControlSurfaceTreeHeightOffsetDip)
                Case DRAVOLIOApplicationControlSurfaceSizeKind.TileGallery
                    Return DRAVOLIOSize.FillWidth.OffsetHeight(DRAVOLIOApplicationLayoutSizeTokens.ControlSurfaceTileGalleryHeightOffsetDip)
                Case DRAVOLIOApplicationControlSurfaceSizeKind.Document
                    Return DRAVOLIOSize.FillWidth.OffsetHeight(DRAVOLIOApplicationLayoutSizeTokens.ControlSurfaceDocumentHeightOffsetDip)
                Case DRAVOLIOApplicationControlSurfaceSizeKind.Inspector
                    Return DRAVOLIOSize.FillWidth.OffsetHeight(DRAVOLIOApplicationLayoutSizeTokens.ControlSurfaceInspectorHeightOffsetDip)
                Case DRAVOLIOApplicationControlSurfaceSizeKind.VisualProof
                    Return DRAVOLIOSize.FillWidth.OffsetHeight(DRAVOLIOApplicationLayoutSizeTokens.ControlSurfaceVisualProofHeightOffsetDip)
                Case DRAVOLIOApplicationControlSurfaceSizeKind.DataGrid
                    Return DRAVOLIOSize.FillWidth.OffsetHeight(DRAVOLIOApplicationLayoutSizeTokens.ControlSurfaceDataGridHeightOffsetDip)
                Case Else
                    Return DRAVOLIOSize.FillWidth
            End Select
        End Function

        ''' <summary>
        ''' The current runtime profile is read twice, once inside ResolveStandardTopBarContentTop
        ''' and once here, so both values come from the same service.
        ''' </summary>
        Friend Shared Function ResolvePage(kind As DRAVOLIOApplicationPageLayoutKind, shell As DRAVOLIOApplicationWindowShell) As DRAVOLIOApplicationPageLayoutProfile
            If shell Is Nothing Then Throw New ArgumentNullException("shell")
            Return ResolvePage(kind, ResolveStandardTopBarContentTop(shell), DRAVOLIORuntimeSizeProfileService.Current)
        End Function

        ''' <summary>
        ''' The Standard settings are assigned first, and each kind then overrides only what
        ''' differs. For example, Dashboard changes only the width, to 936, while Surface drops the
        ''' maximum width entirely.
        ''' </summary>
        Friend Shared Function ResolvePage(kind As DRAVOLIOApplicationPageLayoutKind, contentTopLogical As Single, profile As DRAVOLIOSizeProfile) As DRAVOLIOApplicationPageLayoutProfile
            Dim normalized As DRAVOLIOSizeProfile
            Dim normalizedKind As DRAVOLIOApplicationPageLayoutKind
            Dim horizontalSpacing As DRAVOLIOLayoutSpacing
            Dim topSpacing As DRAVOLIOLayoutSpacing
            Dim bottomSpacing As DRAVOLIOLayoutSpacing
            Dim spacing As DRAVOLIOLayoutSpacing
            Dim contentWidth As Single
            Dim hasContentWidth As Boolean
            Dim horizontal As Single
            Dim top As Single
            Dim bottom As Single
            Dim sectionSpacing As Single
            Dim resolvedWidth As Single

            normalized = DRAVOLIOSizeProfile.Normalize(profile)
            normalizedKind = NormalizeKind(kind)
            horizontalSpacing = DRAVOLIOLayoutSpacing.Spacious
            topSpacing = DRAVOLIOLayoutSpacing.Large
            bottomSpacing = DRAVOLIOLayoutSpacing.Spacious
            spacing = DRAVOLIOLayoutSpacing.Large
            contentWidth = 780.0F
            hasContentWidth = True

            ' Some assignments repeat the defaults, such as Dashboard's Large top spacing, so
            ' those kinds differ from Standard only in the fields that actually change.
            Select Case normalizedKind
                Case DRAVOLIOApplicationPageLayoutKind.Dashboard
                    contentWidth = 936.0F
                    topSpacing = DRAVOLIOLayoutSpacing.Large
                Case DRAVOLIOApplicationPageLayoutKind.DenseData
                    horizontalSpacing = DRAVOLIOLayoutSpacing.Spacious
                    topSpacing = DRAVOLIOLayoutSpacing.Medium
                    contentWidth = 1080.0F
                Case DRAVOLIOApplicationPageLayoutKind.Editor
                    horizontalSpacing = DRAVOLIOLayoutSpacing.Spacious
                    topSpacing = DRAVOLIOLayoutSpacing.Medium
                    contentWidth = 980.0F
                Case DRAVOLIOApplicationPageLayoutKind.Surface
                    horizontalSpacing = DRAVOLIOLayoutSpacing.Large
                    topSpacing = DRAVOLIOLayoutSpacing.Medium
                    bottomSpacing = DRAVOLIOLayoutSpacing.Large
                    spacing = DRAVOLIOLayoutSpacing.Medium
                    contentWidth = 0.0F
                    hasContentWidth = False
                ' Standard, and any undefined kind that was normalized to it, ends up here with
                ' the 780 width.
                Case Else
                    contentWidth = 780.0F
            End Select

            horizontal = DRAVOLIOLayoutSpacingResolver.Resolve(horizontalSpacing, normalized)
            ' A negative content top counts as 0, so the top padding is then just the resolved top
            ' spacing. A positive top shifts content down by that amount before the spacing is
            ' added.
            top = Math.Max(0.0F, contentTopLogical) + DRAVOLIOLayoutSpacingResolver.Resolve(topSpacing, normalized)
            bottom = DRAVOLIOLayoutSpacingResolver.Resolve(bottomSpacing, normalized)
            sectionSpacing = DRAVOLIOLayoutSpacingResolver.Resolve(spacing, normalized)
            resolvedWidth = 0.0F
            ' Only kinds with a maximum width scale it; Surface keeps 0 and passes False, so it
            ' gets no maximum.
            If hasContentWidth Then resolvedWidth = DRAVOLIOLayoutSpacingResolver.ScaleWidth(contentWidth, normalized)
            ' The horizontal spacing is used for both the left and right insets, giving symmetric
            ' side padding.
            Return New DRAVOLIOApplicationPageLayoutProfile(New DRAVOLIOLayoutInset(horizontal, top, horizontal, bottom), sectionSpacing, resolvedWidth, hasContentWidth)
        End Function

        Private Shared Function NormalizeControlSurfaceSizeKind(kind As DRAVOLIOApplicationControlSurfaceSizeKind) As DRAVOLIOApplicationControlSurfaceSizeKind
            If [Enum].IsDefined(GetType(DRAVOLIOApplicationControlSurfaceSizeKind), kind) Then Return kind
            Return DRAVOLIOApplicationControlSurfaceSizeKind.Standard
        End Function

        Private Shared Function NormalizeKind(kind As DRAVOLIOApplicationPageLayoutKind) As DRAVOLIOApplicationPageLayoutKind
            If [Enum].IsDefined(GetType(DRAVOLIOApplicationPageLayoutKind), kind) Then Return kind
            Return DRAVOLIOApplicationPageLayoutKind.Standard
        End Function
    End Class

    ''' <summary>
    ''' Holds the page metrics as values that are set once in the constructor and exposed only
    ''' through read-only properties.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOApplicationPageLayoutProfile
        Private _Padding As DRAVOLIOLayoutInset
        Private _Spacing As Single
        Private _MaxContentWidth As Single
        Private _HasMaxContentWidth As Boolean

        ''' <summary>
        ''' Spacing and maximum width are clamped to zero or above. The padding is stored as given.
        ''' </summary>
        Friend Sub New(paddingValue As DRAVOLIOLayoutInset, spacingValue As Single, maxContentWidthValue As Single, hasMaxContentWidthValue As Boolean)
            _Padding = paddingValue
            _Spacing = Math.Max(0.0F, spacingValue)
            _MaxContentWidth = Math.Max(0.0F, maxContentWidthValue)
            ' This reads the MaxContentWidth property, which returns the field already clamped on
            ' the previous line, so this assignment must stay after it. The flag is True only when
            ' it was requested and the clamped width is positive.
            _HasMaxContentWidth = hasMaxContentWidthValue AndAlso MaxContentWidth > 0.0F
        End Sub

        Friend ReadOnly Property Padding As DRAVOLIOLayoutInset
            Get
                Return _Padding
            End Get
        End Property

        Friend ReadOnly Property Spacing As Single
            Get
                Return _Spacing
            End Get
        End Property

        Friend ReadOnly Property MaxContentWidth As Single
            Get
                Return _MaxContentWidth
            End Get
        End Property

        Friend ReadOnly Property HasMaxContentWidth As Boolean
            Get
                Return _HasMaxContentWidth
            End Get
        End Property
    End Class
End Namespace
