' Turns a normalized transition time into alpha, scale and translation for an overlay. Opening
' eases out and closing eases in. Both produce a visibility value that goes from 0 to 1 while
' opening and from 1 to 0 while closing. Evaluate maps that value to a transform according to the
' transition kind, with the slide distance scaled by dpi.
Namespace JalriRex.Overlay

''' <summary>
''' Computes the alpha, scale and offset of an overlay during its open/close transition.
''' </summary>
Friend NotInheritable Class OverlayTransitionAnimator

    Friend Structure TransformState
        Public Alpha As Single
        Public Scale As Single
        Public TranslateX As Single
        Public TranslateY As Single
    End Structure

    Private Sub New()
    End Sub

    Public Shared Function EvaluateOpening(options As OverlayTransitionOptions, rawT As Single, dpi As Single) As TransformState
        If options Is Nothing Then
            options = OverlayTransitionOptions.DefaultValue
        End If

        dpi = Math.Max(1.0F, dpi)
        ' Example: rawT 0.5 gives 1 - 0.5³ = 0.875, so most of the opening happens early.
        Dim t = EaseOutCubic(Clamp01(rawT))
        Return Evaluate(options, t, True, dpi)
    End Function

    Public Shared Function EvaluateClosing(options As OverlayTransitionOptions, rawT As Single, dpi As Single) As TransformState
        If options Is Nothing Then
            options = OverlayTransitionOptions.DefaultValue
        End If

        dpi = Math.Max(1.0F, dpi)
        Dim t = EaseInCubic(Clamp01(rawT))
        ' Example: rawT 0.5 eases to 0.125, giving visibleT 0.875, so closing starts slowly and
        ' speeds up.
        Dim visibleT = 1.0F - t
        Return Evaluate(options, visibleT, False, dpi)
    End Function

    Private Shared Function Evaluate(options As OverlayTransitionOptions, visibleT As Single, isOpening As Boolean, dpi As Single) As TransformState
        Dim state As New TransformState()
        state.Alpha = Clamp01(visibleT)
        state.Scale = 1.0F
        state.TranslateX = 0.0F
        state.TranslateY = 0.0F

        ' dpi, already raised to at least 1, multiplies OffsetDip into the translation distance,
        ' and negative offsets count as 0.
        Dim offset = Math.Max(0.0F, options.OffsetDip) * dpi
        Dim startScale = options.StartScale
        ' A StartScale of 0.1 or less disables scaling instead of starting almost invisible.
        If startScale <= 0.1F Then
            startScale = 1.0F
        End If

        Select Case options.Kind
            Case OverlayTransitionKind.Fade
                state.Scale = 1.0F
            Case OverlayTransitionKind.FadeScale
                ' Example: StartScale 0.9, offset 15, visibleT 0.5: scale 0.95, TranslateY 0.5 ×
                ' 15 × 0.35 = 2.625, so the panel rises into place while growing.
                state.Scale = startScale + (1.0F - startScale) * visibleT
                state.TranslateY = (1.0F - visibleT) * (offset * 0.35F)
            Case OverlayTransitionKind.SlideDown
                ' Slide offsets shrink to 0 as visibleT reaches 1. In Skia's y-down space,
                ' SlideDown starts above its final spot, SlideUp below, SlideLeft to the right and
                ' SlideRight to the left.
                state.TranslateY = -(1.0F - visibleT) * offset
            Case OverlayTransitionKind.SlideUp
                state.TranslateY = (1.0F - visibleT) * offset
            Case OverlayTransitionKind.SlideLeft
                state.TranslateX = (1.0F - visibleT) * offset
            Case OverlayTransitionKind.SlideRight
                state.TranslateX = -(1.0F - visibleT) * offset
            Case Else
                state.Scale = 1.0F
        End Select

        Return state
    End Function

    Private Shared Function Clamp01(v As Single) As Single
        ' NaN or infinite times count as 0.
        If Single.IsNaN(v) OrElse Single.IsInfinity(v) Then Return 0.0F
        If v < 0.0F Then Return 0.0F
        If v > 1.0F Then Return 1.0F
        Return v
    End Function

    Private Shared Function EaseOutCubic(t As Single) As Single
        Dim inv = 1.0F - t
        Return 1.0F - inv * inv * inv
    End Function

    Private Shared Function EaseInCubic(t As Single) As Single
        Return t * t * t
    End Function

End Class

End Namespace
