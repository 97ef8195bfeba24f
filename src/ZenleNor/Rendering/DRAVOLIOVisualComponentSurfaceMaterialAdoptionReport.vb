Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports System.Collections.ObjectModel

Namespace ZenleNor.Rendering
    ''' <summary>
    ''' Result of the component surface material adoption audit. It holds the route flags, the four
    ''' consumer lists and a closed verdict fixed at construction.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOVisualComponentSurfaceMaterialAdoptionReport

        ''' <summary>
        ''' The four lists are read-only views over fresh lists that NormalizeList builds. The
        ''' getters below return these same instances on every call, and callers cannot add or
        ''' remove entries through them.
        ''' </summary>
        Private ReadOnly _primitiveConsumers As IReadOnlyList(Of String)
        Private ReadOnly _defaultSurfaceConsumers As IReadOnlyList(Of String)
        Private ReadOnly _directContainerConsumers As IReadOnlyList(Of String)
        Private ReadOnly _frameBackedConsumers As IReadOnlyList(Of String)

        ''' <summary>
        ''' Every property is read-only and set only here, so a report is fixed once it is built.
        ''' Status and flags are stored as given, while the name and the lists go through Normalize
        ''' and NormalizeList first. A null sequence is accepted and becomes an empty list, which
        ''' then falls short of its minimum count.
        ''' </summary>
        Friend Sub New(name As String,
                       status As DRAVOLIOVisualComponentSurfaceMaterialAdoptionStatus,
                       hasCardPrimitiveRuntimeRoute As Boolean,
                       hasDefaultSurfaceConsumerRuntimeRoute As Boolean,
                       hasDirectContainerRuntimeRoute As Boolean,
                       hasFrameBodyMaterialRoute As Boolean,
                       hasNoExplicitOnlySurfaceGate As Boolean,
                       interactiveInternalsRemainOutOfMaterialScope As Boolean,
                       primitiveConsumers As IEnumerable(Of String),
                       defaultSurfaceConsumers As IEnumerable(Of String),
                       directContainerConsumers As IEnumerable(Of String),
                       frameBackedConsumers As IEnumerable(Of String))
            ' Blank or null name falls back to the default title.
            Me.Name = Normalize(name, "ZenleNor Component Surface Material Adoption")
            ' Status is kept as passed even when IsClosed comes out False, so a report can show
            ' Closed here while not being closed.
            Me.Status = status
            Me.HasCardPrimitiveRuntimeRoute = hasCardPrimitiveRuntimeRoute
            Me.HasDefaultSurfaceConsumerRuntimeRoute = hasDefaultSurfaceConsumerRuntimeRoute
            Me.HasDirectContainerRuntimeRoute = hasDirectContainerRuntimeRoute
            Me.HasFrameBodyMaterialRoute = hasFrameBodyMaterialRoute
            Me.HasNoExplicitOnlySurfaceGate = hasNoExplicitOnlySurfaceGate
            Me.InteractiveInternalsRemainOutOfMaterialScope = interactiveInternalsRemainOutOfMaterialScope

            ' Each input sequence is enumerated once, at this point. The report holds a new List,
            ' so later changes to the caller's source do not reach it.
            _primitiveConsumers = New ReadOnlyCollection(Of String)(NormalizeList(primitiveConsumers))
            _defaultSurfaceConsumers = New ReadOnlyCollection(Of String)(NormalizeList(defaultSurfaceConsumers))
            _directContainerConsumers = New ReadOnlyCollection(Of String)(NormalizeList(directContainerConsumers))
            _frameBackedConsumers = New ReadOnlyCollection(Of String)(NormalizeList(frameBackedConsumers))
            ' Counts are taken after normalization, so blank entries and duplicates within one
            ' list do not count toward the minimums.
            PrimitiveConsumerCount = _primitiveConsumers.Count
            ' Each count equals the length of its list at construction, and the lists cannot
            ' change, so the two stay in step.
            DefaultSurfaceConsumerCount = _defaultSurfaceConsumers.Count
            DirectContainerConsumerCount = _directContainerConsumers.Count
            FrameBackedConsumerCount = _frameBackedConsumers.Count
            ' IsClosed is computed once here and never recomputed. A Closed status is not trusted
            ' alone; every flag is rechecked. With the audit's lists each count exactly equals its
            ' minimum (27, 7, 5, 6), so removing any single entry makes the report not closed.
            IsClosed = status = DRAVOLIOVisualComponentSurfaceMaterialAdoptionStatus.Closed AndAlso
                       hasCardPrimitiveRuntimeRoute AndAlso
                       hasDefaultSurfaceConsumerRuntimeRoute AndAlso
                       hasDirectContainerRuntimeRoute AndAlso
                       hasFrameBodyMaterialRoute AndAlso
                       hasNoExplicitOnlySurfaceGate AndAlso
                       interactiveInternalsRemainOutOfMaterialScope AndAlso
                       PrimitiveConsumerCount >= 27 AndAlso
                       DefaultSurfaceConsumerCount >= 7 AndAlso
                       DirectContainerConsumerCount >= 5 AndAlso
                       FrameBackedConsumerCount >= 6
        End Sub

        ''' <summary>
        ''' Name is always trimmed and never empty: "  Audit  " is stored as "Audit", and blank
        ''' input takes the trimmed default title.
        ''' </summary>
        Friend ReadOnly Property Name As String

        Friend ReadOnly Property Status As DRAVOLIOVisualComponentSurfaceMaterialAdoptionStatus

        Friend ReadOnly Property HasCardPrimitiveRuntimeRoute As Boolean

        Friend ReadOnly Property HasDefaultSurfaceConsumerRuntimeRoute As Boolean

        Friend ReadOnly Property HasDirectContainerRuntimeRoute As Boolean

        Friend ReadOnly Property HasFrameBodyMaterialRoute As Boolean

        Friend ReadOnly Property HasNoExplicitOnlySurfaceGate As Boolean

        Friend ReadOnly Property InteractiveInternalsRemainOutOfMaterialScope As Boolean

        Friend ReadOnly Property PrimitiveConsumerCount As Integer

        Friend ReadOnly Property DefaultSurfaceConsumerCount As Integer

        Friend ReadOnly Property DirectContainerConsumerCount As Integer

        Friend ReadOnly Property FrameBackedConsumerCount As Integer

        ''' <summary>
        ''' For example, with status Closed and all six flags True, primitive input {" Card",
        ''' "Card", Nothing} yields one entry. PrimitiveConsumerCount is then 1, below 27, so
        ''' IsClosed is False.
        ''' </summary>
        Friend ReadOnly Property IsClosed As Boolean

        ''' <summary>
        ''' Entries keep their first-seen order from the input, already trimmed and de-duplicated.
        ''' </summary>
        Friend ReadOnly Property PrimitiveConsumers As IReadOnlyList(Of String)
            Get
                Return _primitiveConsumers
            End Get
        End Property

        Friend ReadOnly Property DefaultSurfaceConsumers As IReadOnlyList(Of String)
            Get
                Return _defaultSurfaceConsumers
            End Get
        End Property

        Friend ReadOnly Property DirectContainerConsumers As IReadOnlyList(Of String)
            Get
                Return _directContainerConsumers
            End Get
        End Property

        Friend ReadOnly Property FrameBackedConsumers As IReadOnlyList(Of String)
            Get
                Return _frameBackedConsumers
            End Get
        End Property

        ''' <summary>
        ''' Trims each item, drops null or blank ones and keeps only the first copy of each value.
        ''' Contains uses ordinal, case-sensitive string equality, so {" Card", "Card", Nothing,
        ''' "card"} becomes {"Card", "card"}. Every Contains call scans the list so far, so the pass
        ''' is quadratic in the input length.
        ''' </summary>
        Private Shared Function NormalizeList(values As IEnumerable(Of String)) As List(Of String)
            Dim result As New List(Of String)()
            ' A missing sequence gives an empty list instead of an exception, so the matching
            ' count is zero.
            If values Is Nothing Then Return result

            For Each item As String In values
                Dim candidate As String = Normalize(item, String.Empty)
                ' Items are compared after trimming, so " Card" and "Card" count as one entry.
                If candidate.Length > 0 AndAlso Not result.Contains(candidate) Then
                    result.Add(candidate)
                End If
            Next

            Return result
        End Function

        ''' <summary>
        ''' Unlike the manifest's helper, the fallback is also trimmed, and a null fallback becomes
        ''' an empty string.
        ''' </summary>
        Private Shared Function Normalize(value As String, fallback As String) As String
            ' A null value is replaced by an empty string before Trim, so Trim is never called on
            ' Nothing. Trim removes only leading and trailing white space, so " Frame  Body "
            ' becomes "Frame  Body".
            Dim result As String = If(value, String.Empty).Trim()
            If result.Length = 0 Then Return If(fallback, String.Empty).Trim()
            ' The fallback is used only when the trimmed value is empty. Otherwise the trimmed
            ' value is returned.
            Return result
        End Function

    End Class
End Namespace
