' Describes a panel header as an immutable value: its size, density, title and subtitle text, icon
' and close-button options, and flags for decorative strokes. Every instance goes through the one
' constructor, including the shared None and those made by Create and the With and Copy methods,
' so size and density are normalized and text is trimmed on every path. Nothing is mutated in
' place: WithDensity, WithSize and WithCloseState all delegate to Copy, which builds a new spec
' from the current values plus the given overrides. The Layout property works out which
' arrangement of icon, title and subtitle the header uses from the stored flags and text.
Imports ZenleNor.Icons

Namespace ZenleNor.Rendering

    Friend NotInheritable Class DRAVOLIOPanelShellHeaderSpec

        ''' <summary>
        ''' Shared disabled header with size None, no icon and no close button; the layout engine
        ''' substitutes it when a panel spec carries no header.
        ''' </summary>
        Friend Shared ReadOnly Property None As DRAVOLIOPanelShellHeaderSpec
            Get
                Return _none
            End Get
        End Property

        Friend ReadOnly Property Size As DRAVOLIOPanelShellHeaderSize
            Get
                Return _Size
            End Get
        End Property

        Friend ReadOnly Property Density As DRAVOLIOPanelShellDensity
            Get
                Return _Density
            End Get
        End Property

        Friend ReadOnly Property Title As String
            Get
                Return _Title
            End Get
        End Property

        Friend ReadOnly Property Subtitle As String
            Get
                Return _Subtitle
            End Get
        End Property

        ''' <summary>
        ''' Already gated by size in the constructor, so this is False whenever Size is None, even
        ''' if True was requested.
        ''' </summary>
        Friend ReadOnly Property ShowIcon As Boolean
            Get
                Return _ShowIcon
            End Get
        End Property

        Friend ReadOnly Property IconKind As DRAVOLIOIconKind
            Get
                Return _IconKind
            End Get
        End Property

        Friend ReadOnly Property IconStyle As DRAVOLIOIconStyle
            Get
                Return _IconStyle
            End Get
        End Property

        Friend ReadOnly Property IconColorOverride As SkiaSharp.SKColor?
            Get
                Return _IconColorOverride
            End Get
        End Property

        Friend ReadOnly Property ShowCloseButton As Boolean
            Get
                Return _ShowCloseButton
            End Get
        End Property

        ''' <summary>
        ''' Hover and pressed state are kept as given regardless of ShowCloseButton or Size;
        ''' WithCloseState is the usual way to change them.
        ''' </summary>
        Friend ReadOnly Property CloseHover As Boolean
            Get
                Return _CloseHover
            End Get
        End Property

        Friend ReadOnly Property ClosePressed As Boolean
            Get
                Return _ClosePressed
            End Get
        End Property

        Friend ReadOnly Property DrawSeparator As Boolean
            Get
                Return _DrawSeparator
            End Get
        End Property

        Friend ReadOnly Property DrawGloss As Boolean
            Get
                Return _DrawGloss
            End Get
        End Property

        Friend ReadOnly Property DrawCrown As Boolean
            Get
                Return _DrawCrown
            End Get
        End Property

        Friend ReadOnly Property DrawSeam As Boolean
            Get
                Return _DrawSeam
            End Get
        End Property

        Friend ReadOnly Property DrawInnerRim As Boolean
            Get
                Return _DrawInnerRim
            End Get
        End Property

        ''' <summary>
        ''' Recomputed by ResolveLayout on every read rather than stored, so it always matches the
        ''' current flags and text.
        ''' </summary>
        Friend ReadOnly Property Layout As DRAVOLIOPanelShellHeaderLayout
            Get
                Return ResolveLayout()
            End Get
        End Property

        ''' <summary>
        ''' Whitespace-only text counts as absent, and the constructor trims, so a title of spaces
        ''' is stored as an empty string.
        ''' </summary>
        Friend ReadOnly Property HasTitle As Boolean
            Get
                Return Not String.IsNullOrWhiteSpace(Title)
            End Get
        End Property

        Friend ReadOnly Property HasSubtitle As Boolean
            Get
                Return Not String.IsNullOrWhiteSpace(Subtitle)
            End Get
        End Property

        ''' <summary>
        ''' Size is the only switch for the whole header: every other normalized size enables it.
        ''' </summary>
        Friend ReadOnly Property IsEnabled As Boolean
            Get
                Return Size <> DRAVOLIOPanelShellHeaderSize.None
            End Get
        End Property

        ''' <summary>
        ''' Single construction path for every instance; the defaults give an enabled Normal header
        ''' with no text, no icon and every decorative stroke on.
        ''' </summary>
        Friend Sub New(Optional size As DRAVOLIOPanelShellHeaderSize = DRAVOLIOPanelShellHeaderSize.Normal,
                       Optional density As DRAVOLIOPanelShellDensity = DRAVOLIOPanelShellDensity.Normal,
                       Optional title As String = "",
                       Optional subtitle As String = "",
                       Optional showIcon As Boolean = False,
                       Optional iconKind As DRAVOLIOIconKind = DRAVOLIOIconKind.Info,
                       Optional iconStyle As DRAVOLIOIconStyle = DRAVOLIOIconStyle.Outline,
                       Optional iconColorOverride As SkiaSharp.SKColor? = Nothing,
                       Optional showCloseButton As Boolean = False,
                       Optional closeHover As Boolean = False,
                       Optional closePressed As Boolean = False,
                       Optional drawSeparator As Boolean = True,
                       Optional drawGloss As Boolean = True,
                       Optional drawCrown As Boolean = True,
                       Optional drawSeam As Boolean = True,
                       Optional drawInnerRim As Boolean = True)

            ' Normalizing first turns an undefined enum value into Normal instead of storing it.
            ' The gating below uses the normalized size, so a bogus size leaves the icon and close
            ' button as requested.
            Dim safeSize As DRAVOLIOPanelShellHeaderSize = DRAVOLIOPanelShellValueNormalizer.NormalizeHeaderSize(size)
            Dim safeDensity As DRAVOLIOPanelShellDensity = DRAVOLIOPanelShellValueNormalizer.NormalizeDensity(density)

            _Size = safeSize
            _Density = safeDensity
            ' Nothing becomes an empty string and surrounding whitespace is removed, so Title and
            ' Subtitle are never Nothing.
            _Title = (If(title, String.Empty)).Trim()
            _Subtitle = (If(subtitle, String.Empty)).Trim()
            ' Icon and close button are forced off for a disabled header. Copy reads these back
            ' through the properties, so WithSize(None) followed by WithSize(Normal) leaves both
            ' off until they are requested again through Copy.
            _ShowIcon = showIcon AndAlso safeSize <> DRAVOLIOPanelShellHeaderSize.None
            _IconKind = iconKind
            _IconStyle = iconStyle
            _IconColorOverride = iconColorOverride
            _ShowCloseButton = showCloseButton AndAlso safeSize <> DRAVOLIOPanelShellHeaderSize.None
            _CloseHover = closeHover
            _ClosePressed = closePressed
            _DrawSeparator = drawSeparator
            _DrawGloss = drawGloss
            _DrawCrown = drawCrown
            _DrawSeam = drawSeam
            _DrawInnerRim = drawInnerRim
        End Sub

        ''' <summary>
        ''' Factory for the common case: outline icon style, no colour override, close button idle,
        ''' and all five decorative flags on.
        ''' </summary>
        Friend Shared Function Create(title As String,
                                      Optional subtitle As String = "",
                                      Optional iconKind As DRAVOLIOIconKind = DRAVOLIOIconKind.Info,
                                      Optional showIcon As Boolean = False,
                                      Optional showCloseButton As Boolean = False,
                                      Optional size As DRAVOLIOPanelShellHeaderSize = DRAVOLIOPanelShellHeaderSize.Normal,
                                      Optional density As DRAVOLIOPanelShellDensity = DRAVOLIOPanelShellDensity.Normal) As DRAVOLIOPanelShellHeaderSpec

            Return New DRAVOLIOPanelShellHeaderSpec(
            size,
            density,
            title,
            subtitle,
            showIcon,
            iconKind,
            DRAVOLIOIconStyle.Outline,
            Nothing,
            showCloseButton,
            False,
            False,
            True, True, True, True, True)
        End Function

        ''' <summary>
        ''' Normalizes before calling Copy, and the constructor normalizes again, so an out-of-range
        ''' density always ends up as Normal.
        ''' </summary>
        Friend Function WithDensity(value As DRAVOLIOPanelShellDensity) As DRAVOLIOPanelShellHeaderSpec
            Return Copy(density:=DRAVOLIOPanelShellValueNormalizer.NormalizeDensity(value))
        End Function

        Friend Function WithSize(value As DRAVOLIOPanelShellHeaderSize) As DRAVOLIOPanelShellHeaderSpec
            Return Copy(size:=DRAVOLIOPanelShellValueNormalizer.NormalizeHeaderSize(value))
        End Function

        ''' <summary>
        ''' Returns a new spec for pointer feedback, so the caller must keep the returned value for
        ''' the hover or pressed state to take effect.
        ''' </summary>
        Friend Function WithCloseState(isHover As Boolean, isPressed As Boolean) As DRAVOLIOPanelShellHeaderSpec
            Return Copy(closeHover:=isHover, closePressed:=isPressed)
        End Function

        ''' <summary>
        ''' Each Nothing argument keeps the current value. The colour override needs the separate
        ''' iconColorOverrideSet flag because Nothing is itself a meaningful override meaning no
        ''' colour: pass the flag as True with Nothing to clear the override, or with a colour to
        ''' set it.
        ''' </summary>
        Friend Function Copy(Optional size As DRAVOLIOPanelShellHeaderSize? = Nothing,
                             Optional density As DRAVOLIOPanelShellDensity? = Nothing,
                             Optional title As String = Nothing,
                             Optional subtitle As String = Nothing,
                             Optional showIcon As Boolean? = Nothing,
                             Optional iconKind As DRAVOLIOIconKind? = Nothing,
                             Optional iconStyle As DRAVOLIOIconStyle? = Nothing,
                             Optional iconColorOverride As SkiaSharp.SKColor? = Nothing,
                             Optional iconColorOverrideSet As Boolean = False,
                             Optional showCloseButton As Boolean? = Nothing,
                             Optional closeHover As Boolean? = Nothing,
                             Optional closePressed As Boolean? = Nothing,
                             Optional drawSeparator As Boolean? = Nothing,
                             Optional drawGloss As Boolean? = Nothing,
                             Optional drawCrown As Boolean? = Nothing,
                             Optional drawSeam As Boolean? = Nothing,
                             Optional drawInnerRim As Boolean? = Nothing) As DRAVOLIOPanelShellHeaderSpec

            Return New DRAVOLIOPanelShellHeaderSpec(
            If(size, Me.Size),
            If(density, Me.Density),
            If(title, Me.Title),
            If(subtitle, Me.Subtitle),
            If(showIcon, Me.ShowIcon),
            If(iconKind, Me.IconKind),
            If(iconStyle, Me.IconStyle),
            If(iconColorOverrideSet, iconColorOverride, Me.IconColorOverride),
            If(showCloseButton, Me.ShowCloseButton),
            If(closeHover, Me.CloseHover),
            If(closePressed, Me.ClosePressed),
            If(drawSeparator, Me.DrawSeparator),
            If(drawGloss, Me.DrawGloss),
            If(drawCrown, Me.DrawCrown),
            If(drawSeam, Me.DrawSeam),
            If(drawInnerRim, Me.DrawInnerRim))

        End Function

        ''' <summary>
        ''' Checks run from most specific to least: icon with subtitle, icon alone, subtitle alone,
        ''' then title. For example, ShowIcon True with subtitle "Ready" gives IconTitleSubtitle
        ''' even when the title is empty, because HasTitle is not tested on the icon paths.
        ''' </summary>
        Private Function ResolveLayout() As DRAVOLIOPanelShellHeaderLayout
            If Not IsEnabled Then
                Return DRAVOLIOPanelShellHeaderLayout.None
            End If

            If ShowIcon AndAlso HasSubtitle Then
                Return DRAVOLIOPanelShellHeaderLayout.IconTitleSubtitle
            End If

            If ShowIcon Then
                Return DRAVOLIOPanelShellHeaderLayout.IconTitle
            End If

            If HasSubtitle Then
                Return DRAVOLIOPanelShellHeaderLayout.TitleSubtitle
            End If

            ' An enabled header with neither icon nor subtitle resolves to TitleOnly whether or
            ' not a title is present, so the layout engine still gets a text area for it.
            If HasTitle Then
                Return DRAVOLIOPanelShellHeaderLayout.TitleOnly
            End If

            Return DRAVOLIOPanelShellHeaderLayout.TitleOnly
        End Function

        ''' <summary>
        ''' Built through the normal constructor like any other spec, so size None also forces
        ''' ShowIcon and ShowCloseButton off here.
        ''' </summary>
        Private Shared ReadOnly _none As New DRAVOLIOPanelShellHeaderSpec(
        DRAVOLIOPanelShellHeaderSize.None,
        DRAVOLIOPanelShellDensity.Normal,
        String.Empty,
        String.Empty,
        False,
        DRAVOLIOIconKind.Info,
        DRAVOLIOIconStyle.Outline,
        Nothing,
        False, False, False,
        True, True, True, True, True)

        ''' <summary>
        ''' Backing fields are assigned only in the constructor, which keeps each instance unchanged
        ''' once built.
        ''' </summary>
        Private _Size As DRAVOLIOPanelShellHeaderSize
        Private _Density As DRAVOLIOPanelShellDensity
        Private _Title As String
        Private _Subtitle As String
        Private _ShowIcon As Boolean
        Private _IconKind As DRAVOLIOIconKind
        Private _IconStyle As DRAVOLIOIconStyle
        Private _IconColorOverride As SkiaSharp.SKColor?
        Private _ShowCloseButton As Boolean
        Private _CloseHover As Boolean
        Private _ClosePressed As Boolean
        Private _DrawSeparator As Boolean
        Private _DrawGloss As Boolean
        Private _DrawCrown As Boolean
        Private _DrawSeam As Boolean
        Private _DrawInnerRim As Boolean

    End Class

End Namespace
