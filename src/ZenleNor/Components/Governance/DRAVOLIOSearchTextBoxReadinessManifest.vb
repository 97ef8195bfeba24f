' Holds seven readiness flags for the search text box and maps them to a single status. The first
' false flag, in the order Status checks them, names the block. Status is recomputed on each read
' from read-only flags, and IsReady tests for Ready. CreateCurrent supplies True for every flag,
' so the instance it returns is Ready.
Namespace ZenleNor.Components.Governance

    ''' <summary>
    ''' Controls architecture-level readiness for DRAVOLIO search text boxes without
    ''' activating suggestion/control implementation files.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSearchTextBoxReadinessManifest

        ''' <summary>
        ''' Only assigns the arguments. HasNoParallelSearchPath and the other HasNo flags are True
        ''' when the unwanted route is absent.
        ''' </summary>
        Friend Sub New(hasSearchPolicy As Boolean, hasOfficialTextInputBaseRoute As Boolean, hasSuggestionFloatRoute As Boolean, hasSearchBoxSystemRoute As Boolean, hasNoParallelSearchPath As Boolean, hasNoNativeTextBoxRoute As Boolean, hasNoPublicApiLeak As Boolean)
            Me.HasSearchPolicy = hasSearchPolicy
            Me.HasOfficialTextInputBaseRoute = hasOfficialTextInputBaseRoute
            Me.HasSuggestionFloatRoute = hasSuggestionFloatRoute
            Me.HasSearchBoxSystemRoute = hasSearchBoxSystemRoute
            Me.HasNoParallelSearchPath = hasNoParallelSearchPath
            Me.HasNoNativeTextBoxRoute = hasNoNativeTextBoxRoute
            Me.HasNoPublicApiLeak = hasNoPublicApiLeak
        End Sub

        Friend ReadOnly Property HasSearchPolicy As Boolean
        Friend ReadOnly Property HasOfficialTextInputBaseRoute As Boolean
        Friend ReadOnly Property HasSuggestionFloatRoute As Boolean
        Friend ReadOnly Property HasSearchBoxSystemRoute As Boolean
        Friend ReadOnly Property HasNoParallelSearchPath As Boolean
        Friend ReadOnly Property HasNoNativeTextBoxRoute As Boolean
        Friend ReadOnly Property HasNoPublicApiLeak As Boolean

        ''' <summary>
        ''' The checks follow the constructor order, so the parallel search path is tested before
        ''' the native route, unlike the password and path manifests. With HasNoParallelSearchPath
        ''' and HasNoNativeTextBoxRoute both false, Status returns BlockedByParallelSearchPath.
        ''' </summary>
        Friend ReadOnly Property Status As DRAVOLIOSearchTextBoxReadinessStatus
            Get
                If Not HasSearchPolicy Then Return DRAVOLIOSearchTextBoxReadinessStatus.BlockedByMissingSearchPolicy
                If Not HasOfficialTextInputBaseRoute Then Return DRAVOLIOSearchTextBoxReadinessStatus.BlockedByMissingTextInputBaseRoute
                ' The suggestion float route and the search box system route each have their own
                ' block, so callers can tell which route is missing.
                If Not HasSuggestionFloatRoute Then Return DRAVOLIOSearchTextBoxReadinessStatus.BlockedByMissingSuggestionFloatRoute
                If Not HasSearchBoxSystemRoute Then Return DRAVOLIOSearchTextBoxReadinessStatus.BlockedByMissingSearchBoxSystemRoute
                If Not HasNoParallelSearchPath Then Return DRAVOLIOSearchTextBoxReadinessStatus.BlockedByParallelSearchPath
                If Not HasNoNativeTextBoxRoute Then Return DRAVOLIOSearchTextBoxReadinessStatus.BlockedByNativeTextBoxRoute
                If Not HasNoPublicApiLeak Then Return DRAVOLIOSearchTextBoxReadinessStatus.BlockedByPublicApiLeak

                Return DRAVOLIOSearchTextBoxReadinessStatus.Ready
            End Get
        End Property

        ''' <summary>
        ''' True only when all seven flags are true, since any false flag returns a block before
        ''' Ready.
        ''' </summary>
        Friend ReadOnly Property IsReady As Boolean
            Get
                Return Status = DRAVOLIOSearchTextBoxReadinessStatus.Ready
            End Get
        End Property

        ''' <summary>
        ''' Every argument is True, so this instance reports Ready. Changing any argument to False
        ''' makes Status report that flag's block.
        ''' </summary>
        Friend Shared Function CreateCurrent() As DRAVOLIOSearchTextBoxReadinessManifest
            Return New DRAVOLIOSearchTextBoxReadinessManifest(
                hasSearchPolicy:=True,
                hasOfficialTextInputBaseRoute:=True,
                hasSuggestionFloatRoute:=True,
                hasSearchBoxSystemRoute:=True,
                hasNoParallelSearchPath:=True,
                hasNoNativeTextBoxRoute:=True,
                hasNoPublicApiLeak:=True)
        End Function

    End Class

End Namespace
