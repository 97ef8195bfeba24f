' Sets up SkiaSharp paints for sharp text and rounds text sizes and positions onto a pixel grid.
' ConfigurePaint turns antialiasing on directly, then sets further text-quality properties by
' reflection, looked up by name, so a paint type that lacks one of them is simply skipped. Any
' exception during a reflective set goes to the render-fallback silencer instead of reaching the
' caller. The snap functions are pure: text sizes go to the nearest half unit, and positions go to
' whole pixels.
Imports SkiaSharp

Namespace ZenleNor.TextInput

    Friend NotInheritable Class DRAVOLIOTextCrispRendering

        ''' <summary>
        ''' The class has only shared members, so the private constructor stops callers from
        ''' creating instances.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared Sub ConfigurePaint(paint As SKPaint)
            ' A missing paint is ignored rather than raising an error.
            If paint Is Nothing Then Return

            paint.IsAntialias = True

            ' Each optional setting has its own Try block, so a failure on one property does not
            ' stop the ones after it.
            SetOptionalBoolean(paint, "SubpixelText", True)
            SetOptionalBoolean(paint, "LcdRenderText", True)
            SetOptionalBoolean(paint, "IsAutohinted", True)

            ' The enum member is found by its name "Full", ignoring case, on whatever enum type
            ' the property declares.
            SetOptionalEnum(paint, "HintingLevel", "Full")
        End Sub

        ''' <summary>
        ''' NaN or infinity gives 12 and zero or a negative value gives 1; otherwise the value is
        ''' rounded to the nearest half. Example: 13.3 doubles to 26.6, rounds to 27 and halves to
        ''' 13.5; 13.25 doubles to 26.5, rounds away from zero to 27 and also gives 13.5.
        ''' </summary>
        Friend Shared Function SnapTextSize(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 12.0F
            If value <= 0.0F Then Return 1.0F
            Return CSng(Math.Round(value * 2.0F, MidpointRounding.AwayFromZero) / 2.0F)
        End Function

        ''' <summary>
        ''' Baseline, text X, text Y and caret X all go through SnapWholePixel, so text and caret
        ''' land on the same integer grid.
        ''' </summary>
        Friend Shared Function SnapBaseline(value As Single) As Single
            Return SnapWholePixel(value)
        End Function

        Friend Shared Function SnapTextX(value As Single) As Single
            Return SnapWholePixel(value)
        End Function

        Friend Shared Function SnapTextY(value As Single) As Single
            Return SnapWholePixel(value)
        End Function

        Friend Shared Function SnapCaretX(value As Single) As Single
            Return SnapWholePixel(value)
        End Function

        ''' <summary>
        ''' NaN or infinity gives 0. Halves round away from zero: 2.5 gives 3 and -2.5 gives -3,
        ''' where the default banker's rounding would give 2 and -2.
        ''' </summary>
        Friend Shared Function SnapWholePixel(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 0.0F
            Return CSng(Math.Round(value, MidpointRounding.AwayFromZero))
        End Function

        Private Shared Sub SetOptionalBoolean(paint As SKPaint,
                                              propertyName As String,
                                              value As Boolean)
            Try
                Dim prop As System.Reflection.PropertyInfo =
                    paint.GetType().GetProperty(propertyName)

                ' A property that is missing or has no setter is skipped without an error.
                If prop Is Nothing OrElse Not prop.CanWrite Then Return

                ' A property of any type other than Boolean is left alone, so SetValue is never
                ' given a mismatched value.
                If prop.PropertyType Is GetType(Boolean) Then
                    prop.SetValue(paint, value, Nothing)
                End If
            Catch ex As Exception
                ' The method name is passed along so the silenced failure can be told apart from
                ' the one in SetOptionalEnum.
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowRenderFallback(
                    ex,
                    Nothing,
                    "SetOptionalBoolean")
            End Try
        End Sub

        Private Shared Sub SetOptionalEnum(paint As SKPaint,
                                           propertyName As String,
                                           enumValueName As String)
            Try
                Dim prop As System.Reflection.PropertyInfo =
                    paint.GetType().GetProperty(propertyName)

                If prop Is Nothing OrElse Not prop.CanWrite Then Return
                ' A non-enum property is skipped here because Enum.Parse needs an enum type.
                If Not prop.PropertyType.IsEnum Then Return

                ' If enumValueName is not a member of the enum, Enum.Parse throws
                ' ArgumentException, and the Catch below handles it.
                Dim value As Object =
                    System.Enum.Parse(prop.PropertyType, enumValueName, True)

                prop.SetValue(paint, value, Nothing)
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowRenderFallback(
                    ex,
                    Nothing,
                    "SetOptionalEnum")
            End Try
        End Sub

    End Class

End Namespace
