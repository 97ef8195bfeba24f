' Lets float content draw onto an SKCanvas within given pixel bounds, using a theme context.
Imports SkiaSharp

Namespace ZenleNor.FloatRuntime

  Friend Interface IMASFloatRenderableContent

    Sub RenderFloat(ByVal canvas As SKCanvas,
                    ByVal ctx As Theming.JalriRexContext,
                    ByVal boundsPx As SKRect)

  End Interface

End Namespace
