' Lets a top bar ask its owner to repaint without knowing the owner's type.
Namespace JalriRex.Components
    Friend Interface ITopBarInvalidator
        Sub Invalidate()
    End Interface
End Namespace
