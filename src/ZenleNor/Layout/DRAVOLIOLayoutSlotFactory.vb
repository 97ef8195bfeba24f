' Creates layout slots for controls from an outer rectangle. Every entry point first normalizes
' that rectangle. A plain outer-bounds fallback slot is built when there is no control or the
' rectangle has no area. Otherwise CreateForControl measures the control through
' DRAVOLIOIntrinsicSizeRegistry, while CreateForResolvedSize reuses a size result the caller
' already has. Both then build a default slot with DRAVOLIOLayoutSlot.FromSizeResult and pass it
' to ApplySemanticBounds, where a control that implements IMASLayoutSemanticBoundsProvider can
' replace its semantic bounds.
Imports SkiaSharp
Imports ZenleNor.Controls

Namespace ZenleNor.Layout

    Friend NotInheritable Class DRAVOLIOLayoutSlotFactory
        Private Sub New()
        End Sub

        ''' <summary>
        ''' NaN, infinite, reversed or zero-area bounds are normalized first, so FromOuterBounds
        ''' receives either a positive-area rectangle or SKRect.Empty.
        ''' </summary>
        Friend Shared Function CreateFallbackForOuterBounds(outerBounds As SKRect, Optional navigationOrder As Integer = 0) As DRAVOLIOLayoutSlot
            Return DRAVOLIOLayoutSlot.FromOuterBounds(NormalizeOuterBounds(outerBounds), navigationOrder)
        End Function

        Friend Shared Function CreateForControl(control As DRAVOLIOControlBase, outerBounds As SKRect, integrationContext As DRAVOLIOSizeLayoutIntegrationContext, Optional sizeIntent As DRAVOLIOSize = Nothing, Optional navigationOrder As Integer = 0) As DRAVOLIOLayoutSlot
            Dim safeOuterBounds = NormalizeOuterBounds(outerBounds)
            If control Is Nothing Then
                Return CreateFallbackForOuterBounds(safeOuterBounds, navigationOrder)
            End If

            ' Degenerate bounds skip measurement entirely, so no intrinsic-size resolution runs
            ' for a zero-area slot.
            If safeOuterBounds.IsEmpty OrElse safeOuterBounds.Width <= 0.0F OrElse safeOuterBounds.Height <= 0.0F Then
                Return CreateFallbackForOuterBounds(safeOuterBounds, navigationOrder)
            End If

            ' A missing context is replaced with Empty, and a missing intent falls back to the
            ' control's own SizeIntent.
            Dim context = If(integrationContext, DRAVOLIOSizeLayoutIntegrationContext.Empty)
            Dim intent = If(sizeIntent, control.SizeIntent)
            ' The outer rectangle's width and height become the size available to the measurement.
            Dim measureContext = New DRAVOLIOSizeContext(New SKSize(safeOuterBounds.Width, safeOuterBounds.Height), context, Nothing)
            Dim sizeResult = DRAVOLIOIntrinsicSizeRegistry.Resolve(control, intent, measureContext)
            Dim defaultSlot = DRAVOLIOLayoutSlot.FromSizeResult(safeOuterBounds, sizeResult, 0.0F, 0, navigationOrder)
            Return ApplySemanticBounds(control, safeOuterBounds, sizeResult, defaultSlot)
        End Function

        ''' <summary>
        ''' Same flow as CreateForControl but without the registry call: the caller's sizeResult is
        ''' trusted as already resolved for these bounds.
        ''' </summary>
        Friend Shared Function CreateForResolvedSize(control As DRAVOLIOControlBase, outerBounds As SKRect, sizeResult As DRAVOLIOSizeResult, Optional navigationOrder As Integer = 0) As DRAVOLIOLayoutSlot
            Dim safeOuterBounds = NormalizeOuterBounds(outerBounds)
            If control Is Nothing Then
                Return CreateFallbackForOuterBounds(safeOuterBounds, navigationOrder)
            End If

            If safeOuterBounds.IsEmpty OrElse safeOuterBounds.Width <= 0.0F OrElse safeOuterBounds.Height <= 0.0F Then
                Return CreateFallbackForOuterBounds(safeOuterBounds, navigationOrder)
            End If

            Dim defaultSlot = DRAVOLIOLayoutSlot.FromSizeResult(safeOuterBounds, sizeResult, 0.0F, 0, navigationOrder)
            Return ApplySemanticBounds(control, safeOuterBounds, sizeResult, defaultSlot)
        End Function

        ''' <summary>
        ''' Returns the default slot unless the provider yields bounds with HasAny set. An exception
        ''' from the provider is routed to DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly, and slot
        ''' creation then continues with the default.
        ''' </summary>
        Private Shared Function ApplySemanticBounds(control As DRAVOLIOControlBase, outerBounds As SKRect, sizeResult As DRAVOLIOSizeResult, defaultSlot As DRAVOLIOLayoutSlot) As DRAVOLIOLayoutSlot
            If control Is Nothing OrElse defaultSlot Is Nothing Then Return defaultSlot

            Dim provider = TryCast(control, IMASLayoutSemanticBoundsProvider)
            If provider Is Nothing Then Return defaultSlot

            Dim semanticBounds As DRAVOLIOLayoutSemanticBounds = Nothing
            Try
                semanticBounds = provider.ResolveLayoutSemanticBounds(outerBounds, sizeResult, defaultSlot)
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOLayoutSlotFactory.SemanticBounds", NameOf(ApplySemanticBounds))
                semanticBounds = Nothing
            End Try
            If semanticBounds Is Nothing OrElse Not semanticBounds.HasAny Then Return defaultSlot

            Return defaultSlot.WithSemanticBounds(semanticBounds)
        End Function

        ''' <summary>
        ''' Reorders swapped edges and turns any non-finite or zero-area rectangle into
        ''' SKRect.Empty, with the same rules as the resolvers' NormalizeRect.
        ''' </summary>
        Private Shared Function NormalizeOuterBounds(bounds As SKRect) As SKRect
            If bounds.IsEmpty Then Return SKRect.Empty
            If Single.IsNaN(bounds.Left) OrElse Single.IsNaN(bounds.Top) OrElse Single.IsNaN(bounds.Right) OrElse Single.IsNaN(bounds.Bottom) Then Return SKRect.Empty
            If Single.IsInfinity(bounds.Left) OrElse Single.IsInfinity(bounds.Top) OrElse Single.IsInfinity(bounds.Right) OrElse Single.IsInfinity(bounds.Bottom) Then Return SKRect.Empty
            Dim left = Math.Min(bounds.Left, bounds.Right)
            Dim top = Math.Min(bounds.Top, bounds.Bottom)
            Dim right = Math.Max(bounds.Left, bounds.Right)
            Dim bottom = Math.Max(bounds.Top, bounds.Bottom)
            If right <= left OrElse bottom <= top Then Return SKRect.Empty

            Return New SKRect(left, top, right, bottom)
        End Function
    End Class

End Namespace
