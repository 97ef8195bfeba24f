' Holds the font family choices for a text input and picks one family for each piece of text.
' Every preset factory starts from CreateDefault, then overwrites the families and replaces the
' fallback list, so each preset keeps a TextSizeScale of 1. ResolveFamilyForText chooses a family
' in a fixed order: monospace preference first, then the script found in the text, then the
' default family, then the first fallback. ApplyToPaint turns that choice into a Skia typeface and
' scales the paint's text size. Clone gives an independent copy with its own fallback list.
Imports ZenleNor.Diagnostics
Imports ZenleNor.TextRendering
Imports SkiaSharp

Namespace ZenleNor.TextInput

    Friend NotInheritable Class DRAVOLIOTextInputFontProfile

        ''' <summary>
        ''' Ordered, non-blank family names that are unique regardless of case; only AddFallbacks
        ''' appends to this list, so every entry follows those rules.
        ''' </summary>
        Private ReadOnly _fallbackFamilies As List(Of String) = New List(Of String)()
        ''' <summary>
        ''' Read-only wrapper over the live list, created on first read and then kept;
        ''' ResetFallbacks clears and refills the same list, so a view handed out earlier still
        ''' shows the current entries.
        ''' </summary>
        Private _fallbackFamiliesView As IReadOnlyList(Of String) = Nothing

        Public Property DefaultFamily As String
        Public Property LatinFamily As String
        Public Property ArabicFamily As String
        Public Property MonospaceFamily As String
        Public Property PreferMonospace As Boolean
        ''' <summary>
        ''' Multiplier that ApplyToPaint applies to the paint's existing text size; ApplyToPaint
        ''' ignores some ranges of this value.
        ''' </summary>
        Public Property TextSizeScale As Single = 1.0F

        Public ReadOnly Property FallbackFamilies As IReadOnlyList(Of String)
            Get
                If _fallbackFamiliesView Is Nothing Then _fallbackFamiliesView = _fallbackFamilies.AsReadOnly()
                Return _fallbackFamiliesView
            End Get
        End Property

        Public Shared Function CreateDefault() As DRAVOLIOTextInputFontProfile
            Dim profile = New DRAVOLIOTextInputFontProfile() With {
                .DefaultFamily = "Segoe UI",
                .LatinFamily = "Segoe UI",
                .ArabicFamily = "Segoe UI",
                .MonospaceFamily = "Consolas",
                .PreferMonospace = False,
                .TextSizeScale = 1.0F
            }
            profile.AddFallbacks("Segoe UI", "Arial", "Tahoma", "Noto Sans", "Noto Sans Arabic")
            Return profile
        End Function

        Public Shared Function CreateArabicFriendly() As DRAVOLIOTextInputFontProfile
            ' Alias that returns exactly what CreateArabicModern builds.
            Return CreateArabicModern()
        End Function

        Public Shared Function CreateArabicModern() As DRAVOLIOTextInputFontProfile
            ' Starting from CreateDefault keeps TextSizeScale at 1 and leaves only the fields set
            ' below different; ResetFallbacks throws away the default fallback list instead of
            ' merging with it.
            Dim profile = CreateDefault()
            profile.DefaultFamily = "Segoe UI"
            profile.LatinFamily = "Segoe UI"
            profile.ArabicFamily = "Segoe UI"
            profile.MonospaceFamily = "Consolas"
            profile.PreferMonospace = False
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

        Public Shared Function CreateCodeFriendly() As DRAVOLIOTextInputFontProfile
            Return CreateLatinCode()
        End Function

        Public Shared Function CreateLatinCode() As DRAVOLIOTextInputFontProfile
            Dim profile = CreateDefault()
            ' With PreferMonospace set and a non-blank MonospaceFamily, ResolveFamilyForText
            ' returns Cascadia Mono for every text, Arabic included, so ArabicFamily here only
            ' matters if MonospaceFamily is later made blank.
            profile.PreferMonospace = True
            profile.MonospaceFamily = "Cascadia Mono"
            profile.LatinFamily = "Cascadia Mono"
            profile.DefaultFamily = "Cascadia Mono"
            profile.ArabicFamily = "Segoe UI"
            profile.ResetFallbacks("Cascadia Mono", "Consolas", "Courier New", "Segoe UI", "Tahoma")
            Return profile
        End Function

        Public Shared Function CreateCustom(ByVal defaultFamily As String,
                                            Optional ByVal latinFamily As String = Nothing,
                                            Optional ByVal arabicFamily As String = Nothing,
                                            Optional ByVal monospaceFamily As String = Nothing,
                                            Optional ByVal preferMonospace As Boolean = False) As DRAVOLIOTextInputFontProfile
            Dim profile = CreateDefault()
            ' If only replaces Nothing: a null default becomes empty, but an empty or blank string
            ' passed for latinFamily or arabicFamily is kept as it is and does not inherit the
            ' default.
            profile.DefaultFamily = If(defaultFamily, String.Empty)
            profile.LatinFamily = If(latinFamily, profile.DefaultFamily)
            profile.ArabicFamily = If(arabicFamily, profile.DefaultFamily)
            profile.MonospaceFamily = If(monospaceFamily, "Consolas")
            profile.PreferMonospace = preferMonospace
            ' Blank names and repeats that differ only in case are dropped. CreateCustom("Arial")
            ' yields Arial, Consolas, Segoe UI, Tahoma. With defaultFamily Nothing, the three
            ' blank names are skipped and the list becomes Consolas, Segoe UI, Tahoma, Arial;
            ' ResolveFamilyForText then returns Consolas for any text.
            profile.ResetFallbacks(profile.DefaultFamily, profile.LatinFamily, profile.ArabicFamily, profile.MonospaceFamily, "Segoe UI", "Tahoma", "Arial")
            Return profile
        End Function

        Public Function Clone() As DRAVOLIOTextInputFontProfile
            Dim copy = New DRAVOLIOTextInputFontProfile()
            copy.DefaultFamily = Me.DefaultFamily
            copy.LatinFamily = Me.LatinFamily
            copy.ArabicFamily = Me.ArabicFamily
            copy.MonospaceFamily = Me.MonospaceFamily
            copy.PreferMonospace = Me.PreferMonospace
            copy.TextSizeScale = Me.TextSizeScale
            ' Re-adding each name through AddFallbacks gives the copy its own list and view, so
            ' later fallback edits on either profile do not reach the other.
            For Each fallback In _fallbackFamilies
                If Not String.IsNullOrWhiteSpace(fallback) Then copy.AddFallbacks(fallback)
            Next
            Return copy
        End Function

        Public Sub ResetFallbacks(ByVal ParamArray families As String())
            ' Clearing the existing list, rather than replacing it, keeps any FallbackFamilies
            ' view already handed out in sync.
            _fallbackFamilies.Clear()
            AddFallbacks(families)
        End Sub

        Public Sub AddFallbacks(ByVal ParamArray families As String())
            ' A caller can pass Nothing explicitly to a ParamArray; in that case nothing is added.
            If families Is Nothing Then Exit Sub

            For Each family In families
                If String.IsNullOrWhiteSpace(family) Then Continue For

                Dim alreadyExists = False
                For Each existing In _fallbackFamilies
                    ' Matching ignores case, so the first spelling added wins: adding "ARIAL"
                    ' after "Arial" leaves "Arial" in the list.
                    If String.Equals(existing, family, StringComparison.OrdinalIgnoreCase) Then
                        alreadyExists = True
                        Exit For
                    End If
                Next

                ' The linear scan keeps insertion order, and ResolveFamilyForText depends on that
                ' order when it takes entry 0.
                If Not alreadyExists Then _fallbackFamilies.Add(family)
            Next
        End Sub

        Public Function ResolveFamilyForText(ByVal text As String) As String
            ' The order of these checks sets the priority. Monospace preference beats script
            ' detection, and Arabic beats Latin, so mixed Latin and Arabic text gets ArabicFamily.
            ' Text with neither script (digits, punctuation, empty or Nothing) falls through to
            ' DefaultFamily.
            If PreferMonospace AndAlso Not String.IsNullOrWhiteSpace(MonospaceFamily) Then
                Return MonospaceFamily
            End If

            Dim source = If(text, String.Empty)
            If ContainsArabic(source) AndAlso Not String.IsNullOrWhiteSpace(ArabicFamily) Then
                Return ArabicFamily
            End If

            If ContainsLatin(source) AndAlso Not String.IsNullOrWhiteSpace(LatinFamily) Then
                Return LatinFamily
            End If

            If Not String.IsNullOrWhiteSpace(DefaultFamily) Then
                Return DefaultFamily
            End If

            ' Only the first fallback is ever returned, and only when DefaultFamily is blank; the
            ' other entries are not tried here.
            If _fallbackFamilies.Count > 0 Then
                Return _fallbackFamilies(0)
            End If

            ' An empty result means no usable family; ApplyToPaint then leaves the paint's
            ' typeface unchanged.
            Return String.Empty
        End Function

        Public Sub ApplyToPaint(ByVal paint As SKPaint, ByVal sampleText As String)
            If paint Is Nothing Then Exit Sub

            Dim family = ResolveFamilyForText(sampleText)
            If Not String.IsNullOrWhiteSpace(family) Then
                ' If no typeface can be created, the paint keeps whatever typeface it already had.
                Dim typeface = TryCreateTypeface(family)
                If typeface IsNot Nothing Then paint.Typeface = typeface
            End If

            ' Scaling starts from the paint's current size, so calling this twice on the same
            ' paint scales twice. A scale at or below 0.05, or within 0.001 of 1, is ignored.
            ' Example: size 14 with scale 1.25 becomes 17.5; size 10 with scale 0.06 would be 0.6
            ' and is raised to 1.
            If TextSizeScale > 0.05F AndAlso Math.Abs(TextSizeScale - 1.0F) > 0.001F Then
                paint.TextSize = Math.Max(1.0F, paint.TextSize * TextSizeScale)
            End If
        End Sub

        Private Shared Function TryCreateTypeface(ByVal family As String) As SKTypeface
            If String.IsNullOrWhiteSpace(family) Then Return Nothing

            ' Any exception from Skia goes to the silencer, and the method returns Nothing instead
            ' of throwing.
            Try
                Dim typeface = SKTypeface.FromFamilyName(family)
                If typeface IsNot Nothing Then
                    Return typeface
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowTextShapingFallback(ex, Nothing, "TryCreateTypeface")
            End Try

            Return Nothing
        End Function

        Private Shared Function ContainsLatin(ByVal value As String) As Boolean
            ' Checks each UTF-16 unit on its own. It matches ASCII A–Z and a–z, plus code points
            ' 192 to 591, which run from the upper Latin-1 Supplement through Latin Extended-B.
            If String.IsNullOrEmpty(value) Then Return False
            For Each ch In value
                Dim codePoint = AscW(ch)
                If (codePoint >= 65 AndAlso codePoint <= 90) OrElse
                   (codePoint >= 97 AndAlso codePoint <= 122) OrElse
                   (codePoint >= 192 AndAlso codePoint <= 591) Then
                    Return True
                End If
            Next
            Return False
        End Function

        Private Shared Function ContainsArabic(ByVal value As String) As Boolean
            If String.IsNullOrEmpty(value) Then Return False
            For Each ch In value
                ' Matches any UTF-16 unit in the Arabic, Arabic Supplement or Arabic Extended-A
                ' blocks, or in either Arabic presentation-forms block; a single such character
                ' anywhere in the string is enough.
                Dim codePoint = AscW(ch)
                If (codePoint >= &H600 AndAlso codePoint <= &H6FF) OrElse
                   (codePoint >= &H750 AndAlso codePoint <= &H77F) OrElse
                   (codePoint >= &H8A0 AndAlso codePoint <= &H8FF) OrElse
                   (codePoint >= &HFB50 AndAlso codePoint <= &HFDFF) OrElse
                   (codePoint >= &HFE70 AndAlso codePoint <= &HFEFF) Then
                    Return True
                End If
            Next
            Return False
        End Function

    End Class

End Namespace
