Imports JalriRex.Theming
Imports JalriRex.TopBar.Theming
Imports JalriRex.Scroll.Theming

Namespace JalriRex.Theming
    ''' <summary>
    ''' Base for concrete themes. A theme is a foundation of shared colours, interaction states and
    ''' surfaces, plus a set of per-control families, and every IAppTheme member forwards to one of
    ''' the two.
    ''' </summary>
    Public MustInherit Class AppThemeBase
        Implements IAppTheme

        ''' <summary>
        ''' All fields are ReadOnly, so a theme never changes its composition after construction,
        ''' and a different look needs a new instance.
        ''' </summary>
        Private ReadOnly _id As String
        ''' <summary>
        ''' Holds the display name after trimming; DisplayName returns it and ToString puts it
        ''' first, so padding that was passed to the constructor never reaches either.
        ''' </summary>
        Private ReadOnly _displayName As String
        ''' <summary>
        ''' Kept exactly as passed. This class applies no range or normalisation of its own, so any
        ''' limit on the number comes only from ThemeValidator.ValidateComposition.
        ''' </summary>
        Private ReadOnly _version As Integer
        ''' <summary>
        ''' The one source for Background through DravolioSubtleSurface. The field is never
        ''' reassigned, so every call to those properties asks this same foundation object.
        ''' </summary>
        Private ReadOnly _foundation As IThemeFoundation
        ''' <summary>
        ''' The one source for SelectorItem through GroupBox, the per-control part of the theme.
        ''' Like the foundation, it is fixed for the life of the instance.
        ''' </summary>
        Private ReadOnly _families As IThemeFamilies

        ''' <summary>
        ''' Protected, so only a derived theme can run this; a concrete theme passes its own id,
        ''' name, version, foundation and families up through its New, and the same five-argument
        ''' check applies to each of them.
        ''' </summary>
        Protected Sub New(
            id As String,
            displayName As String,
            version As Integer,
            foundation As IThemeFoundation,
            families As IThemeFamilies
        )
            ' The check runs before any field is set or any string is trimmed, so a combination
            ' that fails it never yields an instance.
            ThemeValidator.ValidateComposition(id, displayName, version, foundation, families)
            ' Id and DisplayName are stored trimmed, so "  dark " is kept as "dark". Compare
            ' against Id rather than the raw argument.
            _id = id.Trim()
            ' Trimming changes only the stored copy, so a display name passed as " Dark " is shown
            ' as "Dark" by DisplayName and by ToString.
            _displayName = displayName.Trim()
            _version = version
            ' The two parts are stored as given. This constructor reads none of their members
            ' itself, so their values are first asked for when a forwarding property is called.
            _foundation = foundation
            _families = families
        End Sub

        ''' <summary>
        ''' Returns the trimmed id, so two themes built from "dark" and " dark" report the same Id
        ''' even though their raw arguments differ.
        ''' </summary>
        Public ReadOnly Property Id As String Implements IAppTheme.Id
            Get
                Return _id
            End Get
        End Property

        ''' <summary>
        ''' Returns the trimmed display name, never the argument as passed.
        ''' </summary>
        Public ReadOnly Property DisplayName As String Implements IAppTheme.DisplayName
            Get
                Return _displayName
            End Get
        End Property

        ''' <summary>
        ''' Returns the version unchanged; nothing here compares it with other themes or increments
        ''' it.
        ''' </summary>
        Public ReadOnly Property Version As Integer Implements IAppTheme.Version
            Get
                Return _version
            End Get
        End Property

        ''' <summary>
        ''' Background through DravolioSubtleSurface are read from the foundation on every call, and
        ''' this class keeps no value of its own.
        ''' </summary>
        Public ReadOnly Property Background As IBackgroundTheme Implements IAppTheme.Background
            Get
                ' No caching. If the foundation builds a new object on each read, two reads of
                ' Background can return different instances.
                Return _foundation.Background
            End Get
        End Property

        Public ReadOnly Property Brand As IBrandTheme Implements IAppTheme.Brand
            Get
                Return _foundation.Brand
            End Get
        End Property

        Public ReadOnly Property Neutrals As INeutralTheme Implements IAppTheme.Neutrals
            Get
                Return _foundation.Neutrals
            End Get
        End Property

        Public ReadOnly Property Semantics As ISemanticTheme Implements IAppTheme.Semantics
            Get
                Return _foundation.Semantics
            End Get
        End Property

        Public ReadOnly Property TextColors As ITextColorTheme Implements IAppTheme.TextColors
            Get
                Return _foundation.TextColors
            End Get
        End Property

        Public ReadOnly Property Interaction As IInteractionTheme Implements IAppTheme.Interaction
            Get
                ' This is the general interaction entry; the Tal-specific interaction entries that
                ' follow are read from their own foundation members and do not fall back to this
                ' one.
                Return _foundation.Interaction
            End Get
        End Property

        ''' <summary>
        ''' The Tal and Dravolio entries are separate foundation members, each forwarded unchanged.
        ''' </summary>
        Public ReadOnly Property TalNeutralInteraction As IInteractionTheme Implements IAppTheme.TalNeutralInteraction
            Get
                Return _foundation.TalNeutralInteraction
            End Get
        End Property

        Public ReadOnly Property TalPrimaryInteraction As IInteractionTheme Implements IAppTheme.TalPrimaryInteraction
            Get
                Return _foundation.TalPrimaryInteraction
            End Get
        End Property

        Public ReadOnly Property Surface As IAcrylicSurfaceTheme Implements IAppTheme.Surface
            Get
                Return _foundation.Surface
            End Get
        End Property

        ''' <summary>
        ''' Unlike the interface-typed members above, the five button surfaces all share the type
        ''' ButtonSurfaceTheme, so a Tal or Dravolio variant can be passed wherever that one type is
        ''' expected.
        ''' </summary>
        Public ReadOnly Property TalNeutralSurface As ButtonSurfaceTheme Implements IAppTheme.TalNeutralSurface
            Get
                Return _foundation.TalNeutralSurface
            End Get
        End Property

        Public ReadOnly Property TalPrimarySurface As ButtonSurfaceTheme Implements IAppTheme.TalPrimarySurface
            Get
                Return _foundation.TalPrimarySurface
            End Get
        End Property

        Public ReadOnly Property DravolioNeutralSurface As ButtonSurfaceTheme Implements IAppTheme.DravolioNeutralSurface
            Get
                Return _foundation.DravolioNeutralSurface
            End Get
        End Property

        Public ReadOnly Property DravolioPrimarySurface As ButtonSurfaceTheme Implements IAppTheme.DravolioPrimarySurface
            Get
                Return _foundation.DravolioPrimarySurface
            End Get
        End Property

        Public ReadOnly Property DravolioSubtleSurface As ButtonSurfaceTheme Implements IAppTheme.DravolioSubtleSurface
            Get
                Return _foundation.DravolioSubtleSurface
            End Get
        End Property

        ''' <summary>
        ''' SelectorItem through GroupBox are read from the families object on every call, so
        ''' callers get whatever it returns at that moment.
        ''' </summary>
        Public ReadOnly Property SelectorItem As ISelectorItemTheme Implements IAppTheme.SelectorItem
            Get
                ' Each call goes straight to the families object, in the same way the foundation
                ' members above go to the foundation.
                Return _families.SelectorItem
            End Get
        End Property

        Public ReadOnly Property List As IListTheme Implements IAppTheme.List
            Get
                Return _families.List
            End Get
        End Property

        Public ReadOnly Property Input As IInputTheme Implements IAppTheme.Input
            Get
                Return _families.Input
            End Get
        End Property

        Public ReadOnly Property Tile As ITileTheme Implements IAppTheme.Tile
            Get
                Return _families.Tile
            End Get
        End Property

        Public ReadOnly Property Buttons As IButtonTheme Implements IAppTheme.Buttons
            Get
                ' The Buttons family comes from the families object, separate from the Tal and
                ' Dravolio button surfaces, which come from the foundation. Changing one does not
                ' change the other.
                Return _families.Buttons
            End Get
        End Property

        Public ReadOnly Property Cards As ICardsTheme Implements IAppTheme.Cards
            Get
                Return _families.Cards
            End Get
        End Property

        Public ReadOnly Property Menu As IMenuTheme Implements IAppTheme.Menu
            Get
                Return _families.Menu
            End Get
        End Property

        Public ReadOnly Property Scroll As IScrollTheme Implements IAppTheme.Scroll
            Get
                ' IScrollTheme and ITopBarTheme are resolved through the Scroll.Theming and
                ' TopBar.Theming imports at the top of the file, not through the JalriRex.Theming
                ' namespace.
                Return _families.Scroll
            End Get
        End Property

        Public ReadOnly Property TopBar As ITopBarTheme Implements IAppTheme.TopBar
            Get
                Return _families.TopBar
            End Get
        End Property

        Public ReadOnly Property Progress As IProgressTheme Implements IAppTheme.Progress
            Get
                Return _families.Progress
            End Get
        End Property

        Public ReadOnly Property SegmentedControl As ISegmentedControlTheme Implements IAppTheme.SegmentedControl
            Get
                Return _families.SegmentedControl
            End Get
        End Property

        Public ReadOnly Property Toast As IToastTheme Implements IAppTheme.Toast
            Get
                Return _families.Toast
            End Get
        End Property

        Public ReadOnly Property Tooltip As ITooltipTheme Implements IAppTheme.Tooltip
            Get
                Return _families.Tooltip
            End Get
        End Property

        Public ReadOnly Property CheckBox As ICheckBoxTheme Implements IAppTheme.CheckBox
            Get
                Return _families.CheckBox
            End Get
        End Property

        Public ReadOnly Property RadioButton As IRadioButtonTheme Implements IAppTheme.RadioButton
            Get
                Return _families.RadioButton
            End Get
        End Property

        Public ReadOnly Property ToggleSwitch As IToggleSwitchTheme Implements IAppTheme.ToggleSwitch
            Get
                Return _families.ToggleSwitch
            End Get
        End Property

        Public ReadOnly Property Tabs As ITabTheme Implements IAppTheme.Tabs
            Get
                Return _families.Tabs
            End Get
        End Property

        Public ReadOnly Property PanelShell As IPanelShellTheme Implements IAppTheme.PanelShell
            Get
                Return _families.PanelShell
            End Get
        End Property

        ''' <summary>
        ''' FrameSurface is a families member and has no tie to the foundation's Surface property,
        ''' although the two names are alike.
        ''' </summary>
        Public ReadOnly Property FrameSurface As IFrameSurfaceTheme Implements IAppTheme.FrameSurface
            Get
                Return _families.FrameSurface
            End Get
        End Property

        Public ReadOnly Property ColorPicker As IColorPickerTheme Implements IAppTheme.ColorPicker
            Get
                Return _families.ColorPicker
            End Get
        End Property

        Public ReadOnly Property PreviewCard As IPreviewCardTheme Implements IAppTheme.PreviewCard
            Get
                Return _families.PreviewCard
            End Get
        End Property

        Public ReadOnly Property GroupBox As IGroupBoxTheme Implements IAppTheme.GroupBox
            Get
                ' GroupBox is the last forwarded member. Any member added to IAppTheme needs its
                ' own forwarding property here, or this class no longer implements the interface.
                Return _families.GroupBox
            End Get
        End Property

        ''' <summary>
        ''' A theme with display name "Dark", id "dark" and version 3 prints "Dark (Id=dark,
        ''' Version=3)".
        ''' </summary>
        Public Overrides Function ToString() As String
            ' Builds the string from the stored fields, so the id and name appear trimmed. The
            ' version is formatted as a plain integer inside the parentheses.
            Return $"{_displayName} (Id={_id}, Version={_version})"
        End Function
    End Class
End Namespace
