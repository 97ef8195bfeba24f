Namespace ZenleNor.PropertyGrid
''' <summary>
''' Immutable summary of property states produced by the foundation
''' builder. It is the common inspection target for both sample tool state
''' and object-bound state, and it remains diagnostic/data-only for bridge
''' tests.
''' </summary>
Friend NotInheritable Class DRAVOLIOPropertyGridSnapshot

    Private ReadOnly _properties As IReadOnlyList(Of DRAVOLIOPropertyGridPropertyState)

    Friend Sub New(properties As IEnumerable(Of DRAVOLIOPropertyGridPropertyState))
        ' Null entries are dropped, so every count below sees only real states.
        Dim cleaned As New List(Of DRAVOLIOPropertyGridPropertyState)()
        If properties IsNot Nothing Then
            For Each p In properties
                If p IsNot Nothing Then cleaned.Add(p)
            Next
        End If
        ' The snapshot wraps its own list, so changes to the source sequence after construction do
        ' not show up here.
        _properties = New System.Collections.ObjectModel.ReadOnlyCollection(Of DRAVOLIOPropertyGridPropertyState)(cleaned)
    End Sub

    Friend ReadOnly Property Properties As IReadOnlyList(Of DRAVOLIOPropertyGridPropertyState)
        Get
            Return _properties
        End Get
    End Property

    Friend ReadOnly Property PropertyCount As Integer
        Get
            Return _properties.Count
        End Get
    End Property

    Friend ReadOnly Property CategoryCount As Integer
        Get
            ' Categories differing only in case, such as "Layout" and "layout", count once.
            Return _properties.Select(Function(item) item.Category).Distinct(StringComparer.OrdinalIgnoreCase).Count()
        End Get
    End Property

    Friend ReadOnly Property EditablePropertyCount As Integer
        Get
            Return _properties.Where(Function(item) item.IsEditable).Count()
        End Get
    End Property

    Friend ReadOnly Property HasBooleanEditing As Boolean
        Get
            ' Read-only Boolean rows do not count.
            Return _properties.Any(Function(item) item.IsEditable AndAlso item.Kind = DRAVOLIOPropertyGridValueKind.BooleanValue)
        End Get
    End Property

    Friend ReadOnly Property HasTextEditing As Boolean
        Get
            Return _properties.Any(Function(item) item.IsEditable AndAlso item.Kind = DRAVOLIOPropertyGridValueKind.Text)
        End Get
    End Property

    ' Readiness means enough metadata + one text editor target + one boolean
    ' editor target exist. It does not mean the production renderer can draw
    ' a class yet; that bridge is intentionally not completed in this step.
    Friend ReadOnly Property ReadyForObjectPropertyEditing As Boolean
        Get
            ' At least one row, one editable row and one category, plus editable text and Boolean rows.
            Return PropertyCount > 0 AndAlso EditablePropertyCount > 0 AndAlso CategoryCount > 0 AndAlso HasTextEditing AndAlso HasBooleanEditing
        End Get
    End Property

End Class
End Namespace
