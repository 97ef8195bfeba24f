' Holds read-only behavioral inputs for surface sizing, which DRAVOLIOSurfaceLayoutSizeResolver
' reads. All values are set once through optional constructor arguments. Title width and header
' height are forced to zero when negative, NaN or infinite, and the other values are stored as
' given. Empty returns a fresh instance with all defaults on each read.
Imports SkiaSharp

Namespace ZenleNor.Layout

    ''' <summary>
    ''' Internal behavioral characteristics of a surface needed to resolve its
    ''' geometry contract.
    ''' This carries behavior, not snapshots of concrete widget properties.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceLayoutCharacteristics

        ''' <summary>
        ''' Each read constructs a new object, so two reads are distinct instances with equal
        ''' default values; the resolver falls back to it when no characteristics are passed.
        ''' </summary>
        Friend Shared ReadOnly Property Empty As DRAVOLIOSurfaceLayoutCharacteristics
            Get
                Return New DRAVOLIOSurfaceLayoutCharacteristics()
            End Get
        End Property

        ''' <summary>
        ''' In the resolver, HasHeader adds a density-dependent header height to panel shell sizes,
        ''' ShowApplyOption adds 42 to the color picker's preferred height, and HasShadow gives the
        ''' group box an overflow inset of 10.
        ''' </summary>
        Private _HasHeader As Boolean
        Private _ShowToolbar As Boolean
        Private _ShowApplyOption As Boolean
        Private _TitleWidth As Single
        Private _HeaderHeight As Single
        ''' <summary>
        ''' Stored without checks, this becomes the group box's content inset directly and feeds
        ''' both its preferred and minimum sizes.
        ''' </summary>
        Private _ContentInset As DRAVOLIOLayoutInset
        Private _HasShadow As Boolean
        Private _ExistingSize As SKSize

        Friend ReadOnly Property HasHeader As Boolean
            Get
                Return _HasHeader
            End Get
        End Property

        Friend ReadOnly Property ShowToolbar As Boolean
            Get
                Return _ShowToolbar
            End Get
        End Property

        Friend ReadOnly Property ShowApplyOption As Boolean
            Get
                Return _ShowApplyOption
            End Get
        End Property

        Friend ReadOnly Property TitleWidth As Single
            Get
                Return _TitleWidth
            End Get
        End Property

        Friend ReadOnly Property HeaderHeight As Single
            Get
                Return _HeaderHeight
            End Get
        End Property

        Friend ReadOnly Property ContentInset As DRAVOLIOLayoutInset
            Get
                Return _ContentInset
            End Get
        End Property

        Friend ReadOnly Property HasShadow As Boolean
            Get
                Return _HasShadow
            End Get
        End Property

        Friend ReadOnly Property ExistingSize As SKSize
            Get
                Return _ExistingSize
            End Get
        End Property

        Friend Sub New(
        Optional hasHeader As Boolean = False,
        Optional showToolbar As Boolean = False,
        Optional showApplyOption As Boolean = False,
        Optional titleWidth As Single = 0.0F,
        Optional headerHeight As Single = 0.0F,
        Optional contentInset As DRAVOLIOLayoutInset = Nothing,
        Optional hasShadow As Boolean = False,
        Optional existingSize As SKSize = Nothing)

            _HasHeader = hasHeader
            _ShowToolbar = showToolbar
            _ShowApplyOption = showApplyOption
            _TitleWidth = SanitizeMetric(titleWidth)
            _HeaderHeight = SanitizeMetric(headerHeight)
            _ContentInset = contentInset
            _HasShadow = hasShadow
            ' SKSize is a structure, so omitting existingSize gives 0 by 0, which the group box
            ' resolver ignores because it only uses lengths above 1.
            _ExistingSize = existingSize

        End Sub

        ''' <summary>
        ''' Negative, NaN and infinite metrics collapse to 0, so TitleWidth and HeaderHeight are
        ''' always finite and non-negative.
        ''' </summary>
        Private Shared Function SanitizeMetric(value As Single) As Single

            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then Return 0.0F
            Return value

        End Function

    End Class

End Namespace
