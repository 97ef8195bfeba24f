Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports JalriRex.Controls
Imports SkiaSharp

Namespace JalriRex.Overlay
    ''' <summary>
    ''' Settings for one overlay panel. The action list is created once and is never replaced, but
    ''' its contents can change.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOOverlayPanelOptions
        Private ReadOnly _actions As List(Of DRAVOLIOOverlayPanelAction) = New List(Of DRAVOLIOOverlayPanelAction)()

        Public Property Name As String = "DRAVOLIOOverlayPanel"
        Public Property Title As String = String.Empty

        ''' <summary>
        ''' Empty by default.
        ''' </summary>
        Public Property AvailableBoundsLogical As SKRect = SKRect.Empty

        Public Property WidthRatio As Single = 0.72F
        Public Property HeightRatio As Single = 0.72F
        Public Property MinWidth As Single = 420.0F
        Public Property MinHeight As Single = 280.0F
        Public Property MaxWidth As Single = 720.0F
        Public Property MaxHeight As Single = 520.0F

        Public Property VisualPad As Single = 18.0F
        Public Property TopVisualPad As Single = 18.0F
        Public Property ContentFooterGap As Single = 10.0F
        Public Property FooterHeight As Single = 52.0F
        Public Property FooterButtonWidth As Single = 118.0F
        Public Property FooterButtonGap As Single = 10.0F

        Public Property ShowFooter As Boolean = True

        Public Property SurfaceSource As DRAVOLIOGroupBox.GroupBoxSurfaceSource = DRAVOLIOGroupBox.GroupBoxSurfaceSource.Acrylic
        Public Property BorderRecipe As DRAVOLIOGroupBox.GroupBoxBorderRecipe = DRAVOLIOGroupBox.GroupBoxBorderRecipe.ListSurface
        Public Property BorderStrength As DRAVOLIOGroupBox.GroupBoxBorderStrength = DRAVOLIOGroupBox.GroupBoxBorderStrength.Level2
        Public Property DrawPremiumBorder As Boolean = True
        Public Property DrawShadow As Boolean = True
        Public Property DrawSeparator As Boolean = False

        Public Property TitleNotchEnabled As Boolean = True
        Public Property TitlePlateStrength As DRAVOLIOGroupBox.GroupBoxTitlePlateStrength = DRAVOLIOGroupBox.GroupBoxTitlePlateStrength.Premium
        Public Property TitleLift As Single = 0.38F

        Public Property PaddingLeft As Single = 18.0F
        Public Property PaddingTop As Single = 18.0F
        Public Property PaddingRight As Single = 18.0F
        Public Property PaddingBottom As Single = 18.0F

        ''' <summary>
        ''' Nothing by default.
        ''' </summary>
        Public Property Transition As OverlayTransitionOptions = Nothing
        Public Property UserState As Object

        Public Property ContentBuilder As Action(Of DRAVOLIOGroupBox, SKRect)
        Public Property Completed As Action(Of DRAVOLIOOverlayPanelResult)

        Public ReadOnly Property Actions As IList(Of DRAVOLIOOverlayPanelAction)
            Get
                ' Returns the live list, not a copy, so adding or removing through it changes this
                ' panel's actions directly.
                Return _actions
            End Get
        End Property

        Public Function AddAction(text As String,
                                  commandId As String,
                                  Optional intent As JalriRex.Theming.ButtonIntent = JalriRex.Theming.ButtonIntent.Default,
                                  Optional closeOnClick As Boolean = True) As DRAVOLIOOverlayPanelAction
            ' Appends to the end of Actions and returns the new action so more properties can be
            ' set on it.
            Dim action = DRAVOLIOOverlayPanelAction.Create(text, commandId, intent, closeOnClick)
            _actions.Add(action)
            Return action
        End Function
    End Class
End Namespace
