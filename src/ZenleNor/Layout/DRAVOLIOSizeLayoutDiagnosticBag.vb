' Collects layout diagnostics in the order they are added. AddInfo, AddWarning and AddError all
' route through one private Add, and Items and HasErrors read the collected list back.
Namespace ZenleNor.Layout
    Friend NotInheritable Class DRAVOLIOSizeLayoutDiagnosticBag
        Private ReadOnly _items As List(Of DRAVOLIOSizeLayoutDiagnostic)

        Public Sub New()
            _items = New List(Of DRAVOLIOSizeLayoutDiagnostic)()
        End Sub

        Friend Sub AddInfo(code As String, message As String, Optional detail As String = "")
            Add(DRAVOLIOSizeLayoutDiagnosticSeverity.Info, code, message, detail)
        End Sub

        Friend Sub AddWarning(code As String, message As String, Optional detail As String = "")
            Add(DRAVOLIOSizeLayoutDiagnosticSeverity.Warning, code, message, detail)
        End Sub

        Friend Sub AddError(code As String, message As String, Optional detail As String = "")
            Add(DRAVOLIOSizeLayoutDiagnosticSeverity.Error, code, message, detail)
        End Sub

        Private Sub Add(severity As DRAVOLIOSizeLayoutDiagnosticSeverity, code As String, message As String, detail As String)
            _items.Add(New DRAVOLIOSizeLayoutDiagnostic(severity, code, message, detail))
        End Sub

        ''' <summary>
        ''' Each read copies the list into a new array, so callers get a snapshot that later adds do
        ''' not change.
        ''' </summary>
        Friend ReadOnly Property Items As DRAVOLIOSizeLayoutDiagnostic()
            Get
                Return _items.ToArray()
            End Get
        End Property

        Friend ReadOnly Property HasErrors As Boolean
            Get
                ' Only Error severity counts, so any number of Info or Warning entries still gives
                ' False.
                Return _items.Any(Function(item) item IsNot Nothing AndAlso item.Severity = DRAVOLIOSizeLayoutDiagnosticSeverity.Error)
            End Get
        End Property

    End Class

End Namespace
