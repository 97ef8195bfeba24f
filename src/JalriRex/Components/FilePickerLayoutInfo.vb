Option Strict On
Option Explicit On

#Region "Imports"
Imports JalriRex.General
Imports JalriRex.Graphics.SurfaceRenderer
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
#End Region

Namespace JalriRex.Components
#Region "Interop / file dialog abstraction"
#End Region

#Region "Picker layout cache / geometry"
#End Region

#Region "Abstract picker base"

    ''' <summary>
    ''' Value type. In a default instance every rect is 0,0,0,0, so an unset field reads as an empty
    ''' rectangle.
    ''' </summary>
    Friend Structure FilePickerLayoutInfo
        ''' <summary>
        ''' Each field is a SkiaSharp.SKRect stored by edges (Left, Top, Right, Bottom), not by
        ''' origin and size, so width is Right minus Left: Left 10 and Right 110 give a width of
        ''' 100.
        ''' </summary>
        Public ContentRect As SkiaSharp.SKRect
        Public TitleBarRect As SkiaSharp.SKRect
        Public NavigationBarRect As SkiaSharp.SKRect
        Public BrowserRect As SkiaSharp.SKRect
        Public FileNameLabelRect As SkiaSharp.SKRect
        Public FileNameBoxRect As SkiaSharp.SKRect
        Public FooterVisualRect As SkiaSharp.SKRect
        Public ButtonsBarRect As SkiaSharp.SKRect
        ''' <summary>
        ''' The structure is a value type, so assigning a layout copies all nine rectangles, and
        ''' changing a field on the copy leaves the original unchanged.
        ''' </summary>
        Public FooterLabelRect As SkiaSharp.SKRect
    End Structure

#End Region

#Region "Item templates"
#End Region

#Region "Built-in pickers"
#End Region

#Region "Unified button / panel icon visuals"
#End Region
End Namespace
