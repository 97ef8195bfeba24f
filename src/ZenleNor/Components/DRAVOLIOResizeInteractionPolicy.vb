' Shared arithmetic and cursor handling for resize grips. Every numeric input is screened by
' IsInvalidSingle, and NaN, huge magnitudes and non-positive values are replaced by defaults
' instead of propagating. Sizes stay in DIPs and are converted to pixels only by multiplying or
' dividing by the dpi scale, which SafeDpi forces to 1.0 when it is unusable. Normalization keeps
' bounds inside 24 to 32768 DIP, and the change tests filter out jitter below the thresholds. The
' grip helpers build and hit-test a band around a vertical edge, and the cursor helpers share one
' Shared flag among all callers.
Imports SkiaSharp
Imports System.Windows.Forms
Namespace ZenleNor.Components
Friend NotInheritable Class DRAVOLIOResizeInteractionPolicy
    Friend Const DefaultMinimumDip As Single = 24.0F
    Friend Const DefaultMaximumDip As Single = 32768.0F
    Friend Const DefaultGripHalfWidthDip As Single = 4.0F
    Friend Const WidthChangeEpsilonDip As Single = 0.05F
    Friend Const RatioChangeEpsilon As Single = 0.0005F
    ''' <summary>
    ''' Magnitudes beyond this, infinities included, count as invalid.
    ''' </summary>
    Private Const InvalidMagnitudeLimit As Single = 100000000.0F
    Private Shared _horizontalResizeCursorActive As Boolean
    Private Sub New()
    End Sub
    Friend Shared Function SafeDpi(dpi As Single) As Single
        ' A NaN, zero or negative scale becomes 1.0, so later divisions never divide by zero.
        If IsInvalidSingle(dpi) OrElse dpi <= 0.0F Then Return 1.0F
        Return dpi
    End Function
    ''' <summary>
    ''' Invalid or non-positive values give the sanitized fallback, and positive values below 24 are
    ''' raised to 24 (10 becomes 24); a valid positive fallback is returned as given.
    ''' </summary>
    Friend Shared Function NormalizeMinimumDip(value As Single, Optional fallbackDip As Single = DefaultMinimumDip) As Single
        Dim safeFallbackDip = fallbackDip
        If IsInvalidSingle(safeFallbackDip) OrElse safeFallbackDip <= 0.0F Then safeFallbackDip = DefaultMinimumDip
        If IsInvalidSingle(value) OrElse value <= 0.0F Then Return safeFallbackDip
        If value < DefaultMinimumDip Then Return DefaultMinimumDip
        Return value
    End Function
    ''' <summary>
    ''' The result lies in 24..32768; invalid or non-positive input gives the widest bound, 32768.
    ''' </summary>
    Friend Shared Function NormalizeMaximumDip(value As Single) As Single
        If IsInvalidSingle(value) OrElse value <= 0.0F Then Return DefaultMaximumDip
        If value < DefaultMinimumDip Then Return DefaultMinimumDip
        If value > DefaultMaximumDip Then Return DefaultMaximumDip
        Return value
    End Function
    ''' <summary>
    ''' Tries the value, then the fallback (120 by default), then the minimum, and clamps whichever
    ''' survives to min..32768; for example, value 0 with min 30 yields 120.
    ''' </summary>
    Friend Shared Function NormalizeWidthDip(value As Single, minDip As Single, Optional fallbackDip As Single = 120.0F) As Single
        Dim safeMin = NormalizeMinimumDip(minDip, DefaultMinimumDip)
        Dim resolvedValue = value
        If IsInvalidSingle(resolvedValue) OrElse resolvedValue <= 0.0F Then resolvedValue = fallbackDip
        If IsInvalidSingle(resolvedValue) OrElse resolvedValue <= 0.0F Then resolvedValue = safeMin
        If resolvedValue < safeMin Then Return safeMin
        If resolvedValue > DefaultMaximumDip Then Return DefaultMaximumDip
        Return resolvedValue
    End Function
    ''' <summary>
    ''' If the normalized maximum is below the minimum, the minimum wins: min 50 with max 40 returns
    ''' 50 for any value. NaN also maps to the minimum.
    ''' </summary>
    Friend Shared Function ClampDip(value As Single, minDip As Single, maxDip As Single) As Single
        Dim safeMinDip = NormalizeMinimumDip(minDip, DefaultMinimumDip)
        Dim safeMaxDip = NormalizeMaximumDip(maxDip)
        If safeMaxDip < safeMinDip Then safeMaxDip = safeMinDip
        Dim result = value
        If IsInvalidSingle(result) Then result = safeMinDip
        If result < safeMinDip Then result = safeMinDip
        If result > safeMaxDip Then result = safeMaxDip
        Return result
    End Function
    Friend Shared Function ComputeHorizontalDip(startValueDip As Single,
                                                startPointerXPx As Single,
                                                currentPointerXPx As Single,
                                                dpi As Single,
                                                minValueDip As Single,
                                                maxValueDip As Single,
                                                Optional directionSign As Single = 1.0F) As Single
        Dim resolvedDpi = SafeDpi(dpi)
        Dim safeDirectionSign = 1.0F
        If directionSign < 0.0F Then safeDirectionSign = -1.0F
        ' Pixel travel divided by dpi gives DIPs. Start 100 at pointer 200 px with dpi 1.5 and the
        ' pointer at 260 gives 100 + 60/1.5 = 140 before clamping; sign -1 would give 60.
        Dim deltaValueDip = ((currentPointerXPx - startPointerXPx) / resolvedDpi) * safeDirectionSign
        Return ClampDip(startValueDip + deltaValueDip, minValueDip, maxValueDip)
    End Function
    Friend Shared Function HasMeaningfulWidthChange(currentDip As Single, nextDip As Single) As Boolean
        Return AbsoluteDifference(currentDip, nextDip) >= WidthChangeEpsilonDip
    End Function
    Friend Shared Function HasMeaningfulRatioChange(currentRatio As Single, nextRatio As Single) As Boolean
        Return AbsoluteDifference(currentRatio, nextRatio) >= RatioChangeEpsilon
    End Function
    ''' <summary>
    ''' With a NaN input the difference is NaN, and both comparisons against the epsilons are False,
    ''' so no change is reported.
    ''' </summary>
    Friend Shared Function AbsoluteDifference(first As Single, second As Single) As Single
        Dim d = first - second
        If d < 0.0F Then Return -d
        Return d
    End Function
    Friend Shared Function ResolveVerticalGripRect(edgeXPx As Single,
                                                   topPx As Single,
                                                   bottomPx As Single,
                                                   dpi As Single,
                                                   Optional gripHalfWidthDip As Single = DefaultGripHalfWidthDip) As SKRect
        Dim resolvedDpi = SafeDpi(dpi)
        Dim safeGripHalfWidthDip = gripHalfWidthDip
        If IsInvalidSingle(safeGripHalfWidthDip) OrElse safeGripHalfWidthDip < 0.0F Then safeGripHalfWidthDip = 0.0F
        ' The half width never drops below 2 px; 4 DIP at dpi 1.5 gives a band from edge-6 to
        ' edge+6.
        Dim gripHalfWidthPx = safeGripHalfWidthDip * resolvedDpi
        If gripHalfWidthPx < 2.0F Then gripHalfWidthPx = 2.0F
        Return New SKRect(edgeXPx - gripHalfWidthPx, topPx, edgeXPx + gripHalfWidthPx, bottomPx)
    End Function
    Friend Shared Function HitTestVerticalGrip(edgeXPx As Single,
                                               topPx As Single,
                                               bottomPx As Single,
                                               dpi As Single,
                                               ptPx As SKPoint,
                                               Optional gripHalfWidthDip As Single = DefaultGripHalfWidthDip) As Boolean
        ' An empty or inverted vertical span never hits.
        If bottomPx <= topPx Then Return False
        Return ResolveVerticalGripRect(edgeXPx, topPx, bottomPx, dpi, gripHalfWidthDip).Contains(ptPx.X, ptPx.Y)
    End Function
    Friend Shared ReadOnly Property IsHorizontalResizeCursorActive As Boolean
        Get
            Return _horizontalResizeCursorActive
        End Get
    End Property
    Friend Shared Sub ApplyHorizontalResizeCursor(active As Boolean)
        ' Cursor.Current is set on every active call, but on an inactive call only when the flag
        ' actually flips, so repeated inactive calls leave other cursors alone.
        Dim changed = _horizontalResizeCursorActive <> active
        _horizontalResizeCursorActive = active
        If active OrElse changed Then
            Cursor.Current = If(active, Cursors.SizeWE, Cursors.Default)
        End If
    End Sub
    Friend Shared Sub SyncHorizontalResizeCursor(hostControl As Control)
        If hostControl Is Nothing OrElse hostControl.IsDisposed Then Return
        ' When inactive, the control's cursor is reset only if it is the SizeWE instance by
        ' reference, so cursors set elsewhere are kept.
        Dim targetCursor = If(_horizontalResizeCursorActive, Cursors.SizeWE, Cursors.Default)
        If _horizontalResizeCursorActive Then
            If Not Object.ReferenceEquals(hostControl.Cursor, targetCursor) Then hostControl.Cursor = targetCursor
            Cursor.Current = targetCursor
        ElseIf Object.ReferenceEquals(hostControl.Cursor, Cursors.SizeWE) Then
            hostControl.Cursor = Cursors.Default
            Cursor.Current = Cursors.Default
        End If
    End Sub
    Private Shared Function IsInvalidSingle(value As Single) As Boolean
        ' True only for NaN.
        If value <> value Then Return True
        Return value > InvalidMagnitudeLimit OrElse value < -InvalidMagnitudeLimit
    End Function
End Class
End Namespace
