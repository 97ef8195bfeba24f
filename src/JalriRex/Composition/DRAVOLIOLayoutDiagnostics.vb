' Defines how layout problems are reported. Code running during an apply adds
' DRAVOLIOLayoutDiagnostic entries to a DRAVOLIOLayoutDiagnosticBag, and the bag decides whether
' that apply failed by checking for any Error entry. The runtime then copies the bag with ToArray
' into its stored result and into the DRAVOLIOCompositionAppliedEventArgs passed to Applied
' handlers. Because diagnostics are immutable and every array handed out is a copy, a snapshot
' given to a handler cannot be changed by later applies.
Option Strict On
Option Explicit On

Namespace JalriRex.Composition
''' <summary>
''' The values are explicit, and the names are what ToString writes, for example "Error".
''' </summary>
Public Enum DRAVOLIOLayoutDiagnosticSeverity
    Info = 0
    Warning = 1
    [Error] = 2
End Enum

''' <summary>
''' Immutable. Strings are never Nothing: a Nothing code becomes "DRAVOLIOLayout.Unknown", and a
''' Nothing message or detail becomes "".
''' </summary>
Public NotInheritable Class DRAVOLIOLayoutDiagnostic

    Public ReadOnly Property Severity As DRAVOLIOLayoutDiagnosticSeverity
        Get
            Return _Severity
        End Get
    End Property
    Private _Severity As DRAVOLIOLayoutDiagnosticSeverity

    Public ReadOnly Property Code As String
        Get
            Return _Code
        End Get
    End Property
    Private _Code As String

    Public ReadOnly Property Message As String
        Get
            Return _Message
        End Get
    End Property
    Private _Message As String

    Public ReadOnly Property Detail As String
        Get
            Return _Detail
        End Get
    End Property
    Private _Detail As String

    ''' <summary>
    ''' Severity is stored unchecked, while all three strings are normalized so they are never
    ''' Nothing.
    ''' </summary>
    Public Sub New(ByVal severity As DRAVOLIOLayoutDiagnosticSeverity,
                   ByVal code As String,
                   ByVal message As String,
                   Optional ByVal detail As String = "")
        _Severity = severity
        _Code = If(code, "DRAVOLIOLayout.Unknown")
        _Message = If(message, "")
        _Detail = If(detail, "")
    End Sub

    ''' <summary>
    ''' Bracketed because Error is a Visual Basic keyword.
    ''' </summary>
    Public Shared Function [Error](ByVal code As String, ByVal message As String, Optional ByVal detail As String = "") As DRAVOLIOLayoutDiagnostic
        Return New DRAVOLIOLayoutDiagnostic(DRAVOLIOLayoutDiagnosticSeverity.Error, code, message, detail)
    End Function

    Public Shared Function Warning(ByVal code As String, ByVal message As String, Optional ByVal detail As String = "") As DRAVOLIOLayoutDiagnostic
        Return New DRAVOLIOLayoutDiagnostic(DRAVOLIOLayoutDiagnosticSeverity.Warning, code, message, detail)
    End Function

    ''' <summary>
    ''' The detail is appended after a space only when it has visible text, e.g. "Error:
    ''' DRAVOLIOLayout.NullChild - A layout child was Nothing and was ignored. Node=X;
    ''' ChildIndex=1".
    ''' </summary>
    Public Overrides Function ToString() As String
        ' A detail that is empty or whitespace-only is left out, so detail "  " gives "Warning:
        ' Code - Message" with no trailing space.
        If String.IsNullOrWhiteSpace(Detail) Then
            Return Severity.ToString() & ": " & Code & " - " & Message
        End If
        Return Severity.ToString() & ": " & Code & " - " & Message & " " & Detail
    End Function

End Class

''' <summary>
''' Collects the diagnostics for one apply. The runtime creates a new bag for each operation rather
''' than reusing one.
''' </summary>
Public NotInheritable Class DRAVOLIOLayoutDiagnosticBag

    Private ReadOnly _items As New List(Of DRAVOLIOLayoutDiagnostic)()

    Public ReadOnly Property Count As Integer
        Get
            Return _items.Count
        End Get
    End Property

    Public ReadOnly Property HasErrors As Boolean
        Get
            ' Only Error severity counts, so a bag holding only warnings or info entries reports
            ' False.
            Return _items.Any(Function(d) d IsNot Nothing AndAlso d.Severity = DRAVOLIOLayoutDiagnosticSeverity.Error)
        End Get
    End Property

    Public Sub Add(ByVal diagnostic As DRAVOLIOLayoutDiagnostic)
        ' Nothing is ignored, so Count only counts real entries.
        If diagnostic Is Nothing Then Return
        _items.Add(diagnostic)
    End Sub

    Public Sub AddError(ByVal code As String, ByVal message As String, Optional ByVal detail As String = "")
        Add(DRAVOLIOLayoutDiagnostic.[Error](code, message, detail))
    End Sub

    Public Sub AddWarning(ByVal code As String, ByVal message As String, Optional ByVal detail As String = "")
        Add(DRAVOLIOLayoutDiagnostic.Warning(code, message, detail))
    End Sub

    ''' <summary>
    ''' Returns a new array, so entries added later do not appear in an earlier snapshot.
    ''' </summary>
    Public Function ToArray() As DRAVOLIOLayoutDiagnostic()
        Return _items.ToArray()
    End Function

End Class

Public NotInheritable Class DRAVOLIOCompositionAppliedEventArgs
    Inherits EventArgs

    Public ReadOnly Property Succeeded As Boolean
        Get
            Return _Succeeded
        End Get
    End Property
    Private _Succeeded As Boolean

    Public ReadOnly Property Diagnostics As DRAVOLIOLayoutDiagnostic()
        Get
            Return _Diagnostics
        End Get
    End Property
    Private _Diagnostics As DRAVOLIOLayoutDiagnostic()

    Public Sub New(ByVal succeeded As Boolean, ByVal diagnostics As DRAVOLIOLayoutDiagnostic())
        _Succeeded = succeeded
        ' A Nothing array becomes an empty one, so handlers can loop over Diagnostics without a
        ' null check.
        _Diagnostics = If(diagnostics, New DRAVOLIOLayoutDiagnostic() {})
    End Sub

End Class
End Namespace
