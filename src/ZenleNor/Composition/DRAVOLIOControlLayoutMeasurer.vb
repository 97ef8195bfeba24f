' Chooses a control's preferred and minimum size for automatic layout by trying three sources in
' order. First comes the intrinsic size registry, for controls implementing
' IMASIntrinsicSizeContract. Next come the legacy IMASLayoutParticipant methods. Last, the
' registry result is used as the final answer. Within one call the registry is resolved at most
' once, because the first result and a flag are passed to ResolveFinalRegistryResult, which reuses
' them. Every returned size passes through SanitizeSize, so callers get finite, non-negative
' dimensions. When the final answer is marked as a fallback, a warning goes to the context's
' diagnostics bag if one exists.
#Region "Imports"

Imports System.Globalization
Imports SkiaSharp
Imports ZenleNor.Controls
Imports ZenleNor.Layout

#End Region

Namespace ZenleNor.Composition

    #Region "DRAVOLIOControlLayoutMeasurer"

    ' Provides the smart control measurement fallback used after explicit Width, Height and WidthPercent paths. Controls may return non-positive preferred size to explicitly allow centralized fallbacks.
    Friend NotInheritable Class DRAVOLIOControlLayoutMeasurer

#Region "Constructors"

        ''' <summary>
        ''' Private so the class cannot be instantiated; every member is Shared and the class keeps
        ''' no state, so calls have no required order.
        ''' </summary>
        Private Sub New()
        End Sub

#End Region

#Region "Measure"

        ' Measures the preferred size through IMASIntrinsicSizeContract, legacy IMASLayoutParticipant, or centralized registry fallback.
        Friend Shared Function MeasurePreferred(control As DRAVOLIOControlBase,
                                                available As SKSize,
                                                context As DRAVOLIOLayoutMeasureContext) As SKSize

            ' A null control measures as zero size instead of throwing.
            If control Is Nothing Then

                Return SKSize.Empty

            End If

            ' Built once and shared by both possible registry lookups; a null layout context still
            ' yields a usable size context built from the available size alone.
            Dim sizeContext As DRAVOLIOSizeContext = ToSizeContext(available,
                                                              context)
            ' The separate flag, not a null check, records that the registry was already queried,
            ' because the registry may return Nothing and that answer must be reused rather than
            ' resolved again.
            Dim registryResult As DRAVOLIOSizeResult = Nothing
            Dim hasRegistryResult As Boolean = False

            If TypeOf control Is IMASIntrinsicSizeContract Then

                registryResult = ResolveIntrinsicRegistryOnce(control,
                                                              sizeContext)
                hasRegistryResult = True

                ' A contract result is accepted early only when it is not a fallback and both
                ' sides are strictly positive; a 120x0 result or a fallback 80x24 result continues
                ' to the participant step.
                If registryResult IsNot Nothing AndAlso
                   Not registryResult.IsFallback AndAlso
                   HasUsableArea(registryResult.DesiredSize) Then

                    Return SanitizeSize(registryResult.DesiredSize)

                End If

            End If

            Dim participant As IMASLayoutParticipant =
                TryCast(control, IMASLayoutParticipant)

            If participant IsNot Nothing Then

                ' The legacy participant needs a non-null layout context, so one is synthesized
                ' when missing; the result is sanitized before the area test, so a NaN width
                ' counts as zero.
                Dim measuredSize As SKSize = SanitizeSize(participant.GetPreferredLayoutSize(EnsureContext(available,
                                                                                                           context)))

                ' A participant reporting zero in either dimension is treated as giving no answer
                ' and falls through to the registry.
                If HasUsableArea(measuredSize) Then

                    Return measuredSize

                End If

            End If

            ' For a contract control this reuses the earlier fallback or Nothing result; for any
            ' other control it is the first and only registry lookup.
            Dim finalRegistryResult As DRAVOLIOSizeResult = ResolveFinalRegistryResult(control,
                                                                                  sizeContext,
                                                                                  registryResult,
                                                                                  hasRegistryResult)

            If finalRegistryResult Is Nothing Then

                Return SKSize.Empty

            End If

            ' A fallback result is still used as the size, but it is also reported as a warning.
            If finalRegistryResult.IsFallback Then

                AddFallbackDiagnostic(control,
                                      finalRegistryResult.DesiredSize,
                                      context)

            End If

            Return SanitizeSize(finalRegistryResult.DesiredSize)

        End Function

#End Region

#Region "Measure Min"

        ' Measures the minimum size. If the registry result is fallback, MinSize is deliberately avoided as a "soft" value and the minimum is obtained from participant or from the same fallback.
        Friend Shared Function MeasureMin(control As DRAVOLIOControlBase,
                                          available As SKSize,
                                          context As DRAVOLIOLayoutMeasureContext) As SKSize

            If control Is Nothing Then

                Return SKSize.Empty

            End If

            Dim sizeContext As DRAVOLIOSizeContext = ToSizeContext(available,
                                                              context)
            Dim registryResult As DRAVOLIOSizeResult = Nothing
            Dim hasRegistryResult As Boolean = False

            If TypeOf control Is IMASIntrinsicSizeContract Then

                registryResult = ResolveIntrinsicRegistryOnce(control,
                                                              sizeContext)
                hasRegistryResult = True

                ' Unlike the preferred path, no area test applies here: a non-fallback contract
                ' result is returned even when its MinSize is 0x0.
                If registryResult IsNot Nothing AndAlso
                   Not registryResult.IsFallback Then

                    Return SanitizeSize(registryResult.MinSize)

                End If

            End If

            Dim participant As IMASLayoutParticipant =
                TryCast(control, IMASLayoutParticipant)

            ' The participant's minimum is returned unconditionally, including 0x0, so a fallback
            ' registry MinSize is never used for participants.
            If participant IsNot Nothing Then

                Return SanitizeSize(participant.GetMinLayoutSize(EnsureContext(available,
                                                                               context)))

            End If

            ' Reached only for controls without a participant; here a fallback MinSize is used
            ' and, unlike MeasurePreferred, no diagnostic is added.
            Dim finalRegistryResult As DRAVOLIOSizeResult = ResolveFinalRegistryResult(control,
                                                                                  sizeContext,
                                                                                  registryResult,
                                                                                  hasRegistryResult)

            If finalRegistryResult Is Nothing Then

                Return SKSize.Empty

            End If

            Return SanitizeSize(finalRegistryResult.MinSize)

        End Function

#End Region

#Region "Resolve"

        ' Resolves the size of the control through the intrinsic size registry.
        Private Shared Function ResolveIntrinsicRegistryOnce(control As DRAVOLIOControlBase,
                                                             sizeContext As DRAVOLIOSizeContext) As DRAVOLIOSizeResult

            ' Combines the control's own SizeIntent with the converted context; nothing is cached
            ' here, so each call queries the registry again.
            Return DRAVOLIOIntrinsicSizeRegistry.Resolve(control,
                                                    control.SizeIntent,
                                                    sizeContext)

        End Function

        ' Avoids resolving again a contract control that has already been evaluated; otherwise it is evaluated once.
        Private Shared Function ResolveFinalRegistryResult(control As DRAVOLIOControlBase,
                                                           sizeContext As DRAVOLIOSizeContext,
                                                           intrinsicResult As DRAVOLIOSizeResult,
                                                           hasIntrinsicRegistryResult As Boolean) As DRAVOLIOSizeResult

            ' The flag alone decides reuse, so a Nothing intrinsic result is returned as Nothing
            ' rather than retried.
            If hasIntrinsicRegistryResult Then

                Return intrinsicResult

            End If

            Return ResolveIntrinsicRegistryOnce(control,
                                                sizeContext)

        End Function

#End Region

#Region "Context"

        ' Converts the Layout context to the Size context used by the default catalog and contract controls.
        Private Shared Function ToSizeContext(available As SKSize,
                                              context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext

            ' Without a layout context there are no integration services; the size context then
            ' holds only the available size, default density, a factor of 1.0 and Nothing.
            If context Is Nothing Then

                Return New DRAVOLIOSizeContext(available,
                                          DRAVOLIOControlDensity.Default,
                                          1.0F,
                                          Nothing)

            End If

            Return context.ToSizeContext(available)

        End Function

        ' Normalize the context for the legacy Layout participant if a null context has been passed.
        Private Shared Function EnsureContext(available As SKSize,
                                              context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOLayoutMeasureContext

            ' A synthesized context creates its own diagnostics bag, so warnings a participant
            ' adds in that case are not visible to the caller.
            If context IsNot Nothing Then

                Return context

            End If

            Return New DRAVOLIOLayoutMeasureContext(available)

        End Function

        Private Shared Function HasUsableArea(size As SKSize) As Boolean

            ' Strict comparison: a size of 0 in either direction is unusable.
            Return size.Width > 0.0F AndAlso
                   size.Height > 0.0F

        End Function

        ' Makes the dimensions finite and non-negative before the results are propagated to all Layout algorithms.
        Friend Shared Function SanitizeSize(size As SKSize) As SKSize

            Return New SKSize(SanitizeLength(size.Width),
                              SanitizeLength(size.Height))

        End Function

        ' Sanitize an individual scalar value for Layout, avoiding NaN, Infinity and negative dimensions.
        Friend Shared Function SanitizeLength(value As Single) As Single

            ' NaN, positive or negative infinity and -3 all become 0, while 12.5 stays 12.5;
            ' unlike the measure context's SafeSize, positive infinity is not kept, so results are
            ' always finite.
            If Single.IsNaN(value) OrElse
               Single.IsInfinity(value) OrElse
               value < 0.0F Then

                Return 0.0F

            End If

            Return value

        End Function

        ' The diagnostic registers that the measurement ended by using a centralized fallback.
        Private Shared Sub AddFallbackDiagnostic(control As DRAVOLIOControlBase,
                                                 fallback As SKSize,
                                                 context As DRAVOLIOLayoutMeasureContext)

            ' Reporting is skipped when there is no context or bag, as when MeasurePreferred
            ' receives a null context.
            If context Is Nothing OrElse
               context.Diagnostics Is Nothing Then

                Return

            End If

            Dim identity As String

            ' A blank or whitespace-only name falls back to the type name so each warning still
            ' identifies the control.
            If String.IsNullOrWhiteSpace(control.Name) Then

                identity = control.GetType().Name

            Else

                identity = control.Name

            End If

            ' Dimensions are formatted with the invariant culture, so the detail reads like
            ' 80.5x24 whatever the current locale.
            context.Diagnostics.AddWarning("DRAVOLIOLayout.AutoFallbackSize",
                                           "Auto layout used a centralized fallback size because the control did not provide a reliable preferred size.",
                                           "Control=" &
                                           identity &
                                           "; Type=" &
                                           control.GetType().Name &
                                           "; Size=" &
                                           fallback.Width.ToString(CultureInfo.InvariantCulture) &
                                           "x" &
                                           fallback.Height.ToString(CultureInfo.InvariantCulture))

        End Sub

#End Region

    End Class

#End Region

End Namespace
