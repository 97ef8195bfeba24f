' Holds one closure record for a control system's flow and derives a closure status from it. The
' constructor trims every text input and turns Nothing into an empty string, so the Status checks
' can test Length without null checks. The flags and texts are fixed once the object is built.
' Status applies its checks in a set order, and IsClosed only compares that result with Closed.
Option Strict On
Option Explicit On

Namespace ZenleNor.Foundation
    Friend NotInheritable Class DRAVOLIOControlSystemFlowClosureEntry
        Private _SystemName As String
        Private _OwnerGateway As String
        Private _PrimaryElement As String
        Private _SecondaryElement As String
        Private _RoutesThroughOwnerSystem As Boolean
        Private _HasTwoOrMoreConsumerElements As Boolean
        Private _HasNoParallelPath As Boolean
        Private _Evidence As String

        Friend Sub New(ByVal systemName As String,
                       ByVal ownerGateway As String,
                       ByVal primaryElement As String,
                       ByVal secondaryElement As String,
                       ByVal routesThroughOwnerSystem As Boolean,
                       ByVal hasTwoOrMoreConsumerElements As Boolean,
                       ByVal hasNoParallelPath As Boolean,
                       ByVal evidence As String)
            _SystemName = Normalize(systemName)
            _OwnerGateway = Normalize(ownerGateway)
            _PrimaryElement = Normalize(primaryElement)
            _SecondaryElement = Normalize(secondaryElement)
            _RoutesThroughOwnerSystem = routesThroughOwnerSystem
            _HasTwoOrMoreConsumerElements = hasTwoOrMoreConsumerElements
            _HasNoParallelPath = hasNoParallelPath
            _Evidence = Normalize(evidence)
        End Sub

        Friend ReadOnly Property SystemName As String
            Get
                Return _SystemName
            End Get
        End Property

        Friend ReadOnly Property OwnerGateway As String
            Get
                Return _OwnerGateway
            End Get
        End Property

        Friend ReadOnly Property PrimaryElement As String
            Get
                Return _PrimaryElement
            End Get
        End Property

        Friend ReadOnly Property SecondaryElement As String
            Get
                Return _SecondaryElement
            End Get
        End Property

        Friend ReadOnly Property RoutesThroughOwnerSystem As Boolean
            Get
                Return _RoutesThroughOwnerSystem
            End Get
        End Property

        Friend ReadOnly Property HasTwoOrMoreConsumerElements As Boolean
            Get
                Return _HasTwoOrMoreConsumerElements
            End Get
        End Property

        Friend ReadOnly Property HasNoParallelPath As Boolean
            Get
                Return _HasNoParallelPath
            End Get
        End Property

        Friend ReadOnly Property Evidence As String
            Get
                Return _Evidence
            End Get
        End Property

        ''' <summary>
        ''' The checks run in order and the first failure wins, so a record reports only one problem
        ''' at a time. For example, RoutesThroughOwnerSystem False with an empty Evidence yields
        ''' MissingOwnerGateway, not IncompleteEvidence. Reordering these lines changes which status
        ''' callers see.
        ''' </summary>
        Friend ReadOnly Property Status As DRAVOLIOControlSystemFlowClosureStatus
            Get
                If Not RoutesThroughOwnerSystem OrElse OwnerGateway.Length = 0 Then Return DRAVOLIOControlSystemFlowClosureStatus.MissingOwnerGateway
                ' A consumer flow needs the flag and both element names to be non-empty. A blank
                ' SecondaryElement alone fails here even when the flag is True.
                If Not HasTwoOrMoreConsumerElements OrElse PrimaryElement.Length = 0 OrElse SecondaryElement.Length = 0 Then Return DRAVOLIOControlSystemFlowClosureStatus.MissingConsumerFlow
                If Not HasNoParallelPath Then Return DRAVOLIOControlSystemFlowClosureStatus.ParallelPathDetected
                If Evidence.Length = 0 Then Return DRAVOLIOControlSystemFlowClosureStatus.IncompleteEvidence
                Return DRAVOLIOControlSystemFlowClosureStatus.Closed
            End Get
        End Property

        ''' <summary>
        ''' Derived from Status on every read, so it can never disagree with it.
        ''' </summary>
        Friend ReadOnly Property IsClosed As Boolean
            Get
                Return Status = DRAVOLIOControlSystemFlowClosureStatus.Closed
            End Get
        End Property

        ''' <summary>
        ''' Nothing becomes an empty string and surrounding whitespace is cut. A value of "   "
        ''' therefore ends up empty and counts as missing in Status.
        ''' </summary>
        Private Shared Function Normalize(ByVal value As String) As String
            Return If(value, String.Empty).Trim()
        End Function
    End Class
End Namespace
