Option Strict On
Option Explicit On

Imports SkiaSharp
Imports ZenleNor.FloatRuntime
Imports ZenleNor.Controls
Imports ZenleNor.Diagnostics
Imports ZenleNor.Layout
Imports ZenleNor.Theming

Namespace ZenleNor.Components
Partial Public NotInheritable Class DRAVOLIODatePicker
    Inherits DRAVOLIOControlBase

End Class
End Namespace
