' Holds the default settings for one kind of float, named by a string key: category, slot, scope,
' layer level, capability flags, presentation, and the queue, same-owner replacement and owner-key
' rules. Clone gives an independent copy, so a caller can change a copy without touching these
' defaults.
Namespace JalriRex.FloatRuntime
    Friend NotInheritable Class DRAVOLIOFloatDescriptor
        Public Property Key As String = String.Empty
        Public Property DisplayName As String = String.Empty
        Public Property Category As DRAVOLIOFloatCategory = DRAVOLIOFloatCategory.Popup
        Public Property DefaultSlot As DRAVOLIOFloatSlot = DRAVOLIOFloatSlot.Popup
        Public Property DefaultScope As DRAVOLIOFloatScope = DRAVOLIOFloatScope.Owner
        Public Property DefaultLayer As DRAVOLIOFloatLayerLevel = DRAVOLIOFloatLayerLevel.Interactive
        Public Property Capabilities As DRAVOLIOFloatCapabilities = DRAVOLIOFloatCapabilities.None
        ''' <summary>
        ''' Each descriptor starts with its own presentation instance. It may be set to Nothing, and
        ''' Clone keeps it as Nothing.
        ''' </summary>
        Public Property DefaultPresentation As DRAVOLIOFloatPresentation = New DRAVOLIOFloatPresentation()
        Public Property CanQueue As Boolean = False
        Public Property CanReplaceSameOwner As Boolean = False
        ''' <summary>
        ''' Starts True, while CanQueue and CanReplaceSameOwner start False.
        ''' </summary>
        Public Property RequiresOwnerKey As Boolean = True

        Public Function Clone() As DRAVOLIOFloatDescriptor
            ' Copies every property. The presentation is cloned rather than shared, so a change to
            ' the copy's presentation leaves this descriptor's presentation unchanged.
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
