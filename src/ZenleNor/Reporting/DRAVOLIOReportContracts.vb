' Report contracts: page orientation, the kinds of element a printed page lays out, and the status
' of a print request.
Namespace ZenleNor.Reporting

    Friend Enum DRAVOLIOReportPageOrientation
        Portrait = 0
        Landscape = 1
    End Enum

    Friend Enum DRAVOLIOReportPrintElementKind
        Header = 0
        Footer = 1
        PageTitle = 2
        Paragraph = 3
        TableTitle = 4
        TableHeaderCell = 5
        TableCell = 6
        PageNumber = 7
    End Enum

    ''' <summary>
    ''' MissingDocument is 0, so an unset status reads as MissingDocument; Ready has the highest
    ''' value.
    ''' </summary>
    Friend Enum DRAVOLIOReportPrintStatus
        MissingDocument = 0
        MissingTitle = 1
        MissingPageSettings = 2
        MissingContent = 3
        InvalidTable = 4
        EmptyPreview = 5
        Ready = 6
    End Enum

End Namespace
