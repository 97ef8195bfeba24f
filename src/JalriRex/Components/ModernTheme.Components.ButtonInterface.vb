' Lists the visual states a progress bar can show, from normal to danger.
Imports SkiaSharp

Namespace JalriRex.Components

Public Enum ProgressBarVisualState
    Normal = 0
    Success = 1
    Warning = 2
    Danger = 3
End Enum


End Namespace
