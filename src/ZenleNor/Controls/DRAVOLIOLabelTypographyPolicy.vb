Imports SkiaSharp
Imports ZenleNor.TextRendering
Imports ZenleNor.Theming
Imports ZenleNor.Values

Namespace ZenleNor.Controls

    ''' <summary>
    ''' Ozet      : Label component'e ozel tipografi, wrap ve hizalama kontratlarini merkezilestirir.
    ''' Ic Mantik : DRAVOLIO Label icin tek metin karar havuzudur. Component ici cizim dongusunde font
    '''             fallback, satir kirma, ellipsis, RTL hizalama veya theme renk role secimi yapmaz;
    '''             bu kararlar bu yardimci katman uzerinden yapilir.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOLabelTypographyPolicy

#Region "Lifetime"

        ''' <summary>
        ''' Yalnizca shared uyeler icerdigi icin ornek olusturulmaz.
        ''' </summary>
        Private Sub New()
        End Sub

#End Region

#Region "Text"

        ''' <summary>
        ''' Ozet      : Label metnini render oncesi normalize eder.
        ''' Ic Mantik : Satir sonlari tek bicime indirilir ve kontrol karakterleri bosluga cevrilir; boylece
        '''             divider yuksekligi, content alignment ve measure ayni temiz metin uzerinden hesaplanir.
        ''' </summary>
        ''' <param name="value">Ham metin.</param>
        ''' <returns>Render ve measure icin temizlenmis metin.</returns>
        Friend Shared Function NormalizeLabelText(value As String) As String
            ' CRLF must be replaced before lone CR. In the reverse order, "a\r\nb" would become
            ' "a\n\nb" with an extra blank line. A Nothing input is treated as empty.
            Dim normalized As String = (If(value, String.Empty)).Replace(ControlChars.CrLf, ControlChars.Lf).Replace(ControlChars.Cr, ControlChars.Lf)
            If normalized.Length = 0 Then
                Return String.Empty
            End If

            ' The capacity equals the input length because each character produces exactly one
            ' output character.
            Dim values As New System.Text.StringBuilder(normalized.Length)
            For Each character In normalized
                ' LF and Tab also satisfy Char.IsControl, so they must be tested before that
                ' branch or they would become spaces.
                If character = ControlChars.Lf OrElse character = ControlChars.Tab Then
                    values.Append(character)
                ElseIf Char.IsControl(character) Then
                    ' Every other control character becomes one space. The text length is
                    ' unchanged, and no visible glyph boxes are drawn for those characters.
                    values.Append(" "c)
                Else
                    values.Append(character)
                End If
            Next

            Return values.ToString()
        End Function

        ''' <summary>
        ''' Ozet      : Label metninin component yuzeyindeki tek satir/cok satir cozunurlugunu yapar.
        ''' Ic Mantik : Tek satir Label'larda satir sonlari ve tab'lar bosluga cevrilir, coklu bosluklar
        '''             daraltilir ve metin kirpilir. Cok satirli kullanimlarda ise veri icindeki satir
        '''             akisi korunur. Bu ayrim Label icin tek karar noktasi saglar.
        ''' </summary>
        ''' <param name="value">Ham veya normalize edilmis Label metni.</param>
        ''' <param name="allowMultiline">True ise veri icindeki satir akisi korunur; False ise metin yatay
        ''' tek satira indirilir.</param>
        ''' <returns>Component ici measure/render katmanlari icin cozulmus metin.</returns>
        Friend Shared Function ResolveRenderableText(value As String, allowMultiline As Boolean) As String
            Dim normalized As String = NormalizeLabelText(value)
            If allowMultiline Then
                ' The multiline path keeps line breaks, tabs, repeated spaces and leading or
                ' trailing whitespace exactly as normalised.
                Return normalized
            End If

            If normalized.Length = 0 Then
                Return String.Empty
            End If

            ' Line breaks and tabs become spaces first, so "a\n\tb" turns into "a  b" and then
            ' collapses to "a b".
            normalized = normalized.Replace(ControlChars.Lf, " "c).Replace(ControlChars.Tab, " "c)
            ' A single Replace pass is not enough: three spaces become two, so the loop repeats
            ' until no double space remains. For example, four spaces become two and then one.
            Do While normalized.Contains("  ")
                normalized = normalized.Replace("  ", " ")
            Loop

            ' Trimming happens only on the single-line path, so single-line labels never start or
            ' end with whitespace.
            Return normalized.Trim()
        End Function

#End Region

#Region "Typography"

        ''' <summary>
        ''' Ozet      : Variant degerini guvenli enum donusumune indirir.
        ''' Ic Mantik : Tanimsiz degerler Body'ye duserek bos yuzey birakilmaz.
        ''' </summary>
        ''' <param name="value">Label variant degeri.</param>
        ''' <returns>Normalize edilmis variant.</returns>
        Friend Shared Function NormalizeVariant(value As DRAVOLIOLabelVariant) As DRAVOLIOLabelVariant
            ' Any numeric value that is not a named member, such as an integer cast to the enum,
            ' falls back to Body.
            If [Enum].IsDefined(GetType(DRAVOLIOLabelVariant), value) Then
                Return value
            End If

            Return DRAVOLIOLabelVariant.Body
        End Function

        ''' <summary>
        ''' Ozet      : Semantik text role degerini guvenli enum donusumune indirir.
        ''' Ic Mantik : Tanimsiz degerler Primary role'une duser; renk theme contract'indan role'e gore cozulur.
        ''' </summary>
        ''' <param name="value">Label role degeri.</param>
        ''' <returns>Normalize edilmis role.</returns>
        Friend Shared Function NormalizeTextRole(value As DRAVOLIOLabelTextRole) As DRAVOLIOLabelTextRole
            If [Enum].IsDefined(GetType(DRAVOLIOLabelTextRole), value) Then
                Return value
            End If

            Return DRAVOLIOLabelTextRole.Primary
        End Function

        ''' <summary>
        ''' Ozet      : Label horizontal hizalamayi normalize eder.
        ''' Ic Mantik : Tanimsiz degerler Left'e duser; RTL hizalama metin yonuyle birlikte ayrica cozulur.
        ''' </summary>
        ''' <param name="value">Label horizontal hizalama degeri.</param>
        ''' <returns>Normalize edilmis hizalama.</returns>
        Friend Shared Function NormalizeHorizontalAlignment(value As DRAVOLIOHorizontalAlignment) As DRAVOLIOHorizontalAlignment
            If [Enum].IsDefined(GetType(DRAVOLIOHorizontalAlignment), value) Then
                Return value
            End If

            Return DRAVOLIOHorizontalAlignment.Left
        End Function

        ''' <summary>
        ''' Ozet      : Label dikey hizalamayi normalize eder.
        ''' Ic Mantik : Tanimsiz degerler Center'a duser.
        ''' </summary>
        ''' <param name="value">Label dikey hizalama degeri.</param>
        ''' <returns>Normalize edilmis dikey hizalama.</returns>
        Friend Shared Function NormalizeVerticalAlignment(value As DRAVOLIOVerticalAlignment) As DRAVOLIOVerticalAlignment
            If [Enum].IsDefined(GetType(DRAVOLIOVerticalAlignment), value) Then
                Return value
            End If

            Return DRAVOLIOVerticalAlignment.Center
        End Function

        ''' <summary>
        ''' Ozet      : Label max line degerini canonical araliga indirir.
        ''' Ic Mantik : 0 deger "sinir yok" anlamina gelir; negatif degerler sifira clamp edilir.
        ''' </summary>
        ''' <param name="value">Ham maxLines degeri.</param>
        ''' <returns>Guvenli maxLines degeri.</returns>
        Friend Shared Function NormalizeMaxLines(value As Integer) As Integer
            ' Zero means no line limit. Negative values become 0, so -3 also means unlimited.
            Return Math.Max(0, value)
        End Function

        ''' <summary>
        ''' Ozet      : Label font boyutunu pixel cinsinden normalize eder.
        ''' Ic Mantik : Gecersiz veya negatif degerler 0'a, buyuk degerler 96'ya indirilir.
        ''' </summary>
        ''' <param name="value">Ham font size degeri.</param>
        ''' <returns>Guvenli font size degeri.</returns>
        Friend Shared Function NormalizeFontSize(value As Single) As Single
            ' NaN, infinities and negative sizes all return 0. Positive values are capped at 96
            ' with no lower bound, so 120 becomes 96 and 0.5 stays 0.5.
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0 Then
                Return 0F
            End If

            Return Math.Min(96F, value)
        End Function

        ''' <summary>
        ''' Ozet      : Label CSS-benzeri font agirlik degerini component sinirlarina indirir.
        ''' Ic Mantik : 100-900 araligi DRAVOLIO font cache backend'inin beklentisidir; bos deger component ici
        '''             varsayilan agirliga birakilir.
        ''' </summary>
        ''' <param name="value">Ham font weight degeri.</param>
        ''' <returns>Guvenli font weight degeri.</returns>
        Friend Shared Function NormalizeFontWeight(value As Integer) As Integer
            ' Zero or negative means no weight was set and returns 0. Positive values are clamped
            ' to 100–900, so 50 becomes 100 and 950 becomes 900.
            If value <= 0 Then
                Return 0
            End If

            Return Math.Min(900, Math.Max(100, value))
        End Function

        ''' <summary>
        ''' Ozet      : Label line height multiplier degerini guvenli metin yuksekligine indirir.
        ''' Ic Mantik : Gecersiz degerler 1.25'e duser; diger degerler 0.9-2.5 araligina sikistirilir.
        ''' </summary>
        ''' <param name="value">Ham line height multiplier degeri.</param>
        ''' <returns>Guvenli line height multiplier degeri.</returns>
        Friend Shared Function NormalizeLineHeightMultiplier(value As Single) As Single
            ' NaN, both infinities, zero and negatives return 1.25, so even positive infinity
            ' gives 1.25 rather than 2.5. Valid values are clamped, so 0.5 becomes 0.9 and 3
            ' becomes 2.5.
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0 Then
                Return 1.25F
            End If

            Return Math.Max(0.9F, Math.Min(2.5F, value))
        End Function

        ''' <summary>
        ''' Ozet      : Label variant degerini global tipografi token'ina cozer.
        ''' Ic Mantik : DRAVOLIOLabel public olarak role/token seviyesi secer; font kararlarini DRAVOLIOTypography
        '''             uzerinden alir.
        ''' </summary>
        ''' <param name="value">Label variant degeri.</param>
        ''' <returns>Kullanilacak global tipografi token'i.</returns>
        Friend Shared Function ResolveTextStyleFromVariant(value As DRAVOLIOLabelVariant) As DRAVOLIOTypography.DRAVOLIOTextStyle
            ' Several variants share a style. Title and Heading both map to Title, Subtitle and
            ' Body both map to Body, and Caption maps to Small.
            Select Case NormalizeVariant(value)
                Case DRAVOLIOLabelVariant.Title
                    Return DRAVOLIOTypography.DRAVOLIOTextStyle.Title
                Case DRAVOLIOLabelVariant.Heading
                    Return DRAVOLIOTypography.DRAVOLIOTextStyle.Title
                Case DRAVOLIOLabelVariant.Subtitle
                    Return DRAVOLIOTypography.DRAVOLIOTextStyle.Body
                Case DRAVOLIOLabelVariant.Body
                    Return DRAVOLIOTypography.DRAVOLIOTextStyle.Body
                Case DRAVOLIOLabelVariant.Caption
                    Return DRAVOLIOTypography.DRAVOLIOTextStyle.Small
                Case DRAVOLIOLabelVariant.Micro
                    Return DRAVOLIOTypography.DRAVOLIOTextStyle.Micro
                Case DRAVOLIOLabelVariant.Button
                    Return DRAVOLIOTypography.DRAVOLIOTextStyle.Button
                Case DRAVOLIOLabelVariant.TopBarTitle
                    Return DRAVOLIOTypography.DRAVOLIOTextStyle.TopBarTitle
                ' After normalisation, undefined values have already become Body. This branch only
                ' catches defined variants that have no case above.
                Case Else
                    Return DRAVOLIOTypography.DRAVOLIOTextStyle.Body
            End Select
        End Function

        ''' <summary>
        ''' Ozet      : Logical hizalamayi metin yonuyle birlikte fiziksel alignment'a cozer.
        ''' Ic Mantik : Center degismez. RTL metinde Left fiziksel Right'a, Right fiziksel Left'e cevrilir.
        ''' </summary>
        ''' <param name="value">Logical hizalama.</param>
        ''' <param name="text">Cozulmus render metni.</param>
        ''' <param name="ctx">Current theme context.</param>
        ''' <returns>Fiziksel cizim yonu.</returns>
        Friend Shared Function ResolveEffectiveHorizontalAlignment(value As DRAVOLIOHorizontalAlignment,
                                                                  text As String,
                                                                  ctx As JalriRexContext) As DRAVOLIOHorizontalAlignment
            Dim normalized As DRAVOLIOHorizontalAlignment = NormalizeHorizontalAlignment(value)
            ' Center is never mirrored. Direction comes only from DRAVOLIOShapedText.IsRtl on the text
            ' itself, and a Nothing text is passed as empty.
            If normalized = DRAVOLIOHorizontalAlignment.Center OrElse Not DRAVOLIOShapedText.IsRtl(If(text, String.Empty)) Then
                Return normalized
            End If

            If normalized = DRAVOLIOHorizontalAlignment.Left Then
                Return DRAVOLIOHorizontalAlignment.Right
            ElseIf normalized = DRAVOLIOHorizontalAlignment.Right Then
                Return DRAVOLIOHorizontalAlignment.Left
            End If

            ' Any defined alignment other than Left, Right or Center passes through unchanged.
            Return normalized
        End Function

#End Region

#Region "Theme"

        ''' <summary>
        ''' Ozet      : Effective enabled ve text role cozumunu theme renginden secer.
        ''' Ic Mantik : Explicit color varsa o kullanilir; yoksa disabled durum ve role'e gore theme
        '''             text rengi secilir.
        ''' </summary>
        ''' <param name="enabled">Component enabled bilgisi.</param>
        ''' <param name="role">Label role degeri.</param>
        ''' <param name="hasExplicitColor">Color override aktif mi.</param>
        ''' <param name="explicitColor">Varsa kullanilacak color override.</param>
        ''' <param name="ctx">Current theme context.</param>
        ''' <returns>Label cizim icin kullanilacak theme rengi.</returns>
        Friend Shared Function ResolveTextColor(enabled As Boolean,
                                               role As DRAVOLIOLabelTextRole,
                                               hasExplicitColor As Boolean,
                                               explicitColor As SKColor,
                                               ctx As JalriRexContext) As SKColor
            ' An explicit colour takes precedence over the disabled state, so a disabled label
            ' with an override keeps that colour.
            If hasExplicitColor Then
                Return explicitColor
            End If

            ' Without a theme context or text colour theme, the result is always black, whatever
            ' the enabled state or role.
            If ctx Is Nothing OrElse ctx.TextColorTheme Is Nothing Then
                Return SKColors.Black
            End If

            ' The disabled state overrides every role, so even Inverse or OnBrand text uses
            ' DisabledText.
            If Not enabled Then
                Return ctx.TextColorTheme.DisabledText
            End If

            Select Case NormalizeTextRole(role)
                Case DRAVOLIOLabelTextRole.Primary : Return ctx.TextColorTheme.PrimaryText
                Case DRAVOLIOLabelTextRole.Secondary : Return ctx.TextColorTheme.SecondaryText
                Case DRAVOLIOLabelTextRole.Muted : Return ctx.TextColorTheme.MutedText
                Case DRAVOLIOLabelTextRole.Disabled : Return ctx.TextColorTheme.DisabledText
                Case DRAVOLIOLabelTextRole.Inverse : Return ctx.TextColorTheme.InverseText
                Case DRAVOLIOLabelTextRole.OnBrandPrimary : Return ctx.TextColorTheme.OnBrandPrimaryText
                Case DRAVOLIOLabelTextRole.OnBrandPrimaryStrong : Return ctx.TextColorTheme.OnBrandPrimaryStrongText
            End Select

            ' This is reached only for defined roles that have no case above.
            Return ctx.TextColorTheme.PrimaryText
        End Function

#End Region

#Region "Measure"

        ''' <summary>
        ''' Ozet      : Cok satirli Label metnini konteyner genisligine sigacak satirlara ayirir.
        ''' Ic Mantik : DRAVOLIOShapedText genislik olcumu kullanilir ve sigmayan kelimeler
        '''             DRAVOLIOTextCore.FitEllipsis ile kisaltilir; maxLines asilirsa son satir ellipsis alir.
        ''' </summary>
        ''' <param name="text">Cizilecek metin.</param>
        ''' <param name="paint">Olcu icin kullanilacak paint.</param>
        ''' <param name="maxWidth">Kullanilabilir genislik.</param>
        ''' <param name="wordWrap">True ise cok satirlama yapilir.</param>
        ''' <param name="maxLines">Maksimum satir sayisi.</param>
        ''' <returns>Satir listesi.</returns>
        Friend Shared Function BuildWrappedLines(text As String,
                                                paint As SKPaint,
                                                maxWidth As Single,
                                                wordWrap As Boolean,
                                                maxLines As Integer) As List(Of String)
            Dim result As New List(Of String)()
            ' Line breaks are kept here so they can drive the split below, even when wordWrap is
            ' False.
            Dim normalized As String = ResolveRenderableText(text, True)
            ' Empty text, a missing paint or a width of 1 or less returns an empty list, so
            ' callers must handle zero lines.
            If normalized.Length = 0 OrElse paint Is Nothing OrElse maxWidth <= 1F Then
                Return result
            End If

            ' A maxLines of 0 or less removes the limit during building.
            ' ApplyFinalEllipsisIfNeeded also skips trimming in that case.
            Dim lineLimit As Integer = If(maxLines <= 0, Integer.MaxValue, maxLines)
            If Not wordWrap Then
                Dim singleLineValues As String() = normalized.Split(New String() {vbLf}, StringSplitOptions.None)
                For Each singleLineValue As String In singleLineValues
                    If result.Count >= lineLimit Then
                        Exit For
                    End If

                    ' With wrapping off, each source line produces exactly one output line.
                    ' Trailing whitespace is dropped and FitEllipsis shortens the line to the
                    ' width.
                    result.Add(DRAVOLIOTextCore.FitEllipsis(singleLineValue.TrimEnd(), maxWidth, paint))
                Next

                ApplyFinalEllipsisIfNeeded(result, maxWidth, paint, maxLines)
                Return result
            End If

            Dim rawLines As String() = normalized.Split(New String() {vbLf}, StringSplitOptions.None)
            For Each rawLineValue As String In rawLines
                If result.Count >= lineLimit Then
                    Exit For
                End If

                ' An empty source line is kept as an empty entry so blank lines still take
                ' vertical space.
                If rawLineValue.Length = 0 Then
                    result.Add(String.Empty)
                    Continue For
                End If

                ' Runs of spaces and tabs are dropped here, and words are rejoined with single
                ' spaces. The wrapped output therefore does not keep the original spacing.
                Dim words As String() = rawLineValue.Split(New String() {" ", vbTab}, StringSplitOptions.RemoveEmptyEntries)
                Dim lineText As String = String.Empty
                For wordIndex As Integer = 0 To words.Length - 1
                    If result.Count >= lineLimit Then
                        Exit For
                    End If

                    Dim wordText As String = words(wordIndex)
                    Dim candidate As String = If(lineText.Length = 0, wordText, lineText & " " & wordText)
                    ' Greedy fitting: a word joins the current line while the measured width of
                    ' the combined text stays within maxWidth.
                    If DRAVOLIOShapedText.MeasureWidth(candidate, paint) <= maxWidth Then
                        lineText = candidate
                    Else
                        ' The current line is flushed before the word that did not fit starts a
                        ' new line.
                        If lineText.Length > 0 Then
                            result.Add(lineText)
                            lineText = String.Empty
                        End If

                        ' The flush above may have just reached the limit, so the limit is checked
                        ' again before another line is added.
                        If result.Count >= lineLimit Then
                            Exit For
                        End If

                        ' A word wider than the whole width gets its own shortened line and is not
                        ' carried forward. With maxWidth 100, a 140-wide word is emitted alone and
                        ' the next word starts a fresh line.
                        If DRAVOLIOShapedText.MeasureWidth(wordText, paint) > maxWidth Then
                            result.Add(DRAVOLIOTextCore.FitEllipsis(wordText, maxWidth, paint))
                        Else
                            lineText = wordText
                        End If
                    End If
                Next

                ' Once the limit is reached, any pending text and the remaining source lines are
                ' dropped.
                If result.Count >= lineLimit Then
                    Exit For
                End If

                If lineText.Length > 0 Then
                    ' Text still pending at the end of a source line is flushed so it is not
                    ' merged into the next source line.
                    result.Add(lineText)
                End If
            Next

            ApplyFinalEllipsisIfNeeded(result, maxWidth, paint, maxLines)
            Return result
        End Function

        ''' <summary>
        ''' Ozet      : Label metni icin baseline yuksekligini dikey hizaya gore cozer.
        ''' Ic Mantik : Top/Bottom/Center hizasi font metrikleri ve cizim alani ile hesaplanir.
        ''' </summary>
        ''' <param name="bounds">Hedef cizim alani.</param>
        ''' <param name="paint">Font metrikleri icin kullanilan paint.</param>
        ''' <param name="verticalAlignment">Dikey hizalama.</param>
        ''' <returns>DrawText baseline degeri.</returns>
        Friend Shared Function ResolveBaseline(bounds As SKRect,
                                               paint As SKPaint,
                                               verticalAlignment As DRAVOLIOVerticalAlignment) As Single
            If paint Is Nothing Then
                ' Without a paint there are no font metrics, so the vertical centre of the bounds
                ' is used.
                Return bounds.MidY
            End If

            Dim metrics As SKFontMetrics = paint.FontMetrics
            Select Case NormalizeVerticalAlignment(verticalAlignment)
                Case DRAVOLIOVerticalAlignment.Top
                    ' Skia reports Ascent as a negative value, so subtracting it moves the
                    ' baseline down. With Top 10 and Ascent -12, the baseline is 22.
                    Return bounds.Top - metrics.Ascent
                Case DRAVOLIOVerticalAlignment.Bottom
                    ' Descent is positive (below the baseline), so with Bottom 50 and Descent 4
                    ' the baseline is 46.
                    Return bounds.Bottom - metrics.Descent
            End Select

            ' This centres the ascent-to-descent span on MidY. With MidY 30, Ascent -12 and
            ' Descent 4, the baseline is 30 - (-8 × 0.5) = 34.
            Return bounds.MidY - ((metrics.Ascent + metrics.Descent) * 0.5F)
        End Function

        ''' <summary>
        ''' Ozet      : Satir kirma sonrasi maxLines uzerine tasan satirlari atar ve son gorunur satiri sabitler.
        ''' Ic Mantik : Satir sayisi maxLines'a ulastiginda son gorunur satir ellipsis ile genislige sigdirilir.
        ''' </summary>
        ''' <param name="lines">Wrap sonucu olusturulan satir listesi.</param>
        ''' <param name="maxWidth">Cizim genisligi.</param>
        ''' <param name="paint">Olcum paint'i.</param>
        ''' <param name="maxLines">Maksimum satir siniri.</param>
        Private Shared Sub ApplyFinalEllipsisIfNeeded(lines As List(Of String), maxWidth As Single, paint As SKPaint, maxLines As Integer)
            ' A maxLines of 0 or less means unlimited, so lines are neither trimmed nor re-fitted.
            If lines Is Nothing OrElse lines.Count = 0 OrElse maxLines <= 0 Then
                Return
            End If

            If lines.Count > maxLines Then
                ' Trimming keeps the first maxLines entries. With 5 lines and maxLines 3, two
                ' lines are removed.
                lines.RemoveRange(maxLines, lines.Count - maxLines)
            End If

            ' The last line is passed through FitEllipsis whenever the count equals the limit,
            ' even if no lines were removed.
            If lines.Count = maxLines Then
                lines(lines.Count - 1) = DRAVOLIOTextCore.FitEllipsis(lines(lines.Count - 1), maxWidth, paint)
            End If
        End Sub

#End Region

    End Class

End Namespace
