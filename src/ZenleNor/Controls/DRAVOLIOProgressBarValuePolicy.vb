' Normalizes the raw inputs of a determinate progress display and derives its fraction and its
' texts. Non-finite numbers fall back to defaults, reversed ranges are swapped, values are clamped
' into the range, and out-of-span enum values fall back to a fixed default. Each derived function
' normalizes its inputs first, so callers may pass unnormalized fields. The range snapshot carries
' a normalized triple back to callers, and the readiness manifest reports a fixed set of flags.
Imports System.Globalization

Namespace ZenleNor.Controls

    ''' <summary>
    ''' Shared value, range, state and text normalization for determinate progress.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOProgressBarValuePolicy
        ''' <summary>
        ''' Private constructor; only the shared members are used.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Finite values, negative ones included, pass unchanged; NaN or either infinity returns
        ''' the caller's fallback.
        ''' </summary>
        Friend Shared Function NormalizeRangeEndpoint(value As Double, fallback As Double) As Double
            If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then
                Return fallback
            End If
            Return value
        End Function

        ''' <summary>
        ''' (100, 0, 150) becomes range 0..100 with value 100; equal endpoints are kept as an empty
        ''' range.
        ''' </summary>
        Friend Shared Function NormalizeRange(minimum As Double, maximum As Double, value As Double) As DRAVOLIOProgressBarRangeSnapshot
            Dim mn As Double = NormalizeRangeEndpoint(minimum, 0.0)
            Dim mx As Double = NormalizeRangeEndpoint(maximum, 100.0)
            If mx < mn Then
                Dim t As Double = mn
                mn = mx
                mx = t
            End If
            Dim v As Double = NormalizeValue(value, mn, mx)
            Return New DRAVOLIOProgressBarRangeSnapshot(mn, mx, v)
        End Function

        ''' <summary>
        ''' Repeats the endpoint cleanup and swap so it works on raw endpoints. A non-finite value
        ''' becomes the lower endpoint: (NaN, 10, 5) gives 5.
        ''' </summary>
        Friend Shared Function NormalizeValue(value As Double, minimum As Double, maximum As Double) As Double
            Dim mn As Double = NormalizeRangeEndpoint(minimum, 0.0)
            Dim mx As Double = NormalizeRangeEndpoint(maximum, 100.0)
            If mx < mn Then
                Dim t As Double = mn
                mn = mx
                mx = t
            End If
            If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then
                value = mn
            End If
            Return Clamp(value, mn, mx)
        End Function

        Friend Shared Function NormalizePercent(value As Double) As Double
            If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then
                Return 0.0
            End If
            Return Clamp(value, 0.0, 100.0)
        End Function

        ''' <summary>
        ''' The minimum is passed as the value only to fill the argument, and just the normalized
        ''' range is used. A reversed range 100..0 at 25 percent therefore yields 25, measured from
        ''' the smaller endpoint.
        ''' </summary>
        Friend Shared Function ResolveValueFromPercent(minimum As Double, maximum As Double, percent As Double) As Double
            Dim range As DRAVOLIOProgressBarRangeSnapshot = NormalizeRange(minimum, maximum, minimum)
            Dim p As Double = NormalizePercent(percent)
            Return range.Minimum + (range.Maximum - range.Minimum) * (p / 100.0)
        End Function

        Friend Shared Function ResolveProgressFraction(minimum As Double, maximum As Double, value As Double) As Single
            Dim range As DRAVOLIOProgressBarRangeSnapshot = NormalizeRange(minimum, maximum, value)
            ' An empty range reads as 0 rather than dividing by zero.
            If range.Maximum <= range.Minimum Then
                Return 0.0F
            End If

            Dim fraction As Double = (range.Value - range.Minimum) / (range.Maximum - range.Minimum)
            ' The result is forced into 0..1, and a non-finite quotient reads as 0.
            If Double.IsNaN(fraction) OrElse Double.IsInfinity(fraction) Then
                Return 0.0F
            ElseIf fraction < 0.0 Then
                Return 0.0F
            ElseIf fraction > 1.0 Then
                Return 1.0F
            End If
            Return CSng(fraction)
        End Function

        Friend Shared Function ResolvePercentText(minimum As Double, maximum As Double, value As Double) As String
            ' Rounds the single-precision fraction times 100 with midpoints away from zero, so a
            ' fraction of 0.125 shows "13%". The text uses the invariant culture and has no space
            ' before the sign.
            Dim percent As Integer = CInt(Math.Round(ResolveProgressFraction(minimum, maximum, value) * 100.0F, MidpointRounding.AwayFromZero))
            If percent < 0 Then
                percent = 0
            End If
            If percent > 100 Then
                percent = 100
            End If
            Return percent.ToString(CultureInfo.InvariantCulture) & "%"
        End Function

        ''' <summary>
        ''' Shows the value and the maximum but not the minimum, with up to three decimals: range
        ''' 0..200 with value 37.5 gives "37.5 / 200".
        ''' </summary>
        Friend Shared Function ResolveAccessibleValueText(minimum As Double, maximum As Double, value As Double) As String
            Dim range As DRAVOLIOProgressBarRangeSnapshot = NormalizeRange(minimum, maximum, value)
            Return range.Value.ToString("0.###", CultureInfo.InvariantCulture) & " / " & range.Maximum.ToString("0.###", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Each enum normalizer accepts a value only when its underlying integer lies in a fixed
        ''' span (0..3 here) and otherwise returns a fixed default.
        ''' </summary>
        Friend Shared Function NormalizeVisualState(value As Components.DRAVOLIOProgressBarState) As Components.DRAVOLIOProgressBarState
            If CInt(value) >= 0 AndAlso CInt(value) <= 3 Then
                Return value
            End If
            Return Components.DRAVOLIOProgressBarState.Normal
        End Function

        Friend Shared Function NormalizeFrameMode(value As DRAVOLIOProgressBarFrameMode) As DRAVOLIOProgressBarFrameMode
            If CInt(value) >= 0 AndAlso CInt(value) <= 1 Then
                Return value
            End If
            Return DRAVOLIOProgressBarFrameMode.None
        End Function

        ''' <summary>
        ''' Nothing, empty or whitespace gives the platform default key; any other key is trimmed
        ''' and keeps its case.
        ''' </summary>
        Friend Shared Function NormalizeContainerMaterialKey(value As String) As String
            Dim key As String = If(value, String.Empty).Trim()
            If key.Length = 0 Then
                Return "surface.material.platform-default"
            End If
            Return key
        End Function

        Friend Shared Function NormalizeSurfaceStrength(value As Rendering.DRAVOLIOSurfaceStrength) As Rendering.DRAVOLIOSurfaceStrength
            If CInt(value) >= 0 AndAlso CInt(value) <= 6 Then
                Return value
            End If
            Return Rendering.DRAVOLIOSurfaceStrength.ThemeDefault
        End Function

        Friend Shared Function NormalizeSizeMode(value As DRAVOLIOProgressBarSize) As DRAVOLIOProgressBarSize
            If CInt(value) >= 0 AndAlso CInt(value) <= 3 Then
                Return value
            End If
            Return DRAVOLIOProgressBarSize.Default
        End Function

        Friend Shared Function NormalizeLabelPlacement(value As DRAVOLIOProgressBarLabelPlacement) As DRAVOLIOProgressBarLabelPlacement
            If CInt(value) >= 0 AndAlso CInt(value) <= 5 Then
                Return value
            End If
            Return DRAVOLIOProgressBarLabelPlacement.None
        End Function

        ''' <summary>
        ''' NaN, infinity and negative values become 0.
        ''' </summary>
        Friend Shared Function NormalizeLogicalExtent(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then
                Return 0.0F
            End If
            Return value
        End Function

        ''' <summary>
        ''' Expects minimum &lt;= maximum. With a reversed pair the lower check wins, so Clamp(5,
        ''' 10, 0) returns 10. A NaN value passes through because both comparisons are false.
        ''' </summary>
        Friend Shared Function Clamp(value As Double, minimum As Double, maximum As Double) As Double
            If value < minimum Then
                Return minimum
            ElseIf value > maximum Then
                Return maximum
            End If
            Return value
        End Function

        ''' <summary>
        ''' NaN is never equal to anything, itself included, so a setter comparing against NaN
        ''' always sees a change. Infinities match only the same infinity, and finite values use an
        ''' absolute 1e-7 tolerance.
        ''' </summary>
        Friend Shared Function NearlyEqual(left As Double, right As Double) As Boolean
            If Double.IsNaN(left) OrElse Double.IsNaN(right) Then
                Return False
            ElseIf Double.IsInfinity(left) OrElse Double.IsInfinity(right) Then
                Return left.Equals(right)
            End If
            Return Math.Abs(left - right) < 1.0E-07
        End Function

        ''' <summary>
        ''' Coarser absolute tolerance of 0.001 for single-precision values.
        ''' </summary>
        Friend Shared Function NearlyEqual(left As Single, right As Single) As Boolean
            Return Math.Abs(left - right) < 0.001F
        End Function

        ''' <summary>
        ''' Each of these flag functions returns a constant True.
        ''' </summary>
        Friend Shared Function HasDeterminateRangePolicy() As Boolean
            Return True
        End Function

        Friend Shared Function HasStateTonePolicy() As Boolean
            Return True
        End Function

        Friend Shared Function HasLabelPlacementPolicy() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoAnimationClockRoute() As Boolean
            Return True
        End Function
    End Class

    ''' <summary>
    ''' Normalized minimum, maximum and value of a progress range.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOProgressBarRangeSnapshot
        ''' <summary>
        ''' Immutable triple as built by NormalizeRange, which is what guarantees minimum &lt;=
        ''' maximum with the value between them; the constructor itself checks nothing.
        ''' </summary>
        Friend Sub New(minimum As Double, maximum As Double, value As Double)
            _Minimum = minimum
            _Maximum = maximum
            _Value = value
        End Sub

        Friend ReadOnly Property Minimum As Double
        Friend ReadOnly Property Maximum As Double
        Friend ReadOnly Property Value As Double
    End Class

    ''' <summary>
    ''' Readiness flags for DRAVOLIOProgressBar.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOProgressBarReadinessManifest
        ''' <summary>
        ''' Plain holder of a status and seven flags, stored as given.
        ''' </summary>
        Friend Sub New(status As DRAVOLIOProgressBarReadinessStatus,
                       hasValuePolicy As Boolean,
                       hasStateTonePolicy As Boolean,
                       hasLabelPlacementPolicy As Boolean,
                       hasSurfaceMaterialBoundary As Boolean,
                       hasAccessibleValueTextPolicy As Boolean,
                       animationClockRouteAbsent As Boolean,
                       parallelProgressRouteAbsent As Boolean)
            _Status = status
            _HasValuePolicy = hasValuePolicy
            _HasStateTonePolicy = hasStateTonePolicy
            _HasLabelPlacementPolicy = hasLabelPlacementPolicy
            _HasSurfaceMaterialBoundary = hasSurfaceMaterialBoundary
            _HasAccessibleValueTextPolicy = hasAccessibleValueTextPolicy
            _AnimationClockRouteAbsent = animationClockRouteAbsent
            _ParallelProgressRouteAbsent = parallelProgressRouteAbsent
        End Sub

        Friend ReadOnly Property Status As DRAVOLIOProgressBarReadinessStatus
        Friend ReadOnly Property HasValuePolicy As Boolean
        Friend ReadOnly Property HasStateTonePolicy As Boolean
        Friend ReadOnly Property HasLabelPlacementPolicy As Boolean
        Friend ReadOnly Property HasSurfaceMaterialBoundary As Boolean
        Friend ReadOnly Property HasAccessibleValueTextPolicy As Boolean
        Friend ReadOnly Property AnimationClockRouteAbsent As Boolean
        Friend ReadOnly Property ParallelProgressRouteAbsent As Boolean

        ''' <summary>
        ''' Always reports Ready with every flag True; nothing is inspected.
        ''' </summary>
        Friend Shared Function CreateCurrent() As DRAVOLIOProgressBarReadinessManifest
            Return New DRAVOLIOProgressBarReadinessManifest(DRAVOLIOProgressBarReadinessStatus.Ready, True, True, True, True, True, True, True)
        End Function
    End Class

End Namespace
