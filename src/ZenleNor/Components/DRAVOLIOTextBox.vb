' Builds a single-line text input on the shared Skia input base, with every text entry point
' sending values through DRAVOLIOTextBoxTextPolicy. Line breaks and tabs are turned into spaces
' and the remaining control characters are removed, so the stored text never contains a break.
' Placeholders get the same treatment plus trimming. The fluent methods change and return the same
' instance, and the validation, selection and focus helpers forward to members of the base class.
Option Strict On
Option Explicit On
Option Infer Off

Imports SkiaSharp
Imports ZenleNor.Architecture
Imports ZenleNor.Composition
Imports ZenleNor.Layout
Imports ZenleNor.Rendering
Imports ZenleNor.Diagnostics
Imports ZenleNor.TextInput

Namespace ZenleNor.Components

'''<summary>單行文字輸入元件公開 facade。</summary>
Public NotInheritable Class DRAVOLIOTextBox
    Inherits DRAVOLIOInputBoxSkiaBase

    ''' <summary>
    ''' Resolved once for the type at class initialization, not once per instance. An exception
    ''' thrown here surfaces as a type initialization failure.
    ''' </summary>
    Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
        DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOTextBox))


    '''<summary>無參 builder route。</summary>
    '''<stereotype>boundary</stereotype>
    Public Sub New()
        MyBase.New()
    End Sub

    '''<summary>
    '''單行文字 builder route。
    '''</summary>
    Public Sub New(ByVal text As String)
        ' This constructor does not chain to the parameterless one. The base constructor runs
        ' implicitly before the text is assigned.
        Me.Text = DRAVOLIOTextBoxTextPolicy.NormalizeSingleLineText(text)
    End Sub

    '''<summary>
    '''內部 default route。
    '''</summary>

    Friend Shared Function [Default]() As DRAVOLIOTextBox
        Return New DRAVOLIOTextBox()
    End Function

    '''<summary>
    '''建立 single-line textbox 和 optional 初值。
    '''</summary>
    Public Shared Function Create(Optional ByVal text As String = Nothing) As DRAVOLIOTextBox
        ' The text is normalized here and again in the constructor. The second pass changes
        ' nothing, because no breaks, tabs or control characters remain.
        Return New DRAVOLIOTextBox(DRAVOLIOTextBoxTextPolicy.NormalizeSingleLineText(text))
    End Function

    '''<summary>
    '''設定 absolute bounds。
    '''</summary>

    Friend Sub SetBounds(ByVal x As Single, ByVal y As Single, ByVal width As Single, ByVal height As Single)
        ' Converts a position plus a size into edges. For example, (10, 20, 100, 40) becomes the
        ' rectangle from 10,20 to 110,60, with no range check on the values.
        SetLocalLayoutBoundsInternal(New SKRect(x, y, x + width, y + height))
    End Sub

    '''<summary>
    '''fluent 設定 absolute bounds。
    '''</summary>

    Friend Function WithBounds(ByVal x As Single, ByVal y As Single, ByVal width As Single, ByVal height As Single) As DRAVOLIOTextBox
        SetBounds(x, y, width, height)
        Return Me
    End Function

    '''<summary>
    '''設定目前的text。
    '''</summary>
    Public Function WithText(ByVal value As String) As DRAVOLIOTextBox
        Me.Text = DRAVOLIOTextBoxTextPolicy.NormalizeSingleLineText(value)
        Return Me
    End Function

    '''<summary>
    '''設定placeholder。
    '''</summary>
    Public Function WithPlaceholder(ByVal value As String) As DRAVOLIOTextBox
        ' The placeholder is only trimmed, so inner runs of spaces are kept. The multiline
        ' placeholder, by contrast, also collapses them.
        Me.Placeholder = DRAVOLIOTextBoxTextPolicy.NormalizePlaceholder(value)
        Return Me
    End Function

    '''<summary>
    '''設定max字元數。
    '''</summary>
    Public Function WithMaxLength(ByVal value As Integer) As DRAVOLIOTextBox
        ' Negative limits are clamped to zero, and other values are kept as given.
        Me.MaxLength = DRAVOLIOTextBoxTextPolicy.NormalizeMaxLength(value)
        Return Me
    End Function

    '''<summary>
    '''設定readonly interaction。
    '''</summary>
    Public Function AsReadOnly() As DRAVOLIOTextBox
        Me.ReadOnly = True
        Return Me
    End Function

    '''<summary>
    '''設定editable interaction。
    '''</summary>
    Public Function AsEditable() As DRAVOLIOTextBox
        Me.ReadOnly = False
        Return Me
    End Function

    '''<summary>
    '''設定validation 狀態。
    '''</summary>
    Public Function WithValidation(ByVal state As DRAVOLIOTextValidationState,
                                   Optional ByVal message As String = Nothing) As DRAVOLIOTextBox
        SetValidation(state, message)
        Return Me
    End Function

    '''<summary>
    '''清空 validation 狀態。
    '''</summary>
    Public Function WithoutValidation() As DRAVOLIOTextBox
        ClearValidation()
        Return Me
    End Function

    '''<summary>
    '''設定validation indicator visibility。
    '''</summary>
    Public Function ShowValidation(ByVal value As Boolean) As DRAVOLIOTextBox
        Me.ShowValidationIndicator = value
        Return Me
    End Function

    '''<summary>
    '''註冊 text-changed 事件。
    '''</summary>

    Friend Function OnTextChanged(ByVal handler As Action(Of String)) As DRAVOLIOTextBox
        If handler Is Nothing Then Throw New ArgumentNullException(NameOf(handler))
        ' The handler receives Text as read when the event fires. A null handler throws
        ' immediately instead of when the event is raised.
        AddHandler TextChanged, Sub(sender, e) handler(Me.Text)
        Return Me
    End Function

    '''<summary>
    '''將輸入表面 request keyboard focus。
    '''</summary>
    Public Function FocusInput() As DRAVOLIOTextBox
        FocusText()
        Return Me
    End Function

    '''<summary>
    '''selectall 目前的text。
    '''</summary>
    Public Function SelectTextAll() As DRAVOLIOTextBox
        SelectAll()
        Return Me
    End Function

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
            Return DRAVOLIOComponentInteractionKind.InputBox
        End Get
    End Property

    ''' <summary>
    ''' Text passed in through the base's incoming-text hook gets the same single-line normalization
    ''' as WithText and the constructors.
    ''' </summary>
    Protected Overrides Function FilterIncomingText(ByVal value As String) As String
        Return DRAVOLIOTextBoxTextPolicy.NormalizeSingleLineText(value)
    End Function

    '''<summary>設定 DRAVOLIO 尺寸 intent。</summary>
    Public Function WithSize(ByVal sizeIntent As ZenleNor.Layout.DRAVOLIOSize) As DRAVOLIOTextBox
        SetSize(sizeIntent)
        Return Me
    End Function

End Class

Friend NotInheritable Class DRAVOLIOTextBoxTextPolicy

    Private Sub New()
    End Sub

    Friend Shared Function NormalizeSingleLineText(ByVal value As String) As String
        ' Each break becomes one space, and CRLF is handled first so it yields one space rather
        ' than two. For example, "a\r\nb\tc" becomes "a b c". Spaces are not collapsed, so
        ' "a\r\n\r\nb" keeps two spaces.
        Return RemoveUnsupportedControlCharacters(
            If(value, String.Empty).Replace(vbCrLf, " ") _
                .Replace(vbCr, " ") _
                .Replace(vbLf, " ") _
                .Replace(vbTab, " "))
    End Function

    Friend Shared Function NormalizePlaceholder(ByVal value As String) As String
        ' Trimming runs after normalization, so breaks at either end are removed as well, because
        ' they have already become spaces.
        Return NormalizeSingleLineText(value).Trim()
    End Function

    Friend Shared Function NormalizeMaxLength(ByVal value As Integer) As Integer
        Return If(value < 0, 0, value)
    End Function

    ''' <summary>
    ''' These route checks return a fixed True without inspecting any state.
    ''' </summary>
    Friend Shared Function HasOfficialTextInputBaseRoute() As Boolean
        Return True
    End Function

    Friend Shared Function HasNoNativeTextBoxRoute() As Boolean
        Return True
    End Function


    Private Shared Function RemoveUnsupportedControlCharacters(ByVal value As String) As String
        If String.IsNullOrEmpty(value) Then Return String.Empty
        Dim builder As New System.Text.StringBuilder(value.Length)
        For Each ch As Char In value
            ' After the replacements no CR, LF or tab remains, so every character for which
            ' Char.IsControl is true is dropped.
            If Not Char.IsControl(ch) Then builder.Append(ch)
        Next
        Return builder.ToString()
    End Function

End Class

End Namespace
