' Defines eight DIP breakpoints, a width and a height for each of the full, dense, compact and
' minimal tiers, plus a shared Standard instance that Normalize returns in place of Nothing. The
' constructor works upward from the smallest tier. Invalid minimal values fall back to 96 by 72.
' Each larger tier falls back to the tier below times a factor, and is then raised to at least the
' tier below, so widths and heights never decrease from minimal to full.
Namespace ZenleNor.Layout
    ''' <summary>Renderer-owned responsive shell breakpoints in DIP.</summary>
    Friend NotInheritable Class DRAVOLIOResponsiveLayoutThresholds
        ''' <summary>
        ''' All of these values are positive and already ordered, so the constructor keeps them
        ''' exactly as given.
        ''' </summary>
        Private Shared ReadOnly _standard As New DRAVOLIOResponsiveLayoutThresholds(360.0F, 260.0F, 280.0F, 210.0F, 210.0F, 150.0F, 120.0F, 88.0F)

        Friend Sub New(fullWidthDip As Single, fullHeightDip As Single,
                       denseWidthDip As Single, denseHeightDip As Single,
                       compactWidthDip As Single, compactHeightDip As Single,
                       minimalWidthDip As Single, minimalHeightDip As Single)
            Dim resolvedMinimalWidth As Single = PositiveOrDefault(minimalWidthDip, 96.0F)
            Dim resolvedMinimalHeight As Single = PositiveOrDefault(minimalHeightDip, 72.0F)
            ' Example with every argument invalid: minimal width 96, compact 96 × 1.55 = 148.8,
            ' dense 148.8 × 1.35 = 200.88, full 200.88 × 1.25 = 251.1. A compact width of 80
            ' against a minimal width of 120 is raised to 120.
            Dim resolvedCompactWidth As Single = Math.Max(resolvedMinimalWidth, PositiveOrDefault(compactWidthDip, resolvedMinimalWidth * 1.55F))
            Dim resolvedCompactHeight As Single = Math.Max(resolvedMinimalHeight, PositiveOrDefault(compactHeightDip, resolvedMinimalHeight * 1.55F))
            Dim resolvedDenseWidth As Single = Math.Max(resolvedCompactWidth, PositiveOrDefault(denseWidthDip, resolvedCompactWidth * 1.35F))
            Dim resolvedDenseHeight As Single = Math.Max(resolvedCompactHeight, PositiveOrDefault(denseHeightDip, resolvedCompactHeight * 1.35F))
            Dim resolvedFullWidth As Single = Math.Max(resolvedDenseWidth, PositiveOrDefault(fullWidthDip, resolvedDenseWidth * 1.25F))
            Dim resolvedFullHeight As Single = Math.Max(resolvedDenseHeight, PositiveOrDefault(fullHeightDip, resolvedDenseHeight * 1.25F))

            Me._MinimalWidthDip = resolvedMinimalWidth
            Me._MinimalHeightDip = resolvedMinimalHeight
            Me._CompactWidthDip = resolvedCompactWidth
            Me._CompactHeightDip = resolvedCompactHeight
            Me._DenseWidthDip = resolvedDenseWidth
            Me._DenseHeightDip = resolvedDenseHeight
            Me._FullWidthDip = resolvedFullWidth
            Me._FullHeightDip = resolvedFullHeight
        End Sub

        Friend Shared ReadOnly Property Standard As DRAVOLIOResponsiveLayoutThresholds
            Get
                Return _standard
            End Get
        End Property

        Friend ReadOnly Property FullWidthDip As Single
        Friend ReadOnly Property FullHeightDip As Single
        Friend ReadOnly Property DenseWidthDip As Single
        Friend ReadOnly Property DenseHeightDip As Single
        Friend ReadOnly Property CompactWidthDip As Single
        Friend ReadOnly Property CompactHeightDip As Single
        Friend ReadOnly Property MinimalWidthDip As Single
        Friend ReadOnly Property MinimalHeightDip As Single

        ''' <summary>
        ''' Passing Nothing gives back the shared Standard instance itself, not a new object.
        ''' </summary>
        Friend Shared Function Normalize(value As DRAVOLIOResponsiveLayoutThresholds) As DRAVOLIOResponsiveLayoutThresholds
            Return If(value, Standard)
        End Function

        ''' <summary>
        ''' Zero, negative, NaN and infinite thresholds all count as unset and take the fallback.
        ''' </summary>
        Private Shared Function PositiveOrDefault(value As Single, fallback As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return fallback
            Return value
        End Function
    End Class
End Namespace
