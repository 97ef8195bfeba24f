' Two contracts for content hosted in a panel shell. The first lets the shell pass in the close
' button's hover and pressed state, ask for a close, and read the last result and whether drag and
' close are enabled. The second lets scrollable content try pointer move, down, up and wheel input
' at pixel points with the theme context, each returning a Boolean, and cancel any scroll
' interaction in progress.
Option Strict On
Option Explicit On

Namespace ZenleNor.Rendering
Friend Interface IMASPanelShellHostedContent
    Sub SetPanelShellCloseButtonInteraction(isHover As Boolean, isPressed As Boolean)
    Function RequestPanelShellClose() As Boolean
    ReadOnly Property LastPanelShellResult As DRAVOLIOPanelShellResult
    ReadOnly Property PanelShellDragEnabled As Boolean
    ReadOnly Property PanelShellCloseEnabled As Boolean
End Interface

Friend Interface IMASPanelShellScrollableHostedContent
    Function TryHandlePanelShellScrollPointerMove(ctx As Theming.JalriRexContext,
                                                  ptPx As SkiaSharp.SKPoint) As Boolean

    Function TryHandlePanelShellScrollPointerDown(ctx As Theming.JalriRexContext,
                                                  ptPx As SkiaSharp.SKPoint,
                                                  button As System.Windows.Forms.MouseButtons) As Boolean

    Function TryHandlePanelShellScrollPointerUp(ctx As Theming.JalriRexContext,
                                                ptPx As SkiaSharp.SKPoint,
                                                button As System.Windows.Forms.MouseButtons) As Boolean

    Function TryHandlePanelShellScrollWheel(ctx As Theming.JalriRexContext,
                                            ptPx As SkiaSharp.SKPoint,
                                            delta As Integer) As Boolean

    Sub CancelPanelShellScrollInteraction()
End Interface
End Namespace
