Imports SkiaSharp

Namespace ZenleNor.Rendering

    ''' <summary>
    ''' The plane a material pass is limited to. A pass whose PlanePath is Nothing paints the whole
    ''' bounds.
    ''' </summary>
    Friend Structure DRAVOLIOSurfacePlanePath
        Friend Path As SKPath
    End Structure
End Namespace
