' Stores the outcome of the surface material switch readiness probes as an immutable report. The
' constructor copies the status and the six probe flags. It trims and deduplicates the two label
' lists, records their counts and derives IsClosed once. IsClosed needs the Closed status, every
' probe flag and minimum list sizes, so it can be False even when Status is Closed.
Imports System.Collections.ObjectModel

Namespace ZenleNor.Rendering

    Friend NotInheritable Class DRAVOLIOVisualSurfaceMaterialSwitchReadinessReport

        Private ReadOnly _switchableSurfaceFamilies As IReadOnlyList(Of String)
        Private ReadOnly _frameBackedSwitchConsumers As IReadOnlyList(Of String)

        Friend Sub New(
            name As String,
            status As DRAVOLIOVisualSurfaceMaterialSwitchReadinessStatus,
            hasRuntimeSwitchGateway As Boolean,
            defaultStateIsInert As Boolean,
            slotResolverUsesRuntimeSwitch As Boolean,
            runtimeSurfaceUsesRuntimeSwitch As Boolean,
            frameBackedSurfacesUseRuntimeSwitchWhenActive As Boolean,
            explicitMaterialOverridesStayExplicit As Boolean,
            switchableSurfaceFamilies As IEnumerable(Of String),
            frameBackedSwitchConsumers As IEnumerable(Of String))
            ' A Nothing or blank name falls back to the default title.
            Me.Name = Normalize(name, "ZenleNor Surface Material Switch Readiness")
            Me.Status = status
            Me.HasRuntimeSwitchGateway = hasRuntimeSwitchGateway
            Me.DefaultStateIsInert = defaultStateIsInert
            Me.SlotResolverUsesRuntimeSwitch = slotResolverUsesRuntimeSwitch
            Me.RuntimeSurfaceUsesRuntimeSwitch = runtimeSurfaceUsesRuntimeSwitch
            Me.FrameBackedSurfacesUseRuntimeSwitchWhenActive = frameBackedSurfacesUseRuntimeSwitchWhenActive
            Me.ExplicitMaterialOverridesStayExplicit = explicitMaterialOverridesStayExplicit
            ' The counts below are taken after blanks and duplicates are removed. For example, six
            ' consumer names with one repeated give a count of five, which fails the threshold.
            _switchableSurfaceFamilies = New ReadOnlyCollection(Of String)(NormalizeList(switchableSurfaceFamilies))
            _frameBackedSwitchConsumers = New ReadOnlyCollection(Of String)(NormalizeList(frameBackedSwitchConsumers))
            SwitchableSurfaceFamilyCount = _switchableSurfaceFamilies.Count
            FrameBackedSwitchConsumerCount = _frameBackedSwitchConsumers.Count
            ' Needs at least five surface families and six frame-backed consumers. The status
            ' already reflects the probe flags, but the flags are checked again alongside the
            ' counts.
            IsClosed = status = DRAVOLIOVisualSurfaceMaterialSwitchReadinessStatus.Closed AndAlso
                       hasRuntimeSwitchGateway AndAlso
                       defaultStateIsInert AndAlso
                       slotResolverUsesRuntimeSwitch AndAlso
                       runtimeSurfaceUsesRuntimeSwitch AndAlso
                       frameBackedSurfacesUseRuntimeSwitchWhenActive AndAlso
                       explicitMaterialOverridesStayExplicit AndAlso
                       SwitchableSurfaceFamilyCount >= 5 AndAlso
                       FrameBackedSwitchConsumerCount >= 6
        End Sub

        Friend ReadOnly Property Name As String
        Friend ReadOnly Property Status As DRAVOLIOVisualSurfaceMaterialSwitchReadinessStatus
        Friend ReadOnly Property HasRuntimeSwitchGateway As Boolean
        Friend ReadOnly Property DefaultStateIsInert As Boolean
        Friend ReadOnly Property SlotResolverUsesRuntimeSwitch As Boolean
        Friend ReadOnly Property RuntimeSurfaceUsesRuntimeSwitch As Boolean
        Friend ReadOnly Property FrameBackedSurfacesUseRuntimeSwitchWhenActive As Boolean
        Friend ReadOnly Property ExplicitMaterialOverridesStayExplicit As Boolean
        Friend ReadOnly Property SwitchableSurfaceFamilyCount As Integer
        Friend ReadOnly Property FrameBackedSwitchConsumerCount As Integer
        Friend ReadOnly Property IsClosed As Boolean
        Friend ReadOnly Property SwitchableSurfaceFamilies As IReadOnlyList(Of String)
            Get
                Return _switchableSurfaceFamilies
            End Get
        End Property

        Friend ReadOnly Property FrameBackedSwitchConsumers As IReadOnlyList(Of String)
            Get
                Return _frameBackedSwitchConsumers
            End Get
        End Property

        ''' <summary>
        ''' Trims each entry, drops blank ones and drops case-sensitive duplicates while keeping
        ''' input order. Nothing input gives an empty list. Unlike the closure report, backslashes
        ''' are not rewritten.
        ''' </summary>
        Private Shared Function NormalizeList(values As IEnumerable(Of String)) As List(Of String)
            Dim result As New List(Of String)

            If values Is Nothing Then
                Return result
            End If

            For Each value As String In values
                Dim key As String = Normalize(value, String.Empty)
                If key.Length > 0 AndAlso Not result.Contains(key) Then
                    result.Add(key)
                End If
            Next

            Return result
        End Function

        ''' <summary>
        ''' The fallback is trimmed as well, and a Nothing fallback becomes an empty string. With
        ''' String.Empty as the fallback, blank entries normalise to empty and are then dropped.
        ''' </summary>
        Private Shared Function Normalize(value As String, fallback As String) As String
            Dim text As String = If(value, String.Empty).Trim()
            If text.Length = 0 Then
                Return If(fallback, String.Empty).Trim()
            End If

            Return text
        End Function

    End Class

End Namespace
