' Supplies the notification panel's layout plan, text and tone rules, and readiness record. The
' layout plan turns a theme-resolved responsive profile into scaled DPI values and a content rect
' below the header, or an empty rect when the panel is collapsed or too small. The content policy
' trims, applies fallbacks and length-caps text, maps unknown tones to Info, limits visible rows,
' builds the count label and decides right-to-left layout. The readiness manifest takes three of
' its flags from the content policy's constant properties and reports ready only when its status
' and every flag agree.
Imports ZenleNor.Layout
Imports ZenleNor.Localization
Imports ZenleNor.Theming

Imports SkiaSharp

Namespace ZenleNor.Controls
    Friend NotInheritable Class DRAVOLIONotificationPanelLayoutPlan
        ''' <summary>
        ''' Eight fixed thresholds passed to the responsive resolver both in Create and in the
        ''' constructor's fallback profile.
        ''' </summary>
        Friend Shared ReadOnly Thresholds As New DRAVOLIOResponsiveLayoutThresholds(
            430.0F,
            360.0F,
            360.0F,
            220.0F,
            320.0F,
            150.0F,
            220.0F,
            86.0F)

        Private Sub New(profile As DRAVOLIOResponsiveLayoutProfile, metricDpi As Single, contentRectPx As SKRect)
            ' A missing profile is replaced by one resolved from an empty context and size, so the
            ' DPI properties never read from null.
            _ResponsiveProfile = If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty, SKSize.Empty, DRAVOLIOSize.[Default], Thresholds))
            _PixelDpi = _ResponsiveProfile.DpiScale
            ' Metric DPI is floored at 0.25 to keep scaled sizes from collapsing toward zero.
            _MetricDpi = Math.Max(0.25F, metricDpi)
            ' Sanitized again here, so a plan never exposes a rect of 1px or less in either
            ' dimension.
            _ContentRectPx = SanitizeRect(contentRectPx)
        End Sub

        Friend Shared Function Create(ctx As JalriRexContext, boundsPx As SKRect, sizeIntent As DRAVOLIOSize) As DRAVOLIONotificationPanelLayoutPlan
            Dim profile As DRAVOLIOResponsiveLayoutProfile = DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, boundsPx, sizeIntent, Thresholds)
            ' Content, chrome and gap each get their own clamped scale on top of the DPI; for
            ' example, a content scale of 1.5 becomes 1.22.
            Dim metricDpi As Single = profile.DpiScale * ClampScale(profile.ContentScale, 0.66F, 1.22F)
            Dim chromeDpi As Single = profile.DpiScale * ClampScale(profile.ChromeScale, 0.62F, 1.2F)
            Dim gapDpi As Single = profile.DpiScale * ClampScale(profile.GapScale, 0.54F, 1.16F)
            Dim left As Single = boundsPx.Left + Values.NotificationPanelTokens.PaddingLeftDip * chromeDpi
            ' The content top skips the padding, the header height scaled by metric DPI and the
            ' header gap scaled by gap DPI, so the content begins below the header band.
            Dim top As Single = boundsPx.Top + Values.NotificationPanelTokens.PaddingTopDip * chromeDpi + Values.NotificationPanelTokens.HeaderHeightDip * metricDpi + Values.NotificationPanelTokens.HeaderContentGapDip * gapDpi
            Dim right As Single = boundsPx.Right - Values.NotificationPanelTokens.PaddingRightDip * chromeDpi
            Dim bottom As Single = boundsPx.Bottom - Values.NotificationPanelTokens.PaddingBottomDip * chromeDpi
            ' A collapsed profile, or a space of 1px or less, gives an empty content rect instead
            ' of an inverted one.
            Dim contentRect As SKRect = If(profile.IsCollapsed OrElse right <= left + 1.0F OrElse bottom <= top + 1.0F,
                SKRect.Empty,
                New SKRect(left, top, right, bottom))

            Return New DRAVOLIONotificationPanelLayoutPlan(profile, metricDpi, contentRect)
        End Function

        Private Shared Function ClampScale(value As Single, minValue As Single, maxValue As Single) As Single
            ' Non-finite or non-positive scales fall back to 1.0 and are not clamped to the
            ' minimum.
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return 1.0F
            Return Math.Max(minValue, Math.Min(maxValue, value))
        End Function

        Private Shared Function SanitizeRect(rect As SKRect) As SKRect
            If rect.IsEmpty OrElse rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then Return SKRect.Empty
            Return rect
        End Function

        Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
        Friend ReadOnly Property PixelDpi As Single
        Friend ReadOnly Property MetricDpi As Single
        Friend ReadOnly Property ContentRectPx As SKRect
    End Class

    Friend NotInheritable Class DRAVOLIONotificationPanelContentPolicy
        Private Sub New()
        End Sub

        Friend Shared Function NormalizeTitle(value As String, fallback As String) As String
            Return NormalizeText(value, fallback, 96)
        End Function

        Friend Shared Function NormalizeMessage(value As String, fallback As String) As String
            Return NormalizeText(value, fallback, 180)
        End Function

        Friend Shared Function NormalizeTimestampText(value As String) As String
            Return NormalizeText(value, String.Empty, 28)
        End Function

        Friend Shared Function NormalizeActionText(value As String) As String
            Return NormalizeText(value, String.Empty, 32)
        End Function

        Friend Shared Function NormalizeTone(value As DRAVOLIOToastTone) As DRAVOLIOToastTone
            Select Case value
                Case DRAVOLIOToastTone.Info,
                     DRAVOLIOToastTone.Success,
                     DRAVOLIOToastTone.Warning,
                     DRAVOLIOToastTone.Danger,
                     DRAVOLIOToastTone.Neutral
                    Return value
                Case Else
                    Return DRAVOLIOToastTone.Info
            End Select
        End Function

        ''' <summary>
        ''' Never more than four rows. Rows are at least one once items exist, and zero items give
        ''' zero; for example, 10 items with 0 available rows give 1.
        ''' </summary>
        Friend Shared Function NormalizeVisibleRows(itemCount As Integer, availableRows As Integer) As Integer
            Dim safeRows As Integer = Math.Max(1, availableRows)
            If itemCount <= 0 Then Return 0
            Return Math.Min(Math.Min(itemCount, 4), safeRows)
        End Function

        Friend Shared Function ResolveCountText(itemCount As Integer, unreadCount As Integer) As String
            ' Unread count wins over total, so 3 unread of 5 gives "3 unread", and nothing unread
            ' gives "5 total".
            If unreadCount > 0 Then Return unreadCount.ToString(Globalization.CultureInfo.InvariantCulture) & " unread"
            If itemCount > 0 Then Return itemCount.ToString(Globalization.CultureInfo.InvariantCulture) & " total"
            Return String.Empty
        End Function

        Friend Shared Function ResolveTextIsRtl(text As String) As Boolean
            ' The current culture's direction decides first, and otherwise any code point from
            ' U+0590 to U+08FF marks the text as right-to-left.
            If DRAVOLIOLocalization.IsCurrentRightToLeft() Then Return True

            Dim safeText As String = If(text, String.Empty)
            For index As Integer = 0 To safeText.Length - 1
                Dim value As Integer = AscW(safeText(index))
                If value >= &H590I AndAlso value <= &H8FFI Then Return True
            Next

            Return False
        End Function

        ''' <summary>
        ''' These three constants feed the readiness manifest, so changing any of them changes
        ''' IsReady.
        ''' </summary>
        Friend Shared ReadOnly Property HasActionBoundary As Boolean
            Get
                Return True
            End Get
        End Property

        Friend Shared ReadOnly Property HasNoNotificationQueueOrService As Boolean
            Get
                Return True
            End Get
        End Property

        Friend Shared ReadOnly Property HasNoVirtualizationOwner As Boolean
            Get
                Return True
            End Get
        End Property

        Private Shared Function NormalizeText(value As String, fallback As String, maxLength As Integer) As String
            ' Only the value is trimmed. An empty result takes the fallback untrimmed, and the
            ' length cap then applies to whichever text remains.
            Dim text As String = If(value, String.Empty).Trim()
            If text.Length = 0 Then text = If(fallback, String.Empty)

            ' A cap of zero or less turns truncation off instead of returning empty text.
            Dim safeMax As Integer = Math.Max(0, maxLength)
            If safeMax > 0 AndAlso text.Length > safeMax Then
                text = text.Substring(0, safeMax)
            End If

            Return text
        End Function
    End Class

    Friend NotInheritable Class DRAVOLIONotificationPanelReadinessManifest
        Private Sub New(status As DRAVOLIONotificationPanelReadinessStatus,
                        hasContentPolicy As Boolean,
                        hasReadStateBoundary As Boolean,
                        hasActionBoundary As Boolean,
                        hasRtlPolicy As Boolean,
                        notificationQueueOrServiceAbsent As Boolean,
                        virtualizationOwnerAbsent As Boolean)
            _Status = status
            _HasContentPolicy = hasContentPolicy
            _HasReadStateBoundary = hasReadStateBoundary
            _HasActionBoundary = hasActionBoundary
            _HasRtlPolicy = hasRtlPolicy
            _NotificationQueueOrServiceAbsent = notificationQueueOrServiceAbsent
            _VirtualizationOwnerAbsent = virtualizationOwnerAbsent
        End Sub

        ''' <summary>
        ''' Every flag passed here is true and the status is Ready, so the current manifest reports
        ''' IsReady as true.
        ''' </summary>
        Friend Shared Function CreateCurrent() As DRAVOLIONotificationPanelReadinessManifest
            Return New DRAVOLIONotificationPanelReadinessManifest(
                DRAVOLIONotificationPanelReadinessStatus.Ready,
                hasContentPolicy:=True,
                hasReadStateBoundary:=True,
                hasActionBoundary:=DRAVOLIONotificationPanelContentPolicy.HasActionBoundary,
                hasRtlPolicy:=True,
                notificationQueueOrServiceAbsent:=DRAVOLIONotificationPanelContentPolicy.HasNoNotificationQueueOrService,
                virtualizationOwnerAbsent:=DRAVOLIONotificationPanelContentPolicy.HasNoVirtualizationOwner)
        End Function

        Friend ReadOnly Property Status As DRAVOLIONotificationPanelReadinessStatus
        Friend ReadOnly Property HasContentPolicy As Boolean
        Friend ReadOnly Property HasReadStateBoundary As Boolean
        Friend ReadOnly Property HasActionBoundary As Boolean
        Friend ReadOnly Property HasRtlPolicy As Boolean
        Friend ReadOnly Property NotificationQueueOrServiceAbsent As Boolean
        Friend ReadOnly Property VirtualizationOwnerAbsent As Boolean

        ''' <summary>
        ''' True only when the status is Ready and all six flags are set.
        ''' </summary>
        Friend ReadOnly Property IsReady As Boolean
            Get
                Return Me.Status = DRAVOLIONotificationPanelReadinessStatus.Ready AndAlso
                    HasContentPolicy AndAlso
                    HasReadStateBoundary AndAlso
                    HasActionBoundary AndAlso
                    HasRtlPolicy AndAlso
                    NotificationQueueOrServiceAbsent AndAlso
                    VirtualizationOwnerAbsent
            End Get
        End Property
    End Class
End Namespace
