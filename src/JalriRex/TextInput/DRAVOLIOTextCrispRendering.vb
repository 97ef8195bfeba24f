Imports System.Reflection
Imports SkiaSharp
Imports JalriRex.Diagnostics

Namespace JalriRex.TextInput
''' <summary>
''' Applies 100 percent DPI devices for crisp text-input rendering.
''' SkiaSharp exposes text hinting and LCD filtering differently across releases,
''' so the helper uses guarded reflection and otherwise relies on integer-pixel
''' layout from the surrounding text-input code.
''' </summary>
Friend NotInheritable Class DRAVOLIOTextCrispRendering

    Private Sub New()
    End Sub

    ''' <summary>
    ''' A Nothing paint is ignored. Every option besides antialiasing is set by reflection, so a
    ''' SkiaSharp build that lacks a property skips it instead of failing.
    ''' </summary>
    Public Shared Sub ConfigurePaint(paint As SKPaint)
        If paint Is Nothing Then Return

        paint.IsAntialias = True

        SetOptionalBoolean(paint, "SubpixelText", True)
        SetOptionalBoolean(paint, "LcdRenderText", True)
        SetOptionalBoolean(paint, "IsAutohinted", True)

        ' SkiaSharp 3 line paints commonly expose Full or Normal-equivalent hinting.
        ' If a version exposes an incompatible enum spelling, the guarded load is ignored.
        SetOptionalEnum(paint, "HintingLevel", "Full")
    End Sub

    Public Shared Function SnapTextSize(value As Single) As Single
        ' Rounds to the nearest half unit: 12.3 becomes 24.6, then 25, then 12.5. A value of 12.25
        ' becomes 24.5, which rounds away from zero to 25, giving 12.5. NaN or infinity falls back
        ' to 12, and zero or negative sizes become 1.
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 12F
        If value <= 0F Then Return 1F
        Return CSng(Math.Round(CDbl(value * 2F), MidpointRounding.AwayFromZero) / 2R)
    End Function

    Public Shared Function SnapBaseline(value As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 0F
        ' Rounds halves away from zero, so 2.5 becomes 3 rather than the banker's-rounding result
        ' of 2.
        Return CSng(Math.Round(CDbl(value), MidpointRounding.AwayFromZero))
    End Function

    Public Shared Function SnapCaretX(value As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 0F
        ' Uses the same rounding as SnapBaseline, so the caret and the glyph baseline land on the
        ' same whole-pixel grid.
        Return CSng(Math.Round(CDbl(value), MidpointRounding.AwayFromZero))
    End Function

    Private Shared Sub SetOptionalBoolean(paint As SKPaint, propertyName As String, value As Boolean)
        Try
            Dim prop = paint.GetType().GetProperty(propertyName)
            If prop Is Nothing OrElse Not prop.CanWrite Then Return
            ' A property with this name but a non-Boolean type is left untouched.
            If prop.PropertyType Is GetType(Boolean) Then prop.SetValue(paint, value, Nothing)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.Swallow(ex)
        End Try
    End Sub

    Private Shared Sub SetOptionalEnum(paint As SKPaint, propertyName As String, enumValueName As String)
        Try
            Dim prop = paint.GetType().GetProperty(propertyName)
            If prop Is Nothing OrElse Not prop.CanWrite Then Return
            If Not prop.PropertyType.IsEnum Then Return

            ' The name is matched without regard to case. An unknown name throws, the exception is
            ' swallowed, and the paint keeps its current value.
            Dim value = [Enum].Parse(prop.PropertyType, enumValueName, True)
            prop.SetValue(paint, value, Nothing)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.Swallow(ex)
        End Try
    End Sub

End Class
End Namespace
