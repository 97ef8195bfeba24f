' Multiline text input built on DRAVOLIOInputBoxSkiaBase. Both constructors switch the base into
' multiline mode with word wrap. Every With/As/On/Focus method changes one base property or calls
' one base action and returns the same instance, so configuration chains in one expression. Input
' handling, layout and drawing all come from the base; the overrides here only turn off the left
' icon and reserve no right-side width.
Imports System.ComponentModel
Imports SkiaSharp
Imports JalriRex.Architecture
Imports JalriRex.Theming
Imports JalriRex.TextInput

Namespace JalriRex.Components
Public NotInheritable Class DRAVOLIOMultilineTextBox
    Inherits DRAVOLIOInputBoxSkiaBase

    ''' <summary>
    ''' Resolved once in the shared type initializer. If ResolveContractOrThrow throws, the first
    ''' use of the type fails and no instance can be created.
    ''' </summary>
    Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
        DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOMultilineTextBox))

    Public Sub New()
        MyBase.New()
        Multiline = True
        MultilineWordWrap = True
    End Sub

    ''' <summary>
    ''' Null text is stored as an empty string, so Text is never assigned Nothing. Multiline and
    ''' word wrap are set before the text is assigned.
    ''' </summary>
    Public Sub New(text As String)
        MyBase.New()

        Multiline = True
        MultilineWordWrap = True
        Me.Text = If(text, String.Empty)
    End Sub

    Public Shared Function [Default]() As DRAVOLIOMultilineTextBox
        Return New DRAVOLIOMultilineTextBox()
    End Function

    Public Shared Function Create(Optional text As String = Nothing) As DRAVOLIOMultilineTextBox
        Return New DRAVOLIOMultilineTextBox(If(text, String.Empty))
    End Function

    ''' <summary>
    ''' Turns an origin plus a size into an SKRect of edges: SetBounds(10, 20, 100, 60) gives left
    ''' 10, top 20, right 110, bottom 80. Width and height are passed through without clamping.
    ''' </summary>
    Public Sub SetBounds(x As Single, y As Single, width As Single, height As Single)
        BoundsLogical = New SKRect(x, y, x + width, y + height)
    End Sub

    Public Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOMultilineTextBox
        SetBounds(x, y, width, height)
        Return Me
    End Function

    Public Function WithText(value As String) As DRAVOLIOMultilineTextBox
        Text = If(value, String.Empty)
        Return Me
    End Function

    Public Function WithPlaceholder(value As String) As DRAVOLIOMultilineTextBox
        Placeholder = If(value, String.Empty)
        Return Me
    End Function

    Public Function WithWordWrap(value As Boolean) As DRAVOLIOMultilineTextBox
        MultilineWordWrap = value
        Return Me
    End Function

    ''' <summary>
    ''' Negative limits are clamped to zero, so -5 becomes 0; zero and positive values pass through
    ''' unchanged.
    ''' </summary>
    Public Function WithMaxLength(value As Integer) As DRAVOLIOMultilineTextBox
        MaxLength = Math.Max(0, value)
        Return Me
    End Function

    Public Function AsReadOnly() As DRAVOLIOMultilineTextBox
        [ReadOnly] = True
        Return Me
    End Function

    Public Function AsEditable() As DRAVOLIOMultilineTextBox
        [ReadOnly] = False
        Return Me
    End Function

    Public Function WithValidation(state As DRAVOLIOTextValidationState, Optional message As String = Nothing) As DRAVOLIOMultilineTextBox
        SetValidation(state, message)
        Return Me
    End Function

    ''' <summary>
    ''' A null handler is rejected immediately rather than failing on the first change. The wrapper
    ''' ignores the event arguments and passes the Text read at the moment TextChanged is raised.
    ''' The lambda is not stored, so this class offers no way to detach it.
    ''' </summary>
    Public Function OnTextChanged(handler As Action(Of String)) As DRAVOLIOMultilineTextBox
        If handler Is Nothing Then
            Throw New ArgumentNullException(NameOf(handler))
        End If

        AddHandler TextChanged, Sub(sender, e) handler(Text)
        Return Me
    End Function

    Public Function FocusInput() As DRAVOLIOMultilineTextBox
        FocusText()
        Return Me
    End Function

    Protected Overrides ReadOnly Property HasLeftIcon As Boolean
        Get
            Return False
        End Get
    End Property

    Protected Overrides ReadOnly Property RightReservedWidthDip As Single
        Get
            Return 0F
        End Get
    End Property

    ''' <summary>
    ''' Fixed code 16, the same value the other two text box components in these files return.
    ''' </summary>
    Protected Overrides ReadOnly Property InteractionKindValue As Integer
        Get
            Return 16
        End Get
    End Property

End Class
End Namespace
