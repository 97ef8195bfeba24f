' Turns a responsive layout profile, plus a requested row height and icon size, into fixed
' measurements for the tree. The context-based Create resolves a profile from the theme and the
' available bounds using the shared Thresholds, then passes it to the profile-based Create. That
' overload clamps the content and gap scales, derives row height, paddings and icon size, and
' hands them to the private constructor. The constructor floors the values again and records the
' DPI and the collapsed mode. A missing profile is replaced by one resolved from an empty logical
' size with the default size intent.
Option Strict On
Option Explicit On

Imports SkiaSharp
Imports ZenleNor.Layout
Imports ZenleNor.Theming
Imports ZenleNor.Values

Namespace ZenleNor.Components
    ''' <summary>
    ''' Resolved Tree layout coordinator.
    ''' Consumes the responsive layout contracts and keeps Tree row decisions deterministic.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTreeViewLayoutPlan
        ''' <summary>
        ''' Shared by both Create overloads and by the fallback profile. The eight values are passed
        ''' by position to DRAVOLIOResponsiveLayoutThresholds.
        ''' </summary>
        Friend Shared ReadOnly Thresholds As New DRAVOLIOResponsiveLayoutThresholds(
            300.0F,
            240.0F,
            230.0F,
            170.0F,
            160.0F,
            96.0F,
            96.0F,
            48.0F)

        Private Sub New(ByVal profile As DRAVOLIOResponsiveLayoutProfile,
                        ByVal rowHeightPx As Single,
                        ByVal topPaddingPx As Single,
                        ByVal bottomPaddingPx As Single,
                        ByVal nodeIconSizeDip As Single)
            ' The constructor repeats the fallback, so a Nothing profile never reaches the stored
            ' properties.
            Dim resolvedProfile = If(profile,
                                     DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty,
                                                                                  SKSize.Empty,
                                                                                  DRAVOLIOSize.Default,
                                                                                  Thresholds))
            _ResponsiveProfile = resolvedProfile
            _Dpi = resolvedProfile.DpiScale
            ' These floors keep the row at least 1 px tall and keep the paddings and icon size
            ' non-negative, even if a caller supplies bad values.
            _RowHeightPx = Math.Max(1.0F, rowHeightPx)
            _TopPaddingPx = Math.Max(0.0F, topPaddingPx)
            _BottomPaddingPx = Math.Max(0.0F, bottomPaddingPx)
            _NodeIconSizeDip = Math.Max(0.0F, nodeIconSizeDip)
            _IsCollapsed = (resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed)
        End Sub

        Friend Shared Function Create(ByVal ctx As JalriRexContext,
                                      ByVal availableBoundsPx As SKRect,
                                      ByVal sizeIntent As DRAVOLIOSize,
                                      ByVal rowHeightDip As Single,
                                      ByVal nodeIconSizeDip As Single,
                                      ByVal iconSizeMode As DRAVOLIOListTreeIconSizeMode) As DRAVOLIOTreeViewLayoutPlan
            Dim profile = DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx,
                                                                availableBoundsPx,
                                                                sizeIntent,
                                                                Thresholds)
            Return Create(profile, rowHeightDip, nodeIconSizeDip, iconSizeMode)
        End Function

        Friend Shared Function Create(ByVal profile As DRAVOLIOResponsiveLayoutProfile,
                                      ByVal rowHeightDip As Single,
                                      ByVal nodeIconSizeDip As Single,
                                      ByVal iconSizeMode As DRAVOLIOListTreeIconSizeMode) As DRAVOLIOTreeViewLayoutPlan
            Dim resolvedProfile = If(profile,
                                     DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty,
                                                                                  SKSize.Empty,
                                                                                  DRAVOLIOSize.Default,
                                                                                  Thresholds))

            ' Non-finite or non-positive scales become 1.0 instead of the minimum. For example,
            ' 1.5 becomes 1.28, 0.3 becomes 0.62 and 0 becomes 1.0.
            Dim contentScale = ClampScale(resolvedProfile.ContentScale, 0.62F, 1.28F)
            Dim gapScale = ClampScale(resolvedProfile.GapScale, 0.55F, 1.2F)
            ' Collapsed mode caps the scales further, so a content scale of 1.0 becomes 0.68.
            If resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed Then
                contentScale = Math.Min(contentScale, 0.68F)
                gapScale = Math.Min(gapScale, 0.6F)
            End If

            ' A NaN, infinite or negative request sanitizes to 0 and then rises to
            ' TreeRowMinHeightDip.
            Dim baseRowHeightDip = Math.Max(Values.CollectionTokens.TreeRowMinHeightDip, SanitizeLength(rowHeightDip))
            ' The outer Max keeps the row from shrinking below the DPI-scaled minimum. For
            ' example, 32 dip at DPI 1.5 with a content scale of 0.8 gives 38.4 px, unless
            ' TreeRowMinHeightDip × 1.5 is larger.
            Dim resolvedRowHeight = Math.Max(Values.CollectionTokens.TreeRowMinHeightDip * resolvedProfile.DpiScale, baseRowHeightDip * resolvedProfile.DpiScale * contentScale)
            Dim resolvedTopInset = Values.CollectionTokens.TreeContentTopPaddingDip * resolvedProfile.DpiScale * gapScale
            Dim resolvedBottomInset = Values.CollectionTokens.TreeContentBottomPaddingDip * resolvedProfile.DpiScale * gapScale
            ' The icon size stays in DIP: it is multiplied by the content scale but not by DPI.
            Dim resolvedIconSize = ZenleNor.Values.CollectionTokens.ClampIconSizeDip(nodeIconSizeDip, iconSizeMode) * contentScale

            ' Collapsed mode drops both vertical paddings entirely.
            If resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed Then
                resolvedTopInset = 0.0F
                resolvedBottomInset = 0.0F
            End If

            Return New DRAVOLIOTreeViewLayoutPlan(resolvedProfile,
                                             resolvedRowHeight,
                                             resolvedTopInset,
                                             resolvedBottomInset,
                                             resolvedIconSize)
        End Function

        ''' <summary>
        ''' These auto-properties are assigned only in the constructor, so a plan never changes
        ''' after it is created.
        ''' </summary>
        Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
        Friend ReadOnly Property Dpi As Single
        Friend ReadOnly Property RowHeightPx As Single
        Friend ReadOnly Property TopPaddingPx As Single
        Friend ReadOnly Property BottomPaddingPx As Single
        Friend ReadOnly Property NodeIconSizeDip As Single
        Friend ReadOnly Property IsCollapsed As Boolean

        Private Shared Function SanitizeLength(ByVal value As Single) As Single
            ' Negative and non-finite lengths map to 0.
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then Return 0.0F
            Return value
        End Function

        Private Shared Function ClampScale(ByVal value As Single,
                                           ByVal minValue As Single,
                                           ByVal maxValue As Single) As Single
            ' Bad input returns 1.0, meaning no scaling, and is not clamped to minValue.
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return 1.0F
            If value < minValue Then Return minValue
            If value > maxValue Then Return maxValue
            Return value
        End Function
    End Class
End Namespace
