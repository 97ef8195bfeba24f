' Lets float content answer a pointer move at a pixel point with a Boolean, given a theme context.
Imports SkiaSharp

Namespace ZenleNor.FloatRuntime

  Friend Interface IMASFloatPointerMoveChangeAwareContent

    Function PointerMoveFloatVisualChanged(ByVal ctx As Theming.JalriRexContext,
                                           ByVal ptPx As SKPoint) As Boolean

  End Interface

End Namespace
