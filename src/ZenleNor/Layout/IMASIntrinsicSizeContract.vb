Option Strict On
Option Explicit On

Imports System.ComponentModel

Namespace ZenleNor.Layout
<EditorBrowsable(EditorBrowsableState.Advanced)>
Friend Interface IMASIntrinsicSizeContract
    ''' <summary>
    ''' Implementers take a sizing context and an intent size and return a measured result. Because
    ''' the interface is Friend, only this assembly can implement it.
    ''' </summary>
    Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext,
                                  intent As DRAVOLIOSize) As DRAVOLIOSizeResult
End Interface
End Namespace
