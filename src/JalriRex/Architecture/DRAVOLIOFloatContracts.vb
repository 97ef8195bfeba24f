Namespace JalriRex.Architecture

    ''' <summary>
    ''' These float contracts have only private constructors and no members, so they are never
    ''' instantiated. They exist as types, for example as relation endpoints in
    ''' DRAVOLIOComponentGraphBuilder.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOContextMenuFloatContract
        Implements IMASArchitecturalComponent

        Private Sub New()
        End Sub
    End Class

    Friend NotInheritable Class DRAVOLIODropDownMenuFloatContract
        Implements IMASArchitecturalComponent

        Private Sub New()
        End Sub
    End Class

    Friend NotInheritable Class DRAVOLIOFilePickerFloatContract
        Implements IMASArchitecturalComponent

        Private Sub New()
        End Sub
    End Class

    Friend NotInheritable Class DRAVOLIOMessageBoxFloatContract
        Implements IMASArchitecturalComponent

        Private Sub New()
        End Sub
    End Class

    Friend NotInheritable Class DRAVOLIOToastFloatContract
        Implements IMASArchitecturalComponent

        Private Sub New()
        End Sub
    End Class

    Friend NotInheritable Class DRAVOLIOTooltipFloatContract
        Implements IMASArchitecturalComponent

        Private Sub New()
        End Sub
    End Class

End Namespace
