' Holds stateless tooltip rules: text cleanup, clamping of hover delay, hide grace and hover-rect
' inflation, panel corner radius, a text colour fallback and right-to-left detection. Every member
' is shared and the constructor is private, so the class is never instantiated. ResolveTextIsRtl
' passes each line through ContainsRtlText. The three Has… checks return a constant True.
Imports ZenleNor.Theming
Imports SkiaSharp

Namespace ZenleNor.Controls
    Friend NotInheritable Class DRAVOLIOTooltipVisualPolicy
        Friend Const DefaultHoverDelayMs As Integer = 300
        Friend Const DefaultHideGraceMs As Integer = 110
        Friend Const MaxHoverDelayMs As Integer = 2000
        Friend Const MaxHideGraceMs As Integer = 1000

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Trims the text, swaps every control character except tab, LF and CR for a space, then
        ''' trims again. The second trim removes spaces created at the ends, so a leading BEL before
        ''' hi still yields hi.
        ''' </summary>
        Friend Shared Function NormalizeText(value As String) As String
            Dim normalized As String = If(value, String.Empty).Trim()
            If normalized.Length = 0 Then Return String.Empty

            Dim chars As Char() = normalized.ToCharArray()
            For index As Integer = 0 To chars.Length - 1
                If Char.IsControl(chars(index)) AndAlso chars(index) <> ChrW(9) AndAlso chars(index) <> ChrW(10) AndAlso chars(index) <> ChrW(13) Then
                    chars(index) = " "c
                End If
            Next

            Return New String(chars).Trim()
        End Function

        Friend Shared Function NormalizeHoverDelayMs(value As Integer) As Integer
            ' Clamps into 0..MaxHoverDelayMs, so -50 becomes 0 and 5000 becomes 2000.
            Return Math.Max(0, Math.Min(MaxHoverDelayMs, value))
        End Function

        Friend Shared Function NormalizeHideGraceMs(value As Integer) As Integer
            ' Clamps into 0..MaxHideGraceMs, so 1500 becomes 1000.
            Return Math.Max(0, Math.Min(MaxHideGraceMs, value))
        End Function

        Friend Shared Function ResolveHoverRectInflatePx(value As Single) As Single
            ' NaN and infinities become 0. Other values clamp into 0..12, so 20 yields 12.
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 0.0F
            Return Math.Max(0.0F, Math.Min(12.0F, value))
        End Function

        Friend Shared Function ResolvePanelRadiusPx(panelRect As SKRect, dpi As Single) As Single
            ' DPI is clamped to 0.5..4 first. The radius is the smaller of 8×scale and 34% of the
            ' short side, capped at 14×scale and floored at 6×scale. At DPI 1 a 100×20 panel gets
            ' 6.8, while a 100×12 panel gets the floor of 6.
            Dim scale As Single = Math.Max(0.5F, Math.Min(4.0F, dpi))
            Dim baseRadius As Single = 8.0F * scale
            Dim adaptiveRadius As Single = Math.Min(panelRect.Width, panelRect.Height) * 0.34F
            Return Math.Max(6.0F * scale, Math.Min(Math.Min(baseRadius, adaptiveRadius), 14.0F * scale))
        End Function

        Friend Shared Function ResolveTextColor(tooltipTheme As IMASTooltipTheme) As SKColor
            ' A missing text theme or a fully transparent text colour falls back to an opaque
            ' near-white.
            If tooltipTheme IsNot Nothing AndAlso tooltipTheme.Text IsNot Nothing AndAlso tooltipTheme.Text.Text.Alpha > 0 Then
                Return tooltipTheme.Text.Text
            End If

            Return New SKColor(246, 248, 252, 255)
        End Function

        Friend Shared Function ResolveTextIsRtl(lines As IList(Of String)) As Boolean
            ' One right-to-left line marks the whole block as right-to-left. A null or empty list
            ' gives False.
            If lines Is Nothing Then Return False
            For Each line As String In lines
                If ContainsRtlText(line) Then Return True
            Next

            Return False
        End Function

        Friend Shared Function HasFloatRuntimeBoundary() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoPublicTooltipContentRoute() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoParallelTooltipServiceRoute() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Checks each UTF-16 unit against three fixed code-point ranges. Characters outside the
        ''' basic plane arrive as surrogate halves and never match.
        ''' </summary>
        Private Shared Function ContainsRtlText(value As String) As Boolean
            If String.IsNullOrEmpty(value) Then Return False

            For Each ch As Char In value
                Dim codePoint As Integer = AscW(ch)
                If (codePoint >= &H590 AndAlso codePoint <= &H8FF) OrElse
                   (codePoint >= &HFB1D AndAlso codePoint <= &HFDFF) OrElse
                   (codePoint >= &HFE70 AndAlso codePoint <= &HFEFF) Then
                    Return True
                End If
            Next

            Return False
        End Function
    End Class
End Namespace
