' Records a fixed readiness checklist for the combo box: a status, a control name and seven
' capability flags. The private constructor stores them as read-only values, and the only way to
' get an instance is CreateCurrent. IsReady reduces the whole record to one Boolean, so callers
' should check it rather than Status alone.
Namespace ZenleNor.Components

    Friend NotInheritable Class DRAVOLIOComboBoxReadinessManifest

        Private Sub New(status As DRAVOLIOComboBoxReadinessStatus,
                        controlName As String,
                        hasOfficialFloatDropdown As Boolean,
                        hasReadOnlyItemGateway As Boolean,
                        hasDropdownLifecycleForItemMutation As Boolean,
                        hasKeyboardTraversalAndSearch As Boolean,
                        hasSelectionSyncForOpenDropdown As Boolean,
                        hasMeasuredDropdownGeometryPolicy As Boolean,
                        hasNoParallelDropdownOrNativeWrapper As Boolean)
            Me.Status = status
            ' A Nothing name is stored as an empty string, so ControlName is never Nothing.
            Me.ControlName = If(controlName, String.Empty)
            Me.HasOfficialFloatDropdown = hasOfficialFloatDropdown
            Me.HasReadOnlyItemGateway = hasReadOnlyItemGateway
            Me.HasDropdownLifecycleForItemMutation = hasDropdownLifecycleForItemMutation
            Me.HasKeyboardTraversalAndSearch = hasKeyboardTraversalAndSearch
            Me.HasSelectionSyncForOpenDropdown = hasSelectionSyncForOpenDropdown
            Me.HasMeasuredDropdownGeometryPolicy = hasMeasuredDropdownGeometryPolicy
            Me.HasNoParallelDropdownOrNativeWrapper = hasNoParallelDropdownOrNativeWrapper
        End Sub

        Friend ReadOnly Property Status As DRAVOLIOComboBoxReadinessStatus
        Friend ReadOnly Property ControlName As String
        Friend ReadOnly Property HasOfficialFloatDropdown As Boolean
        Friend ReadOnly Property HasReadOnlyItemGateway As Boolean
        Friend ReadOnly Property HasDropdownLifecycleForItemMutation As Boolean
        Friend ReadOnly Property HasKeyboardTraversalAndSearch As Boolean
        Friend ReadOnly Property HasSelectionSyncForOpenDropdown As Boolean
        Friend ReadOnly Property HasMeasuredDropdownGeometryPolicy As Boolean
        Friend ReadOnly Property HasNoParallelDropdownOrNativeWrapper As Boolean

        Friend ReadOnly Property IsReady As Boolean
            Get
                ' Returns True only when Status is Ready and all seven flags are True. A single
                ' False flag makes it False even when Status is Ready. For example,
                ' HasKeyboardTraversalAndSearch = False with Status Ready yields False.
                Return Me.Status = DRAVOLIOComboBoxReadinessStatus.Ready AndAlso
                       Me.HasOfficialFloatDropdown AndAlso
                       Me.HasReadOnlyItemGateway AndAlso
                       Me.HasDropdownLifecycleForItemMutation AndAlso
                       Me.HasKeyboardTraversalAndSearch AndAlso
                       Me.HasSelectionSyncForOpenDropdown AndAlso
                       Me.HasMeasuredDropdownGeometryPolicy AndAlso
                       Me.HasNoParallelDropdownOrNativeWrapper
            End Get
        End Property

        ''' <summary>
        ''' Builds a new instance on each call, with Status Ready and every flag True, so IsReady
        ''' evaluates to True. Changing any one argument here to False, or the status to another
        ''' value, makes IsReady False for every caller.
        ''' </summary>
        Friend Shared Function CreateCurrent() As DRAVOLIOComboBoxReadinessManifest
            Return New DRAVOLIOComboBoxReadinessManifest(
                status:=DRAVOLIOComboBoxReadinessStatus.Ready,
                controlName:="DRAVOLIOComboBox",
                hasOfficialFloatDropdown:=True,
                hasReadOnlyItemGateway:=True,
                hasDropdownLifecycleForItemMutation:=True,
                hasKeyboardTraversalAndSearch:=True,
                hasSelectionSyncForOpenDropdown:=True,
                hasMeasuredDropdownGeometryPolicy:=True,
                hasNoParallelDropdownOrNativeWrapper:=True)
        End Function

    End Class

End Namespace
