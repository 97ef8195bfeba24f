' Immutable click event data carrying the toolbar button's id and control; the Friend constructor
' stores a null id as an empty string, so Id never returns Nothing.
Imports ZenleNor.Controls

Namespace ZenleNor.Components

    Public NotInheritable Class DRAVOLIOToolbarButtonClickedEventArgs
        Inherits EventArgs

        Private ReadOnly _Id As String
        Private ReadOnly _Control As DRAVOLIOControlBase

        Friend Sub New(id As String, control As DRAVOLIOControlBase)

            _Id = If(id, String.Empty)
            _Control = control

        End Sub

        Public ReadOnly Property Id As String
            Get
                Return _Id
            End Get
        End Property

        Public ReadOnly Property Control As DRAVOLIOControlBase
            Get
                Return _Control
            End Get
        End Property

    End Class

End Namespace
