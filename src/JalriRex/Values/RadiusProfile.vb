Namespace JalriRex.Values

    ''' <summary>
    ''' Defines geometric roles, not Theme lookup storage.
    ''' </summary>
    Friend Enum RadiusLayer
        Surface
        Interaction
        Shadow
    End Enum

    ''' <summary>
    ''' Selects which radius interpretation a layer uses.
    ''' </summary>
    Friend Structure RadiusProfile
        Public Surface As RadiusScale
        Public Interaction As RadiusScale
        Public Shadow As RadiusScale
        Public IsCapsule As Boolean
    End Structure
End Namespace
