' Value type holding shadow blur, opacity, vertical offset and padding settings. Assigning it
' copies every field, so changes made to a copy do not reach the original.
Option Strict On
Option Explicit On

Namespace ZenleNor.Rendering
    Friend Structure DRAVOLIOShadowSpec
        Friend SigmaDip As Single
        Friend Alpha As Byte
        Friend OffsetYDip As Single
        Friend PadMinPx As Integer
        Friend PadSigmaMul As Single

        ''' <summary>
        ''' These two properties are aliases that read and write SigmaDip and OffsetYDip directly.
        ''' </summary>
        Friend Property SigmaPxDip() As Single
            Get
                Return SigmaDip
            End Get
            Set(value As Single)
                SigmaDip = value
            End Set
        End Property

        Friend Property OffsetYPxDip() As Single
            Get
                Return OffsetYDip
            End Get
            Set(value As Single)
                OffsetYDip = value
            End Set
        End Property
    End Structure
End Namespace
