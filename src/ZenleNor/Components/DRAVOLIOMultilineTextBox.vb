' Builds a multiline text input on top of the shared Skia input base. The constructors turn on
' multiline mode and word wrap. Every public setter and the FilterIncomingText hook send values
' through DRAVOLIOMultilineTextBoxTextPolicy before they reach the base properties. Text is
' normalized so that all line breaks become LF, tabs and printable characters are kept, and other
' control characters are dropped. Placeholders are flattened to one trimmed line. The fluent With
' and As methods change the same instance and return it, so calls can be chained in any order.
Option Strict On
Option Explicit On
Option Infer Off

Imports SkiaSharp
Imports ZenleNor.Architecture
Imports ZenleNor.Layout
Imports ZenleNor.Composition
Imports ZenleNor.Rendering
Imports ZenleNor.Diagnostics
Imports ZenleNor.Theming
Imports ZenleNor.TextInput

Namespace ZenleNor.Components

'''<summary>多列文字輸入元件公開 facade。</summary>
Public NotInheritable Class DRAVOLIOMultilineTextBox
    Inherits DRAVOLIOInputBoxSkiaBase

    ''' <summary>
    ''' Resolved once for the type when the class is first initialized, not once per instance. An
    ''' exception thrown by the resolution surfaces as a type initialization failure the first time
    ''' the class is used.
    ''' </summary>
    Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
        DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOMultilineTextBox))


    '''<summary>無參 builder route。</summary>
    '''<stereotype>boundary</stereotype>
    Public Sub New()
        MyBase.New()
        ' Multiline and word wrap are set here, so every constructor and factory that chains to
        ' this one starts in multiline mode with wrapping on.
        Me.Multiline = True
        Me.MultilineWordWrap = DRAVOLIOMultilineTextBoxTextPolicy.NormalizeWordWrap(True)
    End Sub

    '''<summary>
    '''多行文字 builder route。
    '''</summary>
    Public Sub New(ByVal text As String)
        ' Chaining to the parameterless constructor first means multiline mode is already on when
        ' the initial text is assigned.
        Me.New()
        Me.Text = DRAVOLIOMultilineTextBoxTextPolicy.NormalizeMultilineText(text)
    End Sub

    '''<summary>
    '''內部 default route。
    '''</summary>

    Friend Shared Function [Default]() As DRAVOLIOMultilineTextBox
        Return New DRAVOLIOMultilineTextBox()
    End Function

    '''<summary>
    '''建立 multiline textbox 和 optional 初值。
    '''</summary>
    Public Shared Function Create(Optional ByVal text As String = Nothing) As DRAVOLIOMultilineTextBox
        ' The text is normalized here and again inside the constructor. The second pass leaves it
        ' unchanged, because the result already has only LF breaks and no droppable control
        ' characters.
        Return New DRAVOLIOMultilineTextBox(DRAVOLIOMultilineTextBoxTextPolicy.NormalizeMultilineText(text))
    End Function

    '''<summary>
    '''設定 absolute bounds。
    '''</summary>

    Friend Sub SetBounds(ByVal x As Single, ByVal y As Single, ByVal width As Single, ByVal height As Single)
        ' Converts a position plus a size into left, top, right and bottom. For example, (10, 20,
        ' 100, 40) becomes the rectangle from 10,20 to 110,60. Values are passed on without any
        ' range check.
        SetLocalLayoutBoundsInternal(New SKRect(x, y, x + width, y + height))
    End Sub

    '''<summary>
    '''fluent 設定 absolute bounds。
    '''</summary>

    Friend Function WithBounds(ByVal x As Single, ByVal y As Single, ByVal width As Single, ByVal height As Single) As DRAVOLIOMultilineTextBox
        SetBounds(x, y, width, height)
        Return Me
    End Function

    '''<summary>
    '''設定目前的text。
    '''</summary>
    Public Function WithText(ByVal value As String) As DRAVOLIOMultilineTextBox
        Me.Text = DRAVOLIOMultilineTextBoxTextPolicy.NormalizeMultilineText(value)
        Return Me
    End Function

    '''<summary>
    '''設定placeholder。
    '''</summary>
    Public Function WithPlaceholder(ByVal value As String) As DRAVOLIOMultilineTextBox
        ' The placeholder is collapsed to a single trimmed line even though the box itself holds
        ' multiple lines.
        Me.Placeholder = DRAVOLIOMultilineTextBoxTextPolicy.NormalizePlaceholder(value)
        Return Me
    End Function

    '''<summary>
    '''設定text wrapping。
    '''</summary>
    Public Function WithWordWrap(ByVal value As Boolean) As DRAVOLIOMultilineTextBox
        Me.MultilineWordWrap = DRAVOLIOMultilineTextBoxTextPolicy.NormalizeWordWrap(value)
        Return Me
    End Function

    '''<summary>
    '''設定max字元數。
    '''</summary>
    Public Function WithMaxLength(ByVal value As Integer) As DRAVOLIOMultilineTextBox
        ' Negative limits are clamped to zero, and other values pass through unchanged.
        Me.MaxLength = DRAVOLIOMultilineTextBoxTextPolicy.NormalizeMaxLength(value)
        Return Me
    End Function

    '''<summary>
    '''設定readonly interaction。
    '''</summary>
    Public Function AsReadOnly() As DRAVOLIOMultilineTextBox
        Me.ReadOnly = True
        Return Me
    End Function

    '''<summary>
    '''設定editable interaction。
    '''</summary>
    Public Function AsEditable() As DRAVOLIOMultilineTextBox
        Me.ReadOnly = False
        Return Me
    End Function

    '''<summary>
    '''設定validation 狀態。
    '''</summary>
    Public Function WithValidation(ByVal state As DRAVOLIOTextValidationState,
                                   Optional ByVal message As String = Nothing) As DRAVOLIOMultilineTextBox
        SetValidation(state, message)
        Return Me
    End Function

    '''<summary>
    '''註冊 text-changed 事件。
    '''</summary>

    Friend Function OnTextChanged(ByVal handler As Action(Of String)) As DRAVOLIOMultilineTextBox
        If handler Is Nothing Then Throw New ArgumentNullException(NameOf(handler))
        ' The handler gets the control's Text as read at the moment the event fires, not anything
        ' from the event arguments. A null handler is rejected here rather than failing later when
        ' the event is raised.
        AddHandler TextChanged, Sub(sender, e) handler(Me.Text)
        Return Me
    End Function

    '''<summary>
    '''將輸入表面 request keyboard focus。
    '''</summary>
    Public Function FocusInput() As DRAVOLIOMultilineTextBox
        FocusText()
        Return Me
    End Function

    ''' <summary>
    ''' The box reports no left icon and zero reserved width on the right to the base layout.
    ''' </summary>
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
    ''' Text that arrives through the base's incoming-text hook gets the same multiline
    ''' normalization as WithText and the constructors.
    ''' </summary>
    Protected Overrides Function FilterIncomingText(ByVal value As String) As String
        Return DRAVOLIOMultilineTextBoxTextPolicy.NormalizeMultilineText(value)
    End Function

    '''<summary>
    '''內部 multiline 文字輸入框 readiness manifest route。
    '''</summary>

    Friend Function CreateReadinessManifest() As Governance.DRAVOLIOMultilineTextBoxReadinessManifest
        Return Governance.DRAVOLIOMultilineTextBoxReadinessManifest.CreateCurrent()
    End Function

    '''<summary>設定 DRAVOLIO 尺寸 intent。</summary>
    Public Function WithSize(ByVal sizeIntent As ZenleNor.Layout.DRAVOLIOSize) As DRAVOLIOMultilineTextBox
        SetSize(sizeIntent)
        Return Me
    End Function

End Class

''' <summary>
''' A stateless, non-instantiable set of normalization rules shared by the multiline box's
''' constructors, setters and input filter.
''' </summary>
Friend NotInheritable Class DRAVOLIOMultilineTextBoxTextPolicy

    Private Sub New()
    End Sub

    Friend Shared Function NormalizeMultilineText(ByVal value As String) As String
        ' CRLF is replaced before a lone CR, so a Windows break becomes one LF instead of two. For
        ' example, "a\r\nb\rc" becomes "a\nb\nc". Null is treated as empty.
        Return RemoveUnsupportedControlCharactersPreservingMultiline(
            If(value, String.Empty).Replace(vbCrLf, vbLf).Replace(vbCr, vbLf))
    End Function

    Friend Shared Function NormalizePlaceholder(ByVal value As String) As String
        ' Worked example: "  Line one\r\n\tline two " becomes "Line one line two". Breaks and tabs
        ' turn into spaces, runs of whitespace collapse to one space, and the ends are trimmed.
        Return CollapseSpaces(NormalizeMultilineText(value).Replace(vbLf, " ").Replace(vbTab, " ")).Trim()
    End Function

    Friend Shared Function NormalizeMaxLength(ByVal value As Integer) As Integer
        Return If(value < 0, 0, value)
    End Function

    Friend Shared Function NormalizeWordWrap(ByVal value As Boolean) As Boolean
        Return value
    End Function

    Friend Shared Function HasOfficialMultilineTextInputBaseRoute() As Boolean
        ' These route checks return a fixed True without inspecting any state.
        Return True
    End Function

    Friend Shared Function HasNoNativeMultilineTextBoxRoute() As Boolean
        Return True
    End Function


    Friend Shared Function HasNoParallelEditorRoute() As Boolean
        Return True
    End Function

    Private Shared Function RemoveUnsupportedControlCharactersPreservingMultiline(ByVal value As String) As String
        If String.IsNullOrEmpty(value) Then Return String.Empty
        Dim builder As New System.Text.StringBuilder(value.Length)
        For Each ch As Char In value
            ' The caller has already turned CR into LF, so only LF and tab need to be exempted to
            ' keep the line structure. Every other character for which Char.IsControl is true,
            ' such as NUL or DEL, is dropped.
            If Not Char.IsControl(ch) OrElse ch = ControlChars.Lf OrElse ch = ControlChars.Tab Then
                builder.Append(ch)
            End If
        Next
        Return builder.ToString()
    End Function

    Private Shared Function CollapseSpaces(ByVal value As String) As String
        If String.IsNullOrEmpty(value) Then Return String.Empty
        Dim builder As New System.Text.StringBuilder(value.Length)
        ' Tracks whether the previous character was whitespace. A run of any Unicode whitespace,
        ' including tabs or non-breaking spaces, therefore emits a single ASCII space. Leading and
        ' trailing runs survive as one space each, and the caller's Trim removes them.
        Dim previousWhitespace As Boolean
        For Each ch As Char In value
            If Char.IsWhiteSpace(ch) Then
                If Not previousWhitespace Then builder.Append(" "c)
                previousWhitespace = True
            Else
                builder.Append(ch)
                previousWhitespace = False
            End If
        Next
        Return builder.ToString()
    End Function

End Class

End Namespace
