Option Strict On
Option Explicit On

Imports SkiaSharp
Imports System.ComponentModel

Namespace ZenleNor.Layout
<EditorBrowsable(EditorBrowsableState.Advanced)>
Friend Interface IMASScrollContentSizeContract
    ''' <summary>
    ''' Implementers return an SKSize, a pair of Single width and height values, derived from the
    ''' context and the viewport's SKSize.
    ''' </summary>
    Function GetDesiredScrollContentSize(context As DRAVOLIOSizeContext,
                                         viewportSize As SKSize) As SKSize
End Interface
End Namespace
