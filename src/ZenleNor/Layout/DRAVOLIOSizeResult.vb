' DRAVOLIOSizeResult is an immutable record of desired, minimum and maximum size, growth flags,
' three insets and a fallback flag. Its constructor clamps the minimum to the maximum and the
' desired size into that range, and treats a maximum that is zero, negative or NaN as unbounded.
' DRAVOLIOSizeResolver builds such a result from measured sizes and applies a DRAVOLIOSize intent
' in a fixed order: fill from available width, then intent and adjustment scaling with offsets,
' then clamping to profile-scaled limits, then a rebuild through the constructor.
' DRAVOLIOIntrinsicSizeRegistry first asks a control's IMASIntrinsicSizeContract. When the
' contract is absent or gives a zero dimension, it builds a 100 by 32 fallback through
' FromMeasured and may log a diagnostic warning. Null results, controls and contexts are replaced
' by an empty result or an unbounded default context.
Imports System.ComponentModel
Imports SkiaSharp

Namespace ZenleNor.Layout

    ''' <summary>Resolved size facts returned by controls and layout helpers that opt into DRAVOLIOSize.</summary>
    ''' <remarks>
    ''' This type is advanced integration surface. Custom control authors can opt-in by implementing
    ''' <see cref="IMASIntrinsicSizeContract"/>, which returns this structure instead of ad hoc tuples.
    ''' Use <see cref="DRAVOLIOSizeResolver.FromMeasured"/> or <see cref="DRAVOLIOSizeResolver.ApplyIntent"/> for
    ''' intent resizing rather than scaling final control properties directly.
    ''' </remarks>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOSizeResult

        ''' <summary>
        ''' Set only in the constructor after sanitizing and clamping, so the stored sizes can
        ''' differ from the arguments passed in.
        ''' </summary>
        Private ReadOnly _DesiredSize As SKSize
        Private ReadOnly _MinSize As SKSize
        Private ReadOnly _MaxSize As SKSize
        Private ReadOnly _CanGrowWidth As Boolean
        Private ReadOnly _CanGrowHeight As Boolean
        Private ReadOnly _ContentInset As DRAVOLIOLayoutInset
        Private ReadOnly _VisualOverflowInset As DRAVOLIOLayoutInset
        Private ReadOnly _HitOverflowInset As DRAVOLIOLayoutInset
        Private ReadOnly _IsFallback As Boolean

        Public ReadOnly Property DesiredSize As SKSize
            Get
                Return Me._DesiredSize
            End Get
        End Property

        Public ReadOnly Property MinSize As SKSize
            Get
                Return Me._MinSize
            End Get
        End Property

        Public ReadOnly Property MaxSize As SKSize
            Get
                Return Me._MaxSize
            End Get
        End Property

        Public ReadOnly Property CanGrowWidth As Boolean
            Get
                Return Me._CanGrowWidth
            End Get
        End Property

        Public ReadOnly Property CanGrowHeight As Boolean
            Get
                Return Me._CanGrowHeight
            End Get
        End Property

        Public ReadOnly Property ContentInset As DRAVOLIOLayoutInset
            Get
                Return Me._ContentInset
            End Get
        End Property

        Public ReadOnly Property VisualOverflowInset As DRAVOLIOLayoutInset
            Get
                Return Me._VisualOverflowInset
            End Get
        End Property

        Public ReadOnly Property HitOverflowInset As DRAVOLIOLayoutInset
            Get
                Return Me._HitOverflowInset
            End Get
        End Property

        Public ReadOnly Property IsFallback As Boolean
            Get
                Return Me._IsFallback
            End Get
        End Property

        Public Sub New(desiredSize As SKSize, minSize As SKSize, maxSize As SKSize, canGrowWidth As Boolean, canGrowHeight As Boolean, Optional contentInset As DRAVOLIOLayoutInset = Nothing, Optional visualOverflowInset As DRAVOLIOLayoutInset = Nothing, Optional hitOverflowInset As DRAVOLIOLayoutInset = Nothing, Optional isFallback As Boolean = False)
            ' The maximum is resolved first because the minimum is clamped to it and the desired
            ' size to both. Example: desired 300×20, min 50×40 and max 200×0 give max 200×∞, min
            ' 50×40 and desired 200×40.
            Dim sanitizedMax As SKSize = SanitizeMaxSize(maxSize)
            ' A minimum above the maximum is lowered to the maximum, never the reverse; min 300
            ' with max 200 becomes 200.
            Dim sanitizedMin As SKSize = NormalizeMinSize(SanitizeSize(minSize, False), sanitizedMax)
            Me._MaxSize = sanitizedMax
            Me._MinSize = sanitizedMin
            Me._DesiredSize = ClampSizeToRange(SanitizeSize(desiredSize, False), sanitizedMin, sanitizedMax)
            Me._CanGrowWidth = canGrowWidth
            Me._CanGrowHeight = canGrowHeight
            Me._ContentInset = contentInset
            Me._VisualOverflowInset = visualOverflowInset
            Me._HitOverflowInset = hitOverflowInset
            Me._IsFallback = isFallback
        End Sub

        ''' <summary>
        ''' False when either dimension is zero; DRAVOLIOIntrinsicSizeRegistry.Resolve then discards a
        ''' contract result and uses the generic fallback.
        ''' </summary>
        Public ReadOnly Property HasUsableDesiredSize As Boolean
            Get
                Return Me.DesiredSize.Width > 0.0F AndAlso Me.DesiredSize.Height > 0.0F
            End Get
        End Property

        ''' <summary>
        ''' allowInfinity is forwarded to DRAVOLIOSizeContext.SanitizeLength; the constructor passes
        ''' False for both the minimum and the desired size.
        ''' </summary>
        Friend Shared Function SanitizeSize(value As SKSize, allowInfinity As Boolean) As SKSize
            Return New SKSize(
                DRAVOLIOSizeContext.SanitizeLength(value.Width, allowInfinity),
                DRAVOLIOSizeContext.SanitizeLength(value.Height, allowInfinity))
        End Function

        Private Shared Function SanitizeMaxSize(value As SKSize) As SKSize
            Dim width As Single = value.Width
            Dim height As Single = value.Height
            ' Zero, negative, NaN and negative-infinity maximums all mean unbounded; positive
            ' infinity is kept.
            If Single.IsNaN(width) OrElse width <= 0.0F OrElse Single.IsNegativeInfinity(width) Then width = Single.PositiveInfinity
            If Single.IsNaN(height) OrElse height <= 0.0F OrElse Single.IsNegativeInfinity(height) Then height = Single.PositiveInfinity
            Return New SKSize(width, height)
        End Function

        Private Shared Function NormalizeMinSize(minSize As SKSize, maxSize As SKSize) As SKSize
            Return New SKSize(
                ClampLengthToMax(minSize.Width, maxSize.Width),
                ClampLengthToMax(minSize.Height, maxSize.Height))
        End Function

        Private Shared Function ClampSizeToRange(value As SKSize, minSize As SKSize, maxSize As SKSize) As SKSize
            Return New SKSize(
                ClampLength(value.Width, minSize.Width, maxSize.Width),
                ClampLength(value.Height, minSize.Height, maxSize.Height))
        End Function

        ''' <summary>
        ''' Negative inputs are floored at 0 first, and a finite maximum is applied last so it beats
        ''' the minimum, though the constructor has already lowered the minimum to the maximum.
        ''' </summary>
        Private Shared Function ClampLength(value As Single, minValue As Single, maxValue As Single) As Single
            Dim resolved As Single = Math.Max(0.0F, value)
            Dim resolvedMin As Single = Math.Max(0.0F, minValue)
            resolved = Math.Max(resolved, resolvedMin)
            If Not Single.IsPositiveInfinity(maxValue) Then
                resolved = Math.Min(resolved, Math.Max(0.0F, maxValue))
            End If
            Return resolved
        End Function

        Private Shared Function ClampLengthToMax(value As Single, maxValue As Single) As Single
            Dim resolved As Single = Math.Max(0.0F, value)
            If Not Single.IsPositiveInfinity(maxValue) Then
                resolved = Math.Min(resolved, Math.Max(0.0F, maxValue))
            End If
            Return resolved
        End Function
    End Class

    ''' <summary>Converts final measured sizes into DRAVOLIO size facts, including intent-aware resizing.</summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOSizeResolver

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Measured values are clamped twice: unscaled by the constructor here, then after profile
        ''' scaling in ApplyIntent. isFallback goes to both, and the final flag ORs them.
        ''' </summary>
        Friend Shared Function FromMeasured(desiredSize As SKSize, minSize As SKSize, maxSize As SKSize, intent As DRAVOLIOSize, context As DRAVOLIOSizeContext, Optional canGrowWidth As Boolean = False, Optional canGrowHeight As Boolean = False, Optional contentInset As DRAVOLIOLayoutInset = Nothing, Optional visualOverflowInset As DRAVOLIOLayoutInset = Nothing, Optional hitOverflowInset As DRAVOLIOLayoutInset = Nothing, Optional isFallback As Boolean = False) As DRAVOLIOSizeResult
            Return ApplyIntent(
                New DRAVOLIOSizeResult(desiredSize, minSize, maxSize, canGrowWidth, canGrowHeight, contentInset, visualOverflowInset, hitOverflowInset, isFallback),
                intent,
                EnsureContext(context),
                isFallback)
        End Function

        ''' <summary>
        ''' Order matters: width intent, then scale and offset, then clamp to the profile-scaled
        ''' limits. The result goes back through the DRAVOLIOSizeResult constructor, which sanitizes and
        ''' clamps again.
        ''' </summary>
        Friend Shared Function ApplyIntent(result As DRAVOLIOSizeResult, intent As DRAVOLIOSize, context As DRAVOLIOSizeContext, Optional isFallback As Boolean = False) As DRAVOLIOSizeResult
            ' A null result gives EmptyResult, which has a zero desired size and is flagged as a
            ' fallback.
            If result Is Nothing Then
                Return DRAVOLIOIntrinsicSizeRegistry.EmptyResult()
            End If

            Dim resolvedIntent As DRAVOLIOSize = DRAVOLIOSize.Normalize(intent)
            Dim resolvedContext As DRAVOLIOSizeContext = EnsureContext(context)
            Dim desiredSize As SKSize = result.DesiredSize

            Dim adjustment As DRAVOLIOSizeAdjustment = If(resolvedIntent.Adjustment, DRAVOLIOSizeAdjustment.None)
            Dim profile As DRAVOLIOSizeProfile = ResolveProfile(resolvedContext)
            Dim semanticScale As Single = ResolveIntentScale(resolvedIntent.Kind)
            ' When FillWidth takes a finite, positive available width, profile.WidthScale is left
            ' out so the filled width is not rescaled by the profile; the intent-kind and
            ' adjustment scales still apply.
            Dim widthComponentScale As Single = If(IsFillWidthResolvedFromAvailable(resolvedIntent, resolvedContext), 1.0F, profile.WidthScale)
            ' Example: adjustment ScaleFactor 1.1, kind Large (1.16) and profile WidthScale 1.25
            ' give 1.1 × 1.16 × 1.25 = 1.595 for the width.
            Dim widthScaleFactor As Single = adjustment.ScaleFactor * semanticScale * widthComponentScale
            Dim heightScaleFactor As Single = adjustment.ScaleFactor * semanticScale * profile.HeightScale

            ' The minimum is scaled with allowInfinity False, so an infinite minimum becomes 0;
            ' the maximum keeps positive infinity, so an unbounded limit stays unbounded after
            ' scaling.
            Dim minSize As SKSize = ScaleSize(result.MinSize, profile.WidthScale, profile.HeightScale, False)
            Dim maxSize As SKSize = ScaleSize(result.MaxSize, profile.WidthScale, profile.HeightScale, True)
            ' The width intent runs before scaling, so a filled width is still multiplied by
            ' widthScaleFactor and shifted by WidthOffset.
            desiredSize = New SKSize(ApplyWidthIntent(desiredSize.Width, resolvedIntent, resolvedContext), desiredSize.Height)
            desiredSize = New SKSize(
                ApplyLengthAdjustment(desiredSize.Width, widthScaleFactor, adjustment.WidthOffset),
                ApplyLengthAdjustment(desiredSize.Height, heightScaleFactor, adjustment.HeightOffset))
            ' Clamping comes after the offsets, so an offset cannot push the size outside the
            ' scaled minimum and maximum.
            desiredSize = ClampSize(desiredSize, minSize, maxSize)

            Return New DRAVOLIOSizeResult(
                desiredSize,
                minSize,
                maxSize,
                result.CanGrowWidth OrElse resolvedIntent.Kind = DRAVOLIOSizeIntentKind.FillWidth,
                result.CanGrowHeight,
                ScaleInset(result.ContentInset, profile.GapScale),
                ScaleInset(result.VisualOverflowInset, profile.GapScale),
                ScaleInset(result.HitOverflowInset, profile.GapScale),
                isFallback OrElse result.IsFallback)
        End Function

        Private Shared Function ResolveProfile(context As DRAVOLIOSizeContext) As DRAVOLIOSizeProfile
            If context Is Nothing Then
                Return DRAVOLIOSizeProfile.Default
            End If
            Return DRAVOLIOSizeProfile.Normalize(context.SizeProfile)
        End Function

        Private Shared Function ScaleSize(value As SKSize, widthScale As Single, heightScale As Single, allowInfinity As Boolean) As SKSize
            Return New SKSize(
                ScaleLength(value.Width, widthScale, allowInfinity),
                ScaleLength(value.Height, heightScale, allowInfinity))
        End Function

        ''' <summary>
        ''' Positive infinity is checked before the general non-finite test so that a maximum can
        ''' stay unbounded. NaN, negative infinity and negative values become 0, and an invalid
        ''' scale falls back to 1 rather than zeroing the length.
        ''' </summary>
        Private Shared Function ScaleLength(value As Single, scale As Single, allowInfinity As Boolean) As Single
            If Single.IsPositiveInfinity(value) Then
                Return If(allowInfinity, Single.PositiveInfinity, 0.0F)
            End If
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then Return 0.0F

            Dim resolvedScale As Single = scale
            If Single.IsNaN(resolvedScale) OrElse Single.IsInfinity(resolvedScale) OrElse resolvedScale <= 0.0F Then resolvedScale = 1.0F
            Return value * resolvedScale
        End Function

        Private Shared Function ScaleInset(value As DRAVOLIOLayoutInset, scale As Single) As DRAVOLIOLayoutInset
            Dim resolvedScale As Single = scale
            ' Only the scale is checked; each side is multiplied as given.
            If Single.IsNaN(resolvedScale) OrElse Single.IsInfinity(resolvedScale) OrElse resolvedScale <= 0.0F Then resolvedScale = 1.0F
            Return New DRAVOLIOLayoutInset(value.Left * resolvedScale, value.Top * resolvedScale, value.Right * resolvedScale, value.Bottom * resolvedScale)
        End Function

        Private Shared Function EnsureContext(context As DRAVOLIOSizeContext) As DRAVOLIOSizeContext
            If context IsNot Nothing Then Return context
            ' The default context has infinite available size, DRAVOLIOControlDensity.Default, 1.0
            ' and Nothing. Under it FillWidth finds no finite width and keeps the measured width.
            Return New DRAVOLIOSizeContext(New SKSize(Single.PositiveInfinity, Single.PositiveInfinity), DRAVOLIOControlDensity.Default, 1.0F, Nothing)
        End Function

        ''' <summary>
        ''' Every other kind, FillWidth included, uses 1.0. A measured width of 100 becomes 90 for
        ''' Compact and 116 for Large before any other factor.
        ''' </summary>
        Private Shared Function ResolveIntentScale(kind As DRAVOLIOSizeIntentKind) As Single
            Select Case kind
                Case DRAVOLIOSizeIntentKind.Compact
                    Return 0.9F
                Case DRAVOLIOSizeIntentKind.Large
                    Return 1.16F
                Case Else
                    Return 1.0F
            End Select
        End Function

        ''' <summary>
        ''' Matches the test in ApplyWidthIntent, so the profile width scale is skipped exactly when
        ''' the available width was used. A NaN width fails both tests.
        ''' </summary>
        Private Shared Function IsFillWidthResolvedFromAvailable(intent As DRAVOLIOSize, context As DRAVOLIOSizeContext) As Boolean
            If intent.Kind <> DRAVOLIOSizeIntentKind.FillWidth Then Return False
            If context Is Nothing Then Return False
            If Single.IsNaN(context.AvailableSize.Width) OrElse Single.IsInfinity(context.AvailableSize.Width) Then Return False
            Return context.AvailableSize.Width > 0.0F
        End Function

        Private Shared Function ApplyWidthIntent(width As Single, intent As DRAVOLIOSize, context As DRAVOLIOSizeContext) As Single
            If intent.Kind = DRAVOLIOSizeIntentKind.FillWidth Then
                ' A NaN available width fails the greater-than-zero test and falls through to the
                ' measured width, which becomes 0 if it is negative or not finite.
                If Not Single.IsInfinity(context.AvailableSize.Width) AndAlso context.AvailableSize.Width > 0.0F Then
                    Return context.AvailableSize.Width
                End If
            End If
            Return SanitizeFinite(width)
        End Function

        ''' <summary>
        ''' Example: value 100, scale 1.16 and offset 8 give 124; with offset -150 the sum is -34,
        ''' which is floored to 0. If the sum is NaN or infinite, the unadjusted sanitized value is
        ''' returned instead.
        ''' </summary>
        Private Shared Function ApplyLengthAdjustment(value As Single, scaleFactor As Single, offset As Single) As Single
            Dim sanitized As Single = SanitizeFinite(value)
            Dim resolvedScale As Single = scaleFactor
            If Single.IsNaN(resolvedScale) OrElse Single.IsInfinity(resolvedScale) OrElse resolvedScale <= 0.0F Then resolvedScale = 1.0F
            Dim adjusted As Single = sanitized * resolvedScale + offset
            If Single.IsNaN(adjusted) OrElse Single.IsInfinity(adjusted) Then Return sanitized
            Return Math.Max(0.0F, adjusted)
        End Function

        Private Shared Function ClampSize(value As SKSize, minSize As SKSize, maxSize As SKSize) As SKSize
            Return New SKSize(
                ClampLength(value.Width, minSize.Width, maxSize.Width),
                ClampLength(value.Height, minSize.Height, maxSize.Height))
        End Function

        ''' <summary>
        ''' Uses the same non-positive-max-means-unbounded rule as DRAVOLIOSizeResult.SanitizeMaxSize, so
        ''' limits passed in either place behave alike.
        ''' </summary>
        Private Shared Function ClampLength(value As Single, minValue As Single, maxValue As Single) As Single
            Dim resolved As Single = SanitizeFinite(value)
            Dim resolvedMin As Single = SanitizeFinite(minValue)
            Dim resolvedMax As Single = maxValue
            If Single.IsNaN(resolvedMax) OrElse resolvedMax <= 0.0F OrElse Single.IsNegativeInfinity(resolvedMax) Then resolvedMax = Single.PositiveInfinity
            ' The minimum is applied before the maximum, so a minimum above a finite maximum
            ' loses: value 10, min 50 and max 40 give 40.
            If resolved < resolvedMin Then resolved = resolvedMin
            If Not Single.IsPositiveInfinity(resolvedMax) AndAlso resolved > resolvedMax Then
                resolved = resolvedMax
            End If
            Return resolved
        End Function

        Private Shared Function SanitizeFinite(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then Return 0.0F
            Return value
        End Function
    End Class

    ''' <summary>Resolves reusable <see cref="DRAVOLIOSize"/> ids from control intrinsic-size contracts.</summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOIntrinsicSizeRegistry

        Private Sub New()
        End Sub

        Friend Shared Function Resolve(control As Controls.DRAVOLIOControlBase, intent As DRAVOLIOSize, context As DRAVOLIOSizeContext) As DRAVOLIOSizeResult
            ' A null control gives EmptyResult without any measuring.
            If control Is Nothing Then Return EmptyResult()

            Dim resolvedIntent As DRAVOLIOSize = DRAVOLIOSize.Normalize(intent)
            Dim resolvedContext As DRAVOLIOSizeContext = EnsureContext(context)
            ' Controls that do not implement the contract go straight to the generic fallback.
            Dim contract As IMASIntrinsicSizeContract = TryCast(control, IMASIntrinsicSizeContract)

            If contract IsNot Nothing Then
                ' The contract gets the normalized intent and context. A usable result is returned
                ' as is, without passing through DRAVOLIOSizeResolver.ApplyIntent.
                Dim baseResult As DRAVOLIOSizeResult = contract.MeasureIntrinsicSize(resolvedContext, resolvedIntent)
                If baseResult IsNot Nothing AndAlso baseResult.HasUsableDesiredSize Then
                    Return baseResult
                End If
            End If

            ' The fallback has a fixed base of 100×32 DIP, a minimum of 24×18 and an unbounded
            ' maximum, and FromMeasured then applies intent and profile scaling. Example: Compact
            ' with profile scales of 1 and an adjustment with ScaleFactor 1 and no offsets gives
            ' 90×28.8.
            Dim resolvedBaseSize As SKSize = ResolveDiagnosticFallbackBaseSize()

            ' The warning records the control's runtime type name, so each fallback can be traced
            ' to a specific control type.
            If resolvedContext.Diagnostics IsNot Nothing Then
                resolvedContext.Diagnostics.AddWarning(
                    "DRAVOLIOSize.FallbackIntrinsicSize",
                    "DRAVOLIOSize used a generic diagnostic fallback because the control did not provide intrinsic size facts.",
                    "Type=" & control.GetType().Name)
            End If

            ' True for isFallback marks the result, and ApplyIntent keeps that flag on the scaled
            ' output.
            Return DRAVOLIOSizeResolver.FromMeasured(
                resolvedBaseSize,
                ResolveDiagnosticFallbackMinSize(resolvedBaseSize),
                New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                resolvedIntent,
                resolvedContext,
                AllowsWidthGrowth(resolvedIntent),
                False,
                Nothing,
                Nothing,
                Nothing,
                True)
        End Function

        Private Shared Function ResolveDiagnosticFallbackBaseSize() As SKSize
            Return New SKSize(100.0F, 32.0F)
        End Function

        Friend Shared Function EmptyResult() As DRAVOLIOSizeResult
            ' Its zero desired size makes HasUsableDesiredSize false; the maximum is unbounded and
            ' the result is flagged as a fallback.
            Return New DRAVOLIOSizeResult(SKSize.Empty, SKSize.Empty, New SKSize(Single.PositiveInfinity, Single.PositiveInfinity), False, False, Nothing, Nothing, Nothing, True)
        End Function

        Private Shared Function ResolveDiagnosticFallbackMinSize(baseSize As SKSize) As SKSize
            ' Each side is the smaller of the base and 24 or 18, so the minimum never exceeds the
            ' base size.
            Return New SKSize(
                Math.Min(baseSize.Width, 24.0F),
                Math.Min(baseSize.Height, 18.0F))
        End Function

        Private Shared Function AllowsWidthGrowth(intent As DRAVOLIOSize) As Boolean
            ' Only FillWidth allows width growth here, which agrees with ApplyIntent setting the
            ' same flag for FillWidth.
            Return DRAVOLIOSize.Normalize(intent).Kind = DRAVOLIOSizeIntentKind.FillWidth
        End Function

        Private Shared Function EnsureContext(context As DRAVOLIOSizeContext) As DRAVOLIOSizeContext
            If context IsNot Nothing Then Return context
            ' Builds the same unbounded default as DRAVOLIOSizeResolver.EnsureContext, so a null
            ' context resolves the same way whether it enters here or through the resolver.
            Return New DRAVOLIOSizeContext(New SKSize(Single.PositiveInfinity, Single.PositiveInfinity), DRAVOLIOControlDensity.Default, 1.0F, Nothing)
        End Function

    End Class

End Namespace
