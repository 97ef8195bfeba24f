' Compares two decoded bitmaps and reports an outcome: Invalid when either is missing, Failed when
' sizes differ, otherwise Passed or Failed by the share of pixels whose largest channel delta
' exceeds the tolerance. It reads no files and does not dispose the bitmaps it is given.
Option Strict On
Option Explicit On
Option Infer Off

Imports SkiaSharp

Namespace ZenleNor.Verification
    ''' <summary>
    ''' Stateless comparison of two decoded bitmaps, one pixel at a time, using the tolerance and
    ''' ratio from DRAVOLIORenderDiffSettings.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORenderImageComparer
        Private Sub New()
        End Sub

        Friend Shared Function Compare(scenario As DRAVOLIORenderVerificationScenario, baseline As SKBitmap, current As SKBitmap, settings As DRAVOLIORenderDiffSettings) As DRAVOLIORenderDiffResult
            If scenario Is Nothing Then
                Throw New ArgumentNullException(NameOf(scenario))
            End If

            ' Nothing settings fall back to DefaultTolerance (tolerance 2, ratio 0), and that
            ' instance is what the result records.
            If settings Is Nothing Then
                settings = DRAVOLIORenderDiffSettings.DefaultTolerance
            End If

            If baseline Is Nothing OrElse current Is Nothing Then
                Return New DRAVOLIORenderDiffResult(
                    scenario,
                    DRAVOLIORenderVerificationOutcome.Invalid,
                    0, 0, 0,
                    settings,
                    "Baseline or current bitmap is missing.")
            End If

            ' A size mismatch is reported as Failed with all counts zero, so DifferenceRatio reads
            ' 1 and no difference image is written for it.
            If baseline.Width <> current.Width OrElse
               baseline.Height <> current.Height Then

                Dim mismatchMessage As String =
                    "Bitmap dimensions differ. " &
                    "Baseline=" & baseline.Width & "x" & baseline.Height & ", " &
                    "Current=" & current.Width & "x" & current.Height & "."

                Return New DRAVOLIORenderDiffResult(
                    scenario,
                    DRAVOLIORenderVerificationOutcome.Failed,
                    0, 0, 0,
                    settings,
                    mismatchMessage)
            End If

            Dim differentPixelCount As Integer = 0
            Dim maxChannelDelta As Integer = 0
            Dim pixelCount As Integer = baseline.Width * baseline.Height
            Dim baselinePixels() As SKColor = baseline.Pixels
            Dim currentPixels() As SKColor = current.Pixels
            ' Only indices present in both pixel arrays are compared, which guards against arrays
            ' shorter than width × height.
            Dim comparablePixelCount As Integer = Math.Min(pixelCount,
                                                           Math.Min(baselinePixels.Length, currentPixels.Length))

            For index As Integer = 0 To comparablePixelCount - 1
                Dim pixelDelta As Integer = DRAVOLIORenderImageComparer.MaxChannelDelta(baselinePixels(index), currentPixels(index))

                ' The maximum covers all pixels, including those within tolerance, so a passing
                ' result can still report a nonzero MaxChannelDelta.
                If pixelDelta > maxChannelDelta Then
                    maxChannelDelta = pixelDelta
                End If

                ' Strictly greater: with tolerance 2, a delta of 2 still matches and 3 counts as
                ' different.
                If pixelDelta > settings.ChannelTolerance Then
                    differentPixelCount += 1
                End If
            Next

            ' Pixels that could not be compared count as different, with the worst possible delta
            ' of 255.
            If comparablePixelCount <> pixelCount Then
                differentPixelCount += Math.Max(0, pixelCount - comparablePixelCount)
                maxChannelDelta = Math.Max(maxChannelDelta, 255)
            End If

            ' Example: 100 × 100 gives 10,000 pixels; 5 over tolerance gives 0.0005, which fails
            ' at ratio 0 and passes at 0.001. A ratio equal to the limit passes.
            Dim differenceRatio As Double = If(pixelCount <= 0, 1R, CDbl(differentPixelCount) / CDbl(pixelCount))
            Dim outcome As DRAVOLIORenderVerificationOutcome =
                If(differenceRatio <= settings.MaxDifferentPixelRatio,
                   DRAVOLIORenderVerificationOutcome.Passed,
                   DRAVOLIORenderVerificationOutcome.Failed)
            Dim message As String =
                If(outcome = DRAVOLIORenderVerificationOutcome.Passed,
                   "Screenshot matches approved baseline.",
                   "Screenshot differs from approved baseline.")

            Return New DRAVOLIORenderDiffResult(
                scenario,
                outcome,
                pixelCount,
                differentPixelCount,
                maxChannelDelta,
                settings,
                message)
        End Function

        Private Shared Function MaxChannelDelta(expected As SKColor, actual As SKColor) As Integer
            Dim alphaDelta As Integer = Math.Abs(CInt(expected.Alpha) - CInt(actual.Alpha))
            Dim redDelta As Integer = Math.Abs(CInt(expected.Red) - CInt(actual.Red))
            Dim greenDelta As Integer = Math.Abs(CInt(expected.Green) - CInt(actual.Green))
            Dim blueDelta As Integer = Math.Abs(CInt(expected.Blue) - CInt(actual.Blue))

            Return Math.Max(Math.Max(alphaDelta, redDelta),
                            Math.Max(greenDelta, blueDelta))
        End Function
    End Class
End Namespace
