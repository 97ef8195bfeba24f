' Represents one page of a printable report: a page number, page settings and a read-only list of
' elements. The snapshot's coverage and validity checks use its query properties. The constructor
' repairs bad input: a non-positive page number becomes 1, missing settings fall back to
' A4Portrait(), and Nothing elements are dropped.
Namespace ZenleNor.Reporting
Friend NotInheritable Class DRAVOLIOReportPrintablePage
    Private _PageNumber As Integer
    Private _Settings As DRAVOLIOReportPageSettings
    Private ReadOnly _elements As IReadOnlyList(Of DRAVOLIOReportPrintElement)

    Friend Sub New(pageNumber As Integer, settings As DRAVOLIOReportPageSettings, elements As IEnumerable(Of DRAVOLIOReportPrintElement))
        ' A value of 0 or -5 becomes 1, while 3 stays 3.
        _PageNumber = If(pageNumber <= 0, 1, pageNumber)
        _Settings = If(settings, DRAVOLIOReportPageSettings.A4Portrait())
        ' The element list is a private copy wrapped read-only, so callers cannot add or remove
        ' elements after construction.
        _elements = New ObjectModel.ReadOnlyCollection(Of DRAVOLIOReportPrintElement)(NormalizeElements(elements))
    End Sub

    Friend ReadOnly Property PageNumber As Integer
        Get
            Return _PageNumber
        End Get
    End Property

    Friend ReadOnly Property Settings As DRAVOLIOReportPageSettings
        Get
            Return _Settings
        End Get
    End Property

    Friend ReadOnly Property Elements As IReadOnlyList(Of DRAVOLIOReportPrintElement)
        Get
            Return _elements
        End Get
    End Property

    Friend ReadOnly Property ElementCount As Integer
        Get
            Return _elements.Count
        End Get
    End Property

    Friend ReadOnly Property HasHeader As Boolean
        Get
            Return _elements.Any(Function(elementItem) elementItem.Kind = DRAVOLIOReportPrintElementKind.Header)
        End Get
    End Property

    Friend ReadOnly Property HasFooter As Boolean
        Get
            ' Either a Footer or a PageNumber element satisfies the footer check, so a page with
            ' only a page number counts as footed.
            Return _elements.Any(Function(elementItem) elementItem.Kind = DRAVOLIOReportPrintElementKind.Footer OrElse elementItem.Kind = DRAVOLIOReportPrintElementKind.PageNumber)
        End Get
    End Property

    ''' <summary>
    ''' Each element decides through IsTableElement whether it belongs to a table.
    ''' </summary>
    Friend ReadOnly Property HasTableReport As Boolean
        Get
            Return _elements.Any(Function(elementItem) elementItem.IsTableElement)
        End Get
    End Property

    Friend ReadOnly Property IsValid As Boolean
        Get
            ' A page with no elements is invalid even when its settings are valid. One invalid
            ' element invalidates the whole page.
            Return Settings IsNot Nothing AndAlso Settings.IsValid AndAlso _elements.Count > 0 AndAlso _elements.All(Function(elementItem) elementItem IsNot Nothing AndAlso elementItem.IsValid)
        End Get
    End Property

    ''' <summary>
    ''' A Nothing input gives an empty list, which later makes IsValid False for that page.
    ''' </summary>
    Private Shared Function NormalizeElements(elements As IEnumerable(Of DRAVOLIOReportPrintElement)) As List(Of DRAVOLIOReportPrintElement)
        Dim normalized As New List(Of DRAVOLIOReportPrintElement)()

        If elements Is Nothing Then Return normalized

        For Each elementItem As DRAVOLIOReportPrintElement In elements
            If elementItem IsNot Nothing Then normalized.Add(elementItem)
        Next

        Return normalized
    End Function
End Class
End Namespace
