' Builds a report definition from a title, optional header and footer text, an ordered list of
' paragraphs and a list of tables. Instances come only from Create, and the With and Add methods
' return the same instance so calls can be chained. Every text input goes through the column
' class's NormalizeText, so null becomes empty and outer whitespace is trimmed. The collection
' properties return read-only copies taken at the time of the call. IsValid requires a non-empty
' title, at least one paragraph or table, and every table valid by its own rules.
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Linq

Namespace ZenleNor.Reporting

''' <summary>
''' Simple document report definition used by the print preview and PDF foundation.
''' </summary>
Friend NotInheritable Class DRAVOLIOReportDocument

    Private ReadOnly _paragraphs As New List(Of String)()
    Private ReadOnly _tables As New List(Of DRAVOLIOReportTable)()

    Private Sub New(title As String)
        Me.Title = DRAVOLIOReportTableColumn.NormalizeText(title)
        Me.HeaderText = String.Empty
        Me.FooterText = String.Empty
    End Sub

    Friend ReadOnly Property Title As String
    Friend Property HeaderText As String
    Friend Property FooterText As String

    Friend ReadOnly Property Paragraphs As IReadOnlyList(Of String)
        Get
            ' The list is copied before it is wrapped, so a caller holding the result does not see
            ' later AddParagraph calls.
            Return New ReadOnlyCollection(Of String)(_paragraphs.ToList())
        End Get
    End Property

    Friend ReadOnly Property Tables As IReadOnlyList(Of DRAVOLIOReportTable)
        Get
            Return New ReadOnlyCollection(Of DRAVOLIOReportTable)(_tables.ToList())
        End Get
    End Property

    Friend ReadOnly Property ParagraphCount As Integer
        Get
            Return _paragraphs.Count
        End Get
    End Property

    Friend ReadOnly Property TableReportCount As Integer
        Get
            Return _tables.Count
        End Get
    End Property

    Friend ReadOnly Property HasHeader As Boolean
        Get
            Return HeaderText.Length > 0
        End Get
    End Property

    Friend ReadOnly Property HasFooter As Boolean
        Get
            Return FooterText.Length > 0
        End Get
    End Property

    Friend ReadOnly Property HasContent As Boolean
        Get
            Return _paragraphs.Count > 0 OrElse _tables.Count > 0
        End Get
    End Property

    Friend ReadOnly Property IsValid As Boolean
        Get
            ' A document with only paragraphs passes, because All over an empty table list returns
            ' True.
            Return Title.Length > 0 AndAlso
                   HasContent AndAlso
                   _tables.All(Function(table) table IsNot Nothing AndAlso table.IsValid)
        End Get
    End Property

    Friend Function WithHeader(text As String) As DRAVOLIOReportDocument
        HeaderText = DRAVOLIOReportTableColumn.NormalizeText(text)
        Return Me
    End Function

    Friend Function WithFooter(text As String) As DRAVOLIOReportDocument
        FooterText = DRAVOLIOReportTableColumn.NormalizeText(text)
        Return Me
    End Function

    Friend Function AddParagraph(text As String) As DRAVOLIOReportDocument
        Dim normalized As String = DRAVOLIOReportTableColumn.NormalizeText(text)
        ' Null or whitespace-only text is dropped silently, so AddParagraph("  ") leaves
        ' ParagraphCount unchanged.
        If normalized.Length > 0 Then _paragraphs.Add(normalized)
        Return Me
    End Function

    Friend Function AddTableReport(table As DRAVOLIOReportTable) As DRAVOLIOReportDocument
        ' A null table throws, unlike blank paragraphs. Tables are stored without an IsValid
        ' check, so a bad table shows up only in the document's IsValid.
        If table Is Nothing Then Throw New ArgumentNullException(NameOf(table))
        _tables.Add(table)
        Return Me
    End Function

    Friend Shared Function Create(title As String) As DRAVOLIOReportDocument
        Return New DRAVOLIOReportDocument(title)
    End Function
End Class

End Namespace
