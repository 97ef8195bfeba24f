' Holds one radius scale per layer; a default instance has every layer set to Ss and IsCapsule set
' to False.
Namespace ZenleNor.Values
    Friend Structure RadiusProfile
        Friend Surface As RadiusScale
        Friend Interaction As RadiusScale
        Friend [Shadow] As RadiusScale
        Friend IsCapsule As Boolean
    End Structure
End Namespace
