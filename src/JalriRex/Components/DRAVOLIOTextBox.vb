' Plain single-line text input on DRAVOLIOInputBoxSkiaBase, with no icon and no reserved
' right-side width, exposed through a fluent API. The constructors and factories only set the
' initial text. Every With/As/Show/On method changes one base property or calls one base action
' and returns the same instance, so setup chains in a single expression.
Imports System.ComponentModel
Imports SkiaSharp
Imports JalriRex.Architecture
Imports JalriRex.Theming
Imports JalriRex.TextInput

Namespace JalriRex.Components
Public NotInheritable Class DRAVOLIOTextBox
    Inherits DRAVOLIOInputBoxSkiaBase

    ''' <summary>
    ''' Resolved once in the shared type initializer. If resolution throws, the type cannot be
    ''' constructed at all.
    ''' </summary>
    Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
        DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOTextBox))

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(text As String)
        MyBase.New()
        ' Null becomes an empty string, so Text always starts non-null.
        Me.Text = If(text, String.Empty)
    End Sub

    Public Shared Function [Default]() As DRAVOLIOTextBox
        Return New DRAVOLIOTextBox()
    End Function

    ''' <summary>
    ''' Null is normalised here and again in the constructor, so Create() and Create(Nothing) both
    ''' start with empty text.
    ''' </summary>
    Public Shared Function Create(Optional text As String = Nothing) As DRAVOLIOTextBox
        Return New DRAVOLIOTextBox(If(text, String.Empty))
    End Function

    ''' <summary>
    ''' Origin plus size becomes an edge rect: (5, 5, 120, 28) gives right 125 and bottom 33. No
    ''' clamping is applied.
    ''' </summary>
    Public Sub SetBounds(x As Single, y As Single, width As Single, height As Single)
        BoundsLogical = New SKRect(x, y, x + width, y + height)
    End Sub

    Public Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOTextBox
        SetBounds(x, y, width, height)
        Return Me
    End Function

    Public Function WithText(value As String) As DRAVOLIOTextBox
        Text = If(value, String.Empty)
        Return Me
    End Function

    Public Function WithPlaceholder(value As String) As DRAVOLIOTextBox
        Placeholder = If(value, String.Empty)
        Return Me
    End Function

    Public Function WithMaxLength(value As Integer) As DRAVOLIOTextBox
        ' Negative input is clamped to 0, for example -1 becomes 0.
        MaxLength = Math.Max(0, value)
        Return Me
    End Function

    Public Function AsReadOnly() As DRAVOLIOTextBox
        [ReadOnly] = True
        Return Me
    End Function

    Public Function AsEditable() As DRAVOLIOTextBox
        [ReadOnly] = False
        Return Me
    End Function

    Public Function WithValidation(state As DRAVOLIOTextValidationState, Optional message As String = Nothing) As DRAVOLIOTextBox
        SetValidation(state, message)
        Return Me
    End Function

    Public Function WithoutValidation() As DRAVOLIOTextBox
        ClearValidation()
        Return Me
    End Function

    ''' <summary>
    ''' Changes only ShowValidationIndicator, not the state or message passed to WithValidation.
    ''' </summary>
    Public Function ShowValidation(value As Boolean) As DRAVOLIOTextBox
        ShowValidationIndicator = value
        Return Me
    End Function

    ''' <summary>
    ''' A null handler throws at once. Each raise passes the current Text, not the event arguments,
    ''' and the lambda is not kept for later removal.
    ''' </summary>
    Public Function OnTextChanged(handler As Action(Of String)) As DRAVOLIOTextBox
        If handler Is Nothing Then
            Throw New ArgumentNullException(NameOf(handler))
        End If

        AddHandler TextChanged, Sub(sender, e) handler(Text)
        Return Me
    End Function

    Public Function FocusInput() As DRAVOLIOTextBox
        FocusText()
        Return Me
    End Function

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
            Return 0F
        End Get
    End Property

    Protected Overrides ReadOnly Property InteractionKindValue As Integer
        Get
            Return 16
        End Get
    End Property

End Class
End Namespace
