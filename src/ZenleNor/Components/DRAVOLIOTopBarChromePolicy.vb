' Normalizes top-bar chrome inputs and reports whether the top bar is ready. The policy class
' turns raw values into bounded ones: it trims titles and caps them at 96 characters, passes
' material keys and DPI to shared helpers, clamps the left reserve, builds an enlarged float input
' rectangle and maps command id strings to window commands. The manifest takes a snapshot of the
' policy's capability flags through CreateCurrent. Because each flag returns True and
' CreateCurrent passes Ready and True, the manifest it builds reports IsReady as True.
Imports System
Imports ZenleNor.General
Imports SkiaSharp

Namespace ZenleNor.Components
    Friend NotInheritable Class DRAVOLIOTopBarChromePolicy
        Friend Const MenuOwnerKey As String = "DRAVOLIO.TopBar.Menu"

        ''' <summary>
        ''' The private constructor blocks instances, so callers use only the shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Null becomes empty, both ends are trimmed and then at most 96 characters are kept. For
        ''' example, "  Editor  " gives "Editor", and a 120-character title keeps its first 96.
        ''' Trimming runs first so surrounding spaces don't use up the limit.
        ''' </summary>
        Friend Shared Function NormalizeTitle(value As String) As String
            Dim title As String = If(value, String.Empty).Trim()
            If title.Length > 96 Then title = title.Substring(0, 96)
            Return title
        End Function

        Friend Shared Function NormalizeSurfaceMaterial(value As String) As String
            Return Rendering.DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.NormalizeForStorage(value)
        End Function

        Friend Shared Function NormalizeDpi(value As Single) As Single
            Return PixelSnap.SafeDpi(value)
        End Function

        ''' <summary>
        ''' NaN, infinities and negatives collapse to 0, and anything above 2048 is clamped to 2048.
        ''' For example, -5 gives 0, 3000 gives 2048 and 300 stays 300.
        ''' TopBarController.UpdateLayout calls this before adding the value to the content's left
        ''' edge.
        ''' </summary>
        Friend Shared Function NormalizeLeftReservedPx(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then Return 0.0F
            If value > 2048.0F Then Return 2048.0F
            Return value
        End Function

        ''' <summary>
        ''' Grows the bar into a large region: left and top reach at least the origin, and right and
        ''' bottom reach at least 4000 times the DPI past the bar's left and top. For example, bar
        ''' (10,0,810,40) at DPI 1 gives (0,0,4010,4000). A bar 1px or less in either dimension
        ''' yields SKRect.Empty.
        ''' </summary>
        Friend Shared Function BuildSafeFloatInputBounds(barRectPx As SKRect, dpi As Single) As SKRect
            Dim safeDpi As Single = NormalizeDpi(dpi)
            If barRectPx.Width <= 1.0F OrElse barRectPx.Height <= 1.0F Then Return SKRect.Empty

            Dim safeLeft As Single = Math.Min(0.0F, barRectPx.Left)
            Dim safeTop As Single = Math.Min(0.0F, barRectPx.Top)
            Dim safeRight As Single = Math.Max(barRectPx.Right, barRectPx.Left + 4000.0F * safeDpi)
            Dim safeBottom As Single = Math.Max(barRectPx.Bottom, barRectPx.Top + 4000.0F * safeDpi)
            Return New SKRect(safeLeft, safeTop, safeRight, safeBottom)
        End Function

        ''' <summary>
        ''' Ids are trimmed and then compared without regard to case, so " Window.Close " resolves
        ''' to CloseWindow. Null, blank or unrecognised ids return Nothing rather than throwing.
        ''' </summary>
        Friend Shared Function ResolveStandardWindowCommand(commandId As String) As DRAVOLIOTopBarWindowCommand?
            Dim normalized As String = If(commandId, String.Empty).Trim()
            If normalized.Length = 0 Then Return Nothing

            If String.Equals(normalized, "window.minimize", StringComparison.OrdinalIgnoreCase) Then
                Return DRAVOLIOTopBarWindowCommand.Minimize
            End If
            If String.Equals(normalized, "window.toggle_max_restore", StringComparison.OrdinalIgnoreCase) Then
                Return DRAVOLIOTopBarWindowCommand.ToggleMaximizeRestore
            End If
            If String.Equals(normalized, "window.close", StringComparison.OrdinalIgnoreCase) Then
                Return DRAVOLIOTopBarWindowCommand.CloseWindow
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' This flag and the four below are constant True and are read by
        ''' DRAVOLIOTopBarReadinessManifest.CreateCurrent.
        ''' </summary>
        Friend Shared ReadOnly Property HasDropDownMenuFloatRoute As Boolean
            Get
                Return True
            End Get
        End Property

        Friend Shared ReadOnly Property HasNativeChromeBoundary As Boolean
            Get
                Return True
            End Get
        End Property

        Friend Shared ReadOnly Property HasWindowCommandPolicy As Boolean
            Get
                Return True
            End Get
        End Property

        Friend Shared ReadOnly Property HasStaticRenderCacheBoundary As Boolean
            Get
                Return True
            End Get
        End Property

        Friend Shared ReadOnly Property HasNoPublicChromeRenderer As Boolean
            Get
                Return True
            End Get
        End Property
    End Class

    ''' <summary>
    ''' An immutable readiness snapshot; the private constructor leaves CreateCurrent as the only
    ''' way to build one.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTopBarReadinessManifest
        Private Sub New(status As DRAVOLIOTopBarReadinessStatus,
                        hasChromePolicy As Boolean,
                        hasDropDownMenuFloatRoute As Boolean,
                        hasNativeChromeBoundary As Boolean,
                        hasWindowCommandPolicy As Boolean,
                        hasStaticRenderCacheBoundary As Boolean,
                        publicChromeRendererAbsent As Boolean)
            Me.Status = status
            Me.HasChromePolicy = hasChromePolicy
            Me.HasDropDownMenuFloatRoute = hasDropDownMenuFloatRoute
            Me.HasNativeChromeBoundary = hasNativeChromeBoundary
            Me.HasWindowCommandPolicy = hasWindowCommandPolicy
            Me.HasStaticRenderCacheBoundary = hasStaticRenderCacheBoundary
            Me.PublicChromeRendererAbsent = publicChromeRendererAbsent
        End Sub

        Friend ReadOnly Property Status As DRAVOLIOTopBarReadinessStatus
        Friend ReadOnly Property HasChromePolicy As Boolean
        Friend ReadOnly Property HasDropDownMenuFloatRoute As Boolean
        Friend ReadOnly Property HasNativeChromeBoundary As Boolean
        Friend ReadOnly Property HasWindowCommandPolicy As Boolean
        Friend ReadOnly Property HasStaticRenderCacheBoundary As Boolean
        Friend ReadOnly Property PublicChromeRendererAbsent As Boolean

        ''' <summary>
        ''' Every flag and a Ready status must hold together; any single False makes the manifest
        ''' not ready.
        ''' </summary>
        Friend ReadOnly Property IsReady As Boolean
            Get
                Return Me.Status = DRAVOLIOTopBarReadinessStatus.Ready AndAlso
                    Me.HasChromePolicy AndAlso
                    Me.HasDropDownMenuFloatRoute AndAlso
                    Me.HasNativeChromeBoundary AndAlso
                    Me.HasWindowCommandPolicy AndAlso
                    Me.HasStaticRenderCacheBoundary AndAlso
                    Me.PublicChromeRendererAbsent
            End Get
        End Property

        ''' <summary>
        ''' HasChromePolicy is always True here. The other flags are read from the
        ''' DRAVOLIOTopBarChromePolicy constants at call time.
        ''' </summary>
        Friend Shared Function CreateCurrent() As DRAVOLIOTopBarReadinessManifest
            ' The arguments are positional and all but the first are Boolean, so reordering them
            ' here or in the constructor would silently swap flags.
            Return New DRAVOLIOTopBarReadinessManifest(
                DRAVOLIOTopBarReadinessStatus.Ready,
                True,
                DRAVOLIOTopBarChromePolicy.HasDropDownMenuFloatRoute,
                DRAVOLIOTopBarChromePolicy.HasNativeChromeBoundary,
                DRAVOLIOTopBarChromePolicy.HasWindowCommandPolicy,
                DRAVOLIOTopBarChromePolicy.HasStaticRenderCacheBoundary,
                DRAVOLIOTopBarChromePolicy.HasNoPublicChromeRenderer)
        End Function
    End Class
End Namespace
