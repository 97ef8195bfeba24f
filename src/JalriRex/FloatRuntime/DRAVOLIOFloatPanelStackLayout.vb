Imports SkiaSharp

Namespace JalriRex.FloatRuntime

    ''' <summary>Simple vertical content stack layout used by float panel content builders.</summary>
    Friend NotInheritable Class DRAVOLIOFloatPanelStackLayout

        Private ReadOnly _bounds As SKRect
        Private _spacing As Single = 8.0F
        Private _paddingLeft As Single = 0.0F
        Private _paddingTop As Single = 0.0F
        Private _paddingRight As Single = 0.0F
        Private _paddingBottom As Single = 0.0F
        ''' <summary>
        ''' Layout cursor: the top of the next element before PaddingTop is added.
        ''' </summary>
        Private _currentY As Single

        ''' <summary>
        ''' Creates a stack layout for a requested rectangle.
        ''' </summary>
        Public Sub New(bounds As SKRect)
            _bounds = bounds
            _currentY = bounds.Top
        End Sub

        ''' <summary>
        ''' Gets or sets vertical spacing between elements.
        ''' </summary>
        Public Property Spacing As Single
            Get
                Return _spacing
            End Get
            Set(value As Single)
                ' Negative spacing is clamped to zero, so elements never overlap through spacing.
                _spacing = Math.Max(0.0F, value)
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets left padding inside the stack.
        ''' </summary>
        Public Property PaddingLeft As Single
            Get
                Return _paddingLeft
            End Get
            Set(value As Single)
                _paddingLeft = Math.Max(0.0F, value)
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets top padding inside the stack.
        ''' </summary>
        Public Property PaddingTop As Single
            Get
                Return _paddingTop
            End Get
            Set(value As Single)
                _paddingTop = Math.Max(0.0F, value)
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets right padding inside the stack.
        ''' </summary>
        Public Property PaddingRight As Single
            Get
                Return _paddingRight
            End Get
            Set(value As Single)
                _paddingRight = Math.Max(0.0F, value)
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets bottom padding inside the stack.
        ''' </summary>
        Public Property PaddingBottom As Single
            Get
                Return _paddingBottom
            End Get
            Set(value As Single)
                _paddingBottom = Math.Max(0.0F, value)
            End Set
        End Property

        ''' <summary>
        ''' Returns the next stack rectangle with the requested height.
        ''' </summary>
        Public Function NextRect(height As Single) As SKRect
            ' Heights below 1, including zero and negatives, become 1, so every row has some
            ' height.
            Dim usableHeight = Math.Max(1.0F, height)
            Dim left = _bounds.Left + _paddingLeft
            ' PaddingTop is added once, on top of the cursor. Example: Top 0, PaddingTop 4,
            ' Spacing 8: NextRect(20) gives 4 to 24 and the cursor moves to 28; the next row starts
            ' at 32.
            Dim top = _currentY + _paddingTop
            Dim right = _bounds.Right - _paddingRight
            Dim bottom = top + usableHeight
            Dim result As New SKRect(left, top, right, bottom)

            ' Nothing limits rows to the bounds, so the cursor can move past _bounds.Bottom.
            _currentY = bottom - _paddingTop + _spacing
            Return result
        End Function

        ''' <summary>
        ''' Returns the next square rectangle in the stack.
        ''' </summary>
        Public Function NextSquare(size As Single) As SKRect
            ' A square is left-aligned and is as wide as it is tall, so PaddingRight has no effect
            ' on it.
            Dim usableSize = Math.Max(1.0F, size)
            Dim left = _bounds.Left + _paddingLeft
            Dim top = _currentY + _paddingTop
            Dim result As New SKRect(left, top, left + usableSize, top + usableSize)

            _currentY = result.Bottom - _paddingTop + _spacing
            Return result
        End Function

        ''' <summary>
        ''' Returns the next stack rectangle without advancing the layout cursor.
        ''' </summary>
        Public Function PeekRect(height As Single) As SKRect
            ' Uses NextRect for the maths, then restores the cursor, so a peek and the following
            ' NextRect with the same height return the same rectangle.
            Dim previousY = _currentY
            Dim result = NextRect(height)

            _currentY = previousY
            Return result
        End Function

        ''' <summary>
        ''' Adds a vertical gap to the current cursor.
        ''' </summary>
        Public Sub AddGap(size As Single)
            _currentY += Math.Max(0.0F, size)
        End Sub

        ''' <summary>
        ''' Resets the cursor back to the top of the layout bounds.
        ''' </summary>
        Public Sub Reset()
            ' Only the cursor is reset; spacing and padding keep their values.
            _currentY = _bounds.Top
        End Sub

        ''' <summary>
        ''' Creates a new stack layout with the default float panel spacing.
        ''' </summary>
        Public Shared Function Create(bounds As SKRect) As DRAVOLIOFloatPanelStackLayout
            Return New DRAVOLIOFloatPanelStackLayout(bounds)
        End Function

        ''' <summary>
        ''' Creates a compact stack layout.
        ''' </summary>
        Public Shared Function CreateCompact(bounds As SKRect) As DRAVOLIOFloatPanelStackLayout
            ' Same as Create but with 6 instead of the default 8 spacing; the relaxed variant uses
            ' 12.
            Return New DRAVOLIOFloatPanelStackLayout(bounds) With {.Spacing = 6.0F}
        End Function

        ''' <summary>
        ''' Creates a relaxed stack layout.
        ''' </summary>
        Public Shared Function CreateRelaxed(bounds As SKRect) As DRAVOLIOFloatPanelStackLayout
            Return New DRAVOLIOFloatPanelStackLayout(bounds) With {.Spacing = 12.0F}
        End Function

    End Class

End Namespace
