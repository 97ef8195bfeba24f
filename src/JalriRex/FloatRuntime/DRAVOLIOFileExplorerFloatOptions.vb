' Holds the settings a caller passes when opening the file explorer float: initial bounds, close
' button, which root to load, starting folder, view mode, search hint, whether activating an item
' accepts the float, and a callback that adjusts the built view. The request builder clones these
' before use, so changing the caller's instance afterwards does not change the copy it works from.
Option Strict On
Option Explicit On

Imports SkiaSharp

Imports JalriRex.Components

Namespace JalriRex.FloatRuntime

    Public NotInheritable Class DRAVOLIOFileExplorerFloatOptions

        ''' <summary>
        ''' SKRect.Empty, or any rect not wider and taller than 1 px, makes the builder fall back to
        ''' a centered default.
        ''' </summary>
        Public Property BoundsPx As SKRect = SKRect.Empty

        Public Property ShowCloseButton As Boolean = True

        Public Property UseDefaultComputerRoot As Boolean = True

        Public Property Root As DRAVOLIOFileExplorerItem

        Public Property InitialFolder As DRAVOLIOFileExplorerItem

        Public Property InitialViewMode As DRAVOLIOListViewMode = DRAVOLIOListViewMode.Details

        Public Property SearchPlaceholder As String = "Search in current folder..."

        Public Property AcceptOnItemActivated As Boolean = False

        Public Property ConfigureExplorer As Action(Of DRAVOLIOFileExplorerView)

        ''' <summary>
        ''' Shallow copy: Root, InitialFolder and ConfigureExplorer refer to the same objects as the
        ''' original.
        ''' </summary>
        Public Function Clone() As DRAVOLIOFileExplorerFloatOptions
            Return New DRAVOLIOFileExplorerFloatOptions With {
                .BoundsPx = Me.BoundsPx,
                .ShowCloseButton = Me.ShowCloseButton,
                .UseDefaultComputerRoot = Me.UseDefaultComputerRoot,
                .Root = Me.Root,
                .InitialFolder = Me.InitialFolder,
                .InitialViewMode = Me.InitialViewMode,
                .SearchPlaceholder = Me.SearchPlaceholder,
                .AcceptOnItemActivated = Me.AcceptOnItemActivated,
                .ConfigureExplorer = Me.ConfigureExplorer
            }
        End Function

        Public Shared Function CreateDefault() As DRAVOLIOFileExplorerFloatOptions
            Return New DRAVOLIOFileExplorerFloatOptions()
        End Function

    End Class

End Namespace
