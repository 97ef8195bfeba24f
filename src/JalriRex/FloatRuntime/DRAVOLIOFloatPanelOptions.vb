' Holds everything used to build a float panel: its name and title, the available area, size
' ratios and pixel limits, padding, footer button sizes, keyboard and outside-pointer behaviour,
' group-box surface and border styling, callbacks, and an ordered list of actions. Every property
' is writable and has a default. Actions are added through AddAction or directly through the
' Actions list.
Imports JalriRex.Controls
Imports JalriRex.Theming
Imports SkiaSharp

Namespace JalriRex.FloatRuntime
    Friend NotInheritable Class DRAVOLIOFloatPanelOptions
        Public Property Name As String = "DRAVOLIOFloatPanel"
        Public Property Title As String = String.Empty
        ''' <summary>
        ''' SKRect.Empty is the default, so the available area is left unset unless a caller gives
        ''' one.
        ''' </summary>
        Public Property AvailableBoundsPx As SKRect = SKRect.Empty

        ''' <summary>
        ''' Width and height ratios both default to 0.72, and the pixel limits below hold the sizes
        ''' between 480x320 and 760x520.
        ''' </summary>
        Public Property WidthRatio As Single = 0.72F
        Public Property HeightRatio As Single = 0.72F
        Public Property MinWidthPx As Single = 480.0F
        Public Property MinHeightPx As Single = 320.0F
        Public Property MaxWidthPx As Single = 760.0F
        Public Property MaxHeightPx As Single = 520.0F
        Public Property VisualPadPx As Single = 18.0F
        Public Property TopVisualPadPx As Single = 18.0F
        Public Property ContentFooterGapPx As Single = 12.0F

        Public Property FooterHeightPx As Single = 38.0F
        Public Property FooterButtonWidthPx As Single = 118.0F
        Public Property FooterButtonGapPx As Single = 10.0F
        Public Property ShowFooter As Boolean = True

        Public Property AcceptsTextInput As Boolean = False
        Public Property CloseOnEscape As Boolean = True
        Public Property CloseOnOutsidePointer As Boolean = False
        Public Property SwallowOutsidePointer As Boolean = True

        ''' <summary>
        ''' The surface, border and title-plate choices use enums nested in DRAVOLIOGroupBox, and
        ''' their defaults are Acrylic, ListSurface, Level2 and Premium.
        ''' </summary>
        Public Property SurfaceSource As DRAVOLIOGroupBox.GroupBoxSurfaceSource = DRAVOLIOGroupBox.GroupBoxSurfaceSource.Acrylic
        Public Property BorderRecipe As DRAVOLIOGroupBox.GroupBoxBorderRecipe = DRAVOLIOGroupBox.GroupBoxBorderRecipe.ListSurface
        Public Property BorderStrength As DRAVOLIOGroupBox.GroupBoxBorderStrength = DRAVOLIOGroupBox.GroupBoxBorderStrength.Level2
        Public Property DrawPremiumBorder As Boolean = True
        Public Property DrawShadow As Boolean = True
        Public Property DrawSeparator As Boolean = False
        Public Property TitleNotchEnabled As Boolean = True
        Public Property TitlePlateStrength As DRAVOLIOGroupBox.GroupBoxTitlePlateStrength = DRAVOLIOGroupBox.GroupBoxTitlePlateStrength.Premium
        Public Property TitleLift As Single = 0.38F

        Public Property PaddingLeftPx As Single = 18.0F
        Public Property PaddingTopPx As Single = 18.0F
        Public Property PaddingRightPx As Single = 18.0F
        Public Property PaddingBottomPx As Single = 18.0F

        ''' <summary>
        ''' UserState is an untyped object that this class only stores.
        ''' </summary>
        Public Property UserState As Object
        ''' <summary>
        ''' ContentBuilder takes the group box and a rectangle, and Completed takes the panel
        ''' result; both are Nothing until a caller sets them.
        ''' </summary>
        Public Property ContentBuilder As Action(Of DRAVOLIOGroupBox, SKRect)
        Public Property Completed As Action(Of DRAVOLIOFloatPanelResult)

        Private ReadOnly _actions As New List(Of DRAVOLIOFloatPanelAction)()

        ''' <summary>
        ''' Actions returns the private list itself rather than a copy, so changes made through it
        ''' affect these options and the action order stays the order they were added.
        ''' </summary>
        Public ReadOnly Property Actions As IList(Of DRAVOLIOFloatPanelAction)
            Get
                Return _actions
            End Get
        End Property

        ''' <summary>
        ''' AddAction builds the action with DRAVOLIOFloatPanelAction.Create and adds it to the
        ''' list. It returns that same object, so later changes to Personality, IsDefaultButton or
        ''' Callback affect the stored action.
        ''' </summary>
        Public Function AddAction(text As String,
                                  commandId As String,
                                  Optional intent As ButtonIntent = ButtonIntent.Default,
                                  Optional closeOnClick As Boolean = True) As DRAVOLIOFloatPanelAction
            Dim action As DRAVOLIOFloatPanelAction = DRAVOLIOFloatPanelAction.Create(text, commandId, intent, closeOnClick)
            _actions.Add(action)
            Return action
        End Function
    End Class
End Namespace
