' Turns a dialog options object into a panel shell spec and passes it to the panel shell renderer
' for measuring, drawing or hit testing. CreateSpec is the one place where options become a spec.
' Measure and Draw each call it again with the current close-button hover and pressed state, so
' every result reflects the latest pointer state. Draw returns the same kind of result as Measure,
' so a caller can keep the result of the last Draw and hand it to IsDragTarget without measuring
' again. The class has no fields, so nothing carries over between calls.
Imports ZenleNor.Icons
Imports ZenleNor.Theming
Imports SkiaSharp

Namespace ZenleNor.Rendering

    Friend NotInheritable Class DRAVOLIOPanelShellDialogHost
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Options go through SafeClone first, so null options give the SelectionDialog preset and
        ''' normalization never touches the caller's instance. The Copy arguments are positional.
        ''' The seventh carries the icon style, the eleventh and twelfth carry the close-button
        ''' hover and pressed flags, and the last five carry the separator, gloss, crown, seam and
        ''' inner-rim flags, so their order must match Copy's parameters.
        ''' </summary>
        Friend Shared Function CreateSpec(boundsPx As SKRect,
                                          options As DRAVOLIOPanelShellDialogOptions,
                                          Optional closeHover As Boolean = False,
                                          Optional closePressed As Boolean = False) As DRAVOLIOPanelShellSpec

            Dim safe As DRAVOLIOPanelShellDialogOptions = DRAVOLIOPanelShellDialogOptions.SafeClone(options)
            Dim header As DRAVOLIOPanelShellHeaderSpec = DRAVOLIOPanelShellHeaderSpec.Create(
                If(safe.Title, String.Empty),
                If(safe.Subtitle, String.Empty),
                safe.IconKind,
                safe.ShowIcon,
                safe.ShowCloseButton,
                safe.HeaderSize,
                safe.Density
            ).Copy(
                Nothing,
                Nothing,
                Nothing,
                Nothing,
                Nothing,
                Nothing,
                safe.HeaderIconStyle,
                Nothing,
                False,
                Nothing,
                closeHover,
                closePressed,
                safe.DrawSeparator,
                safe.DrawGloss,
                safe.DrawCrown,
                safe.DrawSeam,
                safe.DrawInnerRim
            )
            Return DRAVOLIOPanelShellSpec.Create(boundsPx) _
                .WithDensity(safe.Density) _
                .WithHeader(header) _
                .WithPadding(
                    safe.PaddingLeftDip,
                    safe.PaddingTopDip,
                    safe.PaddingRightDip,
                    safe.PaddingBottomDip
                ) _
                .WithStrengths(
                    safe.BorderStrength,
                    safe.SurfaceStrength
                ) _
                .WithSurfaceVisualStyleKey(
                    safe.SurfaceVisualStyleKey
                ) _
                .WithSurfaceMaterialKey(
                    safe.SurfaceMaterialKey
                ) _
                .Build()
        End Function

        Friend Shared Function Measure(dpi As Single,
                                       boundsPx As SKRect,
                                       options As DRAVOLIOPanelShellDialogOptions,
                                       Optional closeHover As Boolean = False,
                                       Optional closePressed As Boolean = False) As DRAVOLIOPanelShellResult

            Dim spec As DRAVOLIOPanelShellSpec = CreateSpec(boundsPx, options, closeHover, closePressed)
            Return DRAVOLIOPanelShellRenderer.Measure(NormalizeDpi(dpi), spec)
        End Function

        Friend Shared Function Draw(canvas As SKCanvas,
                                    ctx As JalriRexContext,
                                    dpi As Single,
                                    boundsPx As SKRect,
                                    options As DRAVOLIOPanelShellDialogOptions,
                                    Optional closeHover As Boolean = False,
                                    Optional closePressed As Boolean = False) As DRAVOLIOPanelShellResult

            If canvas Is Nothing OrElse ctx Is Nothing Then Return DRAVOLIOPanelShellResult.Empty

            Dim spec As DRAVOLIOPanelShellSpec = CreateSpec(boundsPx, options, closeHover, closePressed)
            Return DRAVOLIOPanelShellRenderer.Draw(canvas, ctx, NormalizeDpi(dpi), spec)
        End Function

        Friend Shared Function IsDragTarget(result As DRAVOLIOPanelShellResult,
                                            options As DRAVOLIOPanelShellDialogOptions,
                                            pointPx As SKPoint) As Boolean

            If result Is Nothing Then Return False

            ' Only an explicit AllowHeaderDrag of False blocks a drag. Null options fall through
            ' to the hit test, which matches the SelectionDialog preset that CreateSpec uses for
            ' null options, since that preset allows dragging.
            If options IsNot Nothing AndAlso
               Not options.AllowHeaderDrag Then Return False

            Return result.HitTest(pointPx) = DRAVOLIOPanelShellHitTarget.Header
        End Function

        ''' <summary>
        ''' Zero, negative, NaN and infinite values become 1. NaN needs its own test because it
        ''' fails every comparison, including value &lt;= 0. Any other value is raised to at least
        ''' 0.75, so 0.5 becomes 0.75 while 1.5 stays 1.5.
        ''' </summary>
        Private Shared Function NormalizeDpi(value As Single) As Single
            If value <= 0.0F OrElse
               Single.IsNaN(value) OrElse
               Single.IsInfinity(value) Then Return 1.0F

            Return Math.Max(0.75F, value)
        End Function
    End Class

End Namespace
