' A circular avatar control: it draws a badge filled with a gradient of an accent color, shows
' initials, and can add a presence dot and a keyboard focus ring. Pointer and keyboard input turn
' into a Clicked event. Name, initials and presence normalization, colors and presence geometry
' are all delegated to DRAVOLIOAvatarIdentityPolicy. Layout asks for fixed token sizes through
' MeasureIntrinsicSize. Render stores the last drawn circle and DPI, and every pointer hit test
' reads them, so hit testing only matches the visible circle after at least one paint.
Imports SkiaSharp

Imports ZenleNor.Architecture
Imports ZenleNor.Composition
Imports ZenleNor.Diagnostics
Imports ZenleNor.Layout
Imports ZenleNor.Localization
Imports ZenleNor.Theming
Imports ZenleNor.Values

Namespace ZenleNor.Components

    Public NotInheritable Class DRAVOLIOAvatar
        Inherits ZenleNor.Controls.DRAVOLIOControlBase
        Implements IMASLayoutParticipant
        Implements IMASIntrinsicSizeContract

        ''' <summary>
        ''' Resolved once, when the type is first initialized, and shared by every avatar instance.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOAvatar))


        Public Event Clicked As EventHandler
        Public Event SelectedChanged As EventHandler

        Private _displayName As String = String.Empty
        ''' <summary>
        ''' "?" acts as the placeholder value. The DisplayName setter treats "?" or blank initials
        ''' as not chosen and derives new ones from the name.
        ''' </summary>
        Private _initials As String = "?"
        Private _presenceText As String = String.Empty
        ''' <summary>
        ''' Default accent, also passed to the policy as the fallback when a deterministic accent is
        ''' derived from the name.
        ''' </summary>
        Private _accentColor As SKColor = New SKColor(54, 104, 224)
        ''' <summary>
        ''' True while the accent is derived from the display name. Any assignment through
        ''' AccentColor clears it, so later renames stop recoloring.
        ''' </summary>
        Private _usesDeterministicAccent As Boolean = True
        Private _selected As Boolean
        Private _showPresence As Boolean
        Private _hovered As Boolean
        Private _pressed As Boolean
        ''' <summary>
        ''' Last drawn circle in pixels, set by Render. It stays Empty until the first paint, so
        ''' earlier pointer hit tests run against an empty rectangle.
        ''' </summary>
        Private _lastAvatarRect As SKRect = SKRect.Empty
        ''' <summary>
        ''' DPI of the last paint, passed with _lastAvatarRect to the hit-test policy.
        ''' </summary>
        Private _lastRenderDpi As Single = 1.0F
        Private _disposedLocal As Boolean


        ''' <summary>
        ''' The factory writes fields directly rather than going through the property setters, so no
        ''' layout refresh or invalidation happens during construction. The name is normalized first
        ''' because both the initials and the accent are derived from the normalized value.
        ''' </summary>
        Public Shared Function Create(Optional displayName As String = Nothing, Optional initials As String = Nothing) As DRAVOLIOAvatar
            Dim result As New DRAVOLIOAvatar() With {
                ._displayName = DRAVOLIOAvatarIdentityPolicy.NormalizeDisplayName(displayName)
            }

            result._initials = DRAVOLIOAvatarIdentityPolicy.ResolveInitials(result._displayName, initials)

            result._accentColor = DRAVOLIOAvatarIdentityPolicy.ResolveDeterministicAccent(result._displayName, result._accentColor)
            result._usesDeterministicAccent = True
            Return result
        End Function


        Public Property DisplayName As String
            Get
                Return _displayName
            End Get
            Set(value As String)
                ' Comparison uses the normalized form, so assigning a value that normalizes to the
                ' current name changes nothing: no recolor, no layout refresh and no repaint.
                Dim normalized As String = NormalizeDisplayName(value)
                If String.Equals(_displayName, normalized, StringComparison.Ordinal) Then
                    Return
                End If

                _displayName = normalized
                ' An accent pinned through AccentColor is left alone here.
                If _usesDeterministicAccent Then
                    _accentColor = DRAVOLIOAvatarIdentityPolicy.ResolveDeterministicAccent(_displayName, _accentColor)
                End If

                ' Initials are re-derived only when they are blank or the "?" placeholder. Once
                ' stored, non-placeholder initials are kept across later renames by this setter.
                If String.IsNullOrWhiteSpace(_initials) OrElse String.Equals(_initials, "?", StringComparison.Ordinal) Then
                    _initials = DRAVOLIOAvatarIdentityPolicy.ResolveInitials(_displayName, Nothing)
                End If

                ' A name change is reported as size-affecting before the repaint request.
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOAvatar.DisplayName")
                InvalidateVisual()
            End Set
        End Property


        Public Property Initials As String
            Get
                Return _initials
            End Get
            Set(value As String)
                ' The incoming value is resolved against the current display name, and the
                ' equality check compares the resolved result, not the raw input.
                Dim resolvedInitials As String = DRAVOLIOAvatarIdentityPolicy.ResolveInitials(_displayName, value)

                If String.Equals(_initials, resolvedInitials, StringComparison.Ordinal) Then
                    Return
                End If

                _initials = resolvedInitials

                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOAvatar.Initials")
                InvalidateVisual()
            End Set
        End Property

        Public Property PresenceText As String
            Get
                Return _presenceText
            End Get
            Set(value As String)
                ' Presence text only affects drawing, through the dot color picked by
                ' ResolvePresenceColor, so it requests a repaint without a layout refresh.
                Dim normalized As String = DRAVOLIOAvatarIdentityPolicy.NormalizePresence(value)
                If String.Equals(_presenceText, normalized, StringComparison.Ordinal) Then
                    Return
                End If

                _presenceText = normalized
                InvalidateVisual()
            End Set
        End Property

        Public Property AccentColor As SKColor
            Get
                Return _accentColor
            End Get
            Set(value As SKColor)
                ' The early exit needs both an equal color and an already pinned accent. Assigning
                ' the currently derived color still pins it and turns off name-based recoloring.
                If _accentColor.Equals(value) AndAlso Not _usesDeterministicAccent Then
                    Return
                End If

                _accentColor = value
                _usesDeterministicAccent = False
                InvalidateVisual()
            End Set
        End Property

        Public Property Selected As Boolean
            Get
                Return _selected
            End Get
            Set(value As Boolean)
                If _selected = value Then
                    Return
                End If

                _selected = value
                ' The event fires before the repaint request. Handler exceptions are swallowed
                ' inside RaiseSelectedChangedSafe, so the invalidation still runs. Nothing else in
                ' this class changes _selected, and clicks do not toggle it.
                RaiseSelectedChangedSafe()
                InvalidateVisual()
            End Set
        End Property

        Public Property ShowPresence As Boolean
            Get
                Return _showPresence
            End Get
            Set(value As Boolean)
                If _showPresence = value Then
                    Return
                End If

                _showPresence = value
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' The fluent With* methods go through the property setters, so they get the same
        ''' normalization, change checks and notifications, and they return Me for chaining.
        ''' </summary>
        Public Function WithDisplayName(value As String) As DRAVOLIOAvatar
            DisplayName = value
            Return Me
        End Function

        Public Function WithInitials(value As String) As DRAVOLIOAvatar
            Initials = value
            Return Me
        End Function

        ''' <summary>
        ''' Sets the text first, then the visibility. Visibility defaults to True, so passing only a
        ''' text also shows the dot.
        ''' </summary>
        Public Function WithPresence(value As String, Optional visible As Boolean = True) As DRAVOLIOAvatar
            PresenceText = value
            ShowPresence = visible
            Return Me
        End Function

        Public Function WithAccentColor(value As SKColor) As DRAVOLIOAvatar
            AccentColor = value
            Return Me
        End Function

        Public Function WithSelected(Optional value As Boolean = True) As DRAVOLIOAvatar
            Selected = value
            Return Me
        End Function

        Public Function WithSize(sizeIntent As Layout.DRAVOLIOSize) As DRAVOLIOAvatar
            SetSize(sizeIntent)
            Return Me
        End Function

        ''' <summary>
        ''' Preferred and minimum layout sizes both come from the same intrinsic measurement, using
        ''' the current SizeIntent.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Dim sizeContext As DRAVOLIOSizeContext = CreateSizeContext(context)
            Return MeasureIntrinsicSize(sizeContext, SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Dim sizeContext As DRAVOLIOSizeContext = CreateSizeContext(context)
            Return MeasureIntrinsicSize(sizeContext, SizeIntent).MinSize
        End Function

        ''' <summary>
        ''' Measurement ignores the name and initials. It always offers the default token size as
        ''' desired, the min token as minimum and the large token as maximum, and lets
        ''' DRAVOLIOSizeResolver reconcile them with the intent.
        ''' </summary>
        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As Layout.DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize

            Dim sizeContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Dim desiredSize As New SKSize(AvatarTokens.DefaultSizeDip, AvatarTokens.DefaultSizeDip)
            Dim minSize As New SKSize(AvatarTokens.MinSizeDip, AvatarTokens.MinSizeDip)
            Dim maxSize As New SKSize(AvatarTokens.LargeSizeDip, AvatarTokens.LargeSizeDip)
            Return DRAVOLIOSizeResolver.FromMeasured(desiredSize, minSize, maxSize, intent, sizeContext)
        End Function

        ''' <summary>
        ''' A missing layout context falls back to the default context from EnsureContext, so the
        ''' measurement is never handed Nothing.
        ''' </summary>
        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            If context Is Nothing Then
                Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            End If

            Return context.ToSizeContext()
        End Function

        ''' <summary>
        ''' Nothing is drawn for a null canvas or context, or for bounds of 1 pixel or less in
        ''' either direction.
        ''' </summary>
        Protected Overrides Sub Render(canvas As SKCanvas, ctx As JalriRexContext, pixelBounds As SKRect)
            If canvas Is Nothing OrElse ctx Is Nothing Then
                Return
            End If

            If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then
                Return
            End If

            Dim dpi As Single = ZenleNor.General.PixelSnap.SafeDpi(ctx.Dpi)
            Dim snappedBounds As SKRect = ZenleNor.General.PixelSnap.SnapRect(pixelBounds, dpi)
            ' The circle uses the shorter side and is centered. For example, snapped bounds of
            ' 0,0,100,60 give a diameter of 60 and an avatar rectangle of 20,0,80,60.
            Dim diameter As Single = Math.Max(1.0F, Math.Min(snappedBounds.Width, snappedBounds.Height))
            Dim avatarRect As New SKRect(
                snappedBounds.MidX - (diameter / 2.0F),
                snappedBounds.MidY - (diameter / 2.0F),
                snappedBounds.MidX + (diameter / 2.0F),
                snappedBounds.MidY + (diameter / 2.0F))

            ' Stored for the pointer handlers, which hit-test against this circle rather than the
            ' whole control.
            _lastRenderDpi = dpi
            _lastAvatarRect = avatarRect

            ' Paint order matters: the surface comes first, the initials on top of it, then the
            ' presence dot over the edge, and the focus ring last because it is drawn outside the
            ' circle.
            DrawAvatarSurface(canvas, ctx, avatarRect, dpi, _selected, _hovered, _pressed)
            DrawInitials(canvas, ctx, avatarRect, dpi)

            If _showPresence Then
                DrawPresence(canvas, ctx, avatarRect, dpi)
            End If

            DrawFocusRing(canvas, ctx, avatarRect, dpi)
        End Sub

        ''' <summary>
        ''' Draws into caller-supplied bounds using caller-supplied interaction state. It does not
        ''' square the bounds, so non-square bounds produce an ellipse. It also leaves the stored
        ''' hit-test rectangle untouched and draws no focus ring.
        ''' </summary>
        Friend Sub RenderAvatarGlyph(canvas As SKCanvas, ctx As JalriRexContext, bounds As SKRect, selected As Boolean, hovered As Boolean, pressed As Boolean)
            If canvas Is Nothing OrElse ctx Is Nothing Then
                Return
            End If

            Dim dpi As Single = ZenleNor.General.PixelSnap.SafeDpi(ctx.Dpi)
            DrawAvatarSurface(canvas, ctx, bounds, dpi, selected, hovered, pressed)
            DrawInitials(canvas, ctx, bounds, dpi)

            If _showPresence Then
                DrawPresence(canvas, ctx, bounds, dpi)
            End If
        End Sub

        Private Sub DrawAvatarSurface(canvas As SKCanvas, ctx As JalriRexContext, bounds As SKRect, dpi As Single, selected As Boolean, hovered As Boolean, pressed As Boolean)
            Dim snappedBounds As SKRect = ZenleNor.General.PixelSnap.SnapRect(bounds, dpi)
            Dim radius As Single = Math.Max(1.0F, Math.Min(snappedBounds.Width, snappedBounds.Height) / 2.0F)
            ' When disabled, the theme's muted color replaces the accent for the gradient, the
            ' lift overlay and the selected ring blend.
            Dim accentBase As SKColor = If(Enabled, _accentColor, ResolveMutedColor(ctx))
            ' The gradient runs from the base color mixed toward white at 0.28 down to the base
            ' mixed toward black at 0.18. When disabled, both ends use DisabledAlpha.
            Dim gradientStart As SKColor = ColorMath.Mix(accentBase, SKColors.White, 0.28F).[WithAlpha](If(Enabled, AvatarTokens.FillTopAlpha, AvatarTokens.DisabledAlpha))
            Dim gradientEnd As SKColor = ColorMath.Mix(accentBase, SKColors.Black, 0.18F).[WithAlpha](If(Enabled, AvatarTokens.FillBottomAlpha, AvatarTokens.DisabledAlpha))

            ' A vertical gradient from top edge to bottom edge, clamped outside that span. Both
            ' the shader and the paint are disposed by the Using block.
            Using gradient As SKShader = SKShader.CreateLinearGradient(
                New SKPoint(snappedBounds.Left, snappedBounds.Top),
                New SKPoint(snappedBounds.Left, snappedBounds.Bottom),
                New SKColor() {gradientStart, gradientEnd},
                Nothing,
                SKShaderTileMode.Clamp),
                surfacePaint As New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Fill,
                    .Shader = gradient
                }
                canvas.DrawOval(snappedBounds, surfacePaint)
            End Using

            ' The overlay has a priority order: pressed beats hovered, which beats selected. An
            ' alpha of 0 means no overlay is drawn.
            Dim liftAlpha As Byte = 0
            If pressed Then
                liftAlpha = AvatarTokens.PressedAlpha
            ElseIf hovered Then
                liftAlpha = AvatarTokens.HoverAlpha
            ElseIf selected Then
                liftAlpha = AvatarTokens.SelectedAlpha
            End If

            If liftAlpha > 0 Then
                ' A selected avatar at rest gets a lightened base-color overlay. Hover or press
                ' uses the theme accent instead, even when the avatar is selected.
                Dim liftColor As SKColor = If(selected AndAlso Not hovered AndAlso Not pressed, ColorMath.Mix(accentBase, SKColors.White, 0.2F), ResolveAccentColor(ctx))
                Using liftPaint As New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Fill,
                    .Color = liftColor.[WithAlpha](liftAlpha)
                }
                    canvas.DrawOval(snappedBounds, liftPaint)
                End Using
            End If

            ' When selected, the ring blends the base color into the theme ring color at 0.35 and
            ' uses the selected stroke alpha. The stroke width scales with DPI but never drops
            ' below 1 pixel.
            Dim ringColor As SKColor = If(selected, ColorMath.Mix(accentBase, ResolveRingColor(ctx), 0.35F), ResolveRingColor(ctx))
            Dim ringAlpha As Byte = If(selected, AvatarTokens.SelectedIntegratedStrokeAlpha, AvatarTokens.RingAlpha)
            Using ringPaint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, AvatarTokens.RingStrokeDip * dpi),
                .Color = ringColor.[WithAlpha](ringAlpha)
            }
                canvas.DrawOval(snappedBounds, ringPaint)
            End Using
        End Sub

        Private Sub DrawInitials(canvas As SKCanvas, ctx As JalriRexContext, bounds As SKRect, dpi As Single)
            ' The text uses the theme text color, with alpha lowered to DisabledAlpha when the
            ' control is disabled.
            Dim textColor As SKColor = ResolveTextColor(ctx).WithAlpha(If(Enabled, AvatarTokens.TextAlpha, AvatarTokens.DisabledAlpha))
            ' The text style switches on pixel width against 56 DIP. At DPI 1.0, a 56-pixel circle
            ' uses CardTitle and a 55-pixel one uses UIRegular. At DPI 2.0 the threshold becomes
            ' 112 pixels.
            TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                ResolveRenderInitials(),
                bounds,
                dpi,
                If(bounds.Width >= (56.0F * dpi), DRAVOLIOTypography.DRAVOLIOTextStyle.CardTitle, DRAVOLIOTypography.DRAVOLIOTextStyle.UIRegular),
                textColor,
                TypographyTextPrimitives.TextAlign.Center,
                False,
                New SKColor(),
                0.6F,
                CByte(18),
                CByte(0),
                0.75F,
                New SKColor(),
                New SKColor())
        End Sub

        ''' <summary>
        ''' The dot's size and position come from the policy. The center also depends on the current
        ''' right-to-left setting, so the dot moves sides in right-to-left cultures.
        ''' </summary>
        Private Sub DrawPresence(canvas As SKCanvas, ctx As JalriRexContext, bounds As SKRect, dpi As Single)
            Dim diameter As Single = DRAVOLIOAvatarIdentityPolicy.ResolvePresenceDiameter(bounds, dpi)
            Dim center As SKPoint = DRAVOLIOAvatarIdentityPolicy.ResolvePresenceCenter(bounds, dpi, ResolveRightToLeft())

            Using backdropPaint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = ResolveSurfaceColor(ctx)
            }
                ' A backdrop circle in the surface color is drawn first, larger by
                ' PresenceBorderDip times DPI. The colored dot painted over it is therefore
                ' separated from the avatar fill by a border of that width.
                canvas.DrawCircle(center, (diameter / 2.0F) + (AvatarTokens.PresenceBorderDip * dpi), backdropPaint)
            End Using

            Using presencePaint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = ResolvePresenceColor(ctx)
            }
                canvas.DrawCircle(center, diameter / 2.0F, presencePaint)
            End Using
        End Sub

        ''' <summary>
        ''' The ring only appears while the control has keyboard focus. The bounds grow by 2 DIP on
        ''' each side, so at DPI 1.5 a 40-pixel circle gets a 46-pixel ring.
        ''' </summary>
        Private Sub DrawFocusRing(canvas As SKCanvas, ctx As JalriRexContext, bounds As SKRect, dpi As Single)
            If Not HasKeyboardFocus Then
                Return
            End If

            Dim focusBounds As SKRect = bounds
            focusBounds.Inflate(2.0F * dpi, 2.0F * dpi)
            Using focusPaint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, AvatarTokens.FocusStrokeDip * dpi),
                .Color = ResolveAccentColor(ctx).[WithAlpha](AvatarTokens.FocusAlpha)
            }
                canvas.DrawOval(focusBounds, focusPaint)
            End Using
        End Sub

        ''' <summary>
        ''' Hover follows the hit test against the last drawn circle. Moving off the circle also
        ''' cancels a press, so releasing later will not click. The control repaints only when one
        ''' of these flags actually changed.
        ''' </summary>
        Protected Overrides Sub OnMouseMove(ctx As JalriRexContext, ptPx As SKPoint)
            Dim nextHovered As Boolean = HitAvatarVisual(ptPx)
            Dim changed As Boolean = _hovered <> nextHovered
            _hovered = nextHovered

            If Not nextHovered AndAlso _pressed Then
                _pressed = False
                changed = True
            End If

            If changed Then
                InvalidateVisual()
            End If
        End Sub

        ''' <summary>
        ''' Only a left press inside the circle is claimed. It takes focus and sets both the pressed
        ''' and hovered flags. Other buttons, or presses outside the circle, return False so the
        ''' event stays unhandled.
        ''' </summary>
        Protected Overrides Function OnMouseDown(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            If button <> CInt(System.Windows.Forms.MouseButtons.Left) Then
                Return False
            End If

            If Not HitAvatarVisual(ptPx) Then
                Return False
            End If

            RequestFocus()
            _pressed = True
            _hovered = True
            InvalidateVisual()
            Return True
        End Function

        Protected Overrides Function OnMouseUp(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            If button <> CInt(System.Windows.Forms.MouseButtons.Left) Then
                Return False
            End If

            ' A click needs the press to have started on the avatar and still be active, since
            ' OnMouseMove clears it when the pointer leaves the circle, and the release must land
            ' inside the circle.
            Dim shouldClick As Boolean = _pressed
            Dim stillInside As Boolean = HitAvatarVisual(ptPx)
            _pressed = False
            _hovered = stillInside

            If shouldClick AndAlso stillInside Then
                RaiseClickedSafe()
            End If

            If shouldClick OrElse stillInside Then
                InvalidateVisual()
            End If

            ' The event is reported handled when a press was active or the release landed on the
            ' circle.
            Return shouldClick OrElse stillInside
        End Function

        Protected Overrides Sub OnMouseLeave(ctx As JalriRexContext)
            ' The early return avoids a repaint when no interaction state is set.
            If Not _hovered AndAlso Not _pressed Then
                Return
            End If

            _hovered = False
            _pressed = False
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' A cancel always clears both flags and repaints, whatever the current state.
        ''' </summary>
        Protected Overrides Sub OnMouseCancel(ctx As JalriRexContext)
            _hovered = False
            _pressed = False
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' The same reset applies when the host loses focus, so no pressed or hovered visual is
        ''' left behind.
        ''' </summary>
        Protected Overrides Sub OnHostLostFocus(ctx As JalriRexContext)
            _hovered = False
            _pressed = False
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Enter and Space raise Clicked immediately, with no pressed visual and no change to
        ''' Selected. All other keys are left unhandled.
        ''' </summary>
        Protected Overrides Function OnKeyDown(ctx As JalriRexContext, keyCode As System.Windows.Forms.Keys) As Boolean
            Select Case keyCode
                Case System.Windows.Forms.Keys.Enter, System.Windows.Forms.Keys.Space
                    RaiseClickedSafe()
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' Only a visible, enabled avatar accepts focus. Pointer focus follows the same rule.
        ''' </summary>
        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return Visible AndAlso Enabled
        End Function

        Protected Overrides Function WantsPointerFocus() As Boolean
            Return WantsKeyboardFocus()
        End Function

        ''' <summary>
        ''' Initials are resolved again at draw time from the current name and stored initials, so
        ''' the text drawn always goes through the policy.
        ''' </summary>
        Friend Function ResolveRenderInitials() As String
            Return DRAVOLIOAvatarIdentityPolicy.ResolveInitials(_displayName, _initials)
        End Function

        Private Function HitAvatarVisual(ptPx As SKPoint) As Boolean
            Return DRAVOLIOAvatarIdentityPolicy.ContainsAvatarVisualPoint(_lastAvatarRect, ptPx, _lastRenderDpi)
        End Function

        ''' <summary>
        ''' Exceptions thrown by Clicked handlers are handed to the silencer with these tags instead
        ''' of propagating out of the input handler that raised them.
        ''' </summary>
        Private Sub RaiseClickedSafe()
            Try
                RaiseEvent Clicked(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOAvatar.Clicked", "RaiseClickedSafe")
            End Try
        End Sub

        Private Sub RaiseSelectedChangedSafe()
            Try
                RaiseEvent SelectedChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOAvatar.SelectedChanged", "RaiseSelectedChangedSafe")
            End Try
        End Sub

        ''' <summary>
        ''' These private shared helpers forward directly to DRAVOLIOAvatarIdentityPolicy and add no
        ''' logic of their own.
        ''' </summary>
        Private Shared Function NormalizeDisplayName(value As String) As String
            Return DRAVOLIOAvatarIdentityPolicy.NormalizeDisplayName(value)
        End Function

        Private Shared Function NormalizePresence(value As String) As String
            Return DRAVOLIOAvatarIdentityPolicy.NormalizePresence(value)
        End Function

        Private Shared Function ResolveInitials(displayName As String, explicitInitials As String) As String
            Return DRAVOLIOAvatarIdentityPolicy.ResolveInitials(displayName, explicitInitials)
        End Function

        Private Shared Function BuildInitialsFromName(displayName As String) As String
            Return DRAVOLIOAvatarIdentityPolicy.ResolveInitials(displayName, Nothing)
        End Function

        ''' <summary>
        ''' The right-to-left state is read from localization on every presence draw, not cached.
        ''' </summary>
        Private Shared Function ResolveRightToLeft() As Boolean
            Return DRAVOLIOLocalization.IsCurrentRightToLeft()
        End Function

        Private Function ResolvePresenceColor(ctx As JalriRexContext) As SKColor
            Return DRAVOLIOAvatarIdentityPolicy.ResolvePresenceColor(ctx, _presenceText)
        End Function

        Private Shared Function ResolveSurfaceColor(ctx As JalriRexContext) As SKColor
            Return DRAVOLIOAvatarIdentityPolicy.ResolveSurfaceColor(ctx)
        End Function

        Private Shared Function ResolveTextColor(ctx As JalriRexContext) As SKColor
            Return DRAVOLIOAvatarIdentityPolicy.ResolveTextColor(ctx)
        End Function

        Private Shared Function ResolveMutedColor(ctx As JalriRexContext) As SKColor
            Return DRAVOLIOAvatarIdentityPolicy.ResolveMutedColor(ctx)
        End Function

        Private Shared Function ResolveAccentColor(ctx As JalriRexContext) As SKColor
            Return DRAVOLIOAvatarIdentityPolicy.ResolveAccentColor(ctx)
        End Function

        Private Shared Function ResolveRingColor(ctx As JalriRexContext) As SKColor
            Return DRAVOLIOAvatarIdentityPolicy.ResolveRingColor(ctx)
        End Function


        ''' <summary>
        ''' The local flag is set before the base call, so repeated Dispose calls reach the base
        ''' implementation only once.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            If _disposedLocal Then
                Return
            End If

            _disposedLocal = True
            MyBase.Dispose(disposing)
        End Sub
    End Class
End Namespace
