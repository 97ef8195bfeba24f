' Turns a failed comparison into a PNG heat map in the store's diff folder, and deletes any
' existing difference file whenever no image is warranted or none can be built. It re-decodes the
' baseline and current files from disk, colors each pixel by its largest channel delta, and writes
' the result at the scenario's difference path. A non-failed outcome, a missing or undecodable
' file, or a size mismatch each lead to deletion, so the diff folder tracks the latest results.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.IO
Imports ZenleNor.Diagnostics
Imports SkiaSharp

Namespace ZenleNor.Verification
    Friend NotInheritable Class DRAVOLIORenderDifferenceImageWriter
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Needs a Failed outcome with at least one different pixel and a positive pixel count; the
        ''' comparer stores size-mismatch failures with zero counts, so those get no image.
        ''' </summary>
        Friend Shared Function RequiresDifferenceArtifact(diff As DRAVOLIORenderDiffResult) As Boolean
            If diff Is Nothing OrElse diff.Scenario Is Nothing Then
                Return False
            End If

            Return diff.Outcome = DRAVOLIORenderVerificationOutcome.Failed AndAlso
                   diff.DifferentPixelCount > 0 AndAlso
                   diff.PixelCount > 0
        End Function

        Friend Shared Sub WriteDifference(store As DRAVOLIORenderBaselineStore,
                                          diff As DRAVOLIORenderDiffResult)
            If store Is Nothing Then Throw New ArgumentNullException(NameOf(store))
            ' A Nothing diff or scenario returns quietly, while a Nothing store throws.
            If diff Is Nothing OrElse diff.Scenario Is Nothing Then Return

            If Not DRAVOLIORenderDifferenceImageWriter.RequiresDifferenceArtifact(diff) Then
                DRAVOLIORenderDifferenceImageWriter.DeleteDifferenceIfExists(store, diff.Scenario)
                Return
            End If

            Dim baselinePath As String = store.GetBaselinePath(diff.Scenario)
            Dim currentPath As String = store.GetCurrentPath(diff.Scenario)
            Dim differencePath As String = store.GetDifferencePath(diff.Scenario)

            ' Both images are read back from disk, not taken from the comparison, so the current
            ' render must already have been saved at GetCurrentPath.
            If Not File.Exists(baselinePath) OrElse Not File.Exists(currentPath) Then
                DRAVOLIORenderDifferenceImageWriter.DeleteDifferenceIfExists(store, diff.Scenario)
                Return
            End If

            Using baseline As SKBitmap = SKBitmap.Decode(baselinePath)
                Using current As SKBitmap = SKBitmap.Decode(currentPath)
                    If baseline Is Nothing OrElse current Is Nothing Then
                        DRAVOLIORenderDifferenceImageWriter.DeleteDifferenceIfExists(store, diff.Scenario)
                        Return
                    End If

                    If baseline.Width <> current.Width OrElse
                       baseline.Height <> current.Height Then
                        DRAVOLIORenderDifferenceImageWriter.DeleteDifferenceIfExists(store, diff.Scenario)
                        Return
                    End If

                    Using differenceBitmap As New SKBitmap(current.Width, current.Height, False)
                        ' Baseline and current have equal size at this point, so current's size
                        ' stands for both.
                        Dim pixelCount As Integer = current.Width * current.Height
                        Dim baselinePixels() As SKColor = baseline.Pixels
                        Dim currentPixels() As SKColor = current.Pixels
                        Dim pixels(pixelCount - 1) As SKColor
                        Dim comparablePixelCount As Integer = Math.Min(pixelCount,
                                                                       Math.Min(baselinePixels.Length,
                                                                                currentPixels.Length))

                        ' Every pixel whose channels differ at all is tinted, including ones
                        ' within the comparison tolerance. Intensity is the delta clamped to
                        ' 96–255: delta 3 gives (255, 223, 207), delta 255 gives (255, 170, 128);
                        ' identical pixels get a pale near-white.
                        For index As Integer = 0 To comparablePixelCount - 1
                            Dim delta As Integer = DRAVOLIORenderDifferenceImageWriter.MaxChannelDelta(baselinePixels(index),
                                                                                                  currentPixels(index))

                            If delta = 0 Then
                                pixels(index) = New SKColor(244, 248, 252)
                            Else
                                Dim intensity As Byte = CByte(Math.Max(96, Math.Min(255, delta)))

                                pixels(index) = New SKColor(255,
                                                            CByte(Math.Max(0, 255 - (intensity \ 3))),
                                                            CByte(Math.Max(0, 255 - (intensity \ 2))))
                            End If
                        Next

                        ' Pixels that have no counterpart in the shorter pixel array are painted
                        ' solid (255, 96, 96).
                        For index As Integer = comparablePixelCount To pixelCount - 1
                            pixels(index) = New SKColor(255, 96, 96)
                        Next

                        differenceBitmap.Pixels = pixels

                        Dim differenceDirectory As String = Path.GetDirectoryName(differencePath)

                        If Not String.IsNullOrWhiteSpace(differenceDirectory) Then
                            Directory.CreateDirectory(differenceDirectory)
                        End If

                        Using encodedData As SKData = differenceBitmap.Encode(SKEncodedImageFormat.Png, 92)
                            ' A failed encode returns without writing, leaving any earlier
                            ' difference file in place.
                            If encodedData Is Nothing Then
                                Return
                            End If

                            Using stream As FileStream = File.Open(differencePath, FileMode.Create, FileAccess.Write, FileShare.None)
                                encodedData.SaveTo(stream)
                            End Using
                        End Using
                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Delete failures are caught and handed to DRAVOLIOExceptionSilencer rather than
        ''' propagating from this method.
        ''' </summary>
        Private Shared Sub DeleteDifferenceIfExists(store As DRAVOLIORenderBaselineStore,
                                                    scenario As DRAVOLIORenderVerificationScenario)
            If store Is Nothing OrElse scenario Is Nothing Then Return

            Dim path As String = store.GetDifferencePath(scenario)

            If String.IsNullOrWhiteSpace(path) OrElse
               Not File.Exists(path) Then
                Return
            End If

            Try
                File.Delete(path)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex,
                                                     "DRAVOLIORenderDifferenceImageWriter.DeleteDifferenceIfExists",
                                                     DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                                                     "DeleteDifferenceIfExists",
                                                     "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Quality\RenderVerificationSystem\Diff\DRAVOLIORenderDifferenceImageWriter.vb",
                                                     98)
            End Try
        End Sub

        ''' <summary>
        ''' Largest absolute difference over alpha, red, green and blue; e.g. ARGB (255,10,20,30)
        ''' against (255,14,20,25) gives max(0,4,0,5) = 5.
        ''' </summary>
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
