' Holds the font-family choices for a text input and picks one family for a piece of text. It
' returns the monospace family when that is preferred; otherwise it chooses the Arabic, Latin or
' default family depending on which scripts the text contains, and finally the first fallback.
' Every named factory starts from CreateDefault, then overwrites the families and replaces the
' fallback list, so each keeps a text-size scale of 1. ApplyToPaint turns the chosen name into a
' SkiaSharp typeface and scales the paint's text size. AddFallbacks and ResetFallbacks keep the
' fallback list free of blank and case-insensitive duplicate names.
Imports System.Collections.Generic
Imports SkiaSharp

Namespace JalriRex.TextInput
Public NotInheritable Class DRAVOLIOTextInputFontProfile

    ''' <summary>
    ''' An ordered list that keeps the first spelling of each name. FallbackFamilies returns this
    ''' same list, so anything added through it skips the blank and duplicate checks.
    ''' </summary>
    Private ReadOnly _fallbackFamilies As New List(Of String)()

    ''' <summary>
    ''' Only the scale is set here; the family properties stay Nothing until a factory or a caller
    ''' fills them.
    ''' </summary>
    Public Sub New()
        TextSizeScale = 1.0F
    End Sub

    Public Property DefaultFamily As String

    Public Property LatinFamily As String

    Public Property ArabicFamily As String

    Public Property MonospaceFamily As String

    Public Property PreferMonospace As Boolean

    ''' <summary>
    ''' A multiplier for the paint's text size. ApplyToPaint ignores values at or below 0.05 and
    ''' values within 0.001 of 1.
    ''' </summary>
    Public Property TextSizeScale As Single

    Public ReadOnly Property FallbackFamilies As IList(Of String)
        Get
            Return _fallbackFamilies
        End Get
    End Property

    ''' <summary>
    ''' The baseline profile that every other factory builds on.
    ''' </summary>
    Public Shared Function CreateDefault() As DRAVOLIOTextInputFontProfile
        Dim profile As New DRAVOLIOTextInputFontProfile()
        profile.DefaultFamily = "Segoe UI"
        profile.LatinFamily = "Segoe UI"
        profile.ArabicFamily = "Segoe UI"
        profile.MonospaceFamily = "Consolas"
        profile.PreferMonospace = False
        profile.TextSizeScale = 1.0F
        profile.AddFallbacks("Segoe UI", "Arial", "Tahoma", "Noto Sans", "Noto Sans Arabic")
        Return profile
    End Function

    ''' <summary>
    ''' Returns exactly what CreateArabicModern returns.
    ''' </summary>
    Public Shared Function CreateArabicFriendly() As DRAVOLIOTextInputFontProfile
        Return CreateArabicModern()
    End Function

    Public Shared Function CreateArabicModern() As DRAVOLIOTextInputFontProfile
        Dim profile = CreateDefault()
        profile.DefaultFamily = "Segoe UI"
        profile.LatinFamily = "Segoe UI"
        profile.ArabicFamily = "Segoe UI"
        profile.MonospaceFamily = "Consolas"
        profile.PreferMonospace = False
        ' ResetFallbacks replaces the list CreateDefault filled instead of appending to it; the
        ' other presets do the same.
        profile.ResetFallbacks("Segoe UI", "Tahoma", "Arial", "Noto Sans Arabic", "Noto Sans")
        Return profile
    End Function

    Public Shared Function CreateArabicReading() As DRAVOLIOTextInputFontProfile
        Dim profile = CreateDefault()
        profile.DefaultFamily = "Noto Naskh Arabic"
        profile.LatinFamily = "Segoe UI"
        profile.ArabicFamily = "Noto Naskh Arabic"
        profile.MonospaceFamily = "Consolas"
        profile.PreferMonospace = False
        profile.ResetFallbacks("Noto Naskh Arabic", "Amiri", "Segoe UI", "Tahoma", "Arial")
        Return profile
    End Function

    Public Shared Function CreateArabicClassic() As DRAVOLIOTextInputFontProfile
        Dim profile = CreateDefault()
        profile.DefaultFamily = "Tahoma"
        profile.LatinFamily = "Segoe UI"
        profile.ArabicFamily = "Tahoma"
        profile.MonospaceFamily = "Consolas"
        profile.PreferMonospace = False
        profile.ResetFallbacks("Tahoma", "Traditional Arabic", "Arial", "Segoe UI", "Noto Sans Arabic")
        Return profile
    End Function

    Public Shared Function CreateLatinModern() As DRAVOLIOTextInputFontProfile
        Dim profile = CreateDefault()
        profile.DefaultFamily = "Segoe UI"
        profile.LatinFamily = "Segoe UI"
        profile.ArabicFamily = "Segoe UI"
        profile.MonospaceFamily = "Consolas"
        profile.PreferMonospace = False
        profile.ResetFallbacks("Segoe UI", "Arial", "Calibri", "Tahoma", "Noto Sans")
        Return profile
    End Function

    Public Shared Function CreateLatinSerif() As DRAVOLIOTextInputFontProfile
        Dim profile = CreateDefault()
        profile.DefaultFamily = "Georgia"
        profile.LatinFamily = "Georgia"
        profile.ArabicFamily = "Segoe UI"
        profile.MonospaceFamily = "Consolas"
        profile.PreferMonospace = False
        profile.ResetFallbacks("Georgia", "Times New Roman", "Segoe UI", "Arial", "Tahoma")
        Return profile
    End Function

    ''' <summary>
    ''' Returns exactly what CreateLatinCode returns.
    ''' </summary>
    Public Shared Function CreateCodeFriendly() As DRAVOLIOTextInputFontProfile
        Return CreateLatinCode()
    End Function

    ''' <summary>
    ''' The only preset that sets PreferMonospace, so while the monospace family is non-blank,
    ''' ResolveFamilyForText returns it for every text, Arabic included.
    ''' </summary>
    Public Shared Function CreateLatinCode() As DRAVOLIOTextInputFontProfile
        Dim profile = CreateDefault()
        profile.PreferMonospace = True
        profile.MonospaceFamily = "Cascadia Mono"
        profile.LatinFamily = "Cascadia Mono"
        profile.DefaultFamily = "Cascadia Mono"
        profile.ArabicFamily = "Segoe UI"
        profile.ResetFallbacks("Cascadia Mono", "Consolas", "Courier New", "Segoe UI", "Tahoma")
        Return profile
    End Function

    ''' <summary>
    ''' A missing Latin or Arabic family takes the default family, and a missing monospace family
    ''' takes the same one CreateDefault uses. A null default becomes an empty string; because the
    ''' Latin and Arabic checks test only for Nothing, those then become empty too. The fallback
    ''' list begins with the four chosen families and drops duplicates, so one name not among the
    ''' fixed ones gives five entries: that name, the monospace family and the three fixed names.
    ''' </summary>
    Public Shared Function CreateCustom(
        defaultFamily As String,
        Optional latinFamily As String = Nothing,
        Optional arabicFamily As String = Nothing,
        Optional monospaceFamily As String = Nothing,
        Optional preferMonospace As Boolean = False) As DRAVOLIOTextInputFontProfile
        Dim profile = CreateDefault()
        profile.DefaultFamily = If(defaultFamily, String.Empty)
        profile.LatinFamily = If(latinFamily, profile.DefaultFamily)
        profile.ArabicFamily = If(arabicFamily, profile.DefaultFamily)
        profile.MonospaceFamily = If(monospaceFamily, "Consolas")
        profile.PreferMonospace = preferMonospace
        profile.ResetFallbacks(profile.DefaultFamily, profile.LatinFamily, profile.ArabicFamily, profile.MonospaceFamily, "Segoe UI", "Tahoma", "Arial")
        Return profile
    End Function

    ''' <summary>
    ''' Copies every property into a new profile. Fallback names are added straight to the list,
    ''' which skips blank names but keeps any duplicates that were added through FallbackFamilies.
    ''' </summary>
    Public Function Clone() As DRAVOLIOTextInputFontProfile
        Dim profile As New DRAVOLIOTextInputFontProfile()
        profile.DefaultFamily = DefaultFamily
        profile.LatinFamily = LatinFamily
        profile.ArabicFamily = ArabicFamily
        profile.MonospaceFamily = MonospaceFamily
        profile.PreferMonospace = PreferMonospace
        profile.TextSizeScale = TextSizeScale

        For Each family In _fallbackFamilies
            If Not String.IsNullOrWhiteSpace(family) Then
                profile.FallbackFamilies.Add(family)
            End If
        Next

        Return profile
    End Function

    ''' <summary>
    ''' Clears the list and then goes through AddFallbacks, so the same filtering applies; a null
    ''' array leaves the list empty.
    ''' </summary>
    Public Sub ResetFallbacks(ParamArray families As String())
        _fallbackFamilies.Clear()
        AddFallbacks(families)
    End Sub

    Public Sub AddFallbacks(ParamArray families As String())
        If families Is Nothing Then
            Return
        End If

        For Each family In families
            If String.IsNullOrWhiteSpace(family) Then
                Continue For
            End If

            ' Each name is compared case-insensitively with the names already kept, including ones
            ' added earlier in the same call, so ("Arial", "arial") adds only the first.
            Dim exists As Boolean = False
            For Each existing In _fallbackFamilies
                If String.Equals(existing, family, StringComparison.OrdinalIgnoreCase) Then
                    exists = True
                    Exit For
                End If
            Next

            If Not exists Then
                _fallbackFamilies.Add(family)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Checks the families in a fixed priority order and skips any that is blank. Text with both
    ''' Arabic and Latin letters gets the Arabic family, and text with neither, such as "123", gets
    ''' the default family. Null text is treated as empty.
    ''' </summary>
    Public Function ResolveFamilyForText(text As String) As String
        If PreferMonospace AndAlso Not String.IsNullOrWhiteSpace(MonospaceFamily) Then
            Return MonospaceFamily
        End If

        Dim value As String = If(text, String.Empty)

        If ContainsArabic(value) AndAlso Not String.IsNullOrWhiteSpace(ArabicFamily) Then
            Return ArabicFamily
        End If

        If ContainsLatin(value) AndAlso Not String.IsNullOrWhiteSpace(LatinFamily) Then
            Return LatinFamily
        End If

        If Not String.IsNullOrWhiteSpace(DefaultFamily) Then
            Return DefaultFamily
        End If

        ' Reached only when the default family is blank.
        If _fallbackFamilies.Count > 0 Then
            Return _fallbackFamilies(0)
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' A null paint is ignored. The typeface is replaced only when one could be created; otherwise
    ''' the paint keeps the typeface it had.
    ''' </summary>
    Public Sub ApplyToPaint(paint As SKPaint, sampleText As String)
        If paint Is Nothing Then
            Return
        End If

        Dim family As String = ResolveFamilyForText(sampleText)

        If Not String.IsNullOrWhiteSpace(family) Then
            Dim typeface = TryCreateTypeface(family)
            If typeface IsNot Nothing Then
                paint.Typeface = typeface
            End If
        End If

        ' The size is multiplied from the paint's current value, so applying twice scales twice.
        ' For example, 14 with a scale of 1.2 gives 16.8, and the floor of 1 turns 10 × 0.06 = 0.6
        ' into 1.
        If TextSizeScale > 0.05F AndAlso Math.Abs(TextSizeScale - 1.0F) > 0.001F Then
            paint.TextSize = Math.Max(1.0F, paint.TextSize * TextSizeScale)
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing for a blank name, a null result or any exception from SkiaSharp; the
    ''' exception goes to the silencer instead of propagating.
    ''' </summary>
    Private Shared Function TryCreateTypeface(family As String) As SKTypeface
        If String.IsNullOrWhiteSpace(family) Then
            Return Nothing
        End If

        Try
            Dim exact = SKTypeface.FromFamilyName(family)
            If exact IsNot Nothing Then
                Return exact
            End If
        Catch ex As Exception
            Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' True as soon as one character is an ASCII letter or lies in code points &amp;HC0 through
    ''' &amp;H24F. AndAlso binds tighter than OrElse, so the last two comparisons form one range
    ''' test.
    ''' </summary>
    Private Shared Function ContainsLatin(value As String) As Boolean
        If String.IsNullOrEmpty(value) Then
            Return False
        End If

        For Each ch In value
            Dim code = AscW(ch)

            If (code >= Asc("A"c) AndAlso code <= Asc("Z"c)) OrElse
   (code >= Asc("a"c) AndAlso code <= Asc("z"c)) OrElse
   (code >= &HC0) AndAlso (code <= &H24F) Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' True when any single UTF-16 code unit falls in one of the five ranges below; one matching
    ''' character is enough.
    ''' </summary>
    Private Shared Function ContainsArabic(value As String) As Boolean
        If String.IsNullOrEmpty(value) Then
            Return False
        End If

        For Each ch In value
            Dim code = AscW(ch)

            If (code >= &H600 AndAlso code <= &H6FF) OrElse
           (code >= &H750 AndAlso code <= &H77F) OrElse
           (code >= &H8A0 AndAlso code <= &H8FF) OrElse
           (code >= &HFB50 AndAlso code <= &HFDFF) OrElse
           (code >= &HFE70 AndAlso code <= &HFEFF) Then
                Return True
            End If
        Next

        Return False
    End Function

End Class
End Namespace
