' Holds the binding and command-binding records captured for one source and turns them into
' readiness flags. Null inputs and null entries are dropped at construction, so every later query
' works on non-null records. The checks build on each other: HasNoFailedBindings needs every
' record's Status to be Ready, ReadyForSimpleApplicationBinding also needs a ready Text, Enabled,
' Selection and List binding plus a ready command, and ReadyForLifecycleHardenedBinding also needs
' a ready lifecycle snapshot and a lifecycle-hardened command.
Namespace ZenleNor.DataBinding
Friend NotInheritable Class DRAVOLIOViewModelBindingSnapshot
    Private ReadOnly _bindings As DRAVOLIOViewModelBindingRecord()
    Private ReadOnly _commands As DRAVOLIOViewModelCommandBindingRecord()
    Private _SourceName As String
    Private _Lifecycle As DRAVOLIOViewModelBindingLifecycleSnapshot

    ''' <summary>
    ''' A null source name becomes an empty string and null arrays become empty ones, so the counts
    ''' give 0 instead of failing. Lifecycle alone may stay Nothing.
    ''' </summary>
    Friend Sub New(sourceName As String, bindings As DRAVOLIOViewModelBindingRecord(), commands As DRAVOLIOViewModelCommandBindingRecord(), Optional lifecycle As DRAVOLIOViewModelBindingLifecycleSnapshot = Nothing)
        _SourceName = If(sourceName, String.Empty).Trim()
        _bindings = If(bindings, New DRAVOLIOViewModelBindingRecord() {}).Where(Function(binding) binding IsNot Nothing).ToArray()
        _commands = If(commands, New DRAVOLIOViewModelCommandBindingRecord() {}).Where(Function(command) command IsNot Nothing).ToArray()
        _Lifecycle = lifecycle
    End Sub

    Friend ReadOnly Property SourceName As String
        Get
            Return _SourceName
        End Get
    End Property

    Friend ReadOnly Property Lifecycle As DRAVOLIOViewModelBindingLifecycleSnapshot
        Get
            Return _Lifecycle
        End Get
    End Property

    ''' <summary>
    ''' Clone makes a shallow copy of the array, so callers can replace or reorder entries without
    ''' changing the snapshot, but they share the same record objects.
    ''' </summary>
    Friend ReadOnly Property Bindings As DRAVOLIOViewModelBindingRecord()
        Get
            Return DirectCast(_bindings.Clone(), DRAVOLIOViewModelBindingRecord())
        End Get
    End Property

    Friend ReadOnly Property Commands As DRAVOLIOViewModelCommandBindingRecord()
        Get
            Return DirectCast(_commands.Clone(), DRAVOLIOViewModelCommandBindingRecord())
        End Get
    End Property

    Friend ReadOnly Property BindingCount As Integer
        Get
            Return _bindings.Length
        End Get
    End Property

    Friend ReadOnly Property CommandBindingCount As Integer
        Get
            Return _commands.Length
        End Get
    End Property

    ''' <summary>
    ''' Counts records whose IsReady is True. HasNoFailedBindings tests Status instead, so the two
    ''' results are computed independently.
    ''' </summary>
    Friend ReadOnly Property ReadyBindingCount As Integer
        Get
            Return _bindings.Count(Function(binding) binding.IsReady)
        End Get
    End Property

    Friend ReadOnly Property ReadyCommandBindingCount As Integer
        Get
            Return _commands.Count(Function(command) command.IsReady)
        End Get
    End Property

    Friend ReadOnly Property HasTextBinding As Boolean
        Get
            Return HasReadyBinding(DRAVOLIOViewModelBindingKind.Text)
        End Get
    End Property

    Friend ReadOnly Property HasEnabledBinding As Boolean
        Get
            Return HasReadyBinding(DRAVOLIOViewModelBindingKind.Enabled)
        End Get
    End Property

    Friend ReadOnly Property HasSelectionBinding As Boolean
        Get
            Return HasReadyBinding(DRAVOLIOViewModelBindingKind.Selection)
        End Get
    End Property

    Friend ReadOnly Property HasListBinding As Boolean
        Get
            Return HasReadyBinding(DRAVOLIOViewModelBindingKind.List)
        End Get
    End Property

    Friend ReadOnly Property HasCommandBinding As Boolean
        Get
            Return _commands.Any(Function(command) command.IsReady)
        End Get
    End Property

    Friend ReadOnly Property HasLifecycleHardenedCommandBinding As Boolean
        Get
            Return _commands.Any(Function(command) command.IsLifecycleHardened)
        End Get
    End Property

    ''' <summary>
    ''' All returns True on an empty array, so a snapshot with no records counts as having no
    ''' failures. ReadyForSimpleApplicationBinding still returns False in that case, because it also
    ''' needs ready bindings of each kind.
    ''' </summary>
    Friend ReadOnly Property HasNoFailedBindings As Boolean
        Get
            Return _bindings.All(Function(binding) binding.Status = DRAVOLIOViewModelBindingStatus.Ready) AndAlso
                   _commands.All(Function(command) command.Status = DRAVOLIOViewModelBindingStatus.Ready)
        End Get
    End Property

    Friend ReadOnly Property ReadyForSimpleApplicationBinding As Boolean
        Get
            Return HasNoFailedBindings AndAlso
                   HasTextBinding AndAlso
                   HasEnabledBinding AndAlso
                   HasSelectionBinding AndAlso
                   HasListBinding AndAlso
                   HasCommandBinding
        End Get
    End Property

    ''' <summary>
    ''' AndAlso stops at the Nothing check, so ReadyForLifecycleHardening is never read on a missing
    ''' lifecycle snapshot.
    ''' </summary>
    Friend ReadOnly Property ReadyForLifecycleHardenedBinding As Boolean
        Get
            Return ReadyForSimpleApplicationBinding AndAlso
                   Lifecycle IsNot Nothing AndAlso
                   Lifecycle.ReadyForLifecycleHardening AndAlso
                   HasLifecycleHardenedCommandBinding
        End Get
    End Property

    ''' <summary>
    ''' The kind and the readiness must hold on the same record. For example, an unready Text
    ''' binding plus a ready Enabled binding gives False when asked for Text.
    ''' </summary>
    Friend Function HasReadyBinding(kind As DRAVOLIOViewModelBindingKind) As Boolean
        Return _bindings.Any(Function(binding) binding.Kind = kind AndAlso binding.IsReady)
    End Function
End Class
End Namespace
