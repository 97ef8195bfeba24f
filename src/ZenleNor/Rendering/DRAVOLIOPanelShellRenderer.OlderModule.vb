' Measures a panel shell spec with a new layout engine, draws the surface layer and then the
' header layer from that layout, and returns the layout.
Imports ZenleNor.General
Imports ZenleNor.Theming
Imports SkiaSharp

Namespace ZenleNor.Rendering

    Friend Module DRAVOLIOPanelShellRenderer
        Friend Function Measure(dpi As Single, spec As DRAVOLIOPanelShellSpec) As DRAVOLIOPanelShellResult
            Return New DRAVOLIOPanelShellLayoutEngine().Measure(dpi, spec)
        End Function

        Friend Function Draw(canvas As SKCanvas,
                             ctx As JalriRexContext,
                             dpi As Single,
                             spec As DRAVOLIOPanelShellSpec) As DRAVOLIOPanelShellResult

            If canvas Is Nothing Then Return DRAVOLIOPanelShellResult.Empty
            If ctx Is Nothing Then Return DRAVOLIOPanelShellResult.Empty

            Dim layout As DRAVOLIOPanelShellResult = Measure(dpi, spec)

            ' Each layer has its own Try, so an exception in the surface layer neither stops the
            ' header layer from rendering nor reaches the caller.
            Try
                layout.SurfaceLayer?.Render(canvas)
            Catch
            End Try

            Try
                layout.HeaderLayer?.Render(canvas)
            Catch
            End Try

            Return layout
        End Function

    End Module

End Namespace
