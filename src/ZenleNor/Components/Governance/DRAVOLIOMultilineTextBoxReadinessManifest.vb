' Holds six readiness flags for the multiline text box and turns them into one status. The first
' false flag, in declaration order, names the block. Status is recomputed on each read, and
' IsReady compares it with Ready. CreateCurrent passes True for every flag, so the instance it
' returns is Ready.
Namespace ZenleNor.Components.Governance

    ''' <summary>
    ''' Controls architecture-level readiness for the DRAVOLIO multiline text box
    ''' without activating editor/theme implementation files.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOMultilineTextBoxReadinessManifest

        ''' <summary>
        ''' Only assigns the flags, with no checks. The three HasNo flags are phrased negatively:
        ''' True means the unwanted route is confirmed absent, and False means it is present.
        ''' </summary>
        Friend Sub New(hasMultilinePolicy As Boolean, hasOfficialTextInputBaseRoute As Boolean, hasMultilineEditingRoute As Boolean, hasNoNativeTextBoxRoute As Boolean, hasNoParallelEditorRoute As Boolean, hasNoPublicApiLeak As Boolean)
            Me.HasMultilinePolicy = hasMultilinePolicy
            Me.HasOfficialTextInputBaseRoute = hasOfficialTextInputBaseRoute
            Me.HasMultilineEditingRoute = hasMultilineEditingRoute
            Me.HasNoNativeTextBoxRoute = hasNoNativeTextBoxRoute
            Me.HasNoParallelEditorRoute = hasNoParallelEditorRoute
            Me.HasNoPublicApiLeak = hasNoPublicApiLeak
        End Sub

        Friend ReadOnly Property HasMultilinePolicy As Boolean
        Friend ReadOnly Property HasOfficialTextInputBaseRoute As Boolean
        Friend ReadOnly Property HasMultilineEditingRoute As Boolean
        Friend ReadOnly Property HasNoNativeTextBoxRoute As Boolean
        Friend ReadOnly Property HasNoParallelEditorRoute As Boolean
        Friend ReadOnly Property HasNoPublicApiLeak As Boolean

        ''' <summary>
        ''' Checks run in the same order as the constructor parameters, and the first false flag
        ''' returns. For example, if HasMultilineEditingRoute and HasNoPublicApiLeak are both false,
        ''' the result is BlockedByMissingMultilineEditingRoute, and the public API block stays
        ''' hidden until that flag is true.
        ''' </summary>
        Friend ReadOnly Property Status As DRAVOLIOMultilineTextBoxReadinessStatus
            Get
                If Not HasMultilinePolicy Then Return DRAVOLIOMultilineTextBoxReadinessStatus.BlockedByMissingMultilinePolicy
                If Not HasOfficialTextInputBaseRoute Then Return DRAVOLIOMultilineTextBoxReadinessStatus.BlockedByMissingInputBaseRoute
                If Not HasMultilineEditingRoute Then Return DRAVOLIOMultilineTextBoxReadinessStatus.BlockedByMissingMultilineEditingRoute
                ' Because the flag is negative, HasNoNativeTextBoxRoute = False means a native
                ' route is present, and it yields BlockedByNativeTextBoxRoute.
                If Not HasNoNativeTextBoxRoute Then Return DRAVOLIOMultilineTextBoxReadinessStatus.BlockedByNativeTextBoxRoute
                If Not HasNoParallelEditorRoute Then Return DRAVOLIOMultilineTextBoxReadinessStatus.BlockedByParallelEditorRoute
                If Not HasNoPublicApiLeak Then Return DRAVOLIOMultilineTextBoxReadinessStatus.BlockedByPublicApiLeak

                Return DRAVOLIOMultilineTextBoxReadinessStatus.Ready
            End Get
        End Property

        ''' <summary>
        ''' True exactly when all six flags are true, since any false flag makes Status return
        ''' before Ready.
        ''' </summary>
        Friend ReadOnly Property IsReady As Boolean
            Get
                Return Status = DRAVOLIOMultilineTextBoxReadinessStatus.Ready
            End Get
        End Property

        ''' <summary>
        ''' Every argument is True, so this instance reports Ready. Changing one argument makes
        ''' Status report the block for that flag, or for the earliest false flag if more than one
        ''' changes.
        ''' </summary>
        Friend Shared Function CreateCurrent() As DRAVOLIOMultilineTextBoxReadinessManifest
            Return New DRAVOLIOMultilineTextBoxReadinessManifest(
                hasMultilinePolicy:=True,
                hasOfficialTextInputBaseRoute:=True,
                hasMultilineEditingRoute:=True,
                hasNoNativeTextBoxRoute:=True,
                hasNoParallelEditorRoute:=True,
                hasNoPublicApiLeak:=True)
        End Function

    End Class

End Namespace
