' Holds the settings used to open a file explorer as a float, with defaults for a details view, a
' close button and the computer root. Clone copies every property into a new instance, and
' CreateDefault returns one with only the defaults set.
Imports SkiaSharp
Imports ZenleNor.Components

Namespace ZenleNor.FloatRuntime

''' <summary>
''' The private constructor means no instance can be created, so only the type itself is usable.
''' </summary>
Friend NotInheritable Class DRAVOLIOFileExplorerViewModeMenuFloatContract
    Implements Architecture.IMASArchitecturalComponent

    Private Sub New()
    End Sub
End Class

Friend NotInheritable Class DRAVOLIOFileExplorerFloatOptions
    Friend Property BoundsPx As SKRect = SKRect.Empty
    Friend Property ShowCloseButton As Boolean = True
    Friend Property UseDefaultComputerRoot As Boolean = True
    Friend Property Root As DRAVOLIOFileExplorerItem
    Friend Property InitialFolder As DRAVOLIOFileExplorerItem
    Friend Property InitialViewMode As DRAVOLIOListViewMode = DRAVOLIOListViewMode.Details
    Friend Property SearchPlaceholder As String = "Search in current folder..."
    Friend Property AcceptOnItemActivated As Boolean = False
    Friend Property ConfigureExplorer As Action(Of DRAVOLIOFileExplorerView)

    ''' <summary>
    ''' This is a shallow copy: Root and InitialFolder are assigned as they are, and the
    ''' ConfigureExplorer delegate is shared, so the clone invokes the same callback.
    ''' </summary>
    Friend Function Clone() As DRAVOLIOFileExplorerFloatOptions
        Return New DRAVOLIOFileExplorerFloatOptions With {
            .BoundsPx = BoundsPx,
            .ShowCloseButton = ShowCloseButton,
            .UseDefaultComputerRoot = UseDefaultComputerRoot,
            .Root = Root,
            .InitialFolder = InitialFolder,
            .InitialViewMode = InitialViewMode,
            .SearchPlaceholder = SearchPlaceholder,
            .AcceptOnItemActivated = AcceptOnItemActivated,
            .ConfigureExplorer = ConfigureExplorer
        }
    End Function

    Friend Shared Function CreateDefault() As DRAVOLIOFileExplorerFloatOptions
        Return New DRAVOLIOFileExplorerFloatOptions()
    End Function

End Class

End Namespace
