' Wraps a resolved layer set and rejects a null one. It keeps a reference to the caller's set
' rather than a copy, and passes membership tests and text output to that set.
Namespace ZenleNor.Architecture
    Friend NotInheritable Class DRAVOLIORenderProfile

        Friend ReadOnly Property Layers As DRAVOLIORenderLayerSet

        Friend Sub New(layers As DRAVOLIORenderLayerSet)
            If layers Is Nothing Then Throw New ArgumentNullException(NameOf(layers))

            Me.Layers = layers
        End Sub

        Friend Function HasLayer(layer As DRAVOLIORenderLayer) As Boolean
            Return Layers.Contains(layer)
        End Function

        Public Overrides Function ToString() As String
            Return Layers.ToString()
        End Function
    End Class
End Namespace
