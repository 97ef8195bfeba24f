' Bundles the result of a readiness check for virtualized items: the item count, the estimated
' item extent, the overscan count, the extent strategy and a list of findings. The constructor
' takes a snapshot of the findings, and IsReady recomputes readiness from their severities on each
' read. The numeric values are stored exactly as given, with no clamping.
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Linq

Namespace ZenleNor.Virtualization
    Friend NotInheritable Class DRAVOLIOVirtualizationReadinessReport
        Private ReadOnly _findings As ReadOnlyCollection(Of DRAVOLIOVirtualizationReadinessFinding)
        Private ReadOnly _ItemCount As Integer
        Private ReadOnly _EstimatedItemExtentPx As Single
        Private ReadOnly _OverscanItemCount As Integer
        Private ReadOnly _ExtentStrategy As DRAVOLIOVirtualizationExtentStrategy

        Friend Sub New(itemCount As Integer,
                       estimatedItemExtentPx As Single,
                       overscanItemCount As Integer,
                       findings As IEnumerable(Of DRAVOLIOVirtualizationReadinessFinding),
                       Optional extentStrategy As DRAVOLIOVirtualizationExtentStrategy = DRAVOLIOVirtualizationExtentStrategy.EstimatedWithMeasuredOverrides)
            _ItemCount = itemCount
            _EstimatedItemExtentPx = estimatedItemExtentPx
            _OverscanItemCount = overscanItemCount
            _ExtentStrategy = extentStrategy
            ' Null findings are dropped and the rest are copied into an array. A Nothing sequence
            ' gives an empty list, and later changes to the source sequence do not appear here.
            _findings = New ReadOnlyCollection(Of DRAVOLIOVirtualizationReadinessFinding)(
                If(findings, Enumerable.Empty(Of DRAVOLIOVirtualizationReadinessFinding)()).
                    Where(Function(finding) finding IsNot Nothing).
                    ToArray())
        End Sub

        Friend ReadOnly Property ItemCount As Integer
            Get
                Return _ItemCount
            End Get
        End Property

        Friend ReadOnly Property EstimatedItemExtentPx As Single
            Get
                Return _EstimatedItemExtentPx
            End Get
        End Property

        Friend ReadOnly Property OverscanItemCount As Integer
            Get
                Return _OverscanItemCount
            End Get
        End Property

        Friend ReadOnly Property ExtentStrategy As DRAVOLIOVirtualizationExtentStrategy
            Get
                Return _ExtentStrategy
            End Get
        End Property

        Friend ReadOnly Property Findings As IReadOnlyList(Of DRAVOLIOVirtualizationReadinessFinding)
            Get
                Return _findings
            End Get
        End Property

        ''' <summary>
        ''' Ready means that no finding has Error severity. An empty list counts as ready, and no
        ''' severity other than Error blocks it.
        ''' </summary>
        Friend ReadOnly Property IsReady As Boolean
            Get
                Return Not _findings.Any(Function(finding) finding.Severity = DRAVOLIOVirtualizationFindingSeverity.Error)
            End Get
        End Property
    End Class
End Namespace
