Imports SkiaSharp

Namespace ZenleNor.Components
    ''' <summary>
    ''' Declarative model for a single TopBar navigation strip configuration.
    ''' </summary>
    Friend NotInheritable Class TopBarItem

        ''' <summary>Title text shown on the top bar.</summary>
        Friend Property Title As String = "ZenleNor"

        ''' <summary>Bar rectangle in device pixels (outer boundary).</summary>
        Friend Property BarRectPx As SKRect = SKRect.Empty

        ''' <summary>Drag zone rectangle in device pixels.</summary>
        Friend Property DragRectPx As SKRect = SKRect.Empty

        ''' <summary>Title text rectangle in device pixels.</summary>
        Friend Property TitleRectPx As SKRect = SKRect.Empty

        ''' <summary>Whether this strip is interactive.</summary>
        Friend Property Enabled As Boolean = True

        ''' <summary>Whether cursor is inside the drag zone.</summary>
        Friend Property IsHoveringDragZone As Boolean = False

        ''' <summary>Logo icon rectangle in device pixels.</summary>
        Friend Property LogoRectPx As SKRect = SKRect.Empty

        ''' <summary>Whether to show the logo icon.</summary>
        Friend Property ShowLogo As Boolean = False

        ''' <summary>Material key for surface rendering (e.g. "auto", "white_marble", "light_wood").</summary>
        Friend Property SurfaceMaterialKey As String = "auto"

        ''' <summary>Hit test: returns True if the point is in the drag zone.</summary>
        Friend Function HitTestDragZone(ptPx As SKPoint) As Boolean
            ' An empty drag rectangle never hits, so dragging stays off until layout assigns
            ' DragRectPx. Enabled and IsHoveringDragZone are not consulted here; callers check
            ' them.
            Return Not DragRectPx.IsEmpty AndAlso DragRectPx.Contains(ptPx.X, ptPx.Y)
        End Function

    End Class

End Namespace
