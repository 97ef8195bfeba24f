' Combines a float request with its descriptor into one resolved set of slot, scope, layer,
' presentation and shield settings. For each setting, a value given on the request wins over the
' descriptor's default. Create reads from the results of descriptor.Clone() and
' request.CloneShallow(), not from the arguments, and those results are what it stores in
' Descriptor and Request.
Option Strict On
Option Explicit On

Namespace JalriRex.FloatRuntime

    Friend NotInheritable Class DRAVOLIOFloatResolvedRequest

        Public Property Descriptor As DRAVOLIOFloatDescriptor

        Public Property Request As DRAVOLIOFloatRequest

        Public Property Slot As DRAVOLIOFloatSlot

        Public Property Scope As DRAVOLIOFloatScope

        Public Property Layer As DRAVOLIOFloatLayerLevel

        Public Property Presentation As DRAVOLIOFloatPresentation

        Public Property Shield As DRAVOLIOFloatShieldOptions

        ''' <summary>
        ''' Throws ArgumentNullException for a missing descriptor or request, so a resolved request
        ''' always has both.
        ''' </summary>
        Public Shared Function Create(
        descriptor As DRAVOLIOFloatDescriptor,
        request As DRAVOLIOFloatRequest) As DRAVOLIOFloatResolvedRequest

            If descriptor Is Nothing Then
                Throw New ArgumentNullException(NameOf(descriptor))
            End If

            If request Is Nothing Then
                Throw New ArgumentNullException(NameOf(request))
            End If

            Dim safeDescriptor As DRAVOLIOFloatDescriptor = descriptor.Clone()
            Dim safeRequest As DRAVOLIOFloatRequest = request.CloneShallow()

            ' Presentation priority is the request's RequestedPresentation, then the descriptor's
            ' DefaultPresentation, then a new default instance, so Presentation is never Nothing
            ' after Create.
            Dim presentation As DRAVOLIOFloatPresentation = Nothing
            If safeRequest.RequestedPresentation IsNot Nothing Then
                presentation = safeRequest.RequestedPresentation.Clone()
            ElseIf safeDescriptor.DefaultPresentation IsNot Nothing Then
                presentation = safeDescriptor.DefaultPresentation.Clone()
            Else
                presentation = New DRAVOLIOFloatPresentation()
            End If

            ' A request without a shield falls back to a clone of DRAVOLIOFloatShieldOptions.None,
            ' so Shield is never Nothing either.
            Dim shield As DRAVOLIOFloatShieldOptions =
            If(safeRequest.Shield Is Nothing, DRAVOLIOFloatShieldOptions.None.Clone(), safeRequest.Shield.Clone())

            Return New DRAVOLIOFloatResolvedRequest() With {
            .Descriptor = safeDescriptor,
            .Request = safeRequest,
            .Slot = If(safeRequest.RequestedSlot.HasValue, safeRequest.RequestedSlot.Value, safeDescriptor.DefaultSlot),
            .Scope = If(safeRequest.RequestedScope.HasValue, safeRequest.RequestedScope.Value, safeDescriptor.DefaultScope),
            .Layer = If(safeRequest.RequestedLayer.HasValue, safeRequest.RequestedLayer.Value, safeDescriptor.DefaultLayer),
            .Presentation = presentation,
            .Shield = shield
        }
        End Function

    End Class

End Namespace
