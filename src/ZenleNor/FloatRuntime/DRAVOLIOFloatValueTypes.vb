' Holds the plain data passed around when a float opens and closes: a request snapshot, an
' immutable outcome and the background shield settings. The request keeps its owner key and owner
' token in step, so whichever one a caller sets, the other is rebuilt from it. Results come from
' shared factory methods, and one shared instance stands for no result.
Imports SkiaSharp

Namespace ZenleNor.FloatRuntime

''' <summary>
''' 描述一次待打开浮层请求的输入快照。
''' </summary>
Friend NotInheritable Class DRAVOLIOFloatRequest

    Friend Property FloatKey As String = String.Empty
    Friend Property Content As IMASFloatContent

    ''' <summary>
    ''' Both fields describe one owner, and each of the two property setters below rewrites both
    ''' together.
    ''' </summary>
    Private _ownerKey As String = String.Empty
    Private _ownerToken As DRAVOLIOFloatOwnerToken = DRAVOLIOFloatOwnerToken.Empty

    Friend Property OwnerKey As String
        Get
            Return _ownerKey
        End Get
        Set(value As String)
            ' The key is normalized first and the token is derived from that normalized form, so
            ' the stored key and the token agree.
            _ownerKey = DRAVOLIOFloatOwnerToken.NormalizeKey(value)
            _ownerToken = DRAVOLIOFloatOwnerToken.FromKey(_ownerKey)
        End Set
    End Property

    Friend Property OwnerToken As DRAVOLIOFloatOwnerToken
        Get
            ' Readers get the shared Empty token instead of Nothing.
            Return If(_ownerToken, DRAVOLIOFloatOwnerToken.Empty)
        End Get
        Set(value As DRAVOLIOFloatOwnerToken)
            ' Nothing becomes Empty before its Key is read, so the key is taken from the token
            ' rather than normalized again.
            _ownerToken = If(value, DRAVOLIOFloatOwnerToken.Empty)
            _ownerKey = _ownerToken.Key
        End Set
    End Property

    Friend Property ParentHandle As DRAVOLIOFloatHandle
    Friend Property RequestedSlot As DRAVOLIOFloatSlot?
    Friend Property RequestedScope As DRAVOLIOFloatScope?
    Friend Property RequestedLayer As DRAVOLIOFloatLayerLevel?
    Friend Property RequestedPresentation As DRAVOLIOFloatPresentation
    Friend Property ShowPolicy As DRAVOLIOFloatShowPolicy = DRAVOLIOFloatShowPolicy.FailIfOccupied
    Friend Property Shield As DRAVOLIOFloatShieldOptions = DRAVOLIOFloatShieldOptions.None
    Friend Property AnchorRectPx As SKRect = SKRect.Empty
    Friend Property AvailableBoundsPx As SKRect = SKRect.Empty
    Friend Property InitialBoundsPx As SKRect = SKRect.Empty
    Friend Property OnOpened As Action(Of DRAVOLIOFloatHandle)
    Friend Property OnClosed As Action(Of DRAVOLIOFloatClosedEventArgs)

    ''' <summary>
    ''' 克隆一份浅层请求快照，只隔离调用方后续对请求对象的直接修改。
    ''' </summary>
    Friend Function CloneShallow() As DRAVOLIOFloatRequest
        ' Setting OwnerToken here also resets OwnerKey from the token, so the key needs no
        ' separate copy. Presentation and Shield get their own copies when present, while Content,
        ' ParentHandle and both callbacks stay shared with the original. Because Shield is cloned,
        ' even a request holding the shared None options gets a private copy.
        Return New DRAVOLIOFloatRequest With {
            .FloatKey = FloatKey,
            .Content = Content,
            .OwnerToken = OwnerToken,
            .ParentHandle = ParentHandle,
            .RequestedSlot = RequestedSlot,
            .RequestedScope = RequestedScope,
            .RequestedLayer = RequestedLayer,
            .RequestedPresentation = If(RequestedPresentation Is Nothing, Nothing, RequestedPresentation.Clone()),
            .ShowPolicy = ShowPolicy,
            .Shield = If(Shield Is Nothing, Nothing, Shield.Clone()),
            .AnchorRectPx = AnchorRectPx,
            .AvailableBoundsPx = AvailableBoundsPx,
            .InitialBoundsPx = InitialBoundsPx,
            .OnOpened = OnOpened,
            .OnClosed = OnClosed
        }
    End Function
End Class

''' <summary>
''' 描述一次浮层结束时的结构化结果。
''' 它不执行回调，也不维护结果回流状态。
''' </summary>
Friend NotInheritable Class DRAVOLIOFloatResult

    Friend Shared ReadOnly Property None As DRAVOLIOFloatResult
        Get
            Return _None
        End Get
    End Property

    ''' <summary>
    ''' One instance is shared by every caller of None, which works because Status, Value and
    ''' ErrorMessage are read-only.
    ''' </summary>
    Private Shared _None As New DRAVOLIOFloatResult(DRAVOLIOFloatResultStatus.None, Nothing, String.Empty)

    Friend ReadOnly Property Status As DRAVOLIOFloatResultStatus
    Friend ReadOnly Property Value As Object
    Friend ReadOnly Property ErrorMessage As String

    Friend Sub New(status As DRAVOLIOFloatResultStatus, value As Object)
        Me.New(status, value, String.Empty)
    End Sub

    Friend Sub New(status As DRAVOLIOFloatResultStatus, value As Object, errorMessage As String)
        Me._Status = status
        Me._Value = value
        ' A Nothing message becomes an empty string, so Failed(Nothing) yields a failure whose
        ' ErrorMessage is empty rather than Nothing.
        Me._ErrorMessage = If(errorMessage, String.Empty)
    End Sub

    ''' <summary>
    ''' 创建成功结果。
    ''' </summary>
    Friend Shared Function Accepted(value As Object) As DRAVOLIOFloatResult
        Return New DRAVOLIOFloatResult(DRAVOLIOFloatResultStatus.Accepted, value, String.Empty)
    End Function

    ''' <summary>
    ''' 创建用户取消结果。
    ''' </summary>
    Friend Shared Function Cancelled() As DRAVOLIOFloatResult
        ' Delegates to the valued overload with Nothing, so the plain and valued forms differ only
        ' in Value. Dismissed follows the same pattern.
        Return Cancelled(Nothing)
    End Function

    ''' <summary>
    ''' 创建带值的取消结果。
    ''' </summary>
    Friend Shared Function Cancelled(value As Object) As DRAVOLIOFloatResult
        Return New DRAVOLIOFloatResult(DRAVOLIOFloatResultStatus.Cancelled, value, String.Empty)
    End Function

    ''' <summary>
    ''' 创建默认关闭结果。
    ''' </summary>
    Friend Shared Function Dismissed() As DRAVOLIOFloatResult
        Return Dismissed(Nothing)
    End Function

    ''' <summary>
    ''' 创建带值的默认关闭结果。
    ''' </summary>
    Friend Shared Function Dismissed(value As Object) As DRAVOLIOFloatResult
        Return New DRAVOLIOFloatResult(DRAVOLIOFloatResultStatus.Dismissed, value, String.Empty)
    End Function

    ''' <summary>
    ''' 创建失败结果。
    ''' </summary>
    Friend Shared Function Failed(errorMessage As String) As DRAVOLIOFloatResult
        Return New DRAVOLIOFloatResult(DRAVOLIOFloatResultStatus.Failed, Nothing, errorMessage)
    End Function
End Class

''' <summary>
''' 描述浮层展示时需要遮挡背景的统一配置对象，不类型化调用方具体业务实现。
''' </summary>
Friend NotInheritable Class DRAVOLIOFloatShieldOptions

    Friend Shared ReadOnly Property None As DRAVOLIOFloatShieldOptions
        Get
            Return _None
        End Get
    End Property

    ''' <summary>
    ''' Its properties are settable, so any change to it is seen by every holder of None. Clone
    ''' gives an independent copy.
    ''' </summary>
    Private Shared _None As New DRAVOLIOFloatShieldOptions(DRAVOLIOFloatShieldMode.None)

    Friend Property Mode As DRAVOLIOFloatShieldMode
    Friend Property Reason As DRAVOLIOFloatShieldReason = DRAVOLIOFloatShieldReason.None
    ''' <summary>
    ''' By default only cancel is allowed: escape, outside dismiss, replace, close-all and
    ''' higher-layer blocking are off.
    ''' </summary>
    Friend Property AllowCancel As Boolean = True
    Friend Property AllowEscape As Boolean = False
    Friend Property AllowOutsideDismiss As Boolean = False
    Friend Property AllowReplace As Boolean = False
    Friend Property AllowCloseAll As Boolean = False
    Friend Property BlockHigherLayer As Boolean = False

    Friend Sub New(mode As DRAVOLIOFloatShieldMode)
        Me.Mode = mode
    End Sub

    ''' <summary>
    ''' 克隆当前 Shield 配置，避免不同请求共享同一个可变对象。
    ''' </summary>
    Friend Function Clone() As DRAVOLIOFloatShieldOptions
        ' Mode goes through the constructor and the seven other settings are copied one by one.
        ' Any new setting must be added here too, or clones will fall back to its default.
        Return New DRAVOLIOFloatShieldOptions(Mode) With {
            .Reason = Reason,
            .AllowCancel = AllowCancel,
            .AllowEscape = AllowEscape,
            .AllowOutsideDismiss = AllowOutsideDismiss,
            .AllowReplace = AllowReplace,
            .AllowCloseAll = AllowCloseAll,
            .BlockHigherLayer = BlockHigherLayer
        }
    End Function
End Class

End Namespace
