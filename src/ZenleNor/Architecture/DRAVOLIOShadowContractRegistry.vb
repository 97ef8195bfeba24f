' Decides whether a shadow role may be used on a given surface family. Soft, Control, Floating and
' Popup form a cascade: a family not listed for a role falls through to the next narrower check.
' As a result, each of those roles accepts everything the next one does, with Soft the widest and
' Popup the narrowest. Shell and Dialog have their own short lists, and Toast and Tooltip each
' accept exactly one family. The shadow resolver calls IsSupported before choosing any shadow
' profile.
Imports ZenleNor.Values.CommonEnums

Namespace ZenleNor.Architecture
    Friend NotInheritable Class DRAVOLIOShadowContractRegistry
        Private Sub New()
        End Sub

        Friend Shared Function IsSupported(role As DRAVOLIOShadowRole, fam As SurfaceFamily) As Boolean
            ' Order matters here. Role None is allowed on every family, even SurfaceFamily.None,
            ' and only after that does a None family reject all other roles.
            If role = DRAVOLIOShadowRole.None Then Return True
            If fam = SurfaceFamily.None Then Return False
            Select Case role
                Case DRAVOLIOShadowRole.Soft : Return AllowsSoftShadow(fam)
                Case DRAVOLIOShadowRole.Control : Return AllowsControlShadow(fam)
                Case DRAVOLIOShadowRole.Floating : Return AllowsFloatingShadow(fam)
                Case DRAVOLIOShadowRole.Popup : Return AllowsPopupShadow(fam)
                Case DRAVOLIOShadowRole.Shell : Return AllowsShellShadow(fam)
                Case DRAVOLIOShadowRole.Dialog : Return AllowsDialogShadow(fam)
                Case DRAVOLIOShadowRole.Toast : Return fam = SurfaceFamily.Toast
                Case DRAVOLIOShadowRole.Tooltip : Return fam = SurfaceFamily.Tooltip
                ' Role values not listed here are reported as unsupported instead of throwing.
                Case Else : Return False
            End Select
        End Function

        ''' <summary>
        ''' Soft adds its own families to everything Control allows. For example, Soft on Card
        ''' misses this list and the Control list, then matches in AllowsFloatingShadow and returns
        ''' True.
        ''' </summary>
        Private Shared Function AllowsSoftShadow(fam As SurfaceFamily) As Boolean
            Select Case fam
                Case SurfaceFamily.Row,
                     SurfaceFamily.ScrollBar,
                     SurfaceFamily.CheckBox,
                     SurfaceFamily.ProgressBar,
                     SurfaceFamily.RadioButton,
                     SurfaceFamily.ToggleSwitch,
                     SurfaceFamily.ColorPickerSVBox,
                     SurfaceFamily.ColorPickerHueBar,
                     SurfaceFamily.ColorPickerSlot,
                     SurfaceFamily.ColorPickerSwatch,
                     SurfaceFamily.ColorPickerMarker,
                     SurfaceFamily.GroupBoxTitlePlate : Return True
                Case Else : Return AllowsControlShadow(fam)
            End Select
        End Function

        ''' <summary>
        ''' Control adds its families to everything Floating allows. Control on a ComboPopup is
        ''' therefore accepted through the Floating-to-Popup fallthrough.
        ''' </summary>
        Private Shared Function AllowsControlShadow(fam As SurfaceFamily) As Boolean
            Select Case fam
                Case SurfaceFamily.Input,
                     SurfaceFamily.ComboBox,
                     SurfaceFamily.SelectorItem,
                     SurfaceFamily.Chip,
                     SurfaceFamily.ButtonDravolio,
                     SurfaceFamily.ButtonTal,
                     SurfaceFamily.SegmentedControl,
                     SurfaceFamily.Tile,
                     SurfaceFamily.CheckBox,
                     SurfaceFamily.RadioButton,
                     SurfaceFamily.ToggleSwitch,
                     SurfaceFamily.TabStrip,
                     SurfaceFamily.TabItem,
                     SurfaceFamily.TileBox,
                     SurfaceFamily.ColorPickerPreview,
                     SurfaceFamily.Chart,
                     SurfaceFamily.PropertyGrid : Return True
                Case Else : Return AllowsFloatingShadow(fam)
            End Select
        End Function

        ''' <summary>
        ''' Floating covers its own families plus every family the popup check accepts.
        ''' </summary>
        Private Shared Function AllowsFloatingShadow(fam As SurfaceFamily) As Boolean
            Select Case fam
                Case SurfaceFamily.Card,
                     SurfaceFamily.TopBar,
                     SurfaceFamily.ListSurface,
                     SurfaceFamily.ListBox,
                     SurfaceFamily.GroupBox,
                     SurfaceFamily.ColorPicker,
                     SurfaceFamily.PanelShell,
                     SurfaceFamily.DataGrid,
                     SurfaceFamily.Media : Return True
                Case Else : Return AllowsPopupShadow(fam)
            End Select
        End Function

        ''' <summary>
        ''' End of the cascade, accepting only popup-type families. Popup on Card returns False even
        ''' though Soft, Control and Floating all accept Card.
        ''' </summary>
        Private Shared Function AllowsPopupShadow(fam As SurfaceFamily) As Boolean
            Select Case fam
                Case SurfaceFamily.ComboPopup,
                     SurfaceFamily.MenuPopup,
                     SurfaceFamily.MenuItem,
                     SurfaceFamily.ContextMenuPopup,
                     SurfaceFamily.TooltipPopup : Return True
                Case Else : Return False
            End Select
        End Function

        ''' <summary>
        ''' Shell and Dialog do not cascade and accept only the families they list. For example,
        ''' Shell on Card returns False while Dialog on Card returns True.
        ''' </summary>
        Private Shared Function AllowsShellShadow(fam As SurfaceFamily) As Boolean
            Select Case fam
                Case SurfaceFamily.Fenster,
                     SurfaceFamily.TopBar,
                     SurfaceFamily.PanelShell : Return True
                Case Else : Return False
            End Select
        End Function

        Private Shared Function AllowsDialogShadow(fam As SurfaceFamily) As Boolean
            Select Case fam
                Case SurfaceFamily.Fenster,
                     SurfaceFamily.PanelShell,
                     SurfaceFamily.Card : Return True
                Case Else : Return False
            End Select
        End Function
    End Class
End Namespace
