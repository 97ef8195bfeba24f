' Collects revision numbers, a culture name and a right-to-left flag, then turns them into a
' DRAVOLIORuntimeEnvironmentStamp. The factories seed the fields from a theme context and the
' current UI culture, and the With methods then override single fields and return the same
' instance for chaining. Build copies the current field values into a new stamp, so the builder
' can go on being changed afterwards. Call order matters. WithCultureName replaces the
' localization revision with a hash of the name, and WithRightToLeft(True) raises the RTL revision
' to at least 1. The factories apply the culture after the theme, so culture fields reflect the
' thread culture at that moment.
Imports System.Globalization
Imports System.Runtime.CompilerServices

Namespace ZenleNor.RuntimeEnvironment

    ''' <summary>
    ''' Builder for DRAVOLIORuntimeEnvironmentStamp. Each With method changes and returns the same
    ''' instance. Integer revisions passed to With methods are clamped so negatives become 0.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORuntimeEnvironmentStampBuilder

        ''' <summary>
        ''' Every revision starts at 0 and the RTL flag at False, so an unseeded builder from Create
        ''' builds a stamp of zeros with an empty culture name.
        ''' </summary>
        Private _themeRevision As Integer
        Private _dpiRevision As Integer
        Private _densityRevision As Integer
        Private _fontRevision As Integer
        Private _localizationRevision As Integer
        Private _rtlRevision As Integer
        Private _textDirectionRevision As Integer
        Private _cultureName As String = String.Empty
        Private _isRightToLeft As Boolean

        Private Sub New()
        End Sub

        Friend Shared Function Create() As DRAVOLIORuntimeEnvironmentStampBuilder
            Return New DRAVOLIORuntimeEnvironmentStampBuilder()
        End Function

        ''' <summary>
        ''' Applies the theme first and the culture second. With a Nothing context, the theme, DPI
        ''' and font revisions stay 0, but the culture fields are still filled from the current
        ''' thread.
        ''' </summary>
        Friend Shared Function FromThemeContext(ByVal ctx As Theming.JalriRexContext) As DRAVOLIORuntimeEnvironmentStampBuilder
            Dim builder = Create()
            builder.ApplyThemeContext(ctx)
            builder.ApplyCurrentCulture()
            Return builder
        End Function

        Friend Shared Function FromThemeContextAndTextDirection(
                ByVal ctx As Theming.JalriRexContext,
                ByVal isRightToLeftText As Boolean) As DRAVOLIORuntimeEnvironmentStampBuilder

            ' The text-direction revision is 1 for right-to-left text and 0 otherwise. The RTL
            ' flag is set if either the text or the current culture is right-to-left. For example,
            ' left-to-right text under an ar-SY UI culture gives text-direction revision 0, the
            ' flag True and an RTL revision of 1.
            Return FromThemeContext(ctx).
                WithTextDirectionRevision(If(isRightToLeftText, 1, 0)).
                WithRightToLeft(isRightToLeftText OrElse ResolveCurrentCultureRtl())
        End Function

        Friend Function WithThemeRevision(ByVal value As Integer) As DRAVOLIORuntimeEnvironmentStampBuilder
            _themeRevision = Math.Max(0, value)
            Return Me
        End Function

        Friend Function WithDpiRevision(ByVal value As Integer) As DRAVOLIORuntimeEnvironmentStampBuilder
            _dpiRevision = Math.Max(0, value)
            Return Me
        End Function

        Friend Function WithDensityRevision(ByVal value As Integer) As DRAVOLIORuntimeEnvironmentStampBuilder
            _densityRevision = Math.Max(0, value)
            Return Me
        End Function

        Friend Function WithFontRevision(ByVal value As Integer) As DRAVOLIORuntimeEnvironmentStampBuilder
            _fontRevision = Math.Max(0, value)
            Return Me
        End Function

        Friend Function WithLocalizationRevision(ByVal value As Integer) As DRAVOLIORuntimeEnvironmentStampBuilder
            _localizationRevision = Math.Max(0, value)
            Return Me
        End Function

        Friend Function WithRtlRevision(ByVal value As Integer) As DRAVOLIORuntimeEnvironmentStampBuilder
            _rtlRevision = Math.Max(0, value)
            Return Me
        End Function

        Friend Function WithTextDirectionRevision(ByVal value As Integer) As DRAVOLIORuntimeEnvironmentStampBuilder
            _textDirectionRevision = Math.Max(0, value)
            Return Me
        End Function

        Friend Function WithCultureName(ByVal value As String) As DRAVOLIORuntimeEnvironmentStampBuilder
            _cultureName = If(value, String.Empty).Trim()
            ' Replaces any revision set earlier by WithLocalizationRevision, so call that method
            ' afterwards if an explicit value must win.
            _localizationRevision = ResolveStringRevision(_cultureName)
            Return Me
        End Function

        Friend Function WithRightToLeft(ByVal value As Boolean) As DRAVOLIORuntimeEnvironmentStampBuilder
            _isRightToLeft = value
            ' True raises the revision to at least 1 (0 becomes 1, 5 stays 5). False clears only
            ' the flag and leaves the revision as it was.
            _rtlRevision = If(value, Math.Max(1, _rtlRevision), _rtlRevision)
            Return Me
        End Function

        ''' <summary>
        ''' Takes a snapshot of the fields; later With calls do not affect a stamp already built.
        ''' </summary>
        Friend Function Build() As DRAVOLIORuntimeEnvironmentStamp
            Return New DRAVOLIORuntimeEnvironmentStamp(
                _themeRevision,
                _dpiRevision,
                _densityRevision,
                _fontRevision,
                _localizationRevision,
                _rtlRevision,
                _textDirectionRevision,
                _cultureName,
                _isRightToLeft)
        End Function

        Private Sub ApplyThemeContext(ByVal ctx As Theming.JalriRexContext)
            If ctx Is Nothing Then
                Exit Sub
            End If

            ' A negative ThemeStamp is clamped to 0, and the DPI is scaled by 1000 through
            ' ResolveDpiRevision.
            _themeRevision = Math.Max(0, ctx.ThemeStamp)
            _dpiRevision = ResolveDpiRevision(ctx.Dpi)
            If ctx.Typography IsNot Nothing Then
                ' Uses the identity hash of the Typography object. The same instance gives the
                ' same value, while a different instance with equal content usually does not. When
                ' Typography is Nothing, the font revision keeps its earlier value.
                _fontRevision = Math.Max(0, RuntimeHelpers.GetHashCode(ctx.Typography))
            End If
        End Sub

        Private Sub ApplyCurrentCulture()
            ' Prefers the UI culture and falls back to CurrentCulture only when the UI culture is
            ' Nothing.
            Dim culture As CultureInfo = CultureInfo.CurrentUICulture
            If culture Is Nothing Then
                culture = CultureInfo.CurrentCulture
            End If
            If culture Is Nothing Then
                Exit Sub
            End If

            ' Unlike WithCultureName, this path stores the name without trimming it.
            _cultureName = If(culture.Name, String.Empty)
            _localizationRevision = ResolveStringRevision(_cultureName)
            _isRightToLeft = (culture.TextInfo IsNot Nothing AndAlso culture.TextInfo.IsRightToLeft)
            ' Overwrites any earlier RTL revision with exactly 0 or 1 to match the culture.
            _rtlRevision = If(_isRightToLeft, 1, 0)
        End Sub

        Private Shared Function ResolveCurrentCultureRtl() As Boolean
            Dim culture As CultureInfo = CultureInfo.CurrentUICulture
            If culture Is Nothing Then
                culture = CultureInfo.CurrentCulture
            End If

            Return culture IsNot Nothing AndAlso
                   culture.TextInfo IsNot Nothing AndAlso
                   culture.TextInfo.IsRightToLeft
        End Function

        ''' <summary>
        ''' Keeps three decimal places of DPI as an integer: 96 gives 96000, 120 gives 120000, and
        ''' 144.5 gives 144500. NaN, infinity and non-positive values give 0, and very large values
        ''' are capped at Integer.MaxValue so the CInt conversion cannot overflow.
        ''' </summary>
        Friend Shared Function ResolveDpiRevision(ByVal dpi As Single) As Integer
            If Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) OrElse dpi <= 0.0F Then
                Return 0
            End If

            Return CInt(Math.Max(0.0R, Math.Min(CDbl(Integer.MaxValue), Math.Round(CDbl(dpi) * 1000.0R))))
        End Function

        ''' <summary>
        ''' A 31-multiplier string hash seeded with 17. The product is masked to 32 bits and shifted
        ''' down by 2^32 when it exceeds Integer.MaxValue, which wraps it like unchecked integer
        ''' arithmetic without an overflow exception. For example, "a" gives 17*31 = 527, then 527
        ''' Xor 97 = 622; empty text stays 17.
        ''' </summary>
        Private Shared Function ResolveStringRevision(ByVal value As String) As Integer
            Dim text As String = If(value, String.Empty)
            Dim hash As Integer = 17
            For index As Integer = 0 To text.Length - 1
                Dim product As Long = (CLng(hash) * 31L) And &HFFFFFFFFL
                If product > Integer.MaxValue Then
                    product -= &H100000000L
                End If
                hash = CInt(product) Xor AscW(text.Chars(index))
            Next

            ' Math.Abs throws on Integer.MinValue, so that one value maps to Integer.MaxValue. The
            ' result is therefore always zero or positive.
            If hash = Integer.MinValue Then
                Return Integer.MaxValue
            End If

            Return Math.Abs(hash)
        End Function

    End Class

End Namespace
