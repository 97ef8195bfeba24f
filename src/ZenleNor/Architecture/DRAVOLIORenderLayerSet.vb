Namespace ZenleNor.Architecture
''' <summary>
''' Unordered set of layers. Adding a layer twice keeps one, so several resolver steps can add
''' FloatingChrome safely.
''' </summary>
Friend NotInheritable Class DRAVOLIORenderLayerSet

    Private ReadOnly _layers As New HashSet(Of DRAVOLIORenderLayer)()

    Friend Sub Add(layer As DRAVOLIORenderLayer)
        _layers.Add(layer)
    End Sub

    Friend Function Contains(layer As DRAVOLIORenderLayer) As Boolean
        Return _layers.Contains(layer)
    End Function

    Friend Function ToArray() As DRAVOLIORenderLayer()
        Return _layers.ToArray()
    End Function

    Friend ReadOnly Property Count As Integer
        Get
            Return _layers.Count
        End Get
    End Property

    Public Overrides Function ToString() As String
        If _layers.Count = 0 Then Return "<none>"

        Return String.Join(Of DRAVOLIORenderLayer)(", ", _layers)
    End Function
End Class
End Namespace
