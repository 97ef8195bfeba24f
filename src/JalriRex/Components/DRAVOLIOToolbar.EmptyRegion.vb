Option Strict On
Option Explicit On

Imports JalriRex.General
Imports JalriRex.General.PixelSnap
Imports JalriRex.Graphics.SurfaceRenderer
Imports SkiaSharp
Imports SkiaSharp.Views.Desktop
Imports System.Math


Namespace JalriRex.Components
#Region "DRAVOLIOToolbar"

#End Region
End Namespace
