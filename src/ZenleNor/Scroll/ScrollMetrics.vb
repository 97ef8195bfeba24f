' Converts the scrollbar's fixed sizes in device-independent units into whole pixels for a DPI
' scale. The base sizes are validated once in the constructor, and the pixel properties are
' recomputed each time UpdateDpi runs.
Namespace ZenleNor.Scroll
Friend NotInheritable Class ScrollMetrics
    Private ReadOnly _trackThicknessDip As Single
    Private ReadOnly _thumbMinSizeDip As Single

    Private _dpi As Single = 1.0F

    Friend Property TrackThickness As Integer
    Friend Property ThumbMinSize As Integer

    Friend Sub New(dpi As Single,
                   Optional trackThicknessDip As Single = 10.0F,
                   Optional thumbMinSizeDip As Single = 36.0F)
        ' Non-positive, NaN or infinite base sizes fall back to the defaults of 10 and 36.
        _trackThicknessDip = SafeDip(trackThicknessDip, 10.0F)
        _thumbMinSizeDip = SafeDip(thumbMinSizeDip, 36.0F)
        UpdateDpi(dpi)
    End Sub

    Friend Sub UpdateDpi(dpi As Single)
        Dim normalizedDpi As Single = dpi
        ' With an invalid DPI the scale becomes 1.0, giving 10 px and 36 px.
        If normalizedDpi <= 0.0F OrElse Single.IsNaN(normalizedDpi) OrElse Single.IsInfinity(normalizedDpi) Then
            normalizedDpi = 1.0F
        End If

        _dpi = normalizedDpi
        TrackThickness = Px(_trackThicknessDip, _dpi)
        ThumbMinSize = Px(_thumbMinSizeDip, _dpi)
    End Sub

    Private Shared Function SafeDip(value As Single, fallback As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then
            Return fallback
        End If

        Return value
    End Function

    ''' <summary>
    ''' CInt rounds half to even. At a scale of 1.25, 10 becomes 12 (from 12.5) and 36 becomes 45.
    ''' At a scale of 1.75, 10 becomes 18 (from 17.5).
    ''' </summary>
    Private Shared Function Px(v As Single, dpi As Single) As Integer
        Return CInt(v * dpi)
    End Function
End Class
End Namespace
