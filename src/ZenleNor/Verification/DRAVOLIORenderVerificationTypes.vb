' Holds the descriptions used by render verification: scenarios that fix a component, state,
' theme, DPI scale and pixel size; targets that group scenarios; and findings with a severity.
' Constructors normalize their input instead of rejecting it, since strings are trimmed and
' Nothing becomes empty. Validity is reported afterwards through IsValid rather than enforced at
' construction.
Option Strict On
Option Explicit On

Namespace ZenleNor.Verification
Friend NotInheritable Class DRAVOLIORenderVerificationScenario

    ''' <summary>
    ''' Accepts any values without checking them; IsValid later tells whether they are usable.
    ''' </summary>
    Friend Sub New(id As String,
                   componentKey As String,
                   displayName As String,
                   stateKey As String,
                   themeKey As String,
                   dpiScale As Single,
                   widthPx As Integer,
                   heightPx As Integer,
                   Optional tags As IEnumerable(Of String) = Nothing)
        Me.Id = (If(id, String.Empty)).Trim()
        Me.ComponentKey = (If(componentKey, String.Empty)).Trim()
        Me.DisplayName = (If(displayName, String.Empty)).Trim()
        Me.StateKey = (If(stateKey, String.Empty)).Trim()
        Me.ThemeKey = (If(themeKey, String.Empty)).Trim()
        Me.DpiScale = dpiScale
        Me.WidthPx = widthPx
        Me.HeightPx = heightPx

        If tags Is Nothing Then
            Me._tags = Array.Empty(Of String)()
        Else
            ' Drops blank tags, trims the rest, and removes case-insensitive duplicates while
            ' keeping the first spelling. For example, " Dark ", "dark" and "" become just "Dark".
            Me._tags = tags _
                .Where(Function(tag) Not String.IsNullOrWhiteSpace(tag)) _
                .Select(Function(tag) tag.Trim()) _
                .Distinct(StringComparer.OrdinalIgnoreCase) _
                .ToArray()
        End If
    End Sub

    Private ReadOnly _tags As IReadOnlyList(Of String)

    Friend ReadOnly Property Id As String
    Friend ReadOnly Property ComponentKey As String
    Friend ReadOnly Property DisplayName As String
    Friend ReadOnly Property StateKey As String
    Friend ReadOnly Property ThemeKey As String
    Friend ReadOnly Property DpiScale As Single
    Friend ReadOnly Property WidthPx As Integer
    Friend ReadOnly Property HeightPx As Integer

    Friend ReadOnly Property Tags As IReadOnlyList(Of String)
        Get
            Return _tags
        End Get
    End Property

    ''' <summary>
    ''' DisplayName and Tags are not required. DpiScale must be strictly positive, so 0, negative
    ''' values and NaN all fail.
    ''' </summary>
    Friend ReadOnly Property IsValid As Boolean
        Get
            Return Not String.IsNullOrWhiteSpace(Id) AndAlso
                   Not String.IsNullOrWhiteSpace(ComponentKey) AndAlso
                   Not String.IsNullOrWhiteSpace(StateKey) AndAlso
                   Not String.IsNullOrWhiteSpace(ThemeKey) AndAlso
                   DpiScale > 0.0F AndAlso
                   WidthPx > 0 AndAlso
                   HeightPx > 0
        End Get
    End Property

    ''' <summary>
    ''' Uses invariant culture, so a scale of 1.5 prints as "1.5" in every locale; DisplayName, size
    ''' and tags are left out.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Id & " [" & ComponentKey & ", " & StateKey & ", " & ThemeKey &
               ", dpi=" & DpiScale.ToString(Globalization.CultureInfo.InvariantCulture) & "]"
    End Function

End Class

''' <summary>
''' Nothing scenarios are dropped and a Nothing sequence gives an empty target. Scenarios exposes
''' the internal list typed as read-only.
''' </summary>
Friend NotInheritable Class DRAVOLIORenderVerificationTarget

    Private ReadOnly _scenarios As List(Of DRAVOLIORenderVerificationScenario)

    Friend Sub New(id As String,
                   displayName As String,
                   scenarios As IEnumerable(Of DRAVOLIORenderVerificationScenario))
        Me.Id = (If(id, String.Empty)).Trim()
        Me.DisplayName = (If(displayName, String.Empty)).Trim()
        Me._scenarios = New List(Of DRAVOLIORenderVerificationScenario)()

        If scenarios IsNot Nothing Then
            Me._scenarios.AddRange(scenarios.Where(Function(scenario) scenario IsNot Nothing))
        End If
    End Sub

    Friend ReadOnly Property Id As String
    Friend ReadOnly Property DisplayName As String

    Friend ReadOnly Property Scenarios As IReadOnlyList(Of DRAVOLIORenderVerificationScenario)
        Get
            Return _scenarios
        End Get
    End Property

    Friend ReadOnly Property ScenarioCount As Integer
        Get
            Return _scenarios.Count
        End Get
    End Property

End Class

Friend NotInheritable Class DRAVOLIORenderVerificationFinding

    Friend Sub New(code As String,
                   message As String,
                   severity As DRAVOLIORenderVerificationFindingSeverity)
        Me.Code = (If(code, String.Empty)).Trim()
        Me.Message = (If(message, String.Empty)).Trim()
        Me.Severity = severity
    End Sub

    Friend ReadOnly Property Code As String
    Friend ReadOnly Property Message As String
    Friend ReadOnly Property Severity As DRAVOLIORenderVerificationFindingSeverity

    ''' <summary>
    ''' Only Error counts as blocking; any other severity does not.
    ''' </summary>
    Friend ReadOnly Property IsBlocking As Boolean
        Get
            Return Severity = DRAVOLIORenderVerificationFindingSeverity.Error
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return Severity.ToString() & ": " & Code & " - " & Message
    End Function

End Class
End Namespace
