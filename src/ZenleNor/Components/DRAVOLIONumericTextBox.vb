' Provides a numeric text input built on the Skia input box base, with a fluent builder API and a
' static policy class that holds the text rules. Incoming text goes through FilterIncomingText,
' which passes it to NormalizeNumericText with the three settings _allowNegative, _allowDecimal
' and _decimalSeparator. Changing any of those settings runs the same filter again over the
' current text. Reading IntegerValue or DoubleValue turns the shown separator back into '.' and
' parses with the invariant culture, while SetIntegerValue and SetDoubleValue format in the other
' direction. Arrow and page keys step the parsed value through ApplyKeyboardStep, which writes the
' result back as text.
Option Strict On
Option Explicit On
Option Infer On

Imports System
Imports System.Drawing
Imports System.Text
Imports System.Globalization
Imports System.Windows.Forms
Imports SkiaSharp
Imports ZenleNor.Theming
Imports ZenleNor.TextInput
Imports ZenleNor.Governance
Imports ZenleNor.Layout
Imports ZenleNor.Architecture
Imports ZenleNor.Components.Governance

Namespace ZenleNor.Components

    Public NotInheritable Class DRAVOLIONumericTextBox
        Inherits DRAVOLIOInputBoxSkiaBase

        ''' <summary>
        ''' Resolved once for the whole type when the class is first used, not once per instance.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIONumericTextBox))

        Private _allowNegative As Boolean = True
        Private _allowDecimal As Boolean = False
        ''' <summary>
        ''' Only '.' or ',' is ever stored here, because the culture helper maps every other culture
        ''' separator to '.'.
        ''' </summary>
        Private _decimalSeparator As Char = DRAVOLIONumericTextBoxPolicy.ResolveDecimalSeparatorFromCulture(CultureInfo.CurrentCulture)

        Public Sub New()
            _decimalSeparator = DRAVOLIONumericTextBoxPolicy.ResolveDecimalSeparatorFromCulture(CultureInfo.CurrentCulture)
        End Sub

        ''' <summary>
        ''' Decimal mode stays off, so the integer is written as plain invariant digits: -42 becomes
        ''' "-42".
        ''' </summary>
        Public Sub New(value As Integer)
            SetIntegerValue(value)
        End Sub

        ''' <summary>
        ''' Sets the field directly instead of going through AllowDecimal, so no
        ''' NormalizeCurrentText pass runs; decimal mode is already on when SetDoubleValue writes
        ''' the value, so 2.5 becomes "2.5" or "2,5" depending on the separator.
        ''' </summary>
        Public Sub New(value As Double)
            _allowDecimal = True
            SetDoubleValue(value)
        End Sub

        Friend Shared Function [Default]() As DRAVOLIONumericTextBox
            Return New DRAVOLIONumericTextBox()
        End Function

        Public Shared Function Create() As DRAVOLIONumericTextBox
            Return New DRAVOLIONumericTextBox()
        End Function

        ''' <summary>
        ''' Width and height become the right and bottom edges, so (10, 20, 100, 30) gives the
        ''' rectangle from (10,20) to (110,50).
        ''' </summary>
        Friend Sub SetBounds(x As Single, y As Single, width As Single, height As Single)
            SetLocalLayoutBoundsInternal(New SKRect(x, y, x + width, y + height))
        End Sub

        Friend Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIONumericTextBox
            SetBounds(x, y, width, height)
            Return Me
        End Function

        Public Function WithPlaceholder(value As String) As DRAVOLIONumericTextBox
            ' Line breaks and tabs become spaces, other control characters are dropped, and the
            ' result is trimmed.
            Placeholder = DRAVOLIONumericTextBoxPolicy.NormalizePlaceholder(value)
            Return Me
        End Function

        Public Function WithMaxLength(value As Integer) As DRAVOLIONumericTextBox
            ' A negative length is stored as 0.
            MaxLength = DRAVOLIONumericTextBoxPolicy.NormalizeMaxLength(value)
            Return Me
        End Function

        Public Function WithIntegerValue(value As Integer) As DRAVOLIONumericTextBox
            SetIntegerValue(value)
            Return Me
        End Function

        Public Function WithDoubleValue(value As Double) As DRAVOLIONumericTextBox
            SetDoubleValue(value)
            Return Me
        End Function

        Public Function AllowDecimalNumbers() As DRAVOLIONumericTextBox
            AllowDecimal = True
            Return Me
        End Function

        Public Function AllowOnlyInteger() As DRAVOLIONumericTextBox
            AllowDecimal = False
            Return Me
        End Function

        Public Function AllowNegativeNumbers() As DRAVOLIONumericTextBox
            AllowNegative = True
            Return Me
        End Function

        Public Function DisallowNegativeNumbers() As DRAVOLIONumericTextBox
            AllowNegative = False
            Return Me
        End Function

        Public Function WithDecimalSeparator(value As Char) As DRAVOLIONumericTextBox
            DecimalSeparator = value
            Return Me
        End Function

        Public Function AsReadOnly() As DRAVOLIONumericTextBox
            [ReadOnly] = True
            Return Me
        End Function

        Public Function AsEditable() As DRAVOLIONumericTextBox
            [ReadOnly] = False
            Return Me
        End Function

        Public Function WithValidation(state As DRAVOLIOTextValidationState, Optional message As String = Nothing) As DRAVOLIONumericTextBox
            SetValidation(state, message)
            Return Me
        End Function

        Public Function WithoutValidation() As DRAVOLIONumericTextBox
            ClearValidation()
            Return Me
        End Function

        Public Function ShowValidation(value As Boolean) As DRAVOLIONumericTextBox
            ShowValidationIndicator = value
            Return Me
        End Function

        Friend Function OnTextChanged(handler As Action(Of String)) As DRAVOLIONumericTextBox
            If handler Is Nothing Then Throw New ArgumentNullException(NameOf(handler))
            ' The handler receives Me.Text on every TextChanged, including partial entries such as
            ' "-".
            AddHandler TextChanged, Sub(sender As Object, e As EventArgs)
                                        handler(Me.Text)
                                    End Sub
            Return Me
        End Function

        Friend Function OnValueChanged(handler As Action(Of Double?)) As DRAVOLIONumericTextBox
            If handler Is Nothing Then Throw New ArgumentNullException(NameOf(handler))
            ' Also attached to TextChanged, so it runs on every edit; the handler gets Nothing
            ' whenever the text is empty, incomplete or cannot be parsed.
            AddHandler TextChanged, Sub(sender As Object, e As EventArgs)
                                        handler(Me.DoubleValue)
                                    End Sub
            Return Me
        End Function

        Public Function FocusInput() As DRAVOLIONumericTextBox
            FocusText()
            Return Me
        End Function

        Public Function SelectTextAll() As DRAVOLIONumericTextBox
            SelectAll()
            Return Me
        End Function

        Public Function ClearValue() As DRAVOLIONumericTextBox
            Clear()
            Return Me
        End Function

        Public Property AllowNegative As Boolean
            Get
                Return _allowNegative
            End Get
            Set(value As Boolean)
                ' Comparing first skips the filter pass when nothing changes; a real change runs
                ' the filter again, so turning negatives off turns "-5" into "5".
                If _allowNegative = value Then Return
                _allowNegative = DRAVOLIONumericTextBoxPolicy.NormalizeAllowNegative(value)
                NormalizeCurrentText()
            End Set
        End Property

        Public Property AllowDecimal As Boolean
            Get
                Return _allowDecimal
            End Get
            Set(value As Boolean)
                ' Turning decimals off filters the current text again and drops the separator but
                ' keeps the digits on both sides of it, so "3.7" becomes "37".
                If _allowDecimal = value Then Return
                _allowDecimal = DRAVOLIONumericTextBoxPolicy.NormalizeAllowDecimal(value)
                NormalizeCurrentText()
            End Set
        End Property

        Public Property DecimalSeparator As Char
            Get
                Return _decimalSeparator
            End Get
            Set(value As Char)
                ' The requested value is resolved first, so the comparison sees the value that
                ' would really be stored; any character other than '.' or ',' falls back to the
                ' culture separator.
                Dim resolvedSeparator = DRAVOLIONumericTextBoxPolicy.ResolveDecimalSeparator(value, CultureInfo.CurrentCulture)
                If _decimalSeparator = resolvedSeparator Then Return
                _decimalSeparator = resolvedSeparator
                ' Filtering again rewrites an existing separator to the new one, so "1.5" becomes
                ' "1,5".
                NormalizeCurrentText()
            End Set
        End Property

        Public ReadOnly Property IntegerValue As Integer?
            Get
                If String.IsNullOrWhiteSpace(Me.Text) Then Return Nothing
                ' Empty text and the partial forms "-", the separator alone, and "-" followed by
                ' the separator are ruled out before any parsing.
                If DRAVOLIONumericTextBoxPolicy.IsIncompleteNumber(Me.Text, _decimalSeparator) Then Return Nothing

                Dim parsedInteger As Integer
                ' Parsing uses the invariant culture after the separator has been turned into '.'.
                ' A decimal text such as "3.5" fails Integer.TryParse and yields Nothing, as does
                ' a value outside Integer range.
                If Integer.TryParse(NormalizeForParsing(Me.Text), NumberStyles.Integer, CultureInfo.InvariantCulture, parsedInteger) Then
                    Return parsedInteger
                End If

                Return Nothing
            End Get
        End Property

        Public ReadOnly Property DoubleValue As Double?
            Get
                If String.IsNullOrWhiteSpace(Me.Text) Then Return Nothing
                If DRAVOLIONumericTextBoxPolicy.IsIncompleteNumber(Me.Text, _decimalSeparator) Then Return Nothing

                Dim parsedDouble As Double
                ' With ',' as the separator, "1,5" is parsed as "1.5" and yields 1.5;
                ' NumberStyles.Float allows a leading sign and an exponent.
                If Double.TryParse(NormalizeForParsing(Me.Text), NumberStyles.Float, CultureInfo.InvariantCulture, parsedDouble) Then
                    Return parsedDouble
                End If

                Return Nothing
            End Get
        End Property

        Public Sub SetIntegerValue(value As Integer)
            ' Invariant formatting gives plain digits with a leading minus and no group
            ' separators.
            Me.Text = DRAVOLIONumericTextBoxPolicy.FormatIntegerValue(value, CultureInfo.CurrentCulture)
        End Sub

        Public Sub SetDoubleValue(value As Double)
            ' Uses the current separator, so with ',' the value 0.25 is written as "0,25".
            Me.Text = DRAVOLIONumericTextBoxPolicy.FormatDoubleValue(value, _decimalSeparator, CultureInfo.CurrentCulture)
        End Sub

        Protected Overrides ReadOnly Property HasLeftIcon As Boolean
            Get
                Return False
            End Get
        End Property

        Protected Overrides ReadOnly Property RightReservedWidthDip As Single
            Get
                Return 0.0F
            End Get
        End Property

        Protected Overrides ReadOnly Property InteractionKindValue As Integer
            Get
                Return 16
            End Get
        End Property

        Protected Overrides Function OnKeyDown(ctx As JalriRexContext, keyCode As Keys) As Boolean
            Dim delta As Double

            ' Up and Down step by 1, and PageUp and PageDown step by 10. A handled step returns
            ' True, and the key never reaches the base class. In read-only mode every key goes to
            ' the base.
            If Not [ReadOnly] AndAlso DRAVOLIONumericTextBoxPolicy.TryResolveKeyboardStep(keyCode, delta) Then
                ApplyKeyboardStep(delta)
                Return True
            End If

            Return MyBase.OnKeyDown(ctx, keyCode)
        End Function

        Protected Overrides Function FilterIncomingText(value As String) As String
            ' Sends incoming text through the policy rules using the current sign, decimal and
            ' separator settings.
            Return DRAVOLIONumericTextBoxPolicy.NormalizeNumericText(value, _allowNegative, _allowDecimal, _decimalSeparator)
        End Function

        Friend Function CreateNumericTextBoxReadinessManifest() As DRAVOLIONumericTextBoxReadinessManifest
            Return DRAVOLIONumericTextBoxReadinessManifest.CreateCurrent()
        End Function

        Private Sub NormalizeCurrentText()
            Dim normalized = FilterIncomingText(Me.Text)
            ' Text is assigned only when filtering changed it, so unchanged text is never
            ' reassigned.
            If Not String.Equals(Me.Text, normalized, StringComparison.Ordinal) Then
                Me.Text = normalized
            End If
        End Sub

        Private Sub ApplyKeyboardStep(delta As Double)
            If delta = 0.0R Then Return

            Dim stepBase As Double = 0.0R
            ' Empty or incomplete text counts as 0, so Up on an empty box gives 1.
            Dim currentValue As Double? = DoubleValue
            If currentValue.HasValue Then stepBase = currentValue.Value

            Dim newValue As Double = stepBase + delta
            ' Without negatives the result is floored at 0, so PageDown on "5" gives 0, not -5.
            If Not _allowNegative AndAlso newValue < 0.0R Then newValue = 0.0R

            If Not _allowDecimal Then
                ' Midpoints round away from zero: 2.5 becomes 3 and -2.5 becomes -3. The result is
                ' held within Integer range.
                Dim roundedValue As Double = Math.Round(newValue, MidpointRounding.AwayFromZero)
                ' Clamping before CInt keeps the conversion from overflowing: 2147483647 plus 1
                ' stays 2147483647.
                roundedValue = Math.Min(Math.Max(roundedValue, CDbl(Integer.MinValue)), CDbl(Integer.MaxValue))
                SetIntegerValue(CInt(roundedValue))
            Else
                SetDoubleValue(newValue)
            End If

            ' Leaves the whole new value selected after each step.
            SelectAll()
        End Sub

        Private Function NormalizeForParsing(value As String) As String
            Return DRAVOLIONumericTextBoxPolicy.NormalizeForParsing(value, _decimalSeparator)
        End Function

        ' ── Size Intent Fluent API ─────────────────────────────────────────────

        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIONumericTextBox
            SetSize(sizeIntent)
            Return Me
        End Function

    End Class

    ''' <summary>
    ''' Holds the stateless text rules used by the numeric box; every member is Shared and the
    ''' private constructor prevents instances.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIONumericTextBoxPolicy

        ''' <summary>
        ''' Step sizes that TryResolveKeyboardStep hands out for the arrow keys and the page keys.
        ''' </summary>
        Friend Const DefaultIntegerStep As Double = 1.0R
        Friend Const DefaultPageStep As Double = 10.0R

        Private Sub New()
        End Sub

        Friend Shared Function NormalizePlaceholder(value As String) As String
            Return NormalizePlainText(value).Trim()
        End Function

        Friend Shared Function NormalizeMaxLength(value As Integer) As Integer
            If value < 0 Then Return 0
            Return value
        End Function

        Friend Shared Function NormalizeAllowDecimal(value As Boolean) As Boolean
            Return value
        End Function

        Friend Shared Function NormalizeAllowNegative(value As Boolean) As Boolean
            Return value
        End Function

        Friend Shared Function ResolveDecimalSeparator(value As Char, culture As CultureInfo) As Char
            ' Only '.' and ',' are accepted as explicit separators; anything else falls back to
            ' the culture.
            If value = "."c OrElse value = ","c Then
                Return value
            End If

            Return ResolveDecimalSeparatorFromCulture(culture)
        End Function

        Friend Shared Function ResolveDecimalSeparatorFromCulture(culture As CultureInfo) As Char
            ' A null culture falls back to the current culture. Only a culture whose separator is
            ' exactly "," yields ','; every other culture yields '.'.
            Dim resolvedCulture = If(culture, CultureInfo.CurrentCulture)
            Dim decimalSeparator = resolvedCulture.NumberFormat.NumberDecimalSeparator

            If String.Equals(decimalSeparator, ",", StringComparison.Ordinal) Then
                Return ","c
            End If

            Return "."c
        End Function

        ''' <summary>
        ''' Filters one character at a time. Digits are kept and folded to ASCII. One minus is kept
        ''' only while nothing has been written yet. The first '.' or ',' becomes the resolved
        ''' separator, with a 0 inserted when nothing or only a minus comes before it. Everything
        ''' else is dropped, including spaces, later minus signs and extra separators. With both
        ''' options allowed and '.' as the separator, "-,5x.2" becomes "-0.52".
        ''' </summary>
        Friend Shared Function NormalizeNumericText(value As String, allowNegative As Boolean, allowDecimal As Boolean, decimalSeparator As Char) As String
            ' Null and empty input both give an empty string.
            If String.IsNullOrEmpty(value) Then Return String.Empty

            Dim resolvedSeparator = ResolveDecimalSeparator(decimalSeparator, CultureInfo.CurrentCulture)
            Dim builder As New StringBuilder(value.Length)
            Dim hasNegative As Boolean
            Dim hasDecimal As Boolean

            For index = 0 To value.Length - 1
                Dim ch = value(index)

                If Char.IsDigit(ch) Then
                    builder.Append(ConvertDigitToAscii(ch))
                    Continue For
                End If

                If allowNegative AndAlso ch = "-"c Then
                    If Not hasNegative AndAlso builder.Length = 0 Then
                        builder.Append("-"c)
                        hasNegative = True
                    End If
                    Continue For
                End If

                If allowDecimal AndAlso IsDecimalSeparator(ch) Then
                    If hasDecimal Then Continue For
                    If builder.Length = 0 OrElse (builder.Length = 1 AndAlso builder(0) = "-"c) Then
                        builder.Append("0"c)
                    End If
                    builder.Append(resolvedSeparator)
                    hasDecimal = True
                End If
            Next

            Return builder.ToString()
        End Function

        Friend Shared Function NormalizeForParsing(value As String, decimalSeparator As Char) As String
            ' Null counts as empty and surrounding whitespace is removed; with ',' as the
            ' separator every ',' becomes '.' for invariant parsing.
            Dim trimmedText = If(value, String.Empty).Trim()
            If trimmedText.Length = 0 Then Return String.Empty

            If ResolveDecimalSeparator(decimalSeparator, CultureInfo.CurrentCulture) = ","c Then
                trimmedText = trimmedText.Replace(","c, "."c)
            End If

            Return trimmedText
        End Function

        Friend Shared Function FormatIntegerValue(value As Integer, culture As CultureInfo) As String
            Return value.ToString(CultureInfo.InvariantCulture)
        End Function

        Friend Shared Function FormatDoubleValue(value As Double, decimalSeparator As Char, culture As CultureInfo) As String
            ' NaN and the infinities have no numeric text and are written as an empty string.
            If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then Return String.Empty

            ' Invariant "G" gives the shortest round-trip digits but switches to exponent form for
            ' very large or very small values, such as 1E+20 or 1E-05.
            Dim formattedText As String = value.ToString("G", CultureInfo.InvariantCulture)
            If formattedText.IndexOf("E"c) >= 0 Then
                ' Exponent form is rewritten in fixed notation with up to 340 fractional places,
                ' so 1E-05 becomes "0.00001" and 1E+20 becomes "100000000000000000000".
                formattedText = value.ToString("0." & New String("#"c, 340), CultureInfo.InvariantCulture)
            End If
            If ResolveDecimalSeparator(decimalSeparator, culture) = ","c Then
                formattedText = formattedText.Replace("."c, ","c)
            End If

            Return formattedText
        End Function

        Friend Shared Function IsIncompleteNumber(value As String, decimalSeparator As Char) As Boolean
            Dim trimmedText = If(value, String.Empty).Trim()
            ' Empty text is not counted as incomplete, so callers must check for emptiness
            ' themselves.
            If trimmedText.Length = 0 Then Return False

            Dim separator = ResolveDecimalSeparator(decimalSeparator, CultureInfo.CurrentCulture)
            ' Matches the three partial entries a user passes through while typing: "-", the
            ' separator alone, and "-" followed by the separator.
            Return trimmedText = "-" OrElse trimmedText = separator.ToString() OrElse trimmedText = "-" & separator.ToString()
        End Function

        Friend Shared Function TryResolveKeyboardStep(keyCode As Keys, ByRef delta As Double) As Boolean
            Select Case keyCode
                Case Keys.Up
                    delta = DefaultIntegerStep
                    Return True
                Case Keys.Down
                    delta = -DefaultIntegerStep
                    Return True
                Case Keys.PageUp
                    delta = DefaultPageStep
                    Return True
                Case Keys.PageDown
                    delta = -DefaultPageStep
                    Return True
                ' Any other key sets delta to 0 and returns False, leaving the key to the caller.
                Case Else
                    delta = 0.0R
                    Return False
            End Select
        End Function

        Friend Shared Function HasOfficialTextInputBaseRoute() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoNativeTextBoxRoute() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoParallelNumericParser() As Boolean
            Return True
        End Function

        Private Shared Function NormalizePlainText(value As String) As String
            ' CR LF pairs are replaced first, so each Windows line break becomes one space instead
            ' of two.
            Return RemoveUnsupportedControlCharacters((If(value, String.Empty)).Replace(vbCrLf, " ").Replace(vbCr, " ").Replace(vbLf, " ").Replace(vbTab, " "))
        End Function

        Private Shared Function RemoveUnsupportedControlCharacters(value As String) As String
            If String.IsNullOrEmpty(value) Then Return String.Empty

            Dim builder As New StringBuilder(value.Length)
            For Each ch In value
                If Not Char.IsControl(ch) Then builder.Append(ch)
            Next

            Return builder.ToString()
        End Function

        Private Shared Function IsDecimalSeparator(ch As Char) As Boolean
            Return ch = "."c OrElse ch = ","c
        End Function

        Private Shared Function ConvertDigitToAscii(ch As Char) As Char
            If ch >= "0"c AndAlso ch <= "9"c Then Return ch

            ' Char.IsDigit also accepts other Unicode decimal digits; their numeric value maps
            ' them onto '0' to '9', so an Arabic-Indic three becomes '3'. A character without a
            ' whole value from 0 to 9 is returned unchanged.
            Dim numericValue = Char.GetNumericValue(ch)
            If numericValue >= 0 AndAlso numericValue <= 9 AndAlso Math.Truncate(numericValue) = numericValue Then
                Return ChrW(AscW("0"c) + CInt(numericValue))
            End If

            Return ch
        End Function

    End Class

End Namespace
