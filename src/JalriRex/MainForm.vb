Imports SkiaSharp
Imports JalriRex.Backdrop
Imports JalriRex.Diagnostics
Imports JalriRex.FloatRuntime
Imports JalriRex.Localization
Imports JalriRex.UIModel

Namespace JalriRex
Partial Public Class MainForm

#Enable Warning BC42105 ' 函数并非所有路径都返回值
#Enable Warning BC42105 ' 函数并非所有路径都返回值
#Enable Warning BC42105 ' 函数并非所有路径都返回值

End Class
End Namespace
