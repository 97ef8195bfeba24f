' Turns raw avatar data into normalized names, initials, theme colors and pixel geometry for
' single avatars, avatar groups and the overflow popup. The identity policy handles the text and
' color rules and the circular hit test, which the group layout policy and the overflow popover
' policy both reuse. The group layout policy lays avatars out in a row and returns an immutable
' layout plan. That plan's count of avatars that could not be drawn drives the "+N" counter. The
' popover policy then builds immutable overflow rows for the avatars after the visible ones and
' sizes the popup that lists them.
Imports System.Globalization
Imports ZenleNor.Components.ListPopup
Imports ZenleNor.General
Imports ZenleNor.Theming
Imports SkiaSharp

Namespace ZenleNor.Components

    ''' <summary>
    ''' Normalizes avatar identity, initial resolution, semantic family colors, and deterministic accent derivation.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOAvatarIdentityPolicy
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Nothing becomes an empty string and the result is trimmed before it is cut, so
        ''' surrounding spaces never use up the length budget. The cut counts UTF-16 code units, not
        ''' text elements.
        ''' </summary>
        Friend Shared Function NormalizeDisplayName(value As String) As String
            Dim result As String = If(value, String.Empty)
            result = result.Trim()
            If result.Length > Values.AvatarTokens.MaxDisplayNameLength Then result = result.Substring(0, Values.AvatarTokens.MaxDisplayNameLength)
            Return result
        End Function

        ''' <summary>
        ''' The result is lowercased with the invariant culture, so " Online " and "ONLINE" both
        ''' become "online". Results are capped at 32 code units.
        ''' </summary>
        Friend Shared Function NormalizePresence(value As String) As String
            Dim result As String = If(value, String.Empty).Trim().ToLowerInvariant()
            If result.Length > 32 Then result = result.Substring(0, 32)
            Return result
        End Function

        ''' <summary>
        ''' The order of fallbacks is: explicit initials after trimming, then initials built from
        ''' the name, then "?". Each result is capped by text elements, so a surrogate pair or
        ''' base-plus-combining-mark sequence is never split. It is then uppercased with the current
        ''' UI culture. Example: no explicit initials and the name "mary-jane watson" gives "mj",
        ''' then "MJ".
        ''' </summary>
        Friend Shared Function ResolveInitials(displayName As String, explicitInitials As String) As String
            Dim result As String = If(explicitInitials, String.Empty).Trim()
            If result.Length = 0 Then result = BuildInitialsFromName(displayName)
            If result.Length = 0 Then result = "?"
            result = LimitTextElements(result, Values.AvatarTokens.MaxInitialsLength)
            Return result.ToUpper(CultureInfo.CurrentUICulture)
        End Function

        ''' <summary>
        ''' The same trimmed name always maps to the same palette entry, and case does not matter
        ''' because hashing runs on the uppercased text. A blank name returns the caller's fallback
        ''' instead of a palette color.
        ''' </summary>
        Friend Shared Function ResolveDeterministicAccent(displayName As String, fallback As SKColor) As SKColor
            Dim normalized As String = NormalizeDisplayName(displayName)
            If normalized.Length = 0 Then Return fallback

            Dim palette As SKColor() = {
                New SKColor(54, 104, 224),
                New SKColor(14, 165, 233),
                New SKColor(16, 185, 129),
                New SKColor(245, 158, 11),
                New SKColor(236, 72, 153),
                New SKColor(139, 92, 246),
                New SKColor(239, 68, 68),
                New SKColor(20, 184, 166)
            }

            ' Each UTF-16 code unit is XORed into the hash, the result is multiplied, and the
            ' value is masked back to 32 bits. Because of the mask, the ULong never overflows
            ' between iterations.
            Dim hash As ULong = 2166136261UL
            For Each ch As Char In normalized.ToUpperInvariant()
                hash = ((hash Xor Convert.ToUInt16(ch)) * 16777619UL) And &HFFFFFFFFUL
            Next
            ' The remainder after dividing by the palette length (8) is always 0 through 7, so the
            ' CInt conversion and the array index are always in range.
            Dim index As Integer = CInt(hash Mod CType(palette.Length, ULong))
            Return palette(index)
        End Function

        ''' <summary>
        ''' Only "online", "busy" and "away" get semantic colors. Each uses the theme color when the
        ''' context and theme group are present, or a fixed RGB fallback otherwise. Any other or
        ''' empty presence text falls back to the muted text color.
        ''' </summary>
        Friend Shared Function ResolvePresenceColor(ctx As JalriRexContext, presenceText As String) As SKColor
            Select Case NormalizePresence(presenceText)
                Case "online"
                    Return If(ctx?.SemanticTheme?.Success, New SKColor(34, 197, 94))
                Case "busy"
                    Return If(ctx?.SemanticTheme?.Danger, New SKColor(239, 68, 68))
                Case "away"
                    Return If(ctx?.SemanticTheme?.Warning, New SKColor(245, 158, 11))
                Case Else
                    Return ResolveMutedColor(ctx)
            End Select
        End Function

        ''' <summary>
        ''' The presence dot is centered 0.45 of its diameter in from the bottom corner:
        ''' bottom-right for left-to-right layouts and bottom-left for right-to-left. Example:
        ''' bounds 0,0 to 40,40 with a 10 px dot in LTR puts the center at (35.5, 35.5).
        ''' </summary>
        Friend Shared Function ResolvePresenceCenter(bounds As SKRect, dpi As Single, isRtl As Boolean) As SKPoint
            Dim diameter As Single = ResolvePresenceDiameter(bounds, dpi)
            Dim cx As Single = If(isRtl,
                bounds.Left + diameter * 0.45F,
                bounds.Right - diameter * 0.45F)
            Return New SKPoint(cx, bounds.Bottom - diameter * 0.45F)
        End Function

        ''' <summary>
        ''' The dot is never smaller than 7 px per unit of DPI. A larger avatar scales the dot with
        ''' its shorter side.
        ''' </summary>
        Friend Shared Function ResolvePresenceDiameter(bounds As SKRect, dpi As Single) As Single
            Return Math.Max(7F * dpi, Math.Min(bounds.Width, bounds.Height) * Values.AvatarTokens.PresenceSizeRatio)
        End Function

        ''' <summary>
        ''' Hit testing uses the inscribed circle of the snapped rectangle plus one scaled pixel of
        ''' slack, not the rectangle itself, so corners do not register. Example: a 40×40 rect at
        ''' DPI 1 has its center at (20,20) and a radius of 21. The point (35,35) gives 15²+15² =
        ''' 450 &gt; 441, so it misses. Degenerate bounds of 1 px or less never hit.
        ''' </summary>
        Friend Shared Function ContainsAvatarVisualPoint(bounds As SKRect, ptPx As SKPoint, dpi As Single) As Boolean
            If bounds.Width <= 1F OrElse bounds.Height <= 1F Then Return False

            Dim scale As Single = PixelSnap.SafeDpi(dpi)
            Dim rect As SKRect = PixelSnap.SnapRect(bounds, scale)
            Dim radius As Single = Math.Min(rect.Width, rect.Height) / 2F + 1F * scale
            Dim dx As Single = ptPx.X - rect.MidX
            Dim dy As Single = ptPx.Y - rect.MidY
            Return dx * dx + dy * dy <= radius * radius
        End Function

        Friend Shared Function HasCircularVisualHitTestingPolicy() As Boolean
            Return True
        End Function

        Friend Shared Function ResolveSurfaceColor(ctx As JalriRexContext) As SKColor
            Return If(ctx?.SurfaceTheme?.SurfaceMid, New SKColor(255, 255, 255))
        End Function

        Friend Shared Function ResolveTextColor(ctx As JalriRexContext) As SKColor
            Return If(ctx?.TextColorTheme?.PrimaryText, Values.Color.Text.Primary)
        End Function

        Friend Shared Function ResolveMutedColor(ctx As JalriRexContext) As SKColor
            Return If(ctx?.TextColorTheme?.MutedText, SKColors.Gray)
        End Function

        ''' <summary>
        ''' The brand primary color is preferred, then the semantic info color, then DodgerBlue when
        ''' the context has neither.
        ''' </summary>
        Friend Shared Function ResolveAccentColor(ctx As JalriRexContext) As SKColor
            Return If(ctx?.BrandTheme?.BrandPrimary,
                If(ctx?.SemanticTheme?.Info,
                SKColors.DodgerBlue))
        End Function

        Friend Shared Function ResolveRingColor(ctx As JalriRexContext) As SKColor
            Return If(ctx?.SurfaceTheme?.SurfaceTop, SKColors.White)
        End Function

        Friend Shared Function BuildReadinessManifest() As DRAVOLIOAvatarReadinessManifest
            Return DRAVOLIOAvatarReadinessManifest.Ready()
        End Function

        ''' <summary>
        ''' Names are split on spaces, hyphens, underscores and dots, and the first text element of
        ''' each part is taken until two elements are collected. If the name consists only of
        ''' separators, such as "...", there are no parts, and the first element of the whole name
        ''' is used instead.
        ''' </summary>
        Private Shared Function BuildInitialsFromName(displayName As String) As String
            Dim normalized As String = NormalizeDisplayName(displayName)
            If normalized.Length = 0 Then Return String.Empty

            Dim parts() As String = normalized.Split(New Char() {" "c, "-"c, "_"c, "."c}, StringSplitOptions.RemoveEmptyEntries)
            If parts.Length = 0 Then Return FirstTextElement(normalized)

            Dim result As String = String.Empty
            For Each part As String In parts
                If part.Length = 0 Then Continue For
                result &= FirstTextElement(part)
                If CountTextElements(result) >= 2 Then Exit For
            Next
            Return result
        End Function

        Private Shared Function FirstTextElement(value As String) As String
            If String.IsNullOrEmpty(value) Then Return String.Empty

            Dim enumerator As TextElementEnumerator = StringInfo.GetTextElementEnumerator(value)
            If enumerator.MoveNext() Then Return enumerator.GetTextElement()
            Return String.Empty
        End Function

        ''' <summary>
        ''' Whole text elements are copied until maxElements is reached. A zero or negative limit
        ''' yields an empty string.
        ''' </summary>
        Private Shared Function LimitTextElements(value As String, maxElements As Integer) As String
            If String.IsNullOrEmpty(value) OrElse maxElements <= 0 Then Return String.Empty

            Dim enumerator As TextElementEnumerator = StringInfo.GetTextElementEnumerator(value)
            Dim result As String = String.Empty
            Dim count As Integer = 0
            Do While enumerator.MoveNext() AndAlso count < maxElements
                result &= enumerator.GetTextElement()
                count += 1
            Loop
            Return result
        End Function

        Private Shared Function CountTextElements(value As String) As Integer
            If String.IsNullOrEmpty(value) Then Return 0
            Return New StringInfo(value).LengthInTextElements
        End Function
    End Class

    ''' <summary>
    ''' Calculates adaptive avatar-group overlap and keeps truncated items explicit through a deterministic +N overflow counter.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOAvatarGroupLayoutPolicy
        ''' <summary>
        ''' This is the hard ceiling for how many avatars a group may show individually, regardless
        ''' of the requested maximum.
        ''' </summary>
        Friend Const MaxVisibleUpperBound As Integer = 12

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The requested maximum is clamped to 1 through 12, so zero or a negative value still
        ''' shows one avatar.
        ''' </summary>
        Friend Shared Function NormalizeMaxVisible(value As Integer) As Integer
            Return Math.Max(1, Math.Min(MaxVisibleUpperBound, value))
        End Function

        Friend Shared Function ResolveVisibleAvatarCount(avatarCount As Integer, maxVisible As Integer) As Integer
            Return Math.Max(0, Math.Min(Math.Max(0, avatarCount), NormalizeMaxVisible(maxVisible)))
        End Function

        Friend Shared Function ResolveHiddenAvatarCount(avatarCount As Integer, visibleAvatarCount As Integer) As Integer
            Return Math.Max(0, Math.Max(0, avatarCount) - Math.Max(0, visibleAvatarCount))
        End Function

        ''' <summary>
        ''' The width starts with 12 units of padding and adds one full item. Each further visible
        ''' avatar adds only its non-overlapped part (size minus overlap), and the "+N" counter adds
        ''' one more such slice. The total is clamped to 132 through 260. This uses DIP tokens only
        ''' and never looks at real bounds.
        ''' </summary>
        Friend Shared Function MeasureDesiredWidth(avatarCount As Integer, maxVisible As Integer) As Single
            Dim visibleCount As Integer = ResolveVisibleAvatarCount(avatarCount, maxVisible)
            Dim hiddenCount As Integer = ResolveHiddenAvatarCount(avatarCount, visibleCount)
            Dim itemSize As Single = Values.AvatarTokens.DefaultSizeDip
            Dim [step] As Single = Values.AvatarTokens.GroupOverlapDip
            Dim desired As Single = 12F
            If visibleCount > 0 Then desired += itemSize + Math.Max(0, visibleCount - 1) * (itemSize - [step])
            If hiddenCount > 0 Then desired += itemSize - [step]
            Return Math.Max(132F, Math.Min(260F, desired))
        End Function

        ''' <summary>
        ''' Avatars are placed from the leading edge: left in LTR, right in RTL. Each step moves one
        ''' advance of item size minus 12 scaled units. Placement stops early when the next item
        ''' would not fit. Example at DPI 1 with a content box 120 wide and 40 high: the item size
        ''' is min(44, 40) = 40 and the advance is 28. Items land at x = 0, 28 and 56, while 84
        ''' fails because 124 &gt; 120.5.
        ''' </summary>
        Friend Shared Function BuildLayoutPlan(content As SKRect, avatarCount As Integer, maxVisible As Integer, dpi As Single, isRtl As Boolean) As DRAVOLIOAvatarGroupLayoutPlan
            Dim scale As Single = PixelSnap.SafeDpi(dpi)
            Dim rects As New List(Of SKRect)()
            If content.Width <= 1F OrElse content.Height <= 1F OrElse avatarCount <= 0 Then
                ' An empty or degenerate area still reports every avatar as hidden, with no rects,
                ' no overflow slot and an item size of 0.
                Return New DRAVOLIOAvatarGroupLayoutPlan(rects.ToArray(), SKRect.Empty, False, 0, Math.Max(0, avatarCount), 0F, isRtl)
            End If

            Dim itemSize As Single = ResolveItemSizePx(content, scale)
            Dim [step] As Single = ResolveStepSizePx(itemSize, scale)
            Dim visibleCount As Integer = ResolveVisibleAvatarCount(avatarCount, maxVisible)
            Dim x As Single = If(isRtl, content.Right - itemSize, content.Left)
            Dim y As Single = content.MidY - itemSize / 2F

            For i As Integer = 0 To visibleCount - 1
                If Not CanDrawItem(content, x, itemSize, isRtl) Then Exit For
                rects.Add(PixelSnap.SnapRect(New SKRect(x, y, x + itemSize, y + itemSize), scale))
                x = If(isRtl, x - [step], x + [step])
            Next

            ' The hidden count is based on rects actually placed, not on the requested visible
            ' count, so avatars dropped for lack of room are included in "+N". In the example
            ' above, 6 avatars give 3 hidden.
            Dim hiddenCount As Integer = ResolveHiddenAvatarCount(avatarCount, rects.Count)
            Dim overflowRect As SKRect = SKRect.Empty
            Dim hasOverflow As Boolean = False
            ' The overflow slot uses the next position in the row, after the last placed avatar.
            ' If that slot does not fit either, HasOverflow stays False even though the hidden
            ' count is above zero.
            If hiddenCount > 0 AndAlso CanDrawItem(content, x, itemSize, isRtl) Then
                overflowRect = PixelSnap.SnapRect(New SKRect(x, y, x + itemSize, y + itemSize), scale)
                hasOverflow = True
            End If
            Return New DRAVOLIOAvatarGroupLayoutPlan(rects.ToArray(), overflowRect, hasOverflow, rects.Count, hiddenCount, itemSize, isRtl)
        End Function

        ''' <summary>
        ''' Indices past the end clamp to the last avatar, while negative values mean no selection
        ''' (-1) instead of clamping to 0.
        ''' </summary>
        Friend Shared Function NormalizeSelectionIndex(value As Integer, avatarCount As Integer) As Integer
            If avatarCount <= 0 Then Return -1
            If value < 0 Then Return -1
            If value >= avatarCount Then Return avatarCount - 1
            Return value
        End Function

        Friend Shared Function NormalizeSelectionAfterCollectionChange(currentIndex As Integer, avatarCount As Integer) As Integer
            If avatarCount <= 0 Then Return -1
            If currentIndex < 0 Then Return -1
            If currentIndex >= avatarCount Then Return avatarCount - 1
            Return currentIndex
        End Function

        ''' <summary>
        ''' With no current selection, a forward move starts before the first avatar and a backward
        ''' move starts after the last. With 5 avatars, delta +1 selects 0 and delta -1 selects 4.
        ''' Moves do not wrap: +1 from 4 stays at 4, and -1 from 0 clears the selection to -1.
        ''' </summary>
        Friend Shared Function ResolveKeyboardSelectionIndex(currentIndex As Integer, delta As Integer, avatarCount As Integer) As Integer
            If avatarCount <= 0 Then Return -1
            Dim start As Integer = If(currentIndex < 0, If(delta >= 0, -1, avatarCount), currentIndex)
            Return NormalizeSelectionIndex(start + delta, avatarCount)
        End Function

        ''' <summary>
        ''' The pressed avatar outranks the keyboard-active one. The hover index is accepted but
        ''' never consulted, so hovering alone does not raise an avatar. Indices outside the visible
        ''' range are ignored.
        ''' </summary>
        Friend Shared Function ResolvePreferredPointerTopLayerIndex(hoverIndex As Integer, pressedIndex As Integer, keyboardActiveIndex As Integer, visibleAvatarCount As Integer) As Integer
            If visibleAvatarCount <= 0 Then Return -1
            If pressedIndex >= 0 AndAlso pressedIndex < visibleAvatarCount Then Return pressedIndex
            If keyboardActiveIndex >= 0 AndAlso keyboardActiveIndex < visibleAvatarCount Then Return keyboardActiveIndex
            Return -1
        End Function

        ''' <summary>
        ''' The preferred index is tested first so a raised avatar wins where circles overlap. After
        ''' that, later entries in the array take precedence over earlier ones. The preferred index
        ''' is skipped in the loop because it has already been tested.
        ''' </summary>
        Friend Shared Function ResolveHitIndex(rects() As SKRect, ptPx As SKPoint, Optional preferredTopLayerIndex As Integer = -1, Optional dpi As Single = 1F) As Integer
            If rects Is Nothing Then Return -1
            If preferredTopLayerIndex >= 0 AndAlso preferredTopLayerIndex < rects.Length AndAlso DRAVOLIOAvatarIdentityPolicy.ContainsAvatarVisualPoint(rects(preferredTopLayerIndex), ptPx, dpi) Then Return preferredTopLayerIndex

            For i As Integer = rects.Length - 1 To 0 Step -1
                If i <> preferredTopLayerIndex AndAlso DRAVOLIOAvatarIdentityPolicy.ContainsAvatarVisualPoint(rects(i), ptPx, dpi) Then Return i
            Next
            Return -1
        End Function

        ''' <summary>
        ''' Formatting uses invariant digits so the counter never picks up locale-specific numerals.
        ''' Negative counts render as "+0".
        ''' </summary>
        Friend Shared Function ResolveOverflowText(count As Integer) As String
            Return "+" & Math.Max(0, count).ToString(CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' This and the following capability queries each return True, either directly or through
        ''' the identity or popover policy.
        ''' </summary>
        Friend Shared Function HasOverflowCounterPolicy() As Boolean
            Return True
        End Function

        Friend Shared Function HasRtlOrderingPolicy() As Boolean
            Return True
        End Function

        Friend Shared Function HasDisplayFirstSelectionPolicy() As Boolean
            Return True
        End Function

        Friend Shared Function HasPointerTopLayerPolicy() As Boolean
            Return True
        End Function

        Friend Shared Function HasHoverTopLayerSuppressedPolicy() As Boolean
            Return True
        End Function

        Friend Shared Function HasCircularVisualHitTestingPolicy() As Boolean
            Return DRAVOLIOAvatarIdentityPolicy.HasCircularVisualHitTestingPolicy()
        End Function

        Friend Shared Function HasActionableOverflowPopoverPolicy() As Boolean
            Return DRAVOLIOAvatarOverflowPopoverPolicy.HasActionableOverflowPopoverPolicy()
        End Function

        Friend Shared Function HasNoProfileEditorRoute() As Boolean
            Return DRAVOLIOAvatarOverflowPopoverPolicy.HasNoProfileEditorRoute()
        End Function

        Friend Shared Function HasNoPeopleDirectoryRoute() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' The item size is the content height capped at 44 scaled units, and it is at least 1 so
        ''' later steps never work with zero or negative sizes.
        ''' </summary>
        Private Shared Function ResolveItemSizePx(content As SKRect, dpi As Single) As Single
            Return Math.Min(44F * PixelSnap.SafeDpi(dpi), Math.Max(1F, content.Height))
        End Function

        ''' <summary>
        ''' The advance between avatars is the item size minus a fixed 12-unit overlap, and never
        ''' less than 1 px. For very small items, each one is therefore shifted by at least a pixel.
        ''' </summary>
        Private Shared Function ResolveStepSizePx(itemSizePx As Single, dpi As Single) As Single
            Return Math.Max(1F, itemSizePx - 12F * PixelSnap.SafeDpi(dpi))
        End Function

        ''' <summary>
        ''' Fit is checked only on the trailing edge for the current direction, with half a pixel of
        ''' tolerance for snapping error.
        ''' </summary>
        Private Shared Function CanDrawItem(content As SKRect, x As Single, itemSize As Single, isRtl As Boolean) As Boolean
            If isRtl Then Return x >= content.Left - 0.5F
            Return x + itemSize <= content.Right + 0.5F
        End Function
    End Class

    ''' <summary>
    ''' Immutable internal layout result for DRAVOLIOAvatarGroup.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOAvatarGroupLayoutPlan
        ''' <summary>
        ''' All fields are set once in the constructor, so a plan describes a single layout pass.
        ''' </summary>
        Private ReadOnly _AvatarRects() As SKRect
        Private ReadOnly _OverflowRect As SKRect
        Private ReadOnly _HasOverflow As Boolean
        Private ReadOnly _VisibleAvatarCount As Integer
        Private ReadOnly _HiddenAvatarCount As Integer
        Private ReadOnly _ItemSizePx As Single
        Private ReadOnly _IsRtl As Boolean

        Friend Sub New(avatarRects() As SKRect,
                       overflowRect As SKRect,
                       hasOverflow As Boolean,
                       visibleAvatarCount As Integer,
                       hiddenAvatarCount As Integer,
                       itemSizePx As Single,
                       isRtl As Boolean)
            ' A null rect array becomes an empty one, and negative counts and sizes are raised to
            ' zero. Consumers can therefore index and loop without null or sign checks.
            _AvatarRects = If(avatarRects, Array.Empty(Of SKRect)())
            _OverflowRect = overflowRect
            _HasOverflow = hasOverflow
            _VisibleAvatarCount = Math.Max(0, visibleAvatarCount)
            _HiddenAvatarCount = Math.Max(0, hiddenAvatarCount)
            _ItemSizePx = Math.Max(0F, itemSizePx)
            _IsRtl = isRtl
        End Sub

        Friend ReadOnly Property AvatarRects() As SKRect()
            Get
                Return _AvatarRects
            End Get
        End Property

        Friend ReadOnly Property OverflowRect() As SKRect
            Get
                Return _OverflowRect
            End Get
        End Property

        Friend ReadOnly Property HasOverflow() As Boolean
            Get
                Return _HasOverflow
            End Get
        End Property

        Friend ReadOnly Property VisibleAvatarCount() As Integer
            Get
                Return _VisibleAvatarCount
            End Get
        End Property

        Friend ReadOnly Property HiddenAvatarCount() As Integer
            Get
                Return _HiddenAvatarCount
            End Get
        End Property

        Friend ReadOnly Property ItemSizePx() As Single
            Get
                Return _ItemSizePx
            End Get
        End Property

        Friend ReadOnly Property IsRtl() As Boolean
            Get
                Return _IsRtl
            End Get
        End Property

        Friend Shared Function HasMouseFocusRingSuppressed() As Boolean
            Return True
        End Function
    End Class

    ''' <summary>
    ''' Builds deterministic overflow popup items and geometry without promising a private people directory.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOAvatarOverflowPopoverPolicy
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The first hidden index equals the visible count, clamped to the list. With 8 avatars and
        ''' 3 visible, rows start at index 3, and an empty list always gives 0.
        ''' </summary>
        Friend Shared Function NormalizeHiddenStartIndex(visibleAvatarCount As Integer, avatarCount As Integer) As Integer
            Dim count As Integer = Math.Max(0, avatarCount)
            If count <= 0 Then Return 0
            Return Math.Max(0, Math.Min(visibleAvatarCount, count))
        End Function

        ''' <summary>
        ''' Null avatars are skipped, but each row keeps its position in the source list. Row order
        ''' therefore follows the source order, and a row can be mapped back to its avatar even when
        ''' gaps exist.
        ''' </summary>
        Friend Shared Function CreateOverflowItems(avatars As IReadOnlyList(Of DRAVOLIOAvatar), visibleAvatarCount As Integer) As List(Of DRAVOLIOAvatarOverflowItem)
            Dim result As New List(Of DRAVOLIOAvatarOverflowItem)()
            If avatars Is Nothing Then Return result

            Dim hiddenStart As Integer = NormalizeHiddenStartIndex(visibleAvatarCount, avatars.Count)
            For i As Integer = hiddenStart To avatars.Count - 1
                Dim avatar As DRAVOLIOAvatar = avatars(i)
                If avatar Is Nothing Then Continue For
                result.Add(DRAVOLIOAvatarOverflowItem.FromAvatar(i, avatar))
            Next
            Return result
        End Function

        ''' <summary>
        ''' The height is 46 DIP of fixed popup space plus one row height per visible row, scaled by
        ''' DPI. Because at least one row is always counted, an empty popup still has a row's
        ''' height.
        ''' </summary>
        Friend Shared Function MeasurePopupSizePx(itemCount As Integer, dpi As Single) As SKSize
            dpi = PixelSnap.SafeDpi(dpi)
            Dim visibleRows As Integer = ResolveVisibleRows(Math.Max(0, itemCount))
            Dim width As Single = Values.AvatarTokens.OverflowPopupWidthDip * dpi
            Dim height As Single = (46F + Math.Max(1, visibleRows) * Values.AvatarTokens.OverflowPopupRowHeightDip) * dpi
            Return New SKSize(Math.Max(1F, width), Math.Max(1F, height))
        End Function

        ''' <summary>
        ''' Only the size is decided here. The final placement relative to the anchor and the
        ''' surface is left to the shared drop-down position calculation, with the token gap
        ''' converted to pixels.
        ''' </summary>
        Friend Shared Function ResolvePopupBoundsPx(anchorPx As SKRect, itemCount As Integer, dpi As Single, surfaceSizeProvider As Func(Of SKSizeI)) As SKRect
            dpi = PixelSnap.SafeDpi(dpi)
            Dim size As SKSize = MeasurePopupSizePx(itemCount, dpi)
            Return DropDownPositionPolicy.Calculate(anchorPx, size, dpi, Values.AvatarTokens.OverflowPopupGapDip * dpi, surfaceSizeProvider)
        End Function

        Friend Shared Function ResolveVisibleRows(itemCount As Integer) As Integer
            If itemCount <= 0 Then Return 1
            Return Math.Max(1, Math.Min(itemCount, Values.AvatarTokens.OverflowPopupMaxVisibleRows))
        End Function

        ''' <summary>
        ''' The maximum offset is the number of items that do not fit in the visible rows. For
        ''' example, ten items with a six-row cap allow scroll offsets 0 through 4.
        ''' </summary>
        Friend Shared Function ResolveMaxScrollOffset(itemCount As Integer) As Integer
            Return Math.Max(0, itemCount - ResolveVisibleRows(itemCount))
        End Function

        Friend Shared Function NormalizeScrollOffset(value As Integer, itemCount As Integer) As Integer
            Dim maxOffset As Integer = ResolveMaxScrollOffset(itemCount)
            If value < 0 Then Return 0
            If value > maxOffset Then Return maxOffset
            Return value
        End Function

        ''' <summary>
        ''' The overflow counter uses the same circular hit area as the avatars, so its corners do
        ''' not respond either.
        ''' </summary>
        Friend Shared Function ContainsOverflowVisualPoint(overflowRectPx As SKRect, ptPx As SKPoint, dpi As Single) As Boolean
            Return DRAVOLIOAvatarIdentityPolicy.ContainsAvatarVisualPoint(overflowRectPx, ptPx, dpi)
        End Function

        Friend Shared Function HasActionableOverflowPopoverPolicy() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoProfileEditorRoute() As Boolean
            Return True
        End Function
    End Class

    ''' <summary>
    ''' Immutable overflow popup row.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOAvatarOverflowItem
        Private ReadOnly _SourceIndex As Integer
        Private ReadOnly _DisplayName As String
        Private ReadOnly _Initials As String
        Private ReadOnly _AccentColor As SKColor
        Private ReadOnly _PresenceText As String
        Private ReadOnly _ShowPresence As Boolean

        Friend Sub New(sourceIndex As Integer,
                       displayName As String,
                       initials As String,
                       accentColor As SKColor,
                       presenceText As String,
                       showPresence As Boolean)
            ' The display name must be stored before initials are resolved, because
            ' ResolveInitials reads it back through the DisplayName property. Reversing these
            ' lines would build fallback initials from Nothing. The source index is raised to zero
            ' if negative.
            _SourceIndex = Math.Max(0, sourceIndex)
            _DisplayName = DRAVOLIOAvatarIdentityPolicy.NormalizeDisplayName(displayName)
            _Initials = DRAVOLIOAvatarIdentityPolicy.ResolveInitials(Me.DisplayName, initials)
            _AccentColor = accentColor
            _PresenceText = DRAVOLIOAvatarIdentityPolicy.NormalizePresence(presenceText)
            _ShowPresence = showPresence
        End Sub

        Friend ReadOnly Property SourceIndex() As Integer
            Get
                Return _SourceIndex
            End Get
        End Property

        Friend ReadOnly Property DisplayName() As String
            Get
                Return _DisplayName
            End Get
        End Property

        Friend ReadOnly Property Initials() As String
            Get
                Return _Initials
            End Get
        End Property

        Friend ReadOnly Property AccentColor() As SKColor
            Get
                Return _AccentColor
            End Get
        End Property

        Friend ReadOnly Property PresenceText() As String
            Get
                Return _PresenceText
            End Get
        End Property

        Friend ReadOnly Property ShowPresence() As Boolean
            Get
                Return _ShowPresence
            End Get
        End Property

        ''' <summary>
        ''' A missing avatar still produces a row, with an empty name, "?" initials, the first
        ''' palette blue and no presence, so callers always get an item back.
        ''' </summary>
        Friend Shared Function FromAvatar(sourceIndex As Integer, avatar As DRAVOLIOAvatar) As DRAVOLIOAvatarOverflowItem
            If avatar Is Nothing Then
                Return New DRAVOLIOAvatarOverflowItem(sourceIndex, String.Empty, "?", New SKColor(54, 104, 224), String.Empty, False)
            End If

            Return New DRAVOLIOAvatarOverflowItem(sourceIndex,
                                             avatar.DisplayName,
                                             avatar.Initials,
                                             avatar.AccentColor,
                                             avatar.PresenceText,
                                             avatar.ShowPresence)
        End Function
    End Class
End Namespace
