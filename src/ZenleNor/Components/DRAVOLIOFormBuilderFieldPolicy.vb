' Stateless rules that clean up form field input before the builder stores it. Text is trimmed,
' replaced by a fallback when blank, and cut to a per-purpose maximum length. Enum values outside
' their declared members are mapped to defaults, and the required flag and the Required state are
' kept in step with each other. The issue and validation checks read values through the same
' normalizers, so a field is judged the way it would be stored.
Namespace ZenleNor.Components
    Friend NotInheritable Class DRAVOLIOFormBuilderFieldPolicy
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Character caps passed to NormalizeText; e.g. a label longer than 80 characters keeps
        ''' only its first 80.
        ''' </summary>
        Friend Const MaxLabelLength As Integer = 80
        Friend Const MaxValueLength As Integer = 160
        Friend Const MaxHelperLength As Integer = 180

        Friend Shared Function NormalizeLabel(label As String) As String
            Return NormalizeText(label, "Field", MaxLabelLength)
        End Function

        Friend Shared Function NormalizeValueText(valueText As String, kind As DRAVOLIODataFormFieldKind) As String
            Return NormalizeText(valueText, String.Empty, MaxValueLength)
        End Function

        Friend Shared Function NormalizeHelperText(helperText As String) As String
            Return NormalizeText(helperText, String.Empty, MaxHelperLength)
        End Function

        Friend Shared Function NormalizeKind(kind As DRAVOLIODataFormFieldKind) As DRAVOLIODataFormFieldKind
            ' Values cast from undefined integers become Custom instead of passing through.
            If [Enum].IsDefined(GetType(DRAVOLIODataFormFieldKind), kind) Then Return kind
            Return DRAVOLIODataFormFieldKind.Custom
        End Function

        Friend Shared Function NormalizeRequired(required As Boolean, state As DRAVOLIODataFormFieldState) As Boolean
            Return required OrElse state = DRAVOLIODataFormFieldState.Required
        End Function

        ''' <summary>
        ''' An undefined state first becomes Normal, so a required field with a bad state ends up
        ''' Required. Only Normal is upgraded; Warning, Error and any other defined state are kept
        ''' even when required is True.
        ''' </summary>
        Friend Shared Function NormalizeState(state As DRAVOLIODataFormFieldState, required As Boolean) As DRAVOLIODataFormFieldState
            Dim normalized = state
            If Not [Enum].IsDefined(GetType(DRAVOLIODataFormFieldState), normalized) Then
                normalized = DRAVOLIODataFormFieldState.Normal
            End If
            If required AndAlso normalized = DRAVOLIODataFormFieldState.Normal Then
                Return DRAVOLIODataFormFieldState.Required
            End If
            Return normalized
        End Function

        Friend Shared Function FormatToggleValue(checked As Boolean) As String
            Return If(checked, "On", "Off")
        End Function

        ''' <summary>
        ''' Kind is normalized before matching, so an undefined kind falls through to the dash, as
        ''' Text, Date and Custom do.
        ''' </summary>
        Friend Shared Function ResolveEmptyValuePlaceholder(kind As DRAVOLIODataFormFieldKind) As String
            Select Case NormalizeKind(kind)
                Case DRAVOLIODataFormFieldKind.Toggle
                    Return "Off"
                Case DRAVOLIODataFormFieldKind.Tags
                    Return "No tags"
                Case DRAVOLIODataFormFieldKind.Selection
                    Return "Not selected"
                Case Else
                    Return "—"
            End Select
        End Function

        Friend Shared Function IsIssueState(state As DRAVOLIODataFormFieldState) As Boolean
            Return state = DRAVOLIODataFormFieldState.Warning OrElse state = DRAVOLIODataFormFieldState.Error
        End Function

        Friend Shared Function HasValidationSignal(state As DRAVOLIODataFormFieldState, required As Boolean, helperText As String) As Boolean
            ' True when the field is required by flag or by state, is in Warning or Error, or has
            ' helper text left after trimming; whitespace-only helper text does not count.
            Return NormalizeRequired(required, state) OrElse IsIssueState(state) OrElse NormalizeHelperText(helperText).Length > 0
        End Function

        ''' <summary>
        ''' Null value and null fallback are both treated as empty. The fallback is trimmed and used
        ''' as is, and a zero or negative maxLength disables truncation. E.g. value "   " with
        ''' fallback "Field" gives "Field".
        ''' </summary>
        Friend Shared Function NormalizeText(value As String, fallback As String, maxLength As Integer) As String
            Dim normalized = (If(value, String.Empty)).Trim()
            If normalized.Length = 0 Then normalized = (If(fallback, String.Empty)).Trim()
            If maxLength > 0 AndAlso normalized.Length > maxLength Then normalized = normalized.Substring(0, maxLength)
            Return normalized
        End Function
    End Class
End Namespace
