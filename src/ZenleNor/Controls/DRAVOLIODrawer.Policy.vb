' Normalises drawer and side-panel inputs (titles, side, width, owner key, rectangles) into
' bounded values, and computes side-panel content and close-button rectangles from design tokens
' using SkiaSharp geometry. Two static policy classes hold these rules and a set of constant
' flags. Two readiness manifests copy those flags once, when CreateCurrent runs, and IsReady
' combines them with a Ready status. Both policy classes have private constructors, so callers
' reach their members through the class name.
Imports SkiaSharp

Namespace ZenleNor.Controls
    ' Centralises DRAVOLIODrawer float-route policy.
    Friend NotInheritable Class DRAVOLIODrawerFloatPolicy
        ''' <summary>
        ''' The private constructor stops outside code from creating instances, since every member
        ''' here is Shared.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' A null value becomes empty, and whitespace is trimmed before the 96-character cap is
        ''' applied. For example, a 100-character string after trimming keeps its first 96
        ''' characters. An empty result is returned as is, with no fallback.
        ''' </summary>
        Friend Shared Function NormalizeTitle(value As String) As String
            Dim title = (If(value, String.Empty)).Trim()
            If title.Length > 96 Then Return title.Substring(0, 96)
            Return title
        End Function

        ''' <summary>
        ''' Any value other than Left or Right, including an integer cast to the enum that matches
        ''' no member, falls back to Right.
        ''' </summary>
        Friend Shared Function NormalizeSide(value As DRAVOLIODrawerSide) As DRAVOLIODrawerSide
            Select Case value
                Case DRAVOLIODrawerSide.Left, DRAVOLIODrawerSide.Right
                    Return value
                Case Else
                    Return DRAVOLIODrawerSide.Right
            End Select
        End Function

        ''' <summary>
        ''' NaN and either infinity return DefaultWidthDip instead of being clamped, so positive
        ''' infinity does not become MaxWidthDip. Finite values are clamped to the range MinWidthDip
        ''' to MaxWidthDip.
        ''' </summary>
        Friend Shared Function NormalizeWidth(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return Values.DrawerTokens.DefaultWidthDip
            If value < Values.DrawerTokens.MinWidthDip Then Return Values.DrawerTokens.MinWidthDip
            If value > Values.DrawerTokens.MaxWidthDip Then Return Values.DrawerTokens.MaxWidthDip
            Return value
        End Function

        ''' <summary>
        ''' Unlike NormalizeTitle, an empty or whitespace-only key is replaced by a fixed default.
        ''' Keys longer than 80 characters after trimming are cut to 80.
        ''' </summary>
        Friend Shared Function NormalizeOwnerKey(value As String) As String
            Dim ownerKey = (If(value, String.Empty)).Trim()
            If ownerKey.Length = 0 Then Return "DRAVOLIO.Drawer"
            If ownerKey.Length > 80 Then ownerKey = ownerKey.Substring(0, 80)
            Return ownerKey
        End Function

        ''' <summary>
        ''' The side is normalised first, so only Left yields DockLeft, and every other value,
        ''' defined or not, yields DockRight.
        ''' </summary>
        Friend Shared Function ResolveFloatPlacement(side As DRAVOLIODrawerSide) As ZenleNor.FloatRuntime.DRAVOLIOFloatPlacement
            Return If(NormalizeSide(side) = DRAVOLIODrawerSide.Left,
                      ZenleNor.FloatRuntime.DRAVOLIOFloatPlacement.DockLeft,
                      ZenleNor.FloatRuntime.DRAVOLIOFloatPlacement.DockRight)
        End Function

        ''' <summary>
        ''' These fixed flags are read by DRAVOLIODrawerReadinessManifest.CreateCurrent. Setting any
        ''' of them to False makes that manifest's IsReady return False.
        ''' </summary>
        Friend Shared ReadOnly Property HasFloatRuntimeRoute As Boolean
            Get
                Return True
            End Get
        End Property

        Friend Shared ReadOnly Property HasSideWidthPolicy As Boolean
            Get
                Return True
            End Get
        End Property

        Friend Shared ReadOnly Property HasDismissPolicy As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' The manifest stores this value under the name ParallelOverlayRouteAbsent.
        ''' </summary>
        Friend Shared ReadOnly Property HasNoParallelOverlayRoute As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' The manifest stores this value under the name NativeFormWrapperAbsent.
        ''' </summary>
        Friend Shared ReadOnly Property HasNoNativeFormWrapper As Boolean
            Get
                Return True
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Holds the side-panel rules: a render title with a fallback, sanitised relative bounds, a
    ''' content inset, and a close-button rectangle in pixels.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSidePanelSurfacePolicy
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Applies the same rules as DRAVOLIODrawerFloatPolicy.NormalizeTitle but is a separate
        ''' copy, so changing one does not change the other.
        ''' </summary>
        Friend Shared Function NormalizeTitle(value As String) As String
            Dim title = (If(value, String.Empty)).Trim()
            If title.Length > 96 Then Return title.Substring(0, 96)
            Return title
        End Function

        ''' <summary>
        ''' When the normalised title is empty (null, empty or whitespace-only input), the rendered
        ''' title is "Details".
        ''' </summary>
        Friend Shared Function ResolveRenderTitle(value As String) As String
            Dim title = NormalizeTitle(value)
            Return If(title.Length = 0, "Details", title)
        End Function

        ''' <summary>
        ''' If any edge is NaN or infinite, the whole rectangle becomes SKRect.Empty rather than a
        ''' partly sanitised rectangle.
        ''' </summary>
        Friend Shared Function NormalizeRelativeBounds(value As SKRect) As SKRect
            If Single.IsNaN(value.Left) OrElse Single.IsNaN(value.Top) OrElse
               Single.IsNaN(value.Right) OrElse Single.IsNaN(value.Bottom) OrElse
               Single.IsInfinity(value.Left) OrElse Single.IsInfinity(value.Top) OrElse
               Single.IsInfinity(value.Right) OrElse Single.IsInfinity(value.Bottom) Then
                Return SKRect.Empty
            End If

            ' Edges are reordered so inverted input still works. For example, Left 10, Top 20,
            ' Right 2, Bottom 5 becomes (2, 5, 10, 20).
            Dim left = Math.Min(value.Left, value.Right)
            Dim top = Math.Min(value.Top, value.Bottom)
            Dim right = Math.Max(value.Left, value.Right)
            Dim bottom = Math.Max(value.Top, value.Bottom)
            ' A rectangle with zero width or height after reordering is treated as empty, not
            ' returned as a line or point.
            If right <= left OrElse bottom <= top Then Return SKRect.Empty
            Return New SKRect(left, top, right, bottom)
        End Function

        Friend Shared Function ResolveContentInset() As ZenleNor.Layout.DRAVOLIOLayoutInset
            ' The top inset is the fixed literal 72, while the left, right and bottom insets come
            ' from DrawerTokens. The arguments follow the left, top, right, bottom order that
            ' ResolveContentBounds reads back.
            Return New ZenleNor.Layout.DRAVOLIOLayoutInset(Values.DrawerTokens.PaddingLeftDip, 72.0F, Values.DrawerTokens.PaddingRightDip, Values.DrawerTokens.PaddingBottomDip)
        End Function

        ''' <summary>
        ''' The insets are applied without any DPI scaling, so bounds must be in the same units as
        ''' the tokens. Bounds of 1 or less in either dimension yield Empty before any inset is
        ''' applied.
        ''' </summary>
        Friend Shared Function ResolveContentBounds(bounds As SKRect) As SKRect
            If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Return SKRect.Empty
            Dim inset = ResolveContentInset()
            Dim content As New SKRect(bounds.Left + inset.Left,
                                      bounds.Top + inset.Top,
                                      bounds.Right - inset.Right,
                                      bounds.Bottom - inset.Bottom)
            ' This check also catches insets larger than the bounds. For example, a bounds height
            ' of 72 + PaddingBottomDip + 1 or less leaves a content height of 1 or less, which
            ' returns Empty.
            If content.Width <= 1.0F OrElse content.Height <= 1.0F Then Return SKRect.Empty
            Return content
        End Function

        ''' <summary>
        ''' The header is in pixels, and the dip tokens are multiplied by the scale from SafeDpi.
        ''' The button is a square centred on the header's vertical midline, with its right edge
        ''' inset from header.Right. For example, if the size token were 24 and the inset token 8 at
        ''' scale 1.5, a header with Right 400 and MidY 30 gives (352, 12, 388, 48) before snapping.
        ''' </summary>
        Friend Shared Function ResolveCloseButtonBoundsPx(header As SKRect, dpi As Single) As SKRect
            ' The scale is computed before the size check but is used only when the header is
            ' large enough.
            Dim scale = ZenleNor.General.PixelSnap.SafeDpi(dpi)
            If header.Width <= 1.0F OrElse header.Height <= 1.0F Then Return SKRect.Empty
            Dim size = Values.DrawerTokens.CloseButtonSizeDip * scale
            Dim right = header.Right - Values.DrawerTokens.CloseButtonRightInsetDip * scale
            ' The square is centred on MidY without clamping, so a button taller than the header
            ' extends above and below it.
            Dim top = header.MidY - size / 2.0F
            ' SnapRect aligns the final rectangle to the pixel grid at the same scale used to size
            ' it.
            Return ZenleNor.General.PixelSnap.SnapRect(New SKRect(right - size, top, right, top + size), scale)
        End Function

        ''' <summary>
        ''' These fixed flags are read by DRAVOLIOSidePanelReadinessManifest.CreateCurrent. Setting
        ''' any of them to False makes that manifest's IsReady return False.
        ''' </summary>
        Friend Shared ReadOnly Property HasHeaderFooterSlotPolicy As Boolean
            Get
                Return True
            End Get
        End Property

        Friend Shared ReadOnly Property HasContentSlotPolicy As Boolean
            Get
                Return True
            End Get
        End Property

        Friend Shared ReadOnly Property HasCloseAffordancePolicy As Boolean
            Get
                Return True
            End Get
        End Property

        Friend Shared ReadOnly Property HasNoNativePanelWrapper As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' The manifest stores this value under the name FloatLifecycleOwnerAbsent.
        ''' </summary>
        Friend Shared ReadOnly Property HasNoFloatLifecycleOwner As Boolean
            Get
                Return True
            End Get
        End Property
    End Class

    ''' <summary>
    ''' An immutable snapshot. Its properties are set only by the private constructor, which only
    ''' CreateCurrent calls.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIODrawerReadinessManifest
        Friend ReadOnly Property Status As DRAVOLIODrawerReadinessStatus
        Friend ReadOnly Property HasFloatPolicy As Boolean
        Friend ReadOnly Property HasFloatRuntimeRoute As Boolean
        Friend ReadOnly Property HasSideWidthPolicy As Boolean
        Friend ReadOnly Property HasDismissPolicy As Boolean
        Friend ReadOnly Property ParallelOverlayRouteAbsent As Boolean
        Friend ReadOnly Property NativeFormWrapperAbsent As Boolean
        Friend ReadOnly Property IsReady As Boolean
            Get
                ' AndAlso short-circuits, so a single False member makes IsReady False regardless
                ' of the others.
                Return Status = DRAVOLIODrawerReadinessStatus.Ready AndAlso
                       HasFloatPolicy AndAlso
                       HasFloatRuntimeRoute AndAlso
                       HasSideWidthPolicy AndAlso
                       HasDismissPolicy AndAlso
                       ParallelOverlayRouteAbsent AndAlso
                       NativeFormWrapperAbsent
            End Get
        End Property

        ''' <summary>
        ''' All flags are positional Booleans, so swapping two arguments in CreateCurrent would
        ''' compile silently and assign values to the wrong properties.
        ''' </summary>
        Private Sub New(status As DRAVOLIODrawerReadinessStatus,
                        hasFloatPolicy As Boolean,
                        hasFloatRuntimeRoute As Boolean,
                        hasSideWidthPolicy As Boolean,
                        hasDismissPolicy As Boolean,
                        parallelOverlayRouteAbsent As Boolean,
                        nativeFormWrapperAbsent As Boolean)
            Me.Status = status
            Me.HasFloatPolicy = hasFloatPolicy
            Me.HasFloatRuntimeRoute = hasFloatRuntimeRoute
            Me.HasSideWidthPolicy = hasSideWidthPolicy
            Me.HasDismissPolicy = hasDismissPolicy
            Me.ParallelOverlayRouteAbsent = parallelOverlayRouteAbsent
            Me.NativeFormWrapperAbsent = nativeFormWrapperAbsent
        End Sub

        ''' <summary>
        ''' Status is always Ready and HasFloatPolicy is the literal True, so IsReady here depends
        ''' only on the five values read from DRAVOLIODrawerFloatPolicy.
        ''' </summary>
        Friend Shared Function CreateCurrent() As DRAVOLIODrawerReadinessManifest
            Return New DRAVOLIODrawerReadinessManifest(DRAVOLIODrawerReadinessStatus.Ready,
                                                  True,
                                                  DRAVOLIODrawerFloatPolicy.HasFloatRuntimeRoute,
                                                  DRAVOLIODrawerFloatPolicy.HasSideWidthPolicy,
                                                  DRAVOLIODrawerFloatPolicy.HasDismissPolicy,
                                                  DRAVOLIODrawerFloatPolicy.HasNoParallelOverlayRoute,
                                                  DRAVOLIODrawerFloatPolicy.HasNoNativeFormWrapper)
        End Function
    End Class

    ''' <summary>
    ''' Mirrors the drawer manifest for the side panel, with its own status enum and flag set.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSidePanelReadinessManifest
        Friend ReadOnly Property Status As DRAVOLIOSidePanelReadinessStatus
        Friend ReadOnly Property HasSurfacePolicy As Boolean
        Friend ReadOnly Property HasHeaderFooterSlotPolicy As Boolean
        Friend ReadOnly Property HasContentSlotPolicy As Boolean
        Friend ReadOnly Property HasCloseAffordancePolicy As Boolean
        Friend ReadOnly Property NativePanelWrapperAbsent As Boolean
        Friend ReadOnly Property FloatLifecycleOwnerAbsent As Boolean
        Friend ReadOnly Property IsReady As Boolean
            Get
                ' As with the drawer manifest, all seven conditions must hold, and evaluation
                ' stops at the first False.
                Return Status = DRAVOLIOSidePanelReadinessStatus.Ready AndAlso
                       HasSurfacePolicy AndAlso
                       HasHeaderFooterSlotPolicy AndAlso
                       HasContentSlotPolicy AndAlso
                       HasCloseAffordancePolicy AndAlso
                       NativePanelWrapperAbsent AndAlso
                       FloatLifecycleOwnerAbsent
            End Get
        End Property

        ''' <summary>
        ''' The parameter order must match the argument order in CreateCurrent, because nothing
        ''' checks which Boolean goes where.
        ''' </summary>
        Private Sub New(status As DRAVOLIOSidePanelReadinessStatus,
                        hasSurfacePolicy As Boolean,
                        hasHeaderFooterSlotPolicy As Boolean,
                        hasContentSlotPolicy As Boolean,
                        hasCloseAffordancePolicy As Boolean,
                        nativePanelWrapperAbsent As Boolean,
                        floatLifecycleOwnerAbsent As Boolean)
            Me.Status = status
            Me.HasSurfacePolicy = hasSurfacePolicy
            Me.HasHeaderFooterSlotPolicy = hasHeaderFooterSlotPolicy
            Me.HasContentSlotPolicy = hasContentSlotPolicy
            Me.HasCloseAffordancePolicy = hasCloseAffordancePolicy
            Me.NativePanelWrapperAbsent = nativePanelWrapperAbsent
            Me.FloatLifecycleOwnerAbsent = floatLifecycleOwnerAbsent
        End Sub

        ''' <summary>
        ''' Status is always Ready and HasSurfacePolicy is the literal True, so IsReady here depends
        ''' only on the five values read from DRAVOLIOSidePanelSurfacePolicy.
        ''' </summary>
        Friend Shared Function CreateCurrent() As DRAVOLIOSidePanelReadinessManifest
            Return New DRAVOLIOSidePanelReadinessManifest(DRAVOLIOSidePanelReadinessStatus.Ready,
                                                     True,
                                                     DRAVOLIOSidePanelSurfacePolicy.HasHeaderFooterSlotPolicy,
                                                     DRAVOLIOSidePanelSurfacePolicy.HasContentSlotPolicy,
                                                     DRAVOLIOSidePanelSurfacePolicy.HasCloseAffordancePolicy,
                                                     DRAVOLIOSidePanelSurfacePolicy.HasNoNativePanelWrapper,
                                                     DRAVOLIOSidePanelSurfacePolicy.HasNoFloatLifecycleOwner)
        End Function
    End Class

End Namespace
