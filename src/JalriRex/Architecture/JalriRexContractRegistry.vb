' Checks that the current theme has the sections a component needs, appending one "- " prefixed
' line per missing section to the caller's StringBuilder. ValidateThemeForDescriptor asks for
' theme initialization, then runs foundation checks that apply to every component and one family
' check chosen by the descriptor's SurfaceFamily. Missing sections are reported, not thrown, so
' the caller decides what to do with the collected lines.
Imports JalriRex.Theming
Imports JalriRex.Values


Namespace JalriRex.Architecture
Friend NotInheritable Class JalriRexContractRegistry

#Region "State"

    ''' <summary>
    ''' Blocks creation from outside the class; every member is Shared and the State region holds no
    ''' fields.
    ''' </summary>
    Private Sub New()
    End Sub

#End Region

#Region "Public API"

    ''' <summary>
    ''' A null descriptor, or one without a ComponentType, is skipped without a line, unlike the
    ''' contract guard, which reports a missing ComponentType. Each line ends with the component
    ''' type's FullName, so a shared builder can hold lines from many descriptors.
    ''' </summary>
    Friend Shared Sub ValidateThemeForDescriptor(ByVal d As DRAVOLIOComponentDescriptor,
                                                  ByVal errors As System.Text.StringBuilder)
        If d Is Nothing OrElse d.ComponentType Is Nothing Then
            Return
        End If

        ' Initialization is requested before CurrentCore is read, so the null check below sees the
        ' theme as it stands after that request.
        ThemeManager.EnsureInitializedCore()
        Dim th As IAppTheme = ThemeManager.CurrentCore
        Dim name As String = d.ComponentType.FullName

        ' A missing theme gives one line without the component name and skips every section check,
        ' since each of them dereferences the theme.
        If th Is Nothing Then
            errors.AppendLine("- ThemeManager.CurrentCore is Nothing.")
            Return
        End If

        ' Foundation checks run for every component whatever its family, giving up to seven lines;
        ' the family check adds at most one more.
        ValidateFoundation(th, name, errors)
        ValidateFamily(th, d.SurfaceFamily, name, errors)

    End Sub

#End Region

#Region "Private Helpers"

    ''' <summary>
    ''' Seven independent checks, so a theme missing all seven sections yields seven lines for this
    ''' one component.
    ''' </summary>
    Private Shared Sub ValidateFoundation(ByVal theme As IAppTheme,
                                           ByVal name As String,
                                           ByVal errors As System.Text.StringBuilder)
        If theme.Brand Is Nothing Then
            errors.AppendLine("- Theme.Brand is Nothing in " & name)
        End If

        If theme.Neutrals Is Nothing Then
            errors.AppendLine("- Theme.Neutrals is Nothing in " & name)
        End If

        If theme.Semantics Is Nothing Then
            errors.AppendLine("- Theme.Semantics is Nothing in " & name)
        End If

        If theme.TextColors Is Nothing Then
            errors.AppendLine("- Theme.TextColors is Nothing in " & name)
        End If

        If theme.Interaction Is Nothing Then
            errors.AppendLine("- Theme.Interaction is Nothing in " & name)
        End If

        If theme.Surface Is Nothing Then
            errors.AppendLine("- Theme.Surface is Nothing in " & name)
        End If

        If theme.Background Is Nothing Then
            errors.AppendLine("- Theme.Background is Nothing in " & name)
        End If
    End Sub

    ''' <summary>
    ''' Maps each SurfaceFamily to the theme section its components draw from and checks only that
    ''' section. Several families share a section: with theme.List Nothing, a Row component adds "-
    ''' Theme.List is Nothing for Row in " followed by its type name, and ListSurface and ListBox
    ''' fail the same way. A family not named in any Case adds no line.
    ''' </summary>
    Private Shared Sub ValidateFamily(ByVal theme As IAppTheme,
                                      ByVal fam As CommonEnums.SurfaceFamily,
                                      ByVal name As String,
                                      ByVal errors As System.Text.StringBuilder)
        Select Case fam
            ' Input and ComboBox share theme.Input, so both families fail together when that
            ' section is missing.
            Case CommonEnums.SurfaceFamily.Input, CommonEnums.SurfaceFamily.ComboBox
                If theme.Input Is Nothing Then
                    errors.AppendLine("- Theme.Input is Nothing for " & fam.ToString() & " in " & name)
                End If

            Case CommonEnums.SurfaceFamily.ButtonDravolio, CommonEnums.SurfaceFamily.ButtonTal
                If theme.Buttons Is Nothing Then
                    errors.AppendLine("- Theme.Buttons is Nothing for " & fam.ToString() & " in " & name)
                End If

            Case CommonEnums.SurfaceFamily.ListSurface, CommonEnums.SurfaceFamily.Row, CommonEnums.SurfaceFamily.ListBox
                If theme.List Is Nothing Then
                    errors.AppendLine("- Theme.List is Nothing for " & fam.ToString() & " in " & name)
                End If

            Case CommonEnums.SurfaceFamily.DropDown, CommonEnums.SurfaceFamily.Menu, CommonEnums.SurfaceFamily.ContextMenu, CommonEnums.SurfaceFamily.DropDownMenu
                If theme.Menu Is Nothing Then
                    errors.AppendLine("- Theme.Menu is Nothing for " & fam.ToString() & " in " & name)
                End If

            Case CommonEnums.SurfaceFamily.Card
                If theme.Cards Is Nothing Then
                    errors.AppendLine("- Theme.Cards is Nothing for " & fam.ToString() & " in " & name)
                End If

            Case CommonEnums.SurfaceFamily.Tile, CommonEnums.SurfaceFamily.TileBox
                If theme.Tile Is Nothing Then
                    errors.AppendLine("- Theme.Tile is Nothing for " & fam.ToString() & " in " & name)
                End If

            Case CommonEnums.SurfaceFamily.SelectorItem, CommonEnums.SurfaceFamily.Chip
                If theme.SelectorItem Is Nothing Then
                    errors.AppendLine("- Theme.SelectorItem is Nothing for " & fam.ToString() & " in " & name)
                End If

            Case CommonEnums.SurfaceFamily.SegmentedControl
                If theme.SegmentedControl Is Nothing Then
                    errors.AppendLine("- Theme.SegmentedControl is Nothing for " & fam.ToString() & " in " & name)
                End If

            Case CommonEnums.SurfaceFamily.TopBar
                If theme.TopBar Is Nothing Then
                    errors.AppendLine("- Theme.TopBar is Nothing for " & fam.ToString() & " in " & name)
                End If

            Case CommonEnums.SurfaceFamily.ScrollBar
                If theme.Scroll Is Nothing Then
                    errors.AppendLine("- Theme.Scroll is Nothing for " & fam.ToString() & " in " & name)
                End If

            Case CommonEnums.SurfaceFamily.ProgressBar
                If theme.Progress Is Nothing Then
                    errors.AppendLine("- Theme.Progress is Nothing for " & fam.ToString() & " in " & name)
                End If

            Case CommonEnums.SurfaceFamily.Toast
                If theme.Toast Is Nothing Then
                    errors.AppendLine("- Theme.Toast is Nothing for " & fam.ToString() & " in " & name)
                End If

            Case CommonEnums.SurfaceFamily.Tooltip
                If theme.Tooltip Is Nothing Then
                    errors.AppendLine("- Theme.Tooltip is Nothing for " & fam.ToString() & " in " & name)
                End If

            Case CommonEnums.SurfaceFamily.CheckBox
                If theme.CheckBox Is Nothing Then
                    errors.AppendLine("- Theme.CheckBox is Nothing for " & fam.ToString() & " in " & name)
                End If

            Case CommonEnums.SurfaceFamily.RadioButton
                If theme.RadioButton Is Nothing Then
                    errors.AppendLine("- Theme.RadioButton is Nothing for " & fam.ToString() & " in " & name)
                End If

            Case CommonEnums.SurfaceFamily.ToggleSwitch
                If theme.ToggleSwitch Is Nothing Then
                    errors.AppendLine("- Theme.ToggleSwitch is Nothing for " & fam.ToString() & " in " & name)
                End If

            Case CommonEnums.SurfaceFamily.TabStrip, CommonEnums.SurfaceFamily.TabItem
                If theme.Tabs Is Nothing Then
                    errors.AppendLine("- Theme.Tabs is Nothing for " & fam.ToString() & " in " & name)
                End If

            ' All seven color picker part families, from the picker itself to the marker, check
            ' the single ColorPicker section, so they pass or fail together on it.
            Case CommonEnums.SurfaceFamily.ColorPicker, CommonEnums.SurfaceFamily.ColorPickerPreview, CommonEnums.SurfaceFamily.ColorPickerSVBox,
                 CommonEnums.SurfaceFamily.ColorPickerHueBar, CommonEnums.SurfaceFamily.ColorPickerSlot, CommonEnums.SurfaceFamily.ColorPickerSwatch,
                 CommonEnums.SurfaceFamily.ColorPickerMarker
                If theme.ColorPicker Is Nothing Then
                    errors.AppendLine("- Theme.ColorPicker is Nothing for " & fam.ToString() & " in " & name)
                End If

            ' The four preview card families likewise share one PreviewCard section.
            Case CommonEnums.SurfaceFamily.PreviewCard, CommonEnums.SurfaceFamily.PreviewCardViewport, CommonEnums.SurfaceFamily.PreviewCardToolbar,
                 CommonEnums.SurfaceFamily.PreviewCardToolbarButton
                If theme.PreviewCard Is Nothing Then
                    errors.AppendLine("- Theme.PreviewCard is Nothing for " & fam.ToString() & " in " & name)
                End If

            Case CommonEnums.SurfaceFamily.Fenster, CommonEnums.SurfaceFamily.PanelShell
                If theme.PanelShell Is Nothing Then
                    errors.AppendLine("- Theme.PanelShell is Nothing for " & fam.ToString() & " in " & name)
                End If

            Case CommonEnums.SurfaceFamily.GroupBox, CommonEnums.SurfaceFamily.GroupBoxTitlePlate
                If theme.GroupBox Is Nothing Then
                    errors.AppendLine("- Theme.GroupBox is Nothing for " & fam.ToString() & " in " & name)
                End If

        End Select
    End Sub

#End Region

End Class
End Namespace
