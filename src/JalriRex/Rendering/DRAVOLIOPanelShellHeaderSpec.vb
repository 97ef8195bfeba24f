' Holds the immutable description of a panel shell header: its size, density, title and subtitle,
' icon options, close-button flags and interaction state, and a set of decoration switches. Values
' are fixed at construction. WithDensity, WithSize and WithCloseState all go through Copy, which
' builds a new instance and takes every argument left as Nothing from the current one. The
' constructor masks ShowIcon and ShowCloseButton off when the size is None, and Copy carries those
' stored values forward, so a flag cleared by a None size stays off after a later WithSize. The
' Layout property classifies the header by size, icon and text.
Option Strict On
Option Explicit On


Imports JalriRex.Icons

Namespace JalriRex.Rendering

    Public NotInheritable Class DRAVOLIOPanelShellHeaderSpec

        Private ReadOnly _Size As DRAVOLIOPanelShellHeaderSize
        Private ReadOnly _Density As DRAVOLIOPanelShellDensity
        Private ReadOnly _Title As String
        Private ReadOnly _Subtitle As String
        Private ReadOnly _ShowIcon As Boolean
        Private ReadOnly _IconKind As DRAVOLIOIconKind
        Private ReadOnly _IconStyle As DRAVOLIOIconStyle
        ''' <summary>
        ''' Nothing means the theme icon colour is used; only Copy with iconColorOverrideSet can put
        ''' Nothing back.
        ''' </summary>
        Private ReadOnly _IconColorOverride As SkiaSharp.SKColor?
        Private ReadOnly _ShowCloseButton As Boolean
        ''' <summary>
        ''' Hover and pressed are plain data here; the header painter turns them into an overlay,
        ''' with pressed taking precedence.
        ''' </summary>
        Private ReadOnly _CloseHover As Boolean
        Private ReadOnly _ClosePressed As Boolean
        Private ReadOnly _DrawSeparator As Boolean
        Private ReadOnly _DrawGloss As Boolean
        Private ReadOnly _DrawCrown As Boolean
        Private ReadOnly _DrawSeam As Boolean
        Private ReadOnly _DrawInnerRim As Boolean

        ''' <summary>
        ''' The shared None spec has size None, so IsEnabled is false and its masked ShowIcon and
        ''' ShowCloseButton are false. Its decoration flags are all True, so a header later given a
        ''' size through WithSize draws the separator and gloss by default.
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
            False,
            False,
            False,
            True,
            True,
            True,
            True,
            True
        )

        ''' <summary>
        ''' This returns one shared instance; every change goes through Copy, so callers cannot
        ''' alter it.
        ''' </summary>
        Public Shared ReadOnly Property None As DRAVOLIOPanelShellHeaderSpec
            Get
                Return _none
            End Get
        End Property

        Public ReadOnly Property Size As DRAVOLIOPanelShellHeaderSize
            Get
                Return _Size
            End Get
        End Property

        Public ReadOnly Property Density As DRAVOLIOPanelShellDensity
            Get
                Return _Density
            End Get
        End Property

        Public ReadOnly Property Title As String
            Get
                Return _Title
            End Get
        End Property

        Public ReadOnly Property Subtitle As String
            Get
                Return _Subtitle
            End Get
        End Property

        Public ReadOnly Property ShowIcon As Boolean
            Get
                Return _ShowIcon
            End Get
        End Property

        Public ReadOnly Property IconKind As DRAVOLIOIconKind
            Get
                Return _IconKind
            End Get
        End Property

        Public ReadOnly Property IconStyle As DRAVOLIOIconStyle
            Get
                Return _IconStyle
            End Get
        End Property

        Public ReadOnly Property IconColorOverride As SkiaSharp.SKColor?
            Get
                Return _IconColorOverride
            End Get
        End Property

        Public ReadOnly Property ShowCloseButton As Boolean
            Get
                Return _ShowCloseButton
            End Get
        End Property

        Public ReadOnly Property CloseHover As Boolean
            Get
                Return _CloseHover
            End Get
        End Property

        Public ReadOnly Property ClosePressed As Boolean
            Get
                Return _ClosePressed
            End Get
        End Property

        Public ReadOnly Property DrawSeparator As Boolean
            Get
                Return _DrawSeparator
            End Get
        End Property

        Public ReadOnly Property DrawGloss As Boolean
            Get
                Return _DrawGloss
            End Get
        End Property

        Public ReadOnly Property DrawCrown As Boolean
            Get
                Return _DrawCrown
            End Get
        End Property

        Public ReadOnly Property DrawSeam As Boolean
            Get
                Return _DrawSeam
            End Get
        End Property

        Public ReadOnly Property DrawInnerRim As Boolean
            Get
                Return _DrawInnerRim
            End Get
        End Property

        ''' <summary>
        ''' The layout is computed from the current values on every read and is not cached.
        ''' </summary>
        Friend ReadOnly Property Layout As DRAVOLIOPanelShellHeaderLayout
            Get
                Return ResolveLayout()
            End Get
        End Property

        ''' <summary>
        ''' A whitespace-only title counts as missing, matching the painter's IsNullOrWhiteSpace
        ''' check before drawing.
        ''' </summary>
        Public ReadOnly Property HasTitle As Boolean
            Get
                Return Not String.IsNullOrWhiteSpace(Title)
            End Get
        End Property

        Public ReadOnly Property HasSubtitle As Boolean
            Get
                Return Not String.IsNullOrWhiteSpace(Subtitle)
            End Get
        End Property

        ''' <summary>
        ''' A header exists exactly when its size is not None, so the None spec returns false here.
        ''' </summary>
        Public ReadOnly Property IsEnabled As Boolean
            Get
                Return Size <> DRAVOLIOPanelShellHeaderSize.None
            End Get
        End Property

        Public Sub New(
        Optional size As DRAVOLIOPanelShellHeaderSize = DRAVOLIOPanelShellHeaderSize.Normal,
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
        Optional drawInnerRim As Boolean = True
    )
            _Size = size
            _Density = density
            ' Nothing texts become empty strings, so Title and Subtitle are never Nothing.
            _Title = If(title, String.Empty)
            _Subtitle = If(subtitle, String.Empty)
            ' The icon and the close button are forced off for a None size; for example, size None
            ' with showIcon True stores False.
            _ShowIcon = showIcon AndAlso size <> DRAVOLIOPanelShellHeaderSize.None
            _IconKind = iconKind
            _IconStyle = iconStyle
            _IconColorOverride = iconColorOverride
            _ShowCloseButton = showCloseButton AndAlso size <> DRAVOLIOPanelShellHeaderSize.None
            _CloseHover = closeHover
            _ClosePressed = closePressed
            _DrawSeparator = drawSeparator
            _DrawGloss = drawGloss
            _DrawCrown = drawCrown
            _DrawSeam = drawSeam
            _DrawInnerRim = drawInnerRim
        End Sub

        Public Shared Function Create(
        title As String,
        Optional subtitle As String = "",
        Optional iconKind As DRAVOLIOIconKind = DRAVOLIOIconKind.Info,
        Optional showIcon As Boolean = False,
        Optional showCloseButton As Boolean = False,
        Optional size As DRAVOLIOPanelShellHeaderSize = DRAVOLIOPanelShellHeaderSize.Normal,
        Optional density As DRAVOLIOPanelShellDensity = DRAVOLIOPanelShellDensity.Normal
    ) As DRAVOLIOPanelShellHeaderSpec
            ' Only the first eleven arguments are passed. The five decoration flags keep their
            ' True defaults, and the icon style is always Outline with no colour override.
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
            False
        )
        End Function

        Public Function WithDensity(value As DRAVOLIOPanelShellDensity) As DRAVOLIOPanelShellHeaderSpec
            Return Copy(density:=value)
        End Function

        Public Function WithSize(value As DRAVOLIOPanelShellHeaderSize) As DRAVOLIOPanelShellHeaderSpec
            Return Copy(size:=value)
        End Function

        ''' <summary>
        ''' Returns a copy with only the two close interaction flags replaced; this instance is
        ''' unchanged.
        ''' </summary>
        Public Function WithCloseState(isHover As Boolean, isPressed As Boolean) As DRAVOLIOPanelShellHeaderSpec
            Return Copy(closeHover:=isHover, closePressed:=isPressed)
        End Function

        ''' <summary>
        ''' Each Nothing argument keeps the current value. A Nothing colour cannot mean "clear", so
        ''' the override is replaced only when iconColorOverrideSet is True;
        ''' Copy(iconColorOverride:=Nothing, iconColorOverrideSet:=True) removes it.
        ''' </summary>
        Public Function Copy(
        Optional size As DRAVOLIOPanelShellHeaderSize? = Nothing,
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
        Optional drawInnerRim As Boolean? = Nothing
    ) As DRAVOLIOPanelShellHeaderSpec
            ' A Nothing title or subtitle keeps the old text, so clearing one takes an empty
            ' string. The stored ShowIcon and ShowCloseButton were masked by the old size and are
            ' masked again against the new one.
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
            If(drawInnerRim, Me.DrawInnerRim)
        )
        End Function

        ''' <summary>
        ''' Checks run from most to least specific: icon with subtitle, icon alone, subtitle alone,
        ''' then title.
        ''' </summary>
        Private Function ResolveLayout() As DRAVOLIOPanelShellHeaderLayout
            If Not IsEnabled Then
                Return DRAVOLIOPanelShellHeaderLayout.None
            End If

            ' An icon with a subtitle selects IconTitleSubtitle even when the title is blank.
            If ShowIcon AndAlso HasSubtitle Then
                Return DRAVOLIOPanelShellHeaderLayout.IconTitleSubtitle
            End If

            If ShowIcon Then
                Return DRAVOLIOPanelShellHeaderLayout.IconTitle
            End If

            If HasSubtitle Then
                Return DRAVOLIOPanelShellHeaderLayout.TitleSubtitle
            End If

            If HasTitle Then
                Return DRAVOLIOPanelShellHeaderLayout.TitleOnly
            End If

            ' With no icon, subtitle or title, an enabled header still gets TitleOnly, the same
            ' result as the title branch above.
            Return DRAVOLIOPanelShellHeaderLayout.TitleOnly
        End Function

    End Class


End Namespace
