' Builds the float request that shows the list view mode menu beneath an explorer toolbar anchor.
' It creates the menu content with the root host's repaint callback and sizes the popup from the
' host DPI. It then fills in presentation, show policy and scope, and returns the request without
' showing it.
Option Strict On
Option Explicit On
Option Infer Off

Imports SkiaSharp
Imports JalriRex.Components
Imports JalriRex.Host

Namespace JalriRex.FloatRuntime

    ''' <summary>
    ''' Creates a small ViewMode menu request for the explorer toolbar.
    '''
    ''' This builder only creates DRAVOLIOFloatRequest.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFileExplorerViewModeFloatRequestBuilder

        ''' <summary>
        ''' The private constructor blocks instantiation; the class is used only through its shared
        ''' functions.
        ''' </summary>
        Private Sub New()
        End Sub

        Public Shared Function CreateRequest(rootHost As DRAVOLIOSkiaRootHost,
                                             ownerKey As String,
                                             currentMode As DRAVOLIOListViewMode,
                                             anchorRectPx As SKRect,
                                             Optional parentHandle As DRAVOLIOFloatHandle = Nothing,
                                             Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest

            ' A blank or whitespace-only ownerKey is rejected; a valid one is trimmed before it is
            ' stored in the request.
            If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))
            If String.IsNullOrWhiteSpace(ownerKey) Then
                Throw New ArgumentException("ViewMode Float requires a non-empty ownerKey.", NameOf(ownerKey))
            End If

            Dim content As New DRAVOLIOFileExplorerViewModeFloatContent(currentMode, AddressOf rootHost.RequestInvalidate)
            Dim layoutViewport As SKRect = rootHost.GetSurfaceViewportPx(0.0F)
            ' DPI is floored at 0.01 so a zero or negative host value cannot collapse the menu to
            ' zero size.
            Dim menuSize As SKSize = CreateMenuSizePx(Math.Max(0.01F, rootHost.GetDpi()))

            ' CloseSameOwnerThenShow closes the same owner's float before this one opens. The
            ' initial bounds carry only the size at the origin; the position comes from
            ' AnchorBelow against anchorRectPx.
            Dim request As New DRAVOLIOFloatRequest() With {
                .FloatKey = "DRAVOLIO.FileExplorer.ViewModeMenu",
                .OwnerKey = ownerKey.Trim(),
                .Content = content,
                .ShowPolicy = DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                .Shield = DRAVOLIOFloatShieldOptions.None,
                .AnchorRectPx = anchorRectPx,
                .InitialBoundsPx = New SKRect(0.0F, 0.0F, menuSize.Width, menuSize.Height),
                .RequestedPresentation = New DRAVOLIOFloatPresentation() With {
                    .Placement = DRAVOLIOFloatPlacement.AnchorBelow,
                    .Transition = DRAVOLIOFloatTransitionKind.Fade Or DRAVOLIOFloatTransitionKind.Scale,
                    .CloseTransition = DRAVOLIOFloatTransitionKind.Fade,
                    .DurationMs = 120,
                    .Easing = DRAVOLIOFloatEasing.Standard,
                    .DimBackground = False,
                    .DimOpacity = 0.0F
                },
                .OnClosed = onClosed
            }

            ' The layout limit is set only when the host viewport is larger than 1 px in both
            ' directions; otherwise AvailableBoundsPx keeps its default.
            If IsUsableRect(layoutViewport) Then
                request.AvailableBoundsPx = layoutViewport
            End If

            ' With a parent handle the menu is scoped to that parent float; without one it is
            ' scoped to the owner.
            If parentHandle IsNot Nothing Then
                request.ParentHandle = parentHandle
                request.RequestedScope = DRAVOLIOFloatScope.ParentFloat
            Else
                request.RequestedScope = DRAVOLIOFloatScope.Owner
            End If

            Return request
        End Function

        ''' <summary>
        ''' Height 148 equals 6 padding + 4 items × 34 + 6 padding, matching the item layout in the
        ''' menu content; width is 176 logical px.
        ''' </summary>
        Private Shared Function CreateMenuSizePx(dpi As Single) As SKSize
            dpi = Math.Max(0.01F, dpi)
            Dim width As Single = 176.0F * dpi
            Dim height As Single = 148.0F * dpi
            Return New SKSize(width, height)
        End Function

        Private Shared Function IsUsableRect(rect As SKRect) As Boolean
            Return Not rect.IsEmpty AndAlso rect.Width > 1.0F AndAlso rect.Height > 1.0F
        End Function

    End Class

End Namespace
