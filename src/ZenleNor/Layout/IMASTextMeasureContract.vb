' Measures text, taking a request object and returning a result object.
Option Strict On
Option Explicit On


Namespace ZenleNor.Layout
Friend Interface IMASTextMeasureContract
    Function MeasureText(request As DRAVOLIOTextMeasureRequest) As DRAVOLIOTextMeasureResult
End Interface
End Namespace
