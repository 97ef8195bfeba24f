' Declares eight sealed classes that implement IMASArchitecturalComponent. None of them declares
' any members, and each has only a private constructor. No code outside a class can create an
' instance, so the classes are used only as types.
Option Strict On
Option Explicit On

Imports ZenleNor.Architecture

Namespace ZenleNor.Architecture

    Friend NotInheritable Class DRAVOLIOContextMenuFloatContract
        Implements IMASArchitecturalComponent

        ''' <summary>
        ''' The private constructor blocks instantiation and, together with NotInheritable, blocks
        ''' subclassing; every class below repeats this pattern.
        ''' </summary>
        Private Sub New()
        End Sub
    End Class

    Friend NotInheritable Class DRAVOLIODropDownMenuFloatContract
        Implements IMASArchitecturalComponent

        Private Sub New()
        End Sub
    End Class

    Friend NotInheritable Class DRAVOLIOFileExplorerFloatContract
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

    Friend NotInheritable Class DRAVOLIOPopoverFloatContract
        Implements IMASArchitecturalComponent

        Private Sub New()
        End Sub
    End Class

    Friend NotInheritable Class DRAVOLIODrawerFloatContract
        Implements IMASArchitecturalComponent

        Private Sub New()
        End Sub
    End Class

End Namespace
