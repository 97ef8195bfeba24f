Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace ZenleNor.Composition

    ''' <summary>
    ''' Scroll request whose key and heights are normalised once in the constructor. Readers never
    ''' see a blank key or a NaN, infinite or negative height.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOLayoutScrollRequest

        Private _Key As String
        Private _ViewportLogical As SKRect
        Private _ContentHeightLogical As Single
        Private _ViewportHeightLogical As Single

        Friend Sub New(key As String,
                       viewportLogical As SKRect,
                       contentHeightLogical As Single,
                       viewportHeightLogical As Single)
            ' A null, empty or whitespace key becomes "DRAVOLIOPage.Form.Scroll". Any other key loses
            ' its leading and trailing whitespace, so " a " and "a" end up equal.
            Me._Key = NormalizeKey(key)
            ' The viewport rectangle is stored as given. Only the two heights are sanitised.
            Me._ViewportLogical = viewportLogical
            Me._ContentHeightLogical = SafeNonNegative(contentHeightLogical)
            Me._ViewportHeightLogical = SafeNonNegative(viewportHeightLogical)
        End Sub

        Friend ReadOnly Property Key As String
            Get
                Return Me._Key
            End Get
        End Property

        ''' <summary>
        ''' Function: ViewportLogical
        ''' Summary: Returns the logical viewport associated with the layout request.
        '''          Obtiene el viewport lógico asociado a la solicitud de layout.
        ''' </summary>
        Friend ReadOnly Property ViewportLogical As SKRect
            Get
                Return Me._ViewportLogical
            End Get
        End Property

        ''' <summary>
        ''' Function: ContentHeightLogical
        ''' Summary: Returns the measured logical content height.
        '''          Obtiene la altura lógica medida del contenido.
        ''' </summary>
        Friend ReadOnly Property ContentHeightLogical As Single
            Get
                Return Me._ContentHeightLogical
            End Get
        End Property

        ''' <summary>
        ''' Function: ViewportHeightLogical
        ''' Summary: Returns the logical viewport height requested by layout.
        '''          Obtiene la altura lógica del viewport solicitada por layout.
        ''' </summary>
        Friend ReadOnly Property ViewportHeightLogical As Single
            Get
                Return Me._ViewportHeightLogical
            End Get
        End Property

        Private Shared Function NormalizeKey(value As String) As String
            If String.IsNullOrWhiteSpace(value) Then Return "DRAVOLIOPage.Form.Scroll"
            Return value.Trim()
        End Function

        Private Shared Function SafeNonNegative(value As Single) As Single
            ' NaN, positive or negative infinity and negatives all become 0. For example, -5 gives
            ' 0 and 120.5 stays 120.5.
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then Return 0.0F
            Return value
        End Function

    End Class

End Namespace
