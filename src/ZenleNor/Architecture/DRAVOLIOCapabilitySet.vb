' An immutable wrapper around a DRAVOLIOCapability bit mask. Add returns a new set and leaves the
' original untouched.
Namespace ZenleNor.Architecture
Friend Structure DRAVOLIOCapabilitySet
    Private ReadOnly _value As DRAVOLIOCapability

    Friend Sub New(value As DRAVOLIOCapability)
        _value = value
    End Sub

    Friend ReadOnly Property Value As DRAVOLIOCapability
        Get
            Return _value
        End Get
    End Property

    ''' <summary>
    ''' Every bit of the argument must be present. A mask of 3 supports 1 but not 5, and
    ''' Supports(None) is true for any mask.
    ''' </summary>
    Friend Function Supports(capability As DRAVOLIOCapability) As Boolean
        Return (_value And capability) = capability
    End Function

    Friend Function Add(capability As DRAVOLIOCapability) As DRAVOLIOCapabilitySet
        Return New DRAVOLIOCapabilitySet(_value Or capability)
    End Function

    Public Overrides Function ToString() As String
        Return _value.ToString()
    End Function
End Structure
End Namespace
