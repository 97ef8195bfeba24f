' Gathers everything needed to open an application panel shell. It holds a toolbar, a content
' section and a footer, each created once from size tokens, along with the dialog options and the
' sizing ratios and limits. It also holds flags for text input, Escape and outside-pointer
' handling, and callbacks for building content and reporting completion. ConfigureSurfaceSize sets
' the size limits and ratios together: it replaces invalid values with token defaults, keeps each
' maximum at or above its minimum, and keeps the ratios between 0.05 and 1.
Imports ZenleNor.Rendering
Imports SkiaSharp

Namespace ZenleNor.Application
    Friend NotInheritable Class DRAVOLIOApplicationPanelShellOptions

        ''' <summary>
        ''' Both bars use Start alignment and share PanelShellSectionEdgeInsetDip. The footer
        ''' differs in its second Boolean argument and uses the footer size tokens.
        ''' </summary>
        Private ReadOnly _toolbar As New DRAVOLIOApplicationPanelShellCommandBar(True, False, DRAVOLIOApplicationPanelShellAlignment.Start, DRAVOLIOApplicationSurfaceSizeTokens.PanelShellToolbarHeightDip, DRAVOLIOApplicationSurfaceSizeTokens.PanelShellToolbarButtonWidthDip, DRAVOLIOApplicationSurfaceSizeTokens.PanelShellToolbarButtonHeightDip, DRAVOLIOApplicationSurfaceSizeTokens.PanelShellToolbarButtonGapDip, DRAVOLIOApplicationSurfaceSizeTokens.PanelShellSectionEdgeInsetDip, DRAVOLIOApplicationSurfaceSizeTokens.PanelShellToolbarContentGapDip)
        Private ReadOnly _content As New DRAVOLIOApplicationPanelShellContentSection()
        Private ReadOnly _footer As New DRAVOLIOApplicationPanelShellCommandBar(True, True, DRAVOLIOApplicationPanelShellAlignment.Start, DRAVOLIOApplicationSurfaceSizeTokens.PanelShellFooterSectionHeightDip, DRAVOLIOApplicationSurfaceSizeTokens.PanelShellFooterActionWidthDip, DRAVOLIOApplicationSurfaceSizeTokens.PanelShellFooterActionHeightDip, DRAVOLIOApplicationSurfaceSizeTokens.PanelShellFooterActionGapDip, DRAVOLIOApplicationSurfaceSizeTokens.PanelShellSectionEdgeInsetDip, DRAVOLIOApplicationSurfaceSizeTokens.PanelShellFooterBodyGapDip)

        ''' <summary>
        ''' Defaults to SelectionDialog("DRAVOLIO") and is only reached through the ShellOptions
        ''' property.
        ''' </summary>
        Private _shellOptions As DRAVOLIOPanelShellDialogOptions = DRAVOLIOPanelShellDialogOptions.SelectionDialog("DRAVOLIO")
        Friend Sub New()
        End Sub


        Friend Property Name As String = "DRAVOLIOApplicationPanelShell"

        ''' <summary>
        ''' Both the getter and the setter pass the value through SafeClone, so the field itself is
        ''' never returned or assigned as given.
        ''' </summary>
        Friend Property ShellOptions As DRAVOLIOPanelShellDialogOptions
            Get
                Return DRAVOLIOPanelShellDialogOptions.SafeClone(_shellOptions)
            End Get
            Set(value As DRAVOLIOPanelShellDialogOptions)
                _shellOptions = DRAVOLIOPanelShellDialogOptions.SafeClone(value)
            End Set
        End Property

        Friend Property AvailableBoundsPx As SKRect = SKRect.Empty

        Friend Property WidthRatio As Single = DRAVOLIOApplicationSurfaceSizeTokens.PanelShellDefaultWidthRatio

        Friend Property HeightRatio As Single = DRAVOLIOApplicationSurfaceSizeTokens.PanelShellDefaultHeightRatio

        ''' <summary>
        ''' These defaults come from the Dip size tokens. Assigning the properties directly skips
        ''' the checks in ConfigureSurfaceSize.
        ''' </summary>
        Friend Property MinWidthPx As Single = DRAVOLIOApplicationSurfaceSizeTokens.PanelShellDefaultMinWidthDip

        Friend Property MinHeightPx As Single = DRAVOLIOApplicationSurfaceSizeTokens.PanelShellDefaultMinHeightDip

        Friend Property MaxWidthPx As Single = DRAVOLIOApplicationSurfaceSizeTokens.PanelShellDefaultMaxWidthDip

        Friend Property MaxHeightPx As Single = DRAVOLIOApplicationSurfaceSizeTokens.PanelShellDefaultMaxHeightDip

        Friend Property VisualPadPx As Single = 0.0F

        Friend Property TopVisualPadPx As Single = 0.0F

        Friend Property AcceptsTextInput As Boolean = False

        Friend Property CloseOnEscape As Boolean = True

        Friend Property CloseOnOutsidePointer As Boolean = False

        Friend Property SwallowOutsidePointer As Boolean = True

        Friend Property UserState As Object

        ''' <summary>
        ''' Receives a DRAVOLIOPanelShellContentHost and an SKRect; it is only stored here.
        ''' </summary>
        Friend Property ContentBuilder As Action(Of DRAVOLIOPanelShellContentHost, SKRect)

        Friend Property Completed As Action(Of DRAVOLIOApplicationPanelResult)


        ''' <summary>
        ''' Example: a minimum width of 400 with a maximum of 300 raises the maximum to 400. A width
        ''' ratio of 1.4 becomes 1, 0.01 becomes 0.05, and -1 or NaN falls back to the default
        ''' token.
        ''' </summary>
        Friend Sub ConfigureSurfaceSize(minWidthPx As Single, minHeightPx As Single, maxWidthPx As Single, maxHeightPx As Single, widthRatio As Single, heightRatio As Single)
            Me.MinWidthPx = SafePositive(minWidthPx, DRAVOLIOApplicationSurfaceSizeTokens.PanelShellDefaultMinWidthDip)
            Me.MinHeightPx = SafePositive(minHeightPx, DRAVOLIOApplicationSurfaceSizeTokens.PanelShellDefaultMinHeightDip)
            ' The maximum is computed after the minimum is stored, so the comparison uses the
            ' minimum after its fallback has been applied.
            Me.MaxWidthPx = Math.Max(Me.MinWidthPx, SafePositive(maxWidthPx, DRAVOLIOApplicationSurfaceSizeTokens.PanelShellDefaultMaxWidthDip))
            Me.MaxHeightPx = Math.Max(Me.MinHeightPx, SafePositive(maxHeightPx, DRAVOLIOApplicationSurfaceSizeTokens.PanelShellDefaultMaxHeightDip))
            Me.WidthRatio = SafeRatio(widthRatio, DRAVOLIOApplicationSurfaceSizeTokens.PanelShellDefaultWidthRatio)
            Me.HeightRatio = SafeRatio(heightRatio, DRAVOLIOApplicationSurfaceSizeTokens.PanelShellDefaultHeightRatio)
        End Sub


        ' Thanh công cụ chung ở đầu panel
        Friend ReadOnly Property Toolbar As DRAVOLIOApplicationPanelShellCommandBar
            Get
                Return _toolbar
            End Get
        End Property

        ' Vùng nội dung chung giữa toolbar và footer
        Friend ReadOnly Property Content As DRAVOLIOApplicationPanelShellContentSection
            Get
                Return _content
            End Get
        End Property

        ' Thanh chân chung ở dưới panel
        Friend ReadOnly Property Footer As DRAVOLIOApplicationPanelShellCommandBar
            Get
                Return _footer
            End Get
        End Property


        ''' <summary>
        ''' A non-finite value, or one at or below 0, returns the fallback. There is no upper limit.
        ''' </summary>
        Private Shared Function SafePositive(value As Single, fallback As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return fallback
            Return value
        End Function

        ''' <summary>
        ''' The fallback is returned without clamping, while a valid value is clamped into 0.05 to
        ''' 1; for example, 0.02 becomes 0.05.
        ''' </summary>
        Private Shared Function SafeRatio(value As Single, fallback As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return fallback
            Return Math.Max(0.05F, Math.Min(1.0F, value))
        End Function

    End Class

End Namespace
