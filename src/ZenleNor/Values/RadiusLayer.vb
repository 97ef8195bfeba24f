' Three radius layers, one for each of the three RadiusScale fields in RadiusProfile.
Namespace ZenleNor.Values
    Friend Enum RadiusLayer
        Surface
        Interaction
        [Shadow]
    End Enum
End Namespace
