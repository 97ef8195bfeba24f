Option Strict On
Option Explicit On
Option Infer On

Imports System

Namespace ZenleNor.Components
''' <summary>
''' Immutable segment definition: stable identity + display label.
''' The user-facing text may change later, while the stable identity
''' remains safe for storage and command/state routing.
''' </summary>
Public NotInheritable Class DRAVOLIOSegmentEntry

    ''' <summary>
    ''' Always trimmed and never empty.
    ''' </summary>
    Public ReadOnly Property Id As String

    ''' <summary>
    ''' User-facing display text.
    ''' </summary>
    Public ReadOnly Property Label As String

    ''' <summary>
    ''' Optional consumer payload attached to the segment.
    ''' </summary>
    Public ReadOnly Property Tag As Object

    ''' <summary>
    ''' Id and label are trimmed before they are stored. Nothing, empty or whitespace-only values
    ''' throw ArgumentException. Tag is stored as given and may be Nothing.
    ''' </summary>
    Public Sub New(id As String, label As String, Optional tag As Object = Nothing)

        Dim safeId As String = If(id, String.Empty).Trim()
        Dim safeLabel As String = If(label, String.Empty).Trim()

        If safeId.Length = 0 Then
            Throw New ArgumentException("Segment id cannot be empty.", NameOf(id))
        End If

        If safeLabel.Length = 0 Then
            Throw New ArgumentException("Segment label cannot be empty.", NameOf(label))
        End If

        Me.Id = safeId
        Me.Label = safeLabel
        Me.Tag = tag

    End Sub

End Class
End Namespace
