Imports System
Imports SkiaSharp


Namespace JalriRex.Rendering

    ''' <summary>
    ''' Resolves final panel placement rectangles for DRAVOLIOMessageBox hosts.
    ''' This class is the single source of truth for all hosts.
    ''' </summary>
    Public NotInheritable Class MessageBoxHostPlacement
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Places the panel at the given position (content-local space).
        ''' </summary>
        Public Shared Function PlaceAt(x As Single, y As Single,
                                   panelWidth As Single,
                                   panelHeight As Single) As SKRect
            ' A zero or negative size gives SKRect.Empty. The position is not clamped to any host
            ' area.
            If panelWidth <= 0F OrElse panelHeight <= 0F Then Return SKRect.Empty
            Return New SKRect(x, y, x + panelWidth, y + panelHeight)
        End Function

        ''' <summary>
        ''' Centers the panel within a given rect (content-local space).
        ''' Retained for callers that explicitly need rect-relative centering.
        ''' </summary>
        Public Shared Function CenterInRect(hostRect As SKRect,
                                        panelWidth As Single,
                                        panelHeight As Single) As SKRect
            If hostRect.IsEmpty OrElse hostRect.Width <= 0F OrElse hostRect.Height <= 0F Then
                Return SKRect.Empty
            End If
            ' Host size is checked before panel size, so an empty host gives Empty whatever the
            ' panel size.
            If panelWidth <= 0F OrElse panelHeight <= 0F Then Return SKRect.Empty

            ' There is no clamping, so a larger panel overflows equally on both sides. For
            ' example, a host from 0 to 400 wide with a 500 wide panel gives x = -50.
            Dim x As Single = hostRect.Left + (hostRect.Width - panelWidth) * 0.5F
            Dim y As Single = hostRect.Top + (hostRect.Height - panelHeight) * 0.5F
            Return New SKRect(x, y, x + panelWidth, y + panelHeight)
        End Function


    End Class


End Namespace
