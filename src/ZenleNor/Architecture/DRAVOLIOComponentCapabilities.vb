' Pairs a component type with its resolved capability set, as built by
' DRAVOLIOCapabilityResolver.ResolveAll and read by the capability report. Both fields are
' assigned only in the constructor.
Namespace ZenleNor.Architecture
Friend NotInheritable Class DRAVOLIOComponentCapabilities
    Private _ComponentType As Type
    Private _Capabilities As DRAVOLIOCapabilitySet

    Friend Sub New(componentType As Type, capabilities As DRAVOLIOCapabilitySet)
        _ComponentType = componentType
        _Capabilities = capabilities
    End Sub

    Friend ReadOnly Property ComponentType As Type
        Get
            Return _ComponentType
        End Get
    End Property

    Friend ReadOnly Property Capabilities As DRAVOLIOCapabilitySet
        Get
            Return _Capabilities
        End Get
    End Property

    Friend Function Supports(capability As DRAVOLIOCapability) As Boolean
        Return Capabilities.Supports(capability)
    End Function

    ''' <summary>
    ''' A null type prints "&lt;null&gt;". The short Name is used here, whereas the report prints
    ''' FullName.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return If(ComponentType Is Nothing, "<null>", ComponentType.Name) & " => " & Capabilities.ToString()
    End Function
End Class
End Namespace
