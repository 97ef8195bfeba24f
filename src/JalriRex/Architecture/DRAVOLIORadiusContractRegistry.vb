Namespace JalriRex.Architecture
''' <summary>
''' Like the material registry, it has one Shared check and no fields, so the answer depends only on
''' the family passed in and never changes between calls.
''' </summary>
Friend NotInheritable Class DRAVOLIORadiusContractRegistry

#Region "State"

    ''' <summary>
    ''' Private, so no instance is ever built and every caller goes through the Shared IsSupported.
    ''' </summary>
    Private Sub New()
    End Sub

#End Region

#Region "Public API"

    ''' <summary>
    ''' Fixed allow-list of surface families; any family not named returns False. This list names
    ''' the same families that JalriRexContractRegistry.ValidateFamily maps to a theme colour group.
    ''' A family added to only one of the two lists is either accepted here without a theme check,
    ''' or checked against the theme while returning False here.
    ''' </summary>
    Friend Shared Function IsSupported(ByVal fam As JalriRex.Values.CommonEnums.SurfaceFamily) As Boolean
        ' Matching is by exact enum value, not by name. ColorPicker and ColorPickerSVBox are
        ' separate entries, so accepting a parent family says nothing about its parts, and each
        ' part needs its own entry.
        Select Case fam
            ' All 42 accepted families sit in one comma-separated Case, so their order has no
            ' effect. For example, Tile and TileBox both return True only because both are named,
            ' and ContextMenu and DropDownMenu are listed apart from Menu.
            Case JalriRex.Values.CommonEnums.SurfaceFamily.Input, JalriRex.Values.CommonEnums.SurfaceFamily.ComboBox,
                     JalriRex.Values.CommonEnums.SurfaceFamily.Card, JalriRex.Values.CommonEnums.SurfaceFamily.TopBar, JalriRex.Values.CommonEnums.SurfaceFamily.SelectorItem,
                     JalriRex.Values.CommonEnums.SurfaceFamily.ListSurface, JalriRex.Values.CommonEnums.SurfaceFamily.Row, JalriRex.Values.CommonEnums.SurfaceFamily.Fenster,
                     JalriRex.Values.CommonEnums.SurfaceFamily.DropDown, JalriRex.Values.CommonEnums.SurfaceFamily.Menu, JalriRex.Values.CommonEnums.SurfaceFamily.ListBox,
                     JalriRex.Values.CommonEnums.SurfaceFamily.Chip, JalriRex.Values.CommonEnums.SurfaceFamily.ButtonDravolio, JalriRex.Values.CommonEnums.SurfaceFamily.ButtonTal,
                     JalriRex.Values.CommonEnums.SurfaceFamily.SegmentedControl, JalriRex.Values.CommonEnums.SurfaceFamily.ScrollBar, JalriRex.Values.CommonEnums.SurfaceFamily.Tile,
                     JalriRex.Values.CommonEnums.SurfaceFamily.CheckBox,
                     JalriRex.Values.CommonEnums.SurfaceFamily.ProgressBar, JalriRex.Values.CommonEnums.SurfaceFamily.RadioButton,
                     JalriRex.Values.CommonEnums.SurfaceFamily.ToggleSwitch, JalriRex.Values.CommonEnums.SurfaceFamily.TabStrip,
                     JalriRex.Values.CommonEnums.SurfaceFamily.Toast, JalriRex.Values.CommonEnums.SurfaceFamily.Tooltip,
                     JalriRex.Values.CommonEnums.SurfaceFamily.TabItem, JalriRex.Values.CommonEnums.SurfaceFamily.GroupBox,
                     JalriRex.Values.CommonEnums.SurfaceFamily.ColorPicker,
                     JalriRex.Values.CommonEnums.SurfaceFamily.ContextMenu,
                     JalriRex.Values.CommonEnums.SurfaceFamily.DropDownMenu,
                     JalriRex.Values.CommonEnums.SurfaceFamily.TileBox,
                     JalriRex.Values.CommonEnums.SurfaceFamily.PreviewCard,
                     JalriRex.Values.CommonEnums.SurfaceFamily.ColorPickerPreview,
                     JalriRex.Values.CommonEnums.SurfaceFamily.ColorPickerSVBox,
                     JalriRex.Values.CommonEnums.SurfaceFamily.ColorPickerHueBar,
                     JalriRex.Values.CommonEnums.SurfaceFamily.ColorPickerSlot,
                     JalriRex.Values.CommonEnums.SurfaceFamily.ColorPickerSwatch,
                     JalriRex.Values.CommonEnums.SurfaceFamily.ColorPickerMarker,
                     JalriRex.Values.CommonEnums.SurfaceFamily.PreviewCardViewport,
                     JalriRex.Values.CommonEnums.SurfaceFamily.PreviewCardToolbar,
                     JalriRex.Values.CommonEnums.SurfaceFamily.PreviewCardToolbarButton,
                     JalriRex.Values.CommonEnums.SurfaceFamily.GroupBoxTitlePlate,
                     JalriRex.Values.CommonEnums.SurfaceFamily.PanelShell

                ' True only means the family appears in the list above; this method reads no theme
                ' and checks no colour.
                Return True

            ' Any other SurfaceFamily value lands here. That includes a member added to the enum
            ' later and not listed, and an integer cast to the enum that has no named member.
            Case Else
                Return False
        End Select
    End Function

#End Region

End Class
End Namespace
