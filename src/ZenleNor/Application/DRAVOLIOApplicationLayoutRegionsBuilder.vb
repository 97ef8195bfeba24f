' Collects explicit layout regions. Each Region call sanitizes its rectangle, runs the page
' callback immediately into a fresh page builder, stores the pair and returns the builder for
' chaining. The region session later reads Entries to arrange each region and calls
' CollectControls to gather every placed control.
Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports ZenleNor.Controls
Imports ZenleNor.Layout
Imports SkiaSharp

Namespace ZenleNor.Application

<EditorBrowsable(EditorBrowsableState.Advanced)>
Friend NotInheritable Class DRAVOLIOApplicationLayoutRegionsBuilder
    Private ReadOnly _regions As New List(Of DRAVOLIOApplicationLayoutRegionEntry)()

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Function Region(boundsLogical As SKRect, buildAction As Action(Of DRAVOLIOApplicationLayoutPageBuilder)) As DRAVOLIOApplicationLayoutRegionsBuilder
        ' The null check comes before the bounds checks, so a missing callback throws even for a
        ' region that would be dropped.
        If buildAction Is Nothing Then Throw New ArgumentNullException(NameOf(buildAction))
        Dim bounds As SKRect = SanitizeRegionBounds(boundsLogical)
        ' Unusable bounds drop the region silently and the callback is never invoked, so its
        ' controls are neither laid out nor collected.
        If bounds.IsEmpty OrElse bounds.Width <= 0.0F OrElse bounds.Height <= 0.0F Then Return Me

        Dim builder As New DRAVOLIOApplicationLayoutPageBuilder()
        buildAction.Invoke(builder)
        _regions.Add(New DRAVOLIOApplicationLayoutRegionEntry(bounds, builder))
        Return Me
    End Function

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Function Region(x As Single, y As Single, width As Single, height As Single, buildAction As Action(Of DRAVOLIOApplicationLayoutPageBuilder)) As DRAVOLIOApplicationLayoutRegionsBuilder
        ' Width and height become the right and bottom edges, so x = 100 with width = -40 gives
        ' left 100 and right 60, which sanitizing then swaps to span 60 to 100.
        Return Region(New SKRect(x, y, x + width, y + height), buildAction)
    End Function

    ''' <summary>
    ''' Returns the builder's own list rather than a snapshot.
    ''' </summary>
    Friend ReadOnly Property Entries As IReadOnlyList(Of DRAVOLIOApplicationLayoutRegionEntry)
        Get
            Return _regions
        End Get
    End Property

    Friend Sub CollectControls(target As IList(Of DRAVOLIOControlBase))
        If target Is Nothing Then Return
        For Each region As DRAVOLIOApplicationLayoutRegionEntry In _regions
            If region IsNot Nothing Then region.CollectControls(target)
        Next
    End Sub

    ''' <summary>
    ''' Rejects NaN or infinite edges, orders inverted edges with Min and Max, and returns Empty for
    ''' zero-area results; e.g. (10, 0, 10, 50) has right equal to left and is dropped.
    ''' </summary>
    Private Shared Function SanitizeRegionBounds(bounds As SKRect) As SKRect
        If bounds.IsEmpty Then Return SKRect.Empty
        If Single.IsNaN(bounds.Left) OrElse Single.IsNaN(bounds.Top) OrElse Single.IsNaN(bounds.Right) OrElse Single.IsNaN(bounds.Bottom) Then Return SKRect.Empty
        If Single.IsInfinity(bounds.Left) OrElse Single.IsInfinity(bounds.Top) OrElse Single.IsInfinity(bounds.Right) OrElse Single.IsInfinity(bounds.Bottom) Then Return SKRect.Empty

        Dim left As Single = Math.Min(bounds.Left, bounds.Right)
        Dim top As Single = Math.Min(bounds.Top, bounds.Bottom)
        Dim right As Single = Math.Max(bounds.Left, bounds.Right)
        Dim bottom As Single = Math.Max(bounds.Top, bounds.Bottom)
        If right <= left OrElse bottom <= top Then Return SKRect.Empty
        Return New SKRect(left, top, right, bottom)
    End Function
End Class

End Namespace
