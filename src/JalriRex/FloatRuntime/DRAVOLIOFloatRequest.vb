' Describes one request to show a float. It carries the float key and content, the owner and an
' optional parent handle, and optional overrides for slot, scope, layer and presentation. It also
' holds the policy for an occupied slot, shield options, SkiaSharp rectangles for the anchor and
' bounds, and callbacks for open and close. CloneShallow copies the request, sharing some parts
' and cloning others.
Imports SkiaSharp

Namespace JalriRex.FloatRuntime
    Friend NotInheritable Class DRAVOLIOFloatRequest
        Public Property FloatKey As String = String.Empty
        Public Property Content As IMASFloatContent
        Public Property OwnerKey As String = String.Empty
        Public Property ParentHandle As DRAVOLIOFloatHandle

        ''' <summary>
        ''' These are Nullable, so a request can leave slot, scope or layer unset.
        ''' </summary>
        Public Property RequestedSlot As Nullable(Of DRAVOLIOFloatSlot)
        Public Property RequestedScope As Nullable(Of DRAVOLIOFloatScope)
        Public Property RequestedLayer As Nullable(Of DRAVOLIOFloatLayerLevel)
        Public Property RequestedPresentation As DRAVOLIOFloatPresentation

        Public Property ShowPolicy As DRAVOLIOFloatShowPolicy = DRAVOLIOFloatShowPolicy.FailIfOccupied
        ''' <summary>
        ''' Defaults to the shared None instance, which CloneShallow replaces with a private copy.
        ''' </summary>
        Public Property Shield As DRAVOLIOFloatShieldOptions = DRAVOLIOFloatShieldOptions.None
        ''' <summary>
        ''' Each rectangle starts as SKRect.Empty, with all four edges zero.
        ''' </summary>
        Public Property AnchorRectPx As SKRect = SKRect.Empty
        Public Property AvailableBoundsPx As SKRect = SKRect.Empty
        Public Property InitialBoundsPx As SKRect = SKRect.Empty

        Public Property OnOpened As Action(Of DRAVOLIOFloatHandle)
        Public Property OnClosed As Action(Of DRAVOLIOFloatClosedEventArgs)

        ''' <summary>
        ''' Content, parent handle and callbacks stay shared with the original. Presentation and
        ''' shield are cloned, so changing them on the copy leaves the original unchanged. A Nothing
        ''' value for either stays Nothing.
        ''' </summary>
        Public Function CloneShallow() As DRAVOLIOFloatRequest
            Return New DRAVOLIOFloatRequest() With {
                .FloatKey = FloatKey,
                .Content = Content,
                .OwnerKey = OwnerKey,
                .ParentHandle = ParentHandle,
                .RequestedSlot = RequestedSlot,
                .RequestedScope = RequestedScope,
                .RequestedLayer = RequestedLayer,
                .RequestedPresentation = If(RequestedPresentation Is Nothing, Nothing, RequestedPresentation.Clone()),
                .ShowPolicy = ShowPolicy,
                .Shield = If(Shield Is Nothing, Nothing, Shield.Clone()),
                .AnchorRectPx = AnchorRectPx,
                .AvailableBoundsPx = AvailableBoundsPx,
                .InitialBoundsPx = InitialBoundsPx,
                .OnOpened = OnOpened,
                .OnClosed = OnClosed
            }
        End Function
    End Class
End Namespace
