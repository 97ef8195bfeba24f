' Answers whether a surface family has a corner-radius contract, using a fixed Select Case
' allow-list. DRAVOLIORadiusResolver consults it only on the SurfaceFamily role path; the None and
' Capsule roles never call it.
Option Strict On
Option Explicit On

Imports ZenleNor.Values.CommonEnums
Imports SkiaSharp

Namespace ZenleNor.Architecture

    ''' <summary>
    ''' Lists the surface families that have a corner-radius contract. DRAVOLIORadiusResolver throws for
    ''' any family missing from this list when the role is SurfaceFamily, so a new family must be
    ''' added here as well.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORadiusContractRegistry
        ''' <summary>
        ''' The private constructor means the class only exposes shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Membership here is independent of the theme checks in
        ''' ZenleNorContractRegistry.ValidateFamily. Chart and PropertyGrid are listed here but have
        ''' no family case there, so they pass both checks with only the foundation groups
        ''' validated.
        ''' </summary>
        Friend Shared Function IsSupported(fam As Values.CommonEnums.SurfaceFamily) As Boolean
            Select Case fam
                ' Every value in this single Case returns True, and the order of the names does
                ' not matter. Each family has to be named explicitly, because there is no range or
                ' flag test.
                Case SurfaceFamily.TextBox,
                     SurfaceFamily.NumericBox,
                     SurfaceFamily.Card,
                     SurfaceFamily.TopBar,
                     SurfaceFamily.SelectorItem,
                     SurfaceFamily.ListSurface,
                     SurfaceFamily.Row,
                     SurfaceFamily.Fenster,
                     SurfaceFamily.DropDown,
                     SurfaceFamily.Menu,
                     SurfaceFamily.ListBox,
                     SurfaceFamily.Chip,
                     SurfaceFamily.ButtonDravolio,
                     SurfaceFamily.ButtonTal,
                     SurfaceFamily.SegmentedControl,
                     SurfaceFamily.ScrollBar,
                     SurfaceFamily.Tile,
                     SurfaceFamily.CheckBox,
                     SurfaceFamily.ProgressBar,
                     SurfaceFamily.RadioButton,
                     SurfaceFamily.ToggleSwitch,
                     SurfaceFamily.TabStrip,
                     SurfaceFamily.Toast,
                     SurfaceFamily.Tooltip,
                     SurfaceFamily.TabItem,
                     SurfaceFamily.GroupBox,
                     SurfaceFamily.ColorPicker,
                     SurfaceFamily.ContextMenu,
                     SurfaceFamily.DropDownMenu,
                     SurfaceFamily.TileBox,
                     SurfaceFamily.ColorPickerPreview,
                     SurfaceFamily.ColorPickerSVBox,
                     SurfaceFamily.ColorPickerHueBar,
                     SurfaceFamily.ColorPickerSlot,
                     SurfaceFamily.ColorPickerSwatch,
                     SurfaceFamily.ColorPickerMarker,
                     SurfaceFamily.GroupBoxTitlePlate,
                     SurfaceFamily.PanelShell,
                     SurfaceFamily.DataGrid,
                     SurfaceFamily.Chart,
                     SurfaceFamily.PropertyGrid,
                     SurfaceFamily.Media
                    Return True
                Case Else
                    ' Any value that is not listed, including an integer cast to SurfaceFamily,
                    ' returns False rather than throwing, which leaves the resolver to raise the
                    ' error.
                    Return False
            End Select
        End Function
    End Class

End Namespace
