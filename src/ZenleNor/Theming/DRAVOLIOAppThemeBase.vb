' Holds one app theme's id, display name and version, together with two composed objects: one for
' the foundation contract and one for the family contract. The class implements all three
' interfaces itself. The constructor validates the whole set through
' ThemeValidator.ValidateComposition before storing anything, and trims the id and display name on
' the way in. Every foundation and family property then forwards to the matching member of the
' stored object on each read, with no caching, so a derived theme is defined by the objects it
' passes in. Because of this, DRAVOLIOAppThemeContracts can cast any instance of this class to
' either contract without failing.
Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports ZenleNor.Scroll.Theming

Namespace ZenleNor.Theming
    ''' <summary>
    ''' Base for every app theme. Its only constructor is Friend, so only classes in this assembly
    ''' can derive from it. DRAVOLIOAppThemeContracts throws for a theme that does not implement
    ''' IJalriRexFoundation and IJalriRexFamilies, and this base implements both.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Public MustInherit Class DRAVOLIOAppThemeBase
        Implements IMASAppTheme, IJalriRexFoundation, IJalriRexFamilies

        ''' <summary>
        ''' Trimmed copy of the constructor's id. ThemeManager trims again and compares ids ignoring
        ''' case, so ' Ocean ' and 'ocean' end up as the same registration key there.
        ''' </summary>
        Private ReadOnly _id As String
        ''' <summary>
        ''' Trimmed display name, shown by DisplayName and by ToString.
        ''' </summary>
        Private ReadOnly _displayName As String
        ''' <summary>
        ''' Stored exactly as passed; no range check is made in this class.
        ''' </summary>
        Private ReadOnly _version As Integer

        ' These stay non-public because controls should consume the platform
        ' resolver layer instead of binding directly to the theme contracts.
        Private ReadOnly _foundation As IJalriRexFoundation
        ''' <summary>
        ''' Paired with _foundation above. Both are set once in the constructor and are ReadOnly, so
        ''' the forwarding getters always reach the same two objects for the life of the theme.
        ''' </summary>
        Private ReadOnly _families As IJalriRexFamilies

        ''' <summary>
        ''' Stores theme metadata and the internal roll-up contracts exposed by
        ''' the application-theme definition.
        ''' </summary>
        Friend Sub New(id As String,
                       displayName As String,
                       version As Integer,
                       foundation As IJalriRexFoundation,
                       families As IJalriRexFamilies)

            ' Validation comes first, so a rejected composition throws before any field is
            ' assigned. The Trim calls below dereference id and displayName, so a Nothing that
            ' passed this call would surface there as a NullReferenceException.
            ThemeValidator.ValidateComposition(
                id:=id,
                displayName:=displayName,
                version:=version,
                foundation:=foundation,
                families:=families
            )

            ' Leading and trailing whitespace is dropped: an id of '  green-ocean ' is stored and
            ' reported as 'green-ocean'.
            _id = id.Trim()
            _displayName = displayName.Trim()
            _version = version

            ' The objects are kept by reference. Whatever they return at the moment a property is
            ' read is what callers of this theme see.
            _foundation = foundation
            _families = families
        End Sub

#Region "IMASAppTheme"

        ''' <inheritdoc/>
        Public ReadOnly Property Id As String Implements IMASAppTheme.Id
            Get
                ' Returns the trimmed id, which ThemeManager uses as the registration key after
                ' trimming it again and matching without regard to case.
                Return _id
            End Get
        End Property

        ''' <inheritdoc/>
        Public ReadOnly Property DisplayName As String Implements IMASAppTheme.DisplayName
            Get
                ' Trimmed at construction, so this matches the text ToString shows.
                Return _displayName
            End Get
        End Property

        ''' <inheritdoc/>
        Public ReadOnly Property Version As Integer Implements IMASAppTheme.Version
            Get
                Return _version
            End Get
        End Property

#End Region

#Region "IJalriRexFoundation"

        ''' <inheritdoc/>
        Friend ReadOnly Property Background As IMASBackgroundTheme Implements IJalriRexFoundation.Background
            Get
                ' Each getter here is Friend, so code outside the assembly can reach it only
                ' through the IJalriRexFoundation interface. The value is read from _foundation on
                ' every call rather than captured at construction.
                Return _foundation.Background
            End Get
        End Property

        ''' <inheritdoc/>
        Friend ReadOnly Property Brand As IMASBrandTheme Implements IJalriRexFoundation.Brand
            Get
                Return _foundation.Brand
            End Get
        End Property

        ''' <inheritdoc/>
        Friend ReadOnly Property Neutrals As IMASNeutralTheme Implements IJalriRexFoundation.Neutrals
            Get
                Return _foundation.Neutrals
            End Get
        End Property

        ''' <inheritdoc/>
        Friend ReadOnly Property Semantics As IMASSemanticTheme Implements IJalriRexFoundation.Semantics
            Get
                Return _foundation.Semantics
            End Get
        End Property

        ''' <inheritdoc/>
        Friend ReadOnly Property TextColors As IMASTextColorTheme Implements IJalriRexFoundation.TextColors
            Get
                Return _foundation.TextColors
            End Get
        End Property

        ''' <inheritdoc/>
        Friend ReadOnly Property Interaction As IMelneZaTheme Implements IJalriRexFoundation.Interaction
            Get
                ' Interaction and the two Tal interaction getters share the type IMelneZaTheme, so
                ' only the member names keep them apart. A getter forwarding to the wrong one of
                ' them still compiles.
                Return _foundation.Interaction
            End Get
        End Property

        ''' <inheritdoc/>
        Friend ReadOnly Property TalNeutralInteraction As IMelneZaTheme Implements IJalriRexFoundation.TalNeutralInteraction
            Get
                Return _foundation.TalNeutralInteraction
            End Get
        End Property

        ''' <inheritdoc/>
        Friend ReadOnly Property TalPrimaryInteraction As IMelneZaTheme Implements IJalriRexFoundation.TalPrimaryInteraction
            Get
                Return _foundation.TalPrimaryInteraction
            End Get
        End Property

        ''' <inheritdoc/>
        Friend ReadOnly Property Surface As IMASFoundationSurfaceTheme Implements IJalriRexFoundation.Surface
            Get
                Return _foundation.Surface
            End Get
        End Property

        ''' <inheritdoc/>
        Friend ReadOnly Property TalNeutralSurface As DRAVOLIOButtonSurfaceTheme Implements IJalriRexFoundation.TalNeutralSurface
            Get
                ' The four button-surface getters from here on all return
                ' DRAVOLIOButtonSurfaceTheme, so the compiler cannot catch a getter forwarding to
                ' the wrong surface. Each must map to the member of the same name.
                Return _foundation.TalNeutralSurface
            End Get
        End Property

        ''' <inheritdoc/>
        Friend ReadOnly Property TalPrimarySurface As DRAVOLIOButtonSurfaceTheme Implements IJalriRexFoundation.TalPrimarySurface
            Get
                Return _foundation.TalPrimarySurface
            End Get
        End Property

        ''' <inheritdoc/>
        Friend ReadOnly Property DravolioNeutralSurface As DRAVOLIOButtonSurfaceTheme Implements IJalriRexFoundation.DravolioNeutralSurface
            Get
                Return _foundation.DravolioNeutralSurface
            End Get
        End Property

        ''' <inheritdoc/>
        Friend ReadOnly Property DravolioPrimarySurface As DRAVOLIOButtonSurfaceTheme Implements IJalriRexFoundation.DravolioPrimarySurface
            Get
                Return _foundation.DravolioPrimarySurface
            End Get
        End Property

        ''' <inheritdoc/>
        Friend ReadOnly Property DravolioSubtleSurface As DRAVOLIOButtonSurfaceTheme Implements IJalriRexFoundation.DravolioSubtleSurface
            Get
                Return _foundation.DravolioSubtleSurface
            End Get
        End Property

#End Region

#Region "IJalriRexFamilies"

        ''' <inheritdoc/>
        Friend ReadOnly Property SelectorItem As IMASSelectorItemTheme Implements IJalriRexFamilies.SelectorItem
            Get
                ' The family getters follow the same pattern as the foundation ones: they read
                ' _families on every call and never substitute a default.
                Return _families.SelectorItem
            End Get
        End Property

        ''' <inheritdoc/>
        Friend ReadOnly Property List As IMASListTheme Implements IJalriRexFamilies.List
            Get
                Return _families.List
            End Get
        End Property

        ''' <inheritdoc/>
        Friend ReadOnly Property Input As IMASInputTheme Implements IJalriRexFamilies.Input
            Get
                Return _families.Input
            End Get
        End Property

        ''' <inheritdoc/>
        Friend ReadOnly Property Tile As IMASTileTheme Implements IJalriRexFamilies.Tile
            Get
                Return _families.Tile
            End Get
        End Property

        ''' <inheritdoc/>
        Friend ReadOnly Property Buttons As IMASButtonTheme Implements IJalriRexFamilies.Buttons
            Get
                Return _families.Buttons
            End Get
        End Property

        ''' <inheritdoc/>
        Friend ReadOnly Property Cards As IMASCardsTheme Implements IJalriRexFamilies.Cards
            Get
                Return _families.Cards
            End Get
        End Property

        ''' <inheritdoc/>
        Friend ReadOnly Property Media As IMASMediaTheme Implements IJalriRexFamilies.Media
            Get
                Return _families.Media
            End Get
        End Property

        ''' <inheritdoc/>
        Friend ReadOnly Property Menu As IMASMenuTheme Implements IJalriRexFamilies.Menu
            Get
                Return _families.Menu
            End Get
        End Property

        ''' <inheritdoc/>
        Friend ReadOnly Property Scroll As IMASScrollTheme Implements IJalriRexFamilies.Scroll
            Get
                Return _families.Scroll
            End Get
        End Property

        ''' <inheritdoc/>
        Friend ReadOnly Property TopBar As ZenleNor.TopBar.Theming.IMASTopBarTheme Implements IJalriRexFamilies.TopBar
            Get
                ' The TopBar theme type lives in ZenleNor.TopBar.Theming, which this file does not
                ' import, hence the qualified name.
                Return _families.TopBar
            End Get
        End Property

        ''' <inheritdoc/>
        Friend ReadOnly Property Progress As IMASProgressTheme Implements IJalriRexFamilies.Progress
            Get
                Return _families.Progress
            End Get
        End Property

        ''' <inheritdoc/>
        Friend ReadOnly Property SegmentedControl As IMASSegmentedControlTheme Implements IJalriRexFamilies.SegmentedControl
            Get
                Return _families.SegmentedControl
            End Get
        End Property

        ''' <inheritdoc/>
        Friend ReadOnly Property Toast As IMASToastTheme Implements IJalriRexFamilies.Toast
            Get
                Return _families.Toast
            End Get
        End Property

        ''' <inheritdoc/>
        Friend ReadOnly Property Tooltip As IMASTooltipTheme Implements IJalriRexFamilies.Tooltip
            Get
                Return _families.Tooltip
            End Get
        End Property

        ''' <inheritdoc/>
        Friend ReadOnly Property CheckBox As IMASCheckBoxTheme Implements IJalriRexFamilies.CheckBox
            Get
                Return _families.CheckBox
            End Get
        End Property

        ''' <inheritdoc/>
        Friend ReadOnly Property RadioButton As IMASRadioButtonTheme Implements IJalriRexFamilies.RadioButton
            Get
                Return _families.RadioButton
            End Get
        End Property

        ''' <inheritdoc/>
        Friend ReadOnly Property ToggleSwitch As IMASToggleSwitchTheme Implements IJalriRexFamilies.ToggleSwitch
            Get
                Return _families.ToggleSwitch
            End Get
        End Property

        ''' <inheritdoc/>
        Friend ReadOnly Property Tabs As IMASTabTheme Implements IJalriRexFamilies.Tabs
            Get
                Return _families.Tabs
            End Get
        End Property

        ''' <inheritdoc/>
        Friend ReadOnly Property PanelShell As IMASPanelShellTheme Implements IJalriRexFamilies.PanelShell
            Get
                Return _families.PanelShell
            End Get
        End Property

        ''' <inheritdoc/>
        Friend ReadOnly Property FrameSurface As IMASFrameSurfaceTheme Implements IJalriRexFamilies.FrameSurface
            Get
                Return _families.FrameSurface
            End Get
        End Property

        ''' <inheritdoc/>
        Friend ReadOnly Property SurfaceChrome As IMASSurfaceChromeTheme Implements IJalriRexFamilies.SurfaceChrome
            Get
                Return _families.SurfaceChrome
            End Get
        End Property

        ''' <inheritdoc/>
        Friend ReadOnly Property ColorPicker As IMASColorPickerTheme Implements IJalriRexFamilies.ColorPicker
            Get
                Return _families.ColorPicker
            End Get
        End Property

        ''' <inheritdoc/>
        Friend ReadOnly Property GroupBox As IMASGroupBoxTheme Implements IJalriRexFamilies.GroupBox
            Get
                Return _families.GroupBox
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Builds a label from the trimmed fields. For example, display name 'Green Ocean', id
        ''' 'green-ocean' and version 3 give 'Green Ocean (Id=green-ocean, Version=3)'.
        ''' </summary>
        Public Overrides Function ToString() As String
            ' Reads only the three metadata fields, so it never calls into the foundation or
            ' family objects.
            Return $"{_displayName} (Id={_id}, Version={_version})"
        End Function

    End Class
End Namespace
