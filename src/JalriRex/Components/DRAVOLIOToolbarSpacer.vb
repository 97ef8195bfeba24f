' A toolbar filler control that draws nothing and reports itself as excluded from pointer routing;
' the toolbar entry holding it decides its width.
Option Strict On
Option Explicit On

Imports JalriRex.Architecture
Imports JalriRex.Controls
Imports JalriRex.Theming
Imports SkiaSharp

Namespace JalriRex.Components
Public NotInheritable Class DRAVOLIOToolbarSpacer
    Inherits ControlsBase

    Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
        DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOToolbarSpacer))

    Public Sub New()
    End Sub

    Protected Overrides Sub Render(canvas As SKCanvas,
                                   ctx As ThemeContext,
                                   pixelBounds As SKRect)
    End Sub

    Protected Overrides Function ExcludeFromPointerRouting() As Boolean
        Return True
    End Function
End Class
End Namespace
