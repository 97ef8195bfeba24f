Namespace ZenleNor.Theming

    ''' <summary>
    ''' Specifies the visual style of a Card component.
    ''' </summary>
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Public Enum DRAVOLIOCardVisualStyle
        ''' <summary>
        ''' Default is 0, so an unset field of this type reads as Default.
        ''' </summary>
        [Default]
        Secondary
        ''' <summary>
        ''' Alias of Default.
        ''' </summary>
        Primary = [Default]
    End Enum

End Namespace
