' Reports whether component shadows are drawn through the four gateway methods of
' DRAVOLIOShadowPainter, without painting anything itself.
' DRAVOLIOVisualComponentShadowOwnershipAudit.BuildCurrentComponentShadowOwnership probes those
' methods by reflection and pairs them with fixed lists of consumer names. From these it derives
' two routing flags, and DetermineStatus ranks the result into a status. All of it goes to the
' report constructor, which cleans and counts the name lists. The report then recomputes its own
' IsClosed gate from the raw inputs, so IsClosed can be False even when the Closed status is
' passed in.
Imports System.Collections.ObjectModel
Imports System.Reflection

Namespace ZenleNor.Rendering

    '==================================================================================================
    ' Component-visible shadow ownership audit.
    '
    ' Flat and blurred shadows are routed through the DRAVOLIOShadowPainter gateways. This audit makes the
    ' component side explicit: which component families consume the flat and blurred shadow gateways,
    ' and when the component-shadow owner can close. It does not paint pixels.
    '==================================================================================================
    Friend NotInheritable Class DRAVOLIOVisualComponentShadowOwnershipReport
        ''' <summary>
        ''' Each list field wraps a List that NormalizeList builds in the constructor. Only the
        ''' wrapper holds that List, so the contents are fixed once the report exists, and callers
        ''' reach them read-only through the matching property.
        ''' </summary>
        Private ReadOnly _flatRoundRectConsumers As IReadOnlyList(Of String)
        Private ReadOnly _flatRectConsumers As IReadOnlyList(Of String)
        Private ReadOnly _flatOvalConsumers As IReadOnlyList(Of String)
        Private ReadOnly _blurredRoundRectConsumers As IReadOnlyList(Of String)

        Friend Sub New(ByVal name As String,
                       ByVal status As DRAVOLIOVisualComponentShadowOwnershipStatus,
                       ByVal hasFlatRoundRectGateway As Boolean,
                       ByVal hasFlatRectGateway As Boolean,
                       ByVal hasFlatOvalGateway As Boolean,
                       ByVal hasBlurredRoundRectGateway As Boolean,
                       ByVal localBlurredShadowsRemainInShadowSystem As Boolean,
                       ByVal localFlatShadowsRouteThroughShadowSystem As Boolean,
                       ByVal flatRoundRectConsumers As IEnumerable(Of String),
                       ByVal flatRectConsumers As IEnumerable(Of String),
                       ByVal flatOvalConsumers As IEnumerable(Of String),
                       ByVal blurredRoundRectConsumers As IEnumerable(Of String))
            ' A null, empty or all-space name falls back to the default title; any other name is
            ' kept, trimmed, so "  Shadows " becomes "Shadows".
            Me.Name = Normalize(name, "ZenleNor Component Shadow Ownership")
            Me.Status = status
            Me.HasFlatRoundRectGateway = hasFlatRoundRectGateway
            Me.HasFlatRectGateway = hasFlatRectGateway
            Me.HasFlatOvalGateway = hasFlatOvalGateway
            Me.HasBlurredRoundRectGateway = hasBlurredRoundRectGateway
            Me.LocalBlurredShadowsRemainInShadowSystem = localBlurredShadowsRemainInShadowSystem
            Me.LocalFlatShadowsRouteThroughShadowSystem = localFlatShadowsRouteThroughShadowSystem

            ' Lists are cleaned before counting, so the counts reflect trimmed, non-empty,
            ' de-duplicated names: {"A", " A", "", Nothing} yields one entry and a count of 1. A
            ' null sequence gives an empty list rather than an exception.
            _flatRoundRectConsumers = New ReadOnlyCollection(Of String)(NormalizeList(flatRoundRectConsumers))
            _flatRectConsumers = New ReadOnlyCollection(Of String)(NormalizeList(flatRectConsumers))
            _flatOvalConsumers = New ReadOnlyCollection(Of String)(NormalizeList(flatOvalConsumers))
            _blurredRoundRectConsumers = New ReadOnlyCollection(Of String)(NormalizeList(blurredRoundRectConsumers))

            FlatRoundRectConsumerCount = _flatRoundRectConsumers.Count
            FlatRectConsumerCount = _flatRectConsumers.Count
            FlatOvalConsumerCount = _flatOvalConsumers.Count
            BlurredRoundRectConsumerCount = _blurredRoundRectConsumers.Count
            ' The total is the sum of the four cleaned counts; with the audit's current lists that
            ' is 2 + 1 + 1 + 1 = 5.
            TotalAdoptedConsumerCount = FlatRoundRectConsumerCount + FlatRectConsumerCount + FlatOvalConsumerCount + BlurredRoundRectConsumerCount
            ' IsClosed does not rely on the status alone: it repeats every flag and also needs at
            ' least five adopted consumers. DetermineStatus only needs each list to be non-empty,
            ' so dropping one of the two flat round-rect names still yields Closed, yet the total
            ' of 4 makes IsClosed False.
            IsClosed = status = DRAVOLIOVisualComponentShadowOwnershipStatus.Closed AndAlso
                hasFlatRoundRectGateway AndAlso
                hasFlatRectGateway AndAlso
                hasFlatOvalGateway AndAlso
                hasBlurredRoundRectGateway AndAlso
                localBlurredShadowsRemainInShadowSystem AndAlso
                localFlatShadowsRouteThroughShadowSystem AndAlso
                TotalAdoptedConsumerCount >= 5
        End Sub

        ''' <summary>
        ''' These properties have no setters and are assigned only in the constructor; the Boolean
        ''' ones hold the arguments exactly as passed, while Name is cleaned and the counts are
        ''' derived from the cleaned lists.
        ''' </summary>
        Friend ReadOnly Property Name() As String
        Friend ReadOnly Property Status() As DRAVOLIOVisualComponentShadowOwnershipStatus
        Friend ReadOnly Property HasFlatRoundRectGateway() As Boolean
        Friend ReadOnly Property HasFlatRectGateway() As Boolean
        Friend ReadOnly Property HasFlatOvalGateway() As Boolean
        Friend ReadOnly Property HasBlurredRoundRectGateway() As Boolean
        Friend ReadOnly Property LocalBlurredShadowsRemainInShadowSystem() As Boolean
        Friend ReadOnly Property LocalFlatShadowsRouteThroughShadowSystem() As Boolean
        Friend ReadOnly Property FlatRoundRectConsumerCount() As Integer
        Friend ReadOnly Property FlatRectConsumerCount() As Integer
        Friend ReadOnly Property FlatOvalConsumerCount() As Integer
        Friend ReadOnly Property BlurredRoundRectConsumerCount() As Integer
        Friend ReadOnly Property TotalAdoptedConsumerCount() As Integer
        Friend ReadOnly Property IsClosed() As Boolean
        Friend ReadOnly Property FlatRoundRectConsumers() As IReadOnlyList(Of String)
            Get
                Return _flatRoundRectConsumers
            End Get
        End Property
        Friend ReadOnly Property FlatRectConsumers() As IReadOnlyList(Of String)
            Get
                Return _flatRectConsumers
            End Get
        End Property
        Friend ReadOnly Property FlatOvalConsumers() As IReadOnlyList(Of String)
            Get
                Return _flatOvalConsumers
            End Get
        End Property
        Friend ReadOnly Property BlurredRoundRectConsumers() As IReadOnlyList(Of String)
            Get
                Return _blurredRoundRectConsumers
            End Get
        End Property

        ''' <summary>
        ''' Keeps first-occurrence order, trims each entry, drops entries that end up empty and
        ''' skips repeats. The repeat test is List.Contains with the default string comparer, so it
        ''' is case-sensitive: "Card" and "card" both stay.
        ''' </summary>
        Private Shared Function NormalizeList(ByVal values As IEnumerable(Of String)) As List(Of String)
            Dim normalized As New List(Of String)()
            If values Is Nothing Then Return normalized

            For Each value As String In values
                Dim item As String = Normalize(value, String.Empty)
                If item.Length > 0 AndAlso Not normalized.Contains(item) Then normalized.Add(item)
            Next

            Return normalized
        End Function

        ''' <summary>
        ''' Treats null as empty and trims. When nothing is left it returns the trimmed fallback, or
        ''' empty if the fallback is null too. NormalizeList passes an empty fallback, which is how
        ''' blank names get filtered out.
        ''' </summary>
        Private Shared Function Normalize(ByVal value As String, ByVal fallback As String) As String
            Dim text As String = If(value, String.Empty).Trim()
            If text.Length = 0 Then Return If(fallback, String.Empty).Trim()
            Return text
        End Function
    End Class

    ''' <summary>
    ''' Static-only builder: the private constructor prevents instances, and each call re-runs
    ''' reflection and rebuilds the lists, so nothing from an earlier call is cached.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOVisualComponentShadowOwnershipAudit
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Combines reflection over DRAVOLIOShadowPainter with the hard-coded consumer lists below. Each
        ''' list function builds a fresh collection from the same literals, so the counts used for
        ''' the flags match the lists stored in the report.
        ''' </summary>
        Friend Shared Function BuildCurrentComponentShadowOwnership() As DRAVOLIOVisualComponentShadowOwnershipReport
            ' The four probed names must match DRAVOLIOShadowPainter exactly; any one missing
            ' sends DetermineStatus to the missing-gateway status before any consumer check.
            Dim hasFlatRoundRectGateway As Boolean = HasShadowGateway("DrawFlatRoundRectShadow")
            Dim hasFlatRectGateway As Boolean = HasShadowGateway("DrawFlatRectShadow")
            Dim hasFlatOvalGateway As Boolean = HasShadowGateway("DrawFlatOvalShadow")
            Dim hasBlurredRoundRectGateway As Boolean = HasShadowGateway("DrawImmediateBlurredRoundRectShadow")
            ' The blurred flag also requires its gateway, so a missing blurred gateway makes it
            ' False. DetermineStatus still reports the gateway problem, because it checks gateways
            ' before this flag.
            Dim localBlurredShadowsRemainInShadowSystem As Boolean = hasBlurredRoundRectGateway AndAlso
                BlurredRoundRectConsumers().Count > 0
            ' All three flat gateways and all three flat consumer lists must be present. A single
            ' empty list, such as FlatOvalConsumers, makes this False, and with the blurred side
            ' in place the status becomes BlockedByLocalFlatShadow.
            Dim localFlatShadowsRouteThroughShadowSystem As Boolean = hasFlatRoundRectGateway AndAlso
                hasFlatRectGateway AndAlso
                hasFlatOvalGateway AndAlso
                FlatRoundRectConsumers().Count > 0 AndAlso
                FlatRectConsumers().Count > 0 AndAlso
                FlatOvalConsumers().Count > 0

            Dim status As DRAVOLIOVisualComponentShadowOwnershipStatus = DetermineStatus(
                hasFlatRoundRectGateway,
                hasFlatRectGateway,
                hasFlatOvalGateway,
                hasBlurredRoundRectGateway,
                localBlurredShadowsRemainInShadowSystem,
                localFlatShadowsRouteThroughShadowSystem)

            ' The name passed equals the constructor's fallback title. The list functions are
            ' called a second time here, producing fresh copies of the same literals that the
            ' report then cleans and counts.
            Return New DRAVOLIOVisualComponentShadowOwnershipReport(
                "ZenleNor Component Shadow Ownership",
                status,
                hasFlatRoundRectGateway,
                hasFlatRectGateway,
                hasFlatOvalGateway,
                hasBlurredRoundRectGateway,
                localBlurredShadowsRemainInShadowSystem,
                localFlatShadowsRouteThroughShadowSystem,
                FlatRoundRectConsumers(),
                FlatRectConsumers(),
                FlatOvalConsumers(),
                BlurredRoundRectConsumers())
        End Function

        ''' <summary>
        ''' Finds static methods only, public or not, by exact case-sensitive name. Renaming a
        ''' gateway in DRAVOLIOShadowPainter makes it count as missing here. An overloaded name makes
        ''' GetMethod throw AmbiguousMatchException instead of returning a match.
        ''' </summary>
        Private Shared Function HasShadowGateway(ByVal methodName As String) As Boolean
            ' Without BindingFlags.FlattenHierarchy, a static method declared only on a base type
            ' of DRAVOLIOShadowPainter is not found, so a gateway must be declared on that type
            ' itself to count.
            Return GetType(DRAVOLIOShadowPainter).GetMethod(methodName, BindingFlags.Public Or BindingFlags.Static Or BindingFlags.NonPublic) IsNot Nothing
        End Function

        ''' <summary>
        ''' Checks are ranked, so any missing gateway wins over both routing flags, and the blurred
        ''' flag is checked before the flat one. With all gateways present and both flags False, the
        ''' result is BlockedByLocalBlurredShadow rather than the flat status. Closed is returned
        ''' only when all six inputs are True.
        ''' </summary>
        Private Shared Function DetermineStatus(ByVal hasFlatRoundRectGateway As Boolean,
                                                ByVal hasFlatRectGateway As Boolean,
                                                ByVal hasFlatOvalGateway As Boolean,
                                                ByVal hasBlurredRoundRectGateway As Boolean,
                                                ByVal localBlurredShadowsRemainInShadowSystem As Boolean,
                                                ByVal localFlatShadowsRouteThroughShadowSystem As Boolean) As DRAVOLIOVisualComponentShadowOwnershipStatus
            If Not hasFlatRoundRectGateway OrElse
               Not hasFlatRectGateway OrElse
               Not hasFlatOvalGateway OrElse
               Not hasBlurredRoundRectGateway Then
                Return DRAVOLIOVisualComponentShadowOwnershipStatus.BlockedByMissingShadowSystemGateway
            End If

            If Not localBlurredShadowsRemainInShadowSystem Then
                Return DRAVOLIOVisualComponentShadowOwnershipStatus.BlockedByLocalBlurredShadow
            End If

            If Not localFlatShadowsRouteThroughShadowSystem Then
                Return DRAVOLIOVisualComponentShadowOwnershipStatus.BlockedByLocalFlatShadow
            End If

            Return DRAVOLIOVisualComponentShadowOwnershipStatus.Closed
        End Function

        ''' <summary>
        ''' Each list function returns a new read-only wrapper over a new List on every call, so
        ''' callers cannot alter these literals. Names with a dot are only labels here; nothing
        ''' checks that they exist as types or members.
        ''' </summary>
        Private Shared Function FlatRoundRectConsumers() As IReadOnlyList(Of String)
            Return New ReadOnlyCollection(Of String)(New List(Of String) From {
                "DRAVOLIOFlatActionButtonPainter",
                "DRAVOLIOImageViewer"
            })
        End Function

        Private Shared Function FlatRectConsumers() As IReadOnlyList(Of String)
            Return New ReadOnlyCollection(Of String)(New List(Of String) From {
                "DRAVOLIODataGridRenderer.PinnedColumnDivider"
            })
        End Function

        Private Shared Function FlatOvalConsumers() As IReadOnlyList(Of String)
            Return New ReadOnlyCollection(Of String)(New List(Of String) From {
                "DRAVOLIOStatusBanner.IconBadge"
            })
        End Function

        Private Shared Function BlurredRoundRectConsumers() As IReadOnlyList(Of String)
            Return New ReadOnlyCollection(Of String)(New List(Of String) From {
                "DRAVOLIOGroupBox.TitlePlate"
            })
        End Function
    End Class

End Namespace
