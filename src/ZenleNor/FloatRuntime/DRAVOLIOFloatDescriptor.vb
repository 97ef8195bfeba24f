' Describes a kind of Float before any instance is created. It holds the default slot, scope,
' layer, capabilities and presentation, plus flags for queueing, same-owner replacement and owner
' requirement. Clone produces a separate copy, so a caller can adjust the copy without changing
' the source descriptor.
Namespace ZenleNor.FloatRuntime

    ''' <summary>
    '''     Metadata mô tả một Float primitive trước khi được tạo instance.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFloatDescriptor

        Friend Property Key As String = String.Empty
        Friend Property DisplayName As String = String.Empty
        Friend Property Category As DRAVOLIOFloatCategory = DRAVOLIOFloatCategory.Popup
        Friend Property DefaultSlot As DRAVOLIOFloatSlot = DRAVOLIOFloatSlot.Popup
        Friend Property DefaultScope As DRAVOLIOFloatScope = DRAVOLIOFloatScope.Owner
        Friend Property DefaultLayer As DRAVOLIOFloatLayerLevel = DRAVOLIOFloatLayerLevel.Interactive
        Friend Property Capabilities As DRAVOLIOFloatCapabilities = DRAVOLIOFloatCapabilities.None
        ''' <summary>
        ''' Each new descriptor gets its own presentation object, so two descriptors never start out
        ''' sharing one mutable presentation.
        ''' </summary>
        Friend Property DefaultPresentation As DRAVOLIOFloatPresentation = New DRAVOLIOFloatPresentation()
        Friend Property CanQueue As Boolean = False
        Friend Property CanReplaceSameOwner As Boolean = False
        ''' <summary>
        ''' This flag defaults to True, while CanQueue and CanReplaceSameOwner default to False.
        ''' </summary>
        Friend Property RequiresOwnerKey As Boolean = True

        ''' <summary>
        ''' Presentation is the only member copied through its own Clone, and a Nothing presentation
        ''' stays Nothing. Every other member is assigned directly from this instance.
        ''' </summary>
        Friend Function Clone() As DRAVOLIOFloatDescriptor
            Return New DRAVOLIOFloatDescriptor() With {
                .Key = Key,
                .DisplayName = DisplayName,
                .Category = Category,
                .DefaultSlot = DefaultSlot,
                .DefaultScope = DefaultScope,
                .DefaultLayer = DefaultLayer,
                .Capabilities = Capabilities,
                .DefaultPresentation = If(DefaultPresentation Is Nothing, Nothing, DefaultPresentation.Clone()),
                .CanQueue = CanQueue,
                .CanReplaceSameOwner = CanReplaceSameOwner,
                .RequiresOwnerKey = RequiresOwnerKey
            }
        End Function

    End Class

End Namespace
