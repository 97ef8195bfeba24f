Imports System.ComponentModel

Namespace ZenleNor.Theming
    ''' <summary>
    ''' Holds one entry per control family. Scroll and TopBar live in other namespaces, so they are
    ''' fully qualified here.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IJalriRexFamilies
        ''' <summary>
        ''' Every member is read-only, so an implementation supplies one theme object per family and
        ''' callers cannot replace it through this interface. Property names and type names differ
        ''' in places: Buttons returns IMASButtonTheme, Cards returns IMASCardsTheme and Tabs
        ''' returns IMASTabTheme.
        ''' </summary>
        ReadOnly Property SelectorItem As IMASSelectorItemTheme
        ReadOnly Property SegmentedControl As IMASSegmentedControlTheme
        ReadOnly Property List As IMASListTheme
        ReadOnly Property Input As IMASInputTheme
        ReadOnly Property Tile As IMASTileTheme
        ReadOnly Property Buttons As IMASButtonTheme
        ReadOnly Property Cards As IMASCardsTheme
        ReadOnly Property Media As IMASMediaTheme
        ReadOnly Property Menu As IMASMenuTheme
        ReadOnly Property Scroll As ZenleNor.Scroll.Theming.IMASScrollTheme
        ReadOnly Property TopBar As ZenleNor.TopBar.Theming.IMASTopBarTheme
        ReadOnly Property Progress As IMASProgressTheme
        ReadOnly Property Toast As IMASToastTheme
        ReadOnly Property Tooltip As IMASTooltipTheme
        ''' <summary>
        ''' CheckBox, RadioButton and ToggleSwitch each return a separate theme interface type, and
        ''' none of the three is shared.
        ''' </summary>
        ReadOnly Property CheckBox As IMASCheckBoxTheme
        ReadOnly Property RadioButton As IMASRadioButtonTheme
        ReadOnly Property ToggleSwitch As IMASToggleSwitchTheme
        ReadOnly Property ColorPicker As IMASColorPickerTheme
        ReadOnly Property Tabs As IMASTabTheme
        ReadOnly Property PanelShell As IMASPanelShellTheme
        ''' <summary>
        ''' FrameSurface and SurfaceChrome return different interface types, so an implementation
        ''' fills each one separately.
        ''' </summary>
        ReadOnly Property FrameSurface As IMASFrameSurfaceTheme
        ReadOnly Property SurfaceChrome As IMASSurfaceChromeTheme
        ReadOnly Property GroupBox As IMASGroupBoxTheme
    End Interface
End Namespace
