' Carries the result of applying a composition to event handlers as a success flag plus the layout
' diagnostics gathered for it.
Option Strict On
Option Explicit On

Imports System.ComponentModel

Namespace ZenleNor.Composition

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOCompositionAppliedEventArgs
        Inherits EventArgs

        Private _Succeeded As Boolean
        Private _Diagnostics As DRAVOLIOLayoutDiagnostic()

        Friend Sub New(succeeded As Boolean, diagnostics As DRAVOLIOLayoutDiagnostic())
            Me._Succeeded = succeeded
            ' A null array is stored as an empty one, so handlers can loop over Diagnostics
            ' without checking for Nothing.
            Me._Diagnostics = If(diagnostics, New DRAVOLIOLayoutDiagnostic() {})
        End Sub

        Friend ReadOnly Property Succeeded As Boolean
            Get
                Return Me._Succeeded
            End Get
        End Property

        Friend ReadOnly Property Diagnostics As DRAVOLIOLayoutDiagnostic()
            Get
                Return Me._Diagnostics
            End Get
        End Property

    End Class

End Namespace
