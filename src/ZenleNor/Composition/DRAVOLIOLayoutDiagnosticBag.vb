' Gathers layout diagnostics in the order they are reported during a layout pass. AddError and
' AddWarning build entries through the diagnostic's shared factories and pass them to Add.
' HasErrors scans the stored entries for Error severity. ToArray returns a copy, so entries added
' after the call do not show up in an array already handed out.
Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports System.Collections.Generic
Imports System.Linq

Namespace ZenleNor.Composition

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOLayoutDiagnosticBag

        Private ReadOnly _items As List(Of DRAVOLIOLayoutDiagnostic)

        Public Sub New()
            Me._items = New List(Of DRAVOLIOLayoutDiagnostic)
        End Sub

        Friend ReadOnly Property Count As Integer
            Get
                Return Me._items.Count
            End Get
        End Property

        Friend ReadOnly Property HasErrors As Boolean
            Get
                ' Becomes True as soon as one stored entry has Error severity. Warnings alone, or
                ' an empty bag, give False.
                Return Me._items.Any(Function(d) d IsNot Nothing AndAlso d.Severity = DRAVOLIOLayoutDiagnosticSeverity.Error)
            End Get
        End Property

        Friend Sub Add(diagnostic As DRAVOLIOLayoutDiagnostic)
            ' Nothing is dropped without any error, so Count counts only real entries.
            If diagnostic Is Nothing Then Return
            Me._items.Add(diagnostic)
        End Sub

        Friend Sub AddError(code As String, message As String, Optional detail As String = "")
            Me.Add(DRAVOLIOLayoutDiagnostic.Error(code, message, detail))
        End Sub

        Friend Sub AddWarning(code As String, message As String, Optional detail As String = "")
            Me.Add(DRAVOLIOLayoutDiagnostic.Warning(code, message, detail))
        End Sub

        Friend Function ToArray() As DRAVOLIOLayoutDiagnostic()
            Return Me._items.ToArray()
        End Function

    End Class

End Namespace
