' Checks that the current theme supplies the groups a component descriptor needs, appending one
' dash-prefixed line per missing group to a caller-supplied StringBuilder instead of throwing.
' ValidateThemeForDescriptor first makes sure ThemeManager is initialised and reads CurrentCore.
' It then runs ValidateFoundation for the seven foundation groups shared by every component, and
' ValidateFamily for the one family group that the descriptor's SurfaceFamily maps to. Nothing is
' cleared or returned, so errors from several descriptors accumulate in the same builder and the
' caller decides what a non-empty result means.
Option Strict On
Option Explicit On

Imports System.Text
Imports ZenleNor.Theming

Namespace ZenleNor.Architecture

    ''' <summary>
    ''' Critical theme-and-resource contract validator.
    '''
    ''' Validates only the mandatory theme sections that DRAVOLIO components depend on to render.
    ''' Optional decorative theme groups may be incomplete, but these mandatory groups must exist
    ''' for the component to render safely and correctly.
    ''' </summary>
    Friend NotInheritable Class ZenleNorContractRegistry
        Private Sub New()
        End Sub

        ''' <summary>
        ''' d supplies both the family to check and the type name used in every message, and errors
        ''' must be non-null whenever a message is appended. Example: a ListBox descriptor checked
        ''' against a theme lacking Brand, Neutrals and List gets three lines. The two foundation
        ''' lines come first, followed by "- Theme.List is Nothing for ListBox in " and the type's
        ''' full name.
        ''' </summary>
        Friend Shared Sub ValidateThemeForDescriptor(d As DRAVOLIOComponentDescriptor, errors As StringBuilder)
            If d Is Nothing OrElse d.ComponentType Is Nothing Then
                ' A missing descriptor or component type adds no error at all, so such a
                ' descriptor passes validation silently.
                Exit Sub
            End If

            ' This runs before CurrentCore is read, so the check sees the theme as ThemeManager
            ' has initialised it.
            ThemeManager.EnsureInitializedCore()

            Dim theme As IMASAppTheme = ThemeManager.CurrentCore
            ' FullName is taken before the theme check only to label the messages.
            Dim name As String = d.ComponentType.FullName

            ' A null theme yields exactly one line and skips both group checks; this message does
            ' not include the component name.
            If theme Is Nothing Then
                errors.AppendLine("- ThemeManager.CurrentCore is Nothing.")
                Exit Sub
            End If

            ' The foundation check runs before the family check, so its lines always come first.
            ' Neither check stops early, so every missing group is reported in a single pass.
            ValidateFoundation(theme, name, errors)
            ValidateFamily(theme, d.SurfaceFamily, name, errors)
        End Sub

        ''' <summary>
        ''' Each of the seven groups is checked independently through a separate Foundation(theme)
        ''' call, so a theme with all seven missing adds seven lines.
        ''' </summary>
        Private Shared Sub ValidateFoundation(theme As IMASAppTheme, name As String, errors As StringBuilder)
            If DRAVOLIOAppThemeContracts.Foundation(theme).Brand Is Nothing Then
                errors.AppendLine("- Theme.Brand is Nothing in " & name)
            End If

            If DRAVOLIOAppThemeContracts.Foundation(theme).Neutrals Is Nothing Then
                errors.AppendLine("- Theme.Neutrals is Nothing in " & name)
            End If

            If DRAVOLIOAppThemeContracts.Foundation(theme).Semantics Is Nothing Then
                errors.AppendLine("- Theme.Semantics is Nothing in " & name)
            End If

            If DRAVOLIOAppThemeContracts.Foundation(theme).TextColors Is Nothing Then
                errors.AppendLine("- Theme.TextColors is Nothing in " & name)
            End If

            If DRAVOLIOAppThemeContracts.Foundation(theme).Interaction Is Nothing Then
                errors.AppendLine("- Theme.Interaction is Nothing in " & name)
            End If

            If DRAVOLIOAppThemeContracts.Foundation(theme).Surface Is Nothing Then
                errors.AppendLine("- Theme.Surface is Nothing in " & name)
            End If

            If DRAVOLIOAppThemeContracts.Foundation(theme).Background Is Nothing Then
                errors.AppendLine("- Theme.Background is Nothing in " & name)
            End If
        End Sub

        ''' <summary>
        ''' Each listed family maps to one theme group, and several families share a group. A family
        ''' with no case here, such as Chart or PropertyGrid, adds no family error even though the
        ''' radius registry supports it.
        ''' </summary>
        Private Shared Sub ValidateFamily(theme As IMASAppTheme,
                                          fam As Values.CommonEnums.SurfaceFamily,
                                          name As String,
                                          errors As StringBuilder)
            ' The case order has no effect, since each family appears in at most one case. There
            ' is no Case Else, so any family without a case falls through silently.
            Select Case fam
                Case Values.CommonEnums.SurfaceFamily.TextBox,
                     Values.CommonEnums.SurfaceFamily.NumericBox
                    ' The family name in the message comes from fam.ToString(), so TextBox and
                    ' NumericBox failures can be told apart even though both test Input.
                    If DRAVOLIOAppThemeContracts.Families(theme).Input Is Nothing Then
                        errors.AppendLine("- Theme.Input is Nothing for " & fam.ToString() & " in " & name)
                    End If

                Case Values.CommonEnums.SurfaceFamily.ButtonDravolio,
                     Values.CommonEnums.SurfaceFamily.ButtonTal
                    If DRAVOLIOAppThemeContracts.Families(theme).Buttons Is Nothing Then
                        errors.AppendLine("- Theme.Buttons is Nothing for " & fam.ToString() & " in " & name)
                    End If

                ' DataGrid is validated against the List group rather than a group of its own.
                Case Values.CommonEnums.SurfaceFamily.ListSurface,
                     Values.CommonEnums.SurfaceFamily.Row,
                     Values.CommonEnums.SurfaceFamily.ListBox,
                     Values.CommonEnums.SurfaceFamily.DataGrid
                    If DRAVOLIOAppThemeContracts.Families(theme).List Is Nothing Then
                        errors.AppendLine("- Theme.List is Nothing for " & fam.ToString() & " in " & name)
                    End If

                ' All four menu-like families, ContextMenu and DropDownMenu included, need only
                ' the Menu group.
                Case Values.CommonEnums.SurfaceFamily.DropDown,
                     Values.CommonEnums.SurfaceFamily.Menu,
                     Values.CommonEnums.SurfaceFamily.ContextMenu,
                     Values.CommonEnums.SurfaceFamily.DropDownMenu
                    If DRAVOLIOAppThemeContracts.Families(theme).Menu Is Nothing Then
                        errors.AppendLine("- Theme.Menu is Nothing for " & fam.ToString() & " in " & name)
                    End If

                Case Values.CommonEnums.SurfaceFamily.Card
                    If DRAVOLIOAppThemeContracts.Families(theme).Cards Is Nothing Then
                        errors.AppendLine("- Theme.Cards is Nothing for " & fam.ToString() & " in " & name)
                    End If

                Case Values.CommonEnums.SurfaceFamily.Media
                    If DRAVOLIOAppThemeContracts.Families(theme).Media Is Nothing Then
                        errors.AppendLine("- Theme.Media is Nothing for " & fam.ToString() & " in " & name)
                    End If

                ' TileBox reuses the Tile group, so a single missing group fails both tile
                ' families.
                Case Values.CommonEnums.SurfaceFamily.Tile,
                     Values.CommonEnums.SurfaceFamily.TileBox
                    If DRAVOLIOAppThemeContracts.Families(theme).Tile Is Nothing Then
                        errors.AppendLine("- Theme.Tile is Nothing for " & fam.ToString() & " in " & name)
                    End If

                ' Chip is checked against SelectorItem, so a theme without SelectorItem fails for
                ' both families.
                Case Values.CommonEnums.SurfaceFamily.SelectorItem,
                     Values.CommonEnums.SurfaceFamily.Chip
                    If DRAVOLIOAppThemeContracts.Families(theme).SelectorItem Is Nothing Then
                        errors.AppendLine("- Theme.SelectorItem is Nothing for " & fam.ToString() & " in " & name)
                    End If

                Case Values.CommonEnums.SurfaceFamily.SegmentedControl
                    If DRAVOLIOAppThemeContracts.Families(theme).SegmentedControl Is Nothing Then
                        errors.AppendLine("- Theme.SegmentedControl is Nothing for " & fam.ToString() & " in " & name)
                    End If

                Case Values.CommonEnums.SurfaceFamily.TopBar
                    If DRAVOLIOAppThemeContracts.Families(theme).TopBar Is Nothing Then
                        errors.AppendLine("- Theme.TopBar is Nothing for " & fam.ToString() & " in " & name)
                    End If

                ' ScrollBar checks the group named Scroll, so the message reads Theme.Scroll
                ' rather than using the family name.
                Case Values.CommonEnums.SurfaceFamily.ScrollBar
                    If DRAVOLIOAppThemeContracts.Families(theme).Scroll Is Nothing Then
                        errors.AppendLine("- Theme.Scroll is Nothing for " & fam.ToString() & " in " & name)
                    End If

                Case Values.CommonEnums.SurfaceFamily.ProgressBar
                    If DRAVOLIOAppThemeContracts.Families(theme).Progress Is Nothing Then
                        errors.AppendLine("- Theme.Progress is Nothing for " & fam.ToString() & " in " & name)
                    End If

                Case Values.CommonEnums.SurfaceFamily.Toast
                    If DRAVOLIOAppThemeContracts.Families(theme).Toast Is Nothing Then
                        errors.AppendLine("- Theme.Toast is Nothing for " & fam.ToString() & " in " & name)
                    End If

                Case Values.CommonEnums.SurfaceFamily.Tooltip
                    If DRAVOLIOAppThemeContracts.Families(theme).Tooltip Is Nothing Then
                        errors.AppendLine("- Theme.Tooltip is Nothing for " & fam.ToString() & " in " & name)
                    End If

                Case Values.CommonEnums.SurfaceFamily.CheckBox
                    If DRAVOLIOAppThemeContracts.Families(theme).CheckBox Is Nothing Then
                        errors.AppendLine("- Theme.CheckBox is Nothing for " & fam.ToString() & " in " & name)
                    End If

                Case Values.CommonEnums.SurfaceFamily.RadioButton
                    If DRAVOLIOAppThemeContracts.Families(theme).RadioButton Is Nothing Then
                        errors.AppendLine("- Theme.RadioButton is Nothing for " & fam.ToString() & " in " & name)
                    End If

                Case Values.CommonEnums.SurfaceFamily.ToggleSwitch
                    If DRAVOLIOAppThemeContracts.Families(theme).ToggleSwitch Is Nothing Then
                        errors.AppendLine("- Theme.ToggleSwitch is Nothing for " & fam.ToString() & " in " & name)
                    End If

                ' TabStrip and TabItem share the Tabs group.
                Case Values.CommonEnums.SurfaceFamily.TabStrip,
                     Values.CommonEnums.SurfaceFamily.TabItem
                    If DRAVOLIOAppThemeContracts.Families(theme).Tabs Is Nothing Then
                        errors.AppendLine("- Theme.Tabs is Nothing for " & fam.ToString() & " in " & name)
                    End If

                ' Every color picker part, down to the marker, depends on the single ColorPicker
                ' group. One missing group therefore produces a separate line for each part's
                ' descriptor that is validated.
                Case Values.CommonEnums.SurfaceFamily.ColorPicker,
                     Values.CommonEnums.SurfaceFamily.ColorPickerPreview,
                     Values.CommonEnums.SurfaceFamily.ColorPickerSVBox,
                     Values.CommonEnums.SurfaceFamily.ColorPickerHueBar,
                     Values.CommonEnums.SurfaceFamily.ColorPickerSlot,
                     Values.CommonEnums.SurfaceFamily.ColorPickerSwatch,
                     Values.CommonEnums.SurfaceFamily.ColorPickerMarker
                    If DRAVOLIOAppThemeContracts.Families(theme).ColorPicker Is Nothing Then
                        errors.AppendLine("- Theme.ColorPicker is Nothing for " & fam.ToString() & " in " & name)
                    End If

                ' Fenster is held to the PanelShell group alongside PanelShell itself.
                Case Values.CommonEnums.SurfaceFamily.Fenster,
                     Values.CommonEnums.SurfaceFamily.PanelShell
                    If DRAVOLIOAppThemeContracts.Families(theme).PanelShell Is Nothing Then
                        errors.AppendLine("- Theme.PanelShell is Nothing for " & fam.ToString() & " in " & name)
                    End If

                ' The title plate shares the GroupBox group with the group box.
                Case Values.CommonEnums.SurfaceFamily.GroupBox,
                     Values.CommonEnums.SurfaceFamily.GroupBoxTitlePlate
                    If DRAVOLIOAppThemeContracts.Families(theme).GroupBox Is Nothing Then
                        errors.AppendLine("- Theme.GroupBox is Nothing for " & fam.ToString() & " in " & name)
                    End If
            End Select
        End Sub
    End Class

End Namespace
