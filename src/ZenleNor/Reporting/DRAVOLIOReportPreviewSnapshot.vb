' Captures the result of preparing a report print preview: the title, status, pages, table report
' count and message. It also derives readiness checks from those pages. The constructor normalizes
' its input: text goes through NormalizeText, Nothing pages are dropped, and a negative count
' becomes 0. The coverage properties query each page's ElementCount, HasHeader, HasFooter,
' HasTableReport and IsValid. ReadyForSimplePrintableReports then combines these with a Ready
' status and a non-empty title. Failed builds a snapshot with no pages, so its coverage checks
' come out False.
Namespace ZenleNor.Reporting
Friend NotInheritable Class DRAVOLIOReportPreviewSnapshot
    Private ReadOnly _pages As IReadOnlyList(Of DRAVOLIOReportPrintablePage)
    Private _DocumentTitle As String
    Private _Status As DRAVOLIOReportPrintStatus
    Private _TableReportCount As Integer
    Private _Message As String

    Friend Sub New(documentTitle As String,
                   status As DRAVOLIOReportPrintStatus,
                   pages As IEnumerable(Of DRAVOLIOReportPrintablePage),
                   tableReportCount As Integer,
                   message As String)
        _DocumentTitle = DRAVOLIOReportTableColumn.NormalizeText(documentTitle)
        _Status = status
        ' NormalizePages copies the pages into a new list that only this wrapper can reach. Later
        ' changes to the caller's sequence therefore do not alter the snapshot.
        _pages = New ObjectModel.ReadOnlyCollection(Of DRAVOLIOReportPrintablePage)(NormalizePages(pages))
        ' Clamps the count, so -3 becomes 0 and 4 stays 4.
        _TableReportCount = If(tableReportCount < 0, 0, tableReportCount)
        _Message = DRAVOLIOReportTableColumn.NormalizeText(message)
    End Sub

    Friend ReadOnly Property DocumentTitle As String
        Get
            Return _DocumentTitle
        End Get
    End Property

    Friend ReadOnly Property Status As DRAVOLIOReportPrintStatus
        Get
            Return _Status
        End Get
    End Property

    Friend ReadOnly Property TableReportCount As Integer
        Get
            Return _TableReportCount
        End Get
    End Property

    Friend ReadOnly Property Message As String
        Get
            Return _Message
        End Get
    End Property

    Friend ReadOnly Property Pages As IReadOnlyList(Of DRAVOLIOReportPrintablePage)
        Get
            Return _pages
        End Get
    End Property

    Friend ReadOnly Property PageCount As Integer
        Get
            Return _pages.Count
        End Get
    End Property

    ''' <summary>
    ''' Recomputes the sum over the pages on every read. For example, pages with 3 and 5 elements
    ''' give 8.
    ''' </summary>
    Friend ReadOnly Property ElementCount As Integer
        Get
            Return _pages.Sum(Function(page) page.ElementCount)
        End Get
    End Property

    ''' <summary>
    ''' The explicit Count check makes an empty page list give False, instead of the True that All
    ''' returns for an empty sequence.
    ''' </summary>
    Friend ReadOnly Property HasHeaderFooterCoverage As Boolean
        Get
            Return _pages.Count > 0 AndAlso _pages.All(Function(page) page.HasHeader AndAlso page.HasFooter)
        End Get
    End Property

    ''' <summary>
    ''' Needs both a positive declared count and at least one page with a table element. A count of
    ''' 2 with no table page gives False.
    ''' </summary>
    Friend ReadOnly Property HasTableReportCoverage As Boolean
        Get
            Return TableReportCount > 0 AndAlso _pages.Any(Function(page) page.HasTableReport)
        End Get
    End Property

    ''' <summary>
    ''' Requires at least one page, every page valid, and at least one element in total.
    ''' </summary>
    Friend ReadOnly Property HasPrintPreviewFacts As Boolean
        Get
            Return _pages.Count > 0 AndAlso _pages.All(Function(page) page.IsValid) AndAlso ElementCount > 0
        End Get
    End Property

    ''' <summary>
    ''' Constant True, so this condition never blocks readiness.
    ''' </summary>
    Friend ReadOnly Property PdfExportDeferred As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Every condition must hold. One page missing a header or footer makes the whole result False.
    ''' </summary>
    Friend ReadOnly Property ReadyForSimplePrintableReports As Boolean
        Get
            Return Status = DRAVOLIOReportPrintStatus.Ready AndAlso DocumentTitle.Length > 0 AndAlso HasPrintPreviewFacts AndAlso HasHeaderFooterCoverage AndAlso HasTableReportCoverage AndAlso PdfExportDeferred
        End Get
    End Property

    ''' <summary>
    ''' With zero pages, HasPrintPreviewFacts is False, so readiness is False whatever status is
    ''' passed in.
    ''' </summary>
    Friend Shared Function Failed(documentTitle As String, status As DRAVOLIOReportPrintStatus, message As String) As DRAVOLIOReportPreviewSnapshot
        Return New DRAVOLIOReportPreviewSnapshot(documentTitle, status, New DRAVOLIOReportPrintablePage() {}, 0, message)
    End Function

    Private Shared Function NormalizePages(pages As IEnumerable(Of DRAVOLIOReportPrintablePage)) As List(Of DRAVOLIOReportPrintablePage)
        Dim normalized As New List(Of DRAVOLIOReportPrintablePage)()

        ' A Nothing sequence yields an empty list rather than an exception.
        If pages Is Nothing Then Return normalized

        For Each pageItem As DRAVOLIOReportPrintablePage In pages
            If pageItem IsNot Nothing Then normalized.Add(pageItem)
        Next

        Return normalized
    End Function

End Class
End Namespace
