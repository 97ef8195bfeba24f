' Cancels any scrollbar drag or hover and discards whether anything changed.
Namespace ZenleNor.Components

Partial Public NotInheritable Class DRAVOLIOListView

#Region " Scroll Interaction Helpers "

    Private Sub CancelScrollInteraction()
        _scrollInteraction.Cancel(_scroll)
    End Sub

#End Region

End Class

End Namespace
