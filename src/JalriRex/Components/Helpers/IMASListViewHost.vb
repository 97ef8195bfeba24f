Namespace JalriRex.Components.Helpers
#Region "ListView host contracts (shared scrollbars + edit scope)"
#End Region
End Namespace
