Imports System.Reflection

Namespace ZenleNor.PropertyGrid
''' <summary>
''' Inspects a normal .NET object and returns foundation property states.
''' This is the bridge from ordinary object properties to DRAVOLIO PropertyGrid
''' state. It keeps the public-property metadata, but does not create
''' visible list rows or editors.
''' </summary>
Friend NotInheritable Class DRAVOLIOPropertyGridObjectInspector

    Private Sub New()
    End Sub

    Friend Shared Function Inspect(source As Object) As IReadOnlyList(Of DRAVOLIOPropertyGridPropertyState)
        Dim result As New List(Of DRAVOLIOPropertyGridPropertyState)()
        ' Nothing gives an empty list, not an exception.
        If source Is Nothing Then Return result

        Dim sourceType As Type = source.GetType()
        Dim fallbackCategory As String = DRAVOLIOPropertyGridText.Normalize(sourceType.Name, "Object")
        Dim infos() As PropertyInfo = sourceType.GetProperties(BindingFlags.Instance Or BindingFlags.Public)
        ' Sorting by name ignoring case keeps row order stable between runs.
        For Each info In infos.OrderBy(Function(item) item.Name, StringComparer.OrdinalIgnoreCase)
            ' Indexers and properties without a public getter are skipped, since the row reads
            ' them with no index arguments.
            If info Is Nothing OrElse Not info.CanRead OrElse info.GetIndexParameters().Length > 0 OrElse info.GetGetMethod(False) Is Nothing Then Continue For
            ' All rows share one fallback category: the type name.
            result.Add(DRAVOLIOPropertyGridPropertyState.CreateBound(source, info, fallbackCategory))
        Next

        ' The grid starts a header at each change of category, so rows are grouped by category;
        ' the sort is stable and keeps names in order inside each group.
        Return result.OrderBy(Function(item) item.Category, StringComparer.OrdinalIgnoreCase).ToList()
    End Function

End Class
End Namespace
