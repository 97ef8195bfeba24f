Option Strict On
Option Explicit On
Option Infer Off
Imports SkiaSharp

Namespace JalriRex.Theming
    ''' <summary>
    ''' Raw palette of 22 colours from which a look's theme colours are built. Nothing is validated
    ''' here, so an all-zero colour is accepted at this stage.
    ''' </summary>
    Public NotInheritable Class ThemeColorSeed

        ''' <summary>
        ''' These fields are assigned only in the constructor and read only through read-only
        ''' properties, so a seed never changes after creation.
        ''' </summary>
        Private _Primary As SKColor
        ''' <summary>
        ''' Primary has strong and soft variants, and all three are stored as given, with neither
        ''' variant derived from Primary.
        ''' </summary>
        Private _PrimaryStrong As SKColor
        Private _PrimarySoft As SKColor
        ''' <summary>
        ''' Secondary has only a soft variant and no strong one.
        ''' </summary>
        Private _Secondary As SKColor
        Private _SecondarySoft As SKColor
        ''' <summary>
        ''' Silver and SilverSoft form a pair, while Highlight, the eighth argument, stands alone.
        ''' </summary>
        Private _Silver As SKColor
        Private _SilverSoft As SKColor
        Private _Highlight As SKColor
        ''' <summary>
        ''' Neutral0 to Neutral3, together with the three borders and two metallics below, line up
        ''' one for one with NeutralTheme's nine constructor parameters, but this class builds no
        ''' NeutralTheme itself.
        ''' </summary>
        Private _Neutral0 As SKColor
        Private _Neutral1 As SKColor
        Private _Neutral2 As SKColor
        Private _Neutral3 As SKColor
        Private _BorderSubtle As SKColor
        Private _BorderDefault As SKColor
        Private _BorderStrong As SKColor
        Private _MetallicSoft As SKColor
        Private _MetallicEdge As SKColor
        Private _TextPrimary As SKColor
        Private _ShadowBase As SKColor
        ''' <summary>
        ''' Here the order is danger, success, warning, while SemanticTheme's constructor takes
        ''' success, warning, danger, so copying these across by position would misplace them.
        ''' </summary>
        Private _Danger As SKColor
        Private _Success As SKColor
        Private _Warning As SKColor

        ''' <summary>
        ''' Twenty-two positional SKColor arguments of one type. Swapping two, such as borderDefault
        ''' and borderStrong, compiles and silently changes the palette. Every preset must follow
        ''' this exact order.
        ''' </summary>
        Public Sub New(primary As SKColor, primaryStrong As SKColor, primarySoft As SKColor,
                                   secondary As SKColor, secondarySoft As SKColor,
                                   silver As SKColor, silverSoft As SKColor,
                                   highlight As SKColor,
                                   neutral0 As SKColor, neutral1 As SKColor, neutral2 As SKColor, neutral3 As SKColor,
                                   borderSubtle As SKColor, borderDefault As SKColor, borderStrong As SKColor,
                                   metallicSoft As SKColor, metallicEdge As SKColor,
                                   textPrimary As SKColor, shadowBase As SKColor,
                                   danger As SKColor, success As SKColor, warning As SKColor)
            ' Each field takes the argument of the same name, so a colour that a later colour set
            ' would refuse is stored here and raises ArgumentException only when it reaches that
            ' set's constructor.
            _Primary = primary
            _PrimaryStrong = primaryStrong
            _PrimarySoft = primarySoft
            _Secondary = secondary
            _SecondarySoft = secondarySoft
            _Silver = silver
            _SilverSoft = silverSoft
            _Highlight = highlight
            _Neutral0 = neutral0
            _Neutral1 = neutral1
            _Neutral2 = neutral2
            _Neutral3 = neutral3
            _BorderSubtle = borderSubtle
            _BorderDefault = borderDefault
            _BorderStrong = borderStrong
            _MetallicSoft = metallicSoft
            _MetallicEdge = metallicEdge
            ' textPrimary is the 18th argument and shadowBase the 19th, placed between the
            ' metallic colours and the three status colours.
            _TextPrimary = textPrimary
            _ShadowBase = shadowBase
            _Danger = danger
            _Success = success
            _Warning = warning
        End Sub

        ''' <summary>
        ''' Each property name matches its field without the underscore, and each getter returns a
        ''' copy of the SKColor structure.
        ''' </summary>
        Public ReadOnly Property Primary As SKColor
            Get
                Return _Primary
            End Get
        End Property
        Public ReadOnly Property PrimaryStrong As SKColor
            Get
                Return _PrimaryStrong
            End Get
        End Property
        Public ReadOnly Property PrimarySoft As SKColor
            Get
                Return _PrimarySoft
            End Get
        End Property
        Public ReadOnly Property Secondary As SKColor
            Get
                Return _Secondary
            End Get
        End Property
        Public ReadOnly Property SecondarySoft As SKColor
            Get
                Return _SecondarySoft
            End Get
        End Property
        Public ReadOnly Property Silver As SKColor
            Get
                Return _Silver
            End Get
        End Property
        Public ReadOnly Property SilverSoft As SKColor
            Get
                Return _SilverSoft
            End Get
        End Property
        Public ReadOnly Property Highlight As SKColor
            Get
                Return _Highlight
            End Get
        End Property
        Public ReadOnly Property Neutral0 As SKColor
            Get
                Return _Neutral0
            End Get
        End Property
        Public ReadOnly Property Neutral1 As SKColor
            Get
                Return _Neutral1
            End Get
        End Property
        Public ReadOnly Property Neutral2 As SKColor
            Get
                Return _Neutral2
            End Get
        End Property
        Public ReadOnly Property Neutral3 As SKColor
            Get
                Return _Neutral3
            End Get
        End Property
        Public ReadOnly Property BorderSubtle As SKColor
            Get
                Return _BorderSubtle
            End Get
        End Property
        Public ReadOnly Property BorderDefault As SKColor
            Get
                Return _BorderDefault
            End Get
        End Property
        Public ReadOnly Property BorderStrong As SKColor
            Get
                Return _BorderStrong
            End Get
        End Property
        Public ReadOnly Property MetallicSoft As SKColor
            Get
                Return _MetallicSoft
            End Get
        End Property
        Public ReadOnly Property MetallicEdge As SKColor
            Get
                Return _MetallicEdge
            End Get
        End Property
        ''' <summary>
        ''' TextPrimary has no counterpart among the NeutralTheme or SemanticTheme parameters.
        ''' </summary>
        Public ReadOnly Property TextPrimary As SKColor
            Get
                Return _TextPrimary
            End Get
        End Property
        Public ReadOnly Property ShadowBase As SKColor
            Get
                Return _ShadowBase
            End Get
        End Property
        ''' <summary>
        ''' Danger is the 20th argument, Success the 21st and Warning the 22nd.
        ''' </summary>
        Public ReadOnly Property Danger As SKColor
            Get
                Return _Danger
            End Get
        End Property
        Public ReadOnly Property Success As SKColor
            Get
                Return _Success
            End Get
        End Property
        ''' <summary>
        ''' Warning is the last argument, and an all-zero value here is returned unchanged.
        ''' </summary>
        Public ReadOnly Property Warning As SKColor
            Get
                Return _Warning
            End Get
        End Property
    End Class
End Namespace
