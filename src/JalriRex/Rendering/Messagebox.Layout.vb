' Turns a MessageBox request into data for drawing: a plain container for measured layout values,
' an adapter that builds the panel shell spec with its header, and helpers that give the panel
' rectangle on screen. The adapter and the placement helpers share no state, and every member is
' Shared. A caller would normally place the panel first and then pass that rectangle to CreateSpec
' together with the request and interaction state. The placement methods return SKRect.Empty
' instead of throwing when a size, area or margin leaves no room.
Option Strict Off
Option Explicit On
Option Infer On

Imports System.Collections.Generic
Imports System.IO
Imports JalriRex.Components
Imports JalriRex.Icons
Imports JalriRex.Interfaces
Imports SkiaSharp

Namespace JalriRex.Rendering

    ''' <summary>
    ''' Holds the full measured layout data for a MessageBox request,
    ''' including panel geometry, header metrics, resolved text lines,
    ''' and scroll diagnostics.
    ''' </summary>
    Friend NotInheritable Class MessageBoxMeasureResult
        ''' <summary>
        ''' Holds values only and has no logic, so no property is checked or kept consistent with
        ''' any other.
        ''' </summary>
        Public Property PanelWidth As Single
        Public Property PanelHeight As Single
        Public Property HeaderHeight As Single
        Public Property CompanyIconSize As Single
        Public Property MessageIconSize As Single
        Public Property CloseButtonSize As Single
        Public Property TitleHeight As Single
        Public Property MessageHeight As Single
        Public Property DetailHeight As Single
        Public Property TitleLineCount As Integer
        Public Property MessageLineCount As Integer
        Public Property DetailLineCount As Integer
        Public Property ContentWidthUsed As Single
        Public Property ButtonsBlockWidth As Single
        Public Property ButtonsBlockHeight As Single
        Public Property ButtonRowsCount As Integer
        Public Property EffectiveButtonsTopGap As Single
        Public Property ContentNaturalHeight As Single
        Public Property ContentViewportHeight As Single
        Public Property MaxContentScrollOffsetY As Single
        Public Property HasScrollableContent As Boolean
        Public Property IsHeightClamped As Boolean
        Public Property ContentOverflowY As Boolean
        Public Property RequiresScroll As Boolean
        Public Property WasTitleTrimmed As Boolean
        ''' <summary>
        ''' The list properties start as new empty lists, so a fresh instance can be read or
        ''' appended to without a null check.
        ''' </summary>
        Public Property TitleLines As New List(Of String)()
        Public Property MessageLines As New List(Of String)()
        Public Property DetailLines As New List(Of String)()
        Public Property ButtonWidths As New List(Of Single)()
        Public Property CheckBoxBlockHeight As Single
    End Class

    ''' <summary>
    ''' Builds the DRAVOLIOPanelShellSpec for a MessageBox instance,
    ''' translating MessageBoxRequest and MessageBoxInteractionState
    ''' into the shell header and surface configuration.
    ''' </summary>
    Friend NotInheritable Class MessageBoxShellAdapter
        ''' <summary>
        ''' The private constructor stops instances from being created, because the class is used
        ''' only through its Shared functions.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared Function CreateSpec(panelRectPx As SKRect,
                                          request As MessageBoxRequest,
                                          state As MessageBoxInteractionState) As DRAVOLIOPanelShellSpec
            ' A missing request or state is replaced with a default instance, so every property
            ' read below works without its own null check.
            If request Is Nothing Then request = New MessageBoxRequest()
            If state Is Nothing Then state = New MessageBoxInteractionState()

            ' The flag is False only for MessageBoxKind.None. ResolveHeaderIconKind still returns
            ' Info for that kind, so the icon kind is always set while this flag decides whether
            ' it is shown.
            Dim showMessageIcon As Boolean = request.Kind <> MessageBoxKind.None
            ' A null title becomes an empty string. In the Copy call, the Nothing and True
            ' arguments pass through unchanged, the icon style is forced to Outline, and
            ' CloseHover and ClosePressed from the interaction state go into the header, so it
            ' follows the close button's hover and pressed states.
            Dim headerSpec = DRAVOLIOPanelShellHeaderSpec.Create(
                If(request.Title, String.Empty),
                String.Empty,
                ResolveHeaderIconKind(request.Kind),
                showMessageIcon,
                request.AllowCloseButton,
                DRAVOLIOPanelShellHeaderSize.Compact,
                DRAVOLIOPanelShellDensity.Normal).Copy(
                    Nothing,
                    Nothing,
                    Nothing,
                    Nothing,
                    Nothing,
                    Nothing,
                    DRAVOLIOIconStyle.Outline,
                    Nothing,
                    False,
                    Nothing,
                    state.CloseHover,
                    state.ClosePressed,
                    True,
                    True,
                    True,
                    True,
                    True)

            ' The surface settings are fixed here: Normal density, the "theme.frame" material key
            ' and Level3 for both surface and border. Only the rectangle and the header change
            ' from call to call.
            Return DRAVOLIOPanelShellSpec.Create(panelRectPx).
                WithDensity(DRAVOLIOPanelShellDensity.Normal).
                WithSurfaceMaterialKey("theme.frame").
                WithSurfaceStrength(DRAVOLIOPanelShellStrength.Level3).
                WithBorderStrength(DRAVOLIOPanelShellStrength.Level3).
                WithHeader(headerSpec).
                Build()
        End Function

        ''' <summary>
        ''' Maps each message kind to the icon kind with the same name, except that Error maps to
        ''' Failure. None and any value not listed fall back to Info.
        ''' </summary>
        Friend Shared Function ResolveHeaderIconKind(kind As MessageBoxKind) As DRAVOLIOIconKind
            Select Case kind
                Case MessageBoxKind.Success
                    Return DRAVOLIOIconKind.Success
                Case MessageBoxKind.Warning
                    Return DRAVOLIOIconKind.Warning
                Case MessageBoxKind.[Error]
                    Return DRAVOLIOIconKind.Failure
                Case MessageBoxKind.Question
                    Return DRAVOLIOIconKind.Question
                Case MessageBoxKind.Security
                    Return DRAVOLIOIconKind.Security
                Case MessageBoxKind.Delete
                    Return DRAVOLIOIconKind.Delete
                Case MessageBoxKind.None
                    Return DRAVOLIOIconKind.Info
                Case Else
                    Return DRAVOLIOIconKind.Info
            End Select
        End Function
    End Class
    ''' <summary>
    ''' Provides placement helpers for positioning a MessageBox panel
    ''' relative to arbitrary coordinates or within a working area.
    ''' </summary>
    Friend NotInheritable Class MessageBoxPlacement
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Places the panel's top-left corner at the given point without clamping. A negative size
        ''' is first raised to zero, so any zero or negative width or height gives SKRect.Empty.
        ''' </summary>
        Public Shared Function PlaceAt(x As Single, y As Single, panelWidth As Single, panelHeight As Single) As SKRect
            Dim normalizedPanelWidth As Single = Math.Max(0.0F, panelWidth)
            Dim normalizedPanelHeight As Single = Math.Max(0.0F, panelHeight)
            If normalizedPanelWidth <= 0.0F OrElse normalizedPanelHeight <= 0.0F Then Return SKRect.Empty

            Return New SKRect(x, y, x + normalizedPanelWidth, y + normalizedPanelHeight)
        End Function

        ''' <summary>
        ''' Centres the panel inside the work area after taking the margin off each side; negative
        ''' margins count as zero. For example, a work area of 0,0,800,600 with margins of 20 and a
        ''' 400x300 panel gives the area 20,20,780,580 and the panel at 200,150,600,450.
        ''' </summary>
        Public Shared Function CenterIn(workArea As SKRect,
                                        panelWidth As Single,
                                        panelHeight As Single,
                                        Optional marginX As Single = 0.0F,
                                        Optional marginY As Single = 0.0F) As SKRect
            If workArea.IsEmpty OrElse workArea.Width <= 0.0F OrElse workArea.Height <= 0.0F Then Return SKRect.Empty

            Dim normalizedMarginX As Single = Math.Max(0.0F, marginX)
            Dim normalizedMarginY As Single = Math.Max(0.0F, marginY)
            Dim placementArea As New SKRect(
            workArea.Left + normalizedMarginX,
            workArea.Top + normalizedMarginY,
            workArea.Right - normalizedMarginX,
            workArea.Bottom - normalizedMarginY)
            ' Margins as large as half the work area leave nothing to place into, so the result is
            ' Empty rather than a rectangle with inverted edges.
            If placementArea.IsEmpty OrElse placementArea.Width <= 0.0F OrElse placementArea.Height <= 0.0F Then Return SKRect.Empty

            Dim normalizedPanelWidth As Single = Math.Max(0.0F, panelWidth)
            Dim normalizedPanelHeight As Single = Math.Max(0.0F, panelHeight)
            If normalizedPanelWidth <= 0.0F OrElse normalizedPanelHeight <= 0.0F Then Return SKRect.Empty

            ' No clamping happens here, so a panel larger than the area gets a negative offset and
            ' spills out equally on both sides.
            Dim x As Single = placementArea.Left + (placementArea.Width - normalizedPanelWidth) * 0.5F
            Dim y As Single = placementArea.Top + (placementArea.Height - normalizedPanelHeight) * 0.5F
            Return New SKRect(x, y, x + normalizedPanelWidth, y + normalizedPanelHeight)
        End Function

        ''' <summary>
        ''' CenterIn with the edges then pulled back into the margin-reduced area. The placement
        ''' edges are worked out again here the same way CenterIn does it, so both methods must use
        ''' the same margin rules.
        ''' </summary>
        Public Shared Function CenterInClamped(workArea As SKRect,
                                               panelWidth As Single,
                                               panelHeight As Single,
                                               Optional marginX As Single = 0.0F,
                                               Optional marginY As Single = 0.0F) As SKRect
            Dim raw As SKRect = CenterIn(workArea, panelWidth, panelHeight, marginX, marginY)
            If raw.IsEmpty Then Return SKRect.Empty

            Dim normalizedMarginX As Single = Math.Max(0.0F, marginX)
            Dim normalizedMarginY As Single = Math.Max(0.0F, marginY)
            Dim placementLeft As Single = workArea.Left + normalizedMarginX
            Dim placementTop As Single = workArea.Top + normalizedMarginY
            Dim placementRight As Single = workArea.Right - normalizedMarginX
            Dim placementBottom As Single = workArea.Bottom - normalizedMarginY

            Dim adjustX As Single = 0.0F
            Dim adjustY As Single = 0.0F
            ' When the panel is wider than the area, both sides overflow and this first branch
            ' wins, which pins the left edge. For example, a 140-wide panel in a 100-wide area
            ' starting at 0 is first placed at -20 and then moved by 20 to the span 0..140, so it
            ' overflows only on the right.
            If raw.Left < placementLeft Then
                adjustX = placementLeft - raw.Left
            ElseIf raw.Right > placementRight Then
                adjustX = placementRight - raw.Right
            End If

            ' The vertical edges follow the same rule: an oversized panel is pinned to the top, so
            ' its header stays inside the area.
            If raw.Top < placementTop Then
                adjustY = placementTop - raw.Top
            ElseIf raw.Bottom > placementBottom Then
                adjustY = placementBottom - raw.Bottom
            End If

            ' Moving all four edges by the same amount keeps the measured width and height
            ' exactly.
            Return New SKRect(
            raw.Left + adjustX,
            raw.Top + adjustY,
            raw.Right + adjustX,
            raw.Bottom + adjustY)
        End Function

    End Class
End Namespace
