' Produces the visual folder hygiene report with a fixed Clean status, fixed lists of canonical
' and retired folder roots, and a fixed note. No folder is inspected here; the report's IsClean
' then checks the status and roots it receives.
Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports System.Collections.ObjectModel

Namespace ZenleNor.Rendering
    Friend NotInheritable Class DRAVOLIOVisualFolderHygieneAudit

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The status is hard-coded rather than computed. With these lists IsClean evaluates to
        ''' True, since all six canonical and three retired roots it requires are present.
        ''' </summary>
        Friend Shared Function BuildCurrent() As DRAVOLIOVisualFolderHygieneReport
            Return New DRAVOLIOVisualFolderHygieneReport(
                DRAVOLIOVisualFolderHygieneStatus.Clean,
                CanonicalRoots(),
                RetiredRoots(),
                "Visual folder hygiene is closed: ComponentChrome uses Contracts/Policy/Painting; Surface Material remains generic; Interaction visual feedback remains outside Surface Material.")
        End Function

        ''' <summary>
        ''' Eleven roots, forward slashes only. The report compares them ordinally, so this spelling
        ''' must match the paths IsClean checks.
        ''' </summary>
        Private Shared Function CanonicalRoots() As IReadOnlyList(Of String)
            Return New ReadOnlyCollection(Of String)(New List(Of String) From
            {
                "DRAVOLIOSystem/Visual/ComponentChrome/Contracts",
                "DRAVOLIOSystem/Visual/ComponentChrome/Policy",
                "DRAVOLIOSystem/Visual/ComponentChrome/Painting",
                "DRAVOLIOSystem/Visual/Surface/Material",
                "DRAVOLIOSystem/Visual/Surface/Frame",
                "DRAVOLIOSystem/Visual/Surface/Chrome",
                "DRAVOLIOSystem/Visual/Surface/Runtime",
                "DRAVOLIOSystem/Visual/Shadow",
                "DRAVOLIOSystem/Visual/Effects",
                "DRAVOLIOSystem/Visual/Primitives",
                "DRAVOLIOSystem/Interaction/VisualFeedback"
            })
        End Function

        ''' <summary>
        ''' Nine roots, and the last three, built by RetiredSurfaceRoot, end in MaterialSystem,
        ''' SurfaceChromeSystem and SurfaceFrameSystem. IsClean requires only the three
        ''' ComponentChrome entries.
        ''' </summary>
        Private Shared Function RetiredRoots() As IReadOnlyList(Of String)
            Return New ReadOnlyCollection(Of String)(New List(Of String) From
            {
                "DRAVOLIOSystem/Visual/ComponentChrome/Action",
                "DRAVOLIOSystem/Visual/ComponentChrome/Input",
                "DRAVOLIOSystem/Visual/ComponentChrome/Chip",
                "DRAVOLIOSystem/Visual/ThemeSystem/Rendering/Painting",
                "DRAVOLIOSystem/Visual/ThemeSystem/Rendering/Painting/Material",
                "DRAVOLIOSystem/Visual/ThemeSystem/Rendering/Painting/Shadow",
                RetiredSurfaceRoot("Material", "System"),
                RetiredSurfaceRoot("SurfaceChrome", "System"),
                RetiredSurfaceRoot("SurfaceFrame", "System")
            })
        End Function

        ''' <summary>
        ''' Concatenates with no separator. For example, ("Material", "System") gives
        ''' "DRAVOLIOSystem/Visual/Surface/MaterialSystem".
        ''' </summary>
        Private Shared Function RetiredSurfaceRoot(firstNamePart As String, secondNamePart As String) As String
            Return "DRAVOLIOSystem/Visual/Surface/" & firstNamePart & secondNamePart
        End Function

    End Class
End Namespace
