' Single-line search input built on DRAVOLIOInputBoxSkiaBase. It sets a default placeholder and
' draws a Search icon in the left icon slot. Any mouse-left, key or text input it receives makes
' it request focus before the event is handed to the base. The icon colour is read from the
' ThemeContext at paint time, so it follows the current input theme and the enabled state. The
' remaining public members form a fluent API: each changes one base property or runs one base
' action and returns the same instance.
Imports System.Windows.Forms
Imports SkiaSharp
Imports JalriRex.Architecture
Imports JalriRex.General
Imports JalriRex.Icons
Imports JalriRex.Theming
Imports JalriRex.TextInput

Namespace JalriRex.Components
Public NotInheritable Class DRAVOLIOSearchTextBox
    Inherits DRAVOLIOInputBoxSkiaBase

    ''' <summary>
    ''' Resolved once in the shared type initializer. A throw here makes the type unusable from its
    ''' first use.
    ''' </summary>
    Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
        DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOSearchTextBox))

    Public Sub New()
        MyBase.New()
        Placeholder = "Search..."
    End Sub

    ''' <summary>
    ''' Chains to the parameterless constructor, so the default placeholder is already set when the
    ''' text, with null stored as empty, is assigned.
    ''' </summary>
    Public Sub New(text As String)
        Me.New()
        Me.Text = If(text, String.Empty)
    End Sub

    Public Shared Function [Default]() As DRAVOLIOSearchTextBox
        Return New DRAVOLIOSearchTextBox()
    End Function

    Public Shared Function Create(Optional text As String = Nothing) As DRAVOLIOSearchTextBox
        Return New DRAVOLIOSearchTextBox(If(text, String.Empty))
    End Function

    ''' <summary>
    ''' Converts origin plus size to edges, for example (0, 0, 200, 32) becomes left 0, top 0, right
    ''' 200, bottom 32. Width and height are not clamped.
    ''' </summary>
    Public Sub SetBounds(x As Single, y As Single, width As Single, height As Single)
        BoundsLogical = New SKRect(x, y, x + width, y + height)
    End Sub

    Public Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOSearchTextBox
        SetBounds(x, y, width, height)
        Return Me
    End Function

    Public Function WithText(value As String) As DRAVOLIOSearchTextBox
        Text = If(value, String.Empty)
        Return Me
    End Function

    Public Function WithPlaceholder(value As String) As DRAVOLIOSearchTextBox
        Placeholder = If(value, String.Empty)
        Return Me
    End Function

    ''' <summary>
    ''' Negative values are clamped to zero; other values are stored as given.
    ''' </summary>
    Public Function WithMaxLength(value As Integer) As DRAVOLIOSearchTextBox
        MaxLength = Math.Max(0, value)
        Return Me
    End Function

    Public Function AsReadOnly() As DRAVOLIOSearchTextBox
        [ReadOnly] = True
        Return Me
    End Function

    Public Function AsEditable() As DRAVOLIOSearchTextBox
        [ReadOnly] = False
        Return Me
    End Function

    Public Function WithValidation(state As DRAVOLIOTextValidationState, Optional message As String = Nothing) As DRAVOLIOSearchTextBox
        SetValidation(state, message)
        Return Me
    End Function

    Public Function WithoutValidation() As DRAVOLIOSearchTextBox
        ClearValidation()
        Return Me
    End Function

    Public Function ShowValidation(value As Boolean) As DRAVOLIOSearchTextBox
        ShowValidationIndicator = value
        Return Me
    End Function

    ''' <summary>
    ''' A null handler throws ArgumentNullException. The subscribed lambda hands the handler the
    ''' current Text rather than the event arguments, and it is not kept, so it cannot be removed
    ''' through this class.
    ''' </summary>
    Public Function OnTextChanged(handler As Action(Of String)) As DRAVOLIOSearchTextBox
        If handler Is Nothing Then
            Throw New ArgumentNullException(NameOf(handler))
        End If

        AddHandler TextChanged, Sub(sender, e) handler(Text)
        Return Me
    End Function

    ''' <summary>
    ''' Alias of OnTextChanged with the same null check, for callers that think in terms of the
    ''' search term.
    ''' </summary>
    Public Function OnSearchChanged(handler As Action(Of String)) As DRAVOLIOSearchTextBox
        Return OnTextChanged(handler)
    End Function

    Public Function FocusInput() As DRAVOLIOSearchTextBox
        FocusText()
        Return Me
    End Function

    Public Function SelectTextAll() As DRAVOLIOSearchTextBox
        SelectAll()
        Return Me
    End Function

    Public Function ClearSearch() As DRAVOLIOSearchTextBox
        Clear()
        Return Me
    End Function

    Protected Overrides ReadOnly Property HasLeftIcon As Boolean
        Get
            Return True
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

    ''' <summary>
    ''' Returns without drawing when the icon slot is 1 px or less in either dimension or when no
    ''' input theme is available, so a missing theme leaves the slot empty instead of throwing.
    ''' </summary>
    Protected Overrides Sub DrawLeftIcon(canvas As SKCanvas, iconRect As SKRect, dpi As Single)
        If canvas Is Nothing OrElse iconRect.Width <= 1.0F OrElse iconRect.Height <= 1.0F Then
            Return
        End If

        Dim ctx As ThemeContext = TryGetContext()
        If ctx Is Nothing OrElse ctx.InputTheme Is Nothing Then
            Return
        End If

        ' Enabled uses the placeholder colour at alpha 210 of 255; disabled uses the disabled text
        ' colour at alpha 180.
        Dim iconColor As SKColor = If(Enabled,
            ctx.InputTheme.Text.Placeholder.WithAlpha(CByte(210)),
            ctx.InputTheme.Text.Disabled.WithAlpha(CByte(180)))

        ' The icon rect is enlarged 1.28 times around the slot centre, so the glyph can extend
        ' past the slot edges. The dpi passes through PixelSnap.SafeDpi before use.
        DRAVOLIOIconPainter.Draw(
            New DRAVOLIOIconDrawContext(canvas, GrowCentered(iconRect, 1.28F), PixelSnap.SafeDpi(dpi), iconColor, DRAVOLIOIconStyle.Outline, Nothing),
            DRAVOLIOIconKind.Search)
    End Sub

    ''' <summary>
    ''' Only a left press requests focus; other buttons reach the base without it. The base's result
    ''' is returned unchanged in either case.
    ''' </summary>
    Protected Overrides Function OnMouseDown(ctx As ThemeContext, ptPx As SKPoint, button As Integer) As Boolean
        If button = CInt(MouseButtons.Left) Then
            RequestFocus()
        End If

        Return MyBase.OnMouseDown(ctx, ptPx, button)
    End Function

    ''' <summary>
    ''' Key down, key up and text input each request focus before delegating, so any keyboard event
    ''' routed to this control also pulls focus to it.
    ''' </summary>
    Protected Overrides Function OnKeyDown(ctx As ThemeContext, keyCode As Keys) As Boolean
        RequestFocus()
        Return MyBase.OnKeyDown(ctx, keyCode)
    End Function

    Protected Overrides Function OnKeyUp(ctx As ThemeContext, keyCode As Keys) As Boolean
        RequestFocus()
        Return MyBase.OnKeyUp(ctx, keyCode)
    End Function

    Protected Overrides Function OnTextInput(ctx As ThemeContext, text As String) As Boolean
        RequestFocus()
        Return MyBase.OnTextInput(ctx, text)
    End Function

    ''' <summary>
    ''' Scales a rect about its centre, and a zero or negative scale is treated as 1, returning the
    ''' same rect. Example: a 16 x 16 rect at (0, 0) with scale 1.28 becomes 20.48 wide, with left
    ''' and right edges at -2.24 and 18.24 around centre 8.
    ''' </summary>
    Private Shared Function GrowCentered(r As SKRect, scale As Single) As SKRect
        If scale <= 0F Then scale = 1.0F
        Dim w As Single = r.Width * scale
        Dim h As Single = r.Height * scale
        Return New SKRect(r.MidX - w / 2.0F, r.MidY - h / 2.0F, r.MidX + w / 2.0F, r.MidY + h / 2.0F)
    End Function

End Class
End Namespace
