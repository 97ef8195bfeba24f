' Holds the immutable records of a command system: a definition that pairs a normalized id and
' display text with execute and can-execute delegates, a result describing how one invocation
' ended, a record tying a command to a binding surface, and a snapshot of catalog entries and
' bindings that answers readiness questions. Definitions become catalog entries through
' ToCatalogEntry, and a snapshot is built from arrays of those entries plus binding records. Ids
' in definitions, results and binding records pass through
' DRAVOLIOCommandRegistry.NormalizeCommandId, so they compare in one consistent form. Fields are
' set once in each constructor, and WithShortcut builds a new definition rather than changing one.
Option Strict On
Option Explicit On

Namespace ZenleNor.CommandActions
''' <summary>
''' A runnable command: its normalized id, display metadata, optional shortcut and the delegates
''' that decide whether it can run and what it does.
''' </summary>
Friend NotInheritable Class DRAVOLIOCommandDefinition
    Private ReadOnly _execute As Action(Of DRAVOLIOCommandExecutionContext)
    Private ReadOnly _canExecute As Func(Of DRAVOLIOCommandExecutionContext, Boolean)
    Private ReadOnly _CommandId As String
    Private ReadOnly _Text As String
    Private ReadOnly _Category As String
    Private ReadOnly _Description As String
    Private ReadOnly _Shortcut As DRAVOLIOCommandShortcutGesture

    ''' <summary>
    ''' Normalizes the id before any check, so the empty-id test applies to the normalized form, not
    ''' to the raw argument.
    ''' </summary>
    Friend Sub New(commandId As String, text As String, execute As Action(Of DRAVOLIOCommandExecutionContext), Optional canExecute As Func(Of DRAVOLIOCommandExecutionContext, Boolean) = Nothing, Optional shortcut As DRAVOLIOCommandShortcutGesture = Nothing, Optional category As String = "", Optional description As String = "")
        Dim normalizedCommandId = DRAVOLIOCommandRegistry.NormalizeCommandId(commandId)

        ' Whatever normalization strips away cannot satisfy this check, so an id that normalizes
        ' to nothing is rejected here.
        If normalizedCommandId.Length = 0 Then
            Throw New ArgumentException("A command id is required.", NameOf(commandId))
        End If

        If execute Is Nothing Then
            Throw New ArgumentNullException(NameOf(execute))
        End If

        _CommandId = normalizedCommandId
        ' Blank or whitespace-only text falls back to the id, which has just been proven
        ' non-empty. For example, text "  Save  " is stored as "Save", while text "   " is stored
        ' as the normalized id.
        _Text = If(String.IsNullOrWhiteSpace(text), normalizedCommandId, text.Trim())
        _Category = If(category, String.Empty).Trim()
        _Description = If(description, String.Empty).Trim()
        ' A missing shortcut is stored as the Empty gesture, so HasShortcut then depends on the
        ' gesture's IsEmpty flag.
        _Shortcut = If(shortcut, DRAVOLIOCommandShortcutGesture.Empty)
        _execute = execute
        ' The predicate may stay Nothing, and CanExecute reads that as always enabled.
        _canExecute = canExecute
    End Sub

    Friend ReadOnly Property CommandId As String
        Get
            Return _CommandId
        End Get
    End Property

    Friend ReadOnly Property Text As String
        Get
            Return _Text
        End Get
    End Property

    Friend ReadOnly Property Category As String
        Get
            Return _Category
        End Get
    End Property

    Friend ReadOnly Property Description As String
        Get
            Return _Description
        End Get
    End Property

    Friend ReadOnly Property Shortcut As DRAVOLIOCommandShortcutGesture
        Get
            Return _Shortcut
        End Get
    End Property

    Friend ReadOnly Property HasShortcut As Boolean
        Get
            ' True only for a stored gesture that is not empty. ToCatalogEntry uses this to decide
            ' whether to emit display text.
            Return Shortcut IsNot Nothing AndAlso Not Shortcut.IsEmpty
        End Get
    End Property

    Friend ReadOnly Property HasCanExecuteHandler As Boolean
        Get
            Return _canExecute IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' With no predicate the command counts as enabled. A null context is replaced by a
    ''' programmatic context carrying this command's id and an empty source name, so the predicate
    ''' always receives a context.
    ''' </summary>
    Friend Function CanExecute(context As DRAVOLIOCommandExecutionContext) As Boolean
        If _execute Is Nothing Then
            Return False
        End If

        If _canExecute Is Nothing Then
            Return True
        End If

        Return _canExecute(If(context, New DRAVOLIOCommandExecutionContext(CommandId, DRAVOLIOCommandBindingSurfaceKind.Programmatic, String.Empty, Nothing)))
    End Function

    ''' <summary>
    ''' Does not consult CanExecute, so callers must check it first. Any exception thrown by the
    ''' delegate reaches the caller unchanged. A null context gets the same programmatic default
    ''' that CanExecute builds.
    ''' </summary>
    Friend Sub Execute(context As DRAVOLIOCommandExecutionContext)
        _execute(If(context, New DRAVOLIOCommandExecutionContext(CommandId, DRAVOLIOCommandBindingSurfaceKind.Programmatic, String.Empty, Nothing)))
    End Sub

    ''' <summary>
    ''' Returns a new definition that shares the delegates and metadata. Because it goes through the
    ''' constructor, text and id are trimmed and normalized again. Passing Nothing yields a
    ''' definition with the Empty gesture, which removes the shortcut.
    ''' </summary>
    Friend Function WithShortcut(shortcut As DRAVOLIOCommandShortcutGesture) As DRAVOLIOCommandDefinition
        Return New DRAVOLIOCommandDefinition(CommandId, Text, _execute, _canExecute, shortcut, Category, Description)
    End Function

    ''' <summary>
    ''' Flattens the shortcut to its display text, which is empty when none is set. The two flags
    ''' report only whether each delegate is present, not what it would return.
    ''' </summary>
    Friend Function ToCatalogEntry() As DRAVOLIOCommandCatalogEntry
        Dim shortcutText = If(HasShortcut, Shortcut.DisplayText, String.Empty)
        Return New DRAVOLIOCommandCatalogEntry(CommandId, Text, Category, Description, shortcutText, _execute IsNot Nothing, _canExecute IsNot Nothing)
    End Function
End Class

''' <summary>
''' The outcome of one attempt to run a command, recording which command, from which surface kind,
''' the status and an optional message.
''' </summary>
Friend NotInheritable Class DRAVOLIOCommandInvocationResult
    Private ReadOnly _CommandId As String
    Private ReadOnly _Status As DRAVOLIOCommandInvocationStatus
    Private ReadOnly _SourceKind As DRAVOLIOCommandBindingSurfaceKind
    Private ReadOnly _Message As String

    Friend Sub New(commandId As String, status As DRAVOLIOCommandInvocationStatus, sourceKind As DRAVOLIOCommandBindingSurfaceKind, message As String)
        _CommandId = DRAVOLIOCommandRegistry.NormalizeCommandId(commandId)
        _Status = status
        _SourceKind = sourceKind
        ' A null message becomes empty, so Message is never Nothing.
        _Message = If(message, String.Empty)
    End Sub

    Friend ReadOnly Property CommandId As String
        Get
            Return _CommandId
        End Get
    End Property

    Friend ReadOnly Property Status As DRAVOLIOCommandInvocationStatus
        Get
            Return _Status
        End Get
    End Property

    Friend ReadOnly Property SourceKind As DRAVOLIOCommandBindingSurfaceKind
        Get
            Return _SourceKind
        End Get
    End Property

    Friend ReadOnly Property Message As String
        Get
            Return _Message
        End Get
    End Property

    Friend ReadOnly Property Executed As Boolean
        Get
            ' Only the Executed status counts. Missing, Disabled, NoShortcutMatch and Failed all
            ' give False.
            Return Status = DRAVOLIOCommandInvocationStatus.Executed
        End Get
    End Property

    Friend Shared Function Missing(commandId As String, sourceKind As DRAVOLIOCommandBindingSurfaceKind) As DRAVOLIOCommandInvocationResult
        Return New DRAVOLIOCommandInvocationResult(commandId, DRAVOLIOCommandInvocationStatus.Missing, sourceKind, "Command was not registered.")
    End Function

    Friend Shared Function Disabled(commandId As String, sourceKind As DRAVOLIOCommandBindingSurfaceKind) As DRAVOLIOCommandInvocationResult
        Return New DRAVOLIOCommandInvocationResult(commandId, DRAVOLIOCommandInvocationStatus.Disabled, sourceKind, "Command is currently disabled.")
    End Function

    ''' <summary>
    ''' Carries an empty command id because no command was identified. The surface kind is fixed to
    ''' Shortcut, since this case only arises from gesture lookup.
    ''' </summary>
    Friend Shared Function NoShortcutMatch() As DRAVOLIOCommandInvocationResult
        Return New DRAVOLIOCommandInvocationResult(String.Empty, DRAVOLIOCommandInvocationStatus.NoShortcutMatch, DRAVOLIOCommandBindingSurfaceKind.Shortcut, "No command shortcut matched the input gesture.")
    End Function

    Friend Shared Function Success(commandId As String, sourceKind As DRAVOLIOCommandBindingSurfaceKind) As DRAVOLIOCommandInvocationResult
        ' A success carries an empty message. Only the failure-style factories supply text.
        Return New DRAVOLIOCommandInvocationResult(commandId, DRAVOLIOCommandInvocationStatus.Executed, sourceKind, String.Empty)
    End Function

    Friend Shared Function Failed(commandId As String, sourceKind As DRAVOLIOCommandBindingSurfaceKind, message As String) As DRAVOLIOCommandInvocationResult
        Return New DRAVOLIOCommandInvocationResult(commandId, DRAVOLIOCommandInvocationStatus.Failed, sourceKind, message)
    End Function
End Class

''' <summary>
''' Records that a command, or no specific command when the id is empty, is wired to a surface of a
''' given kind under a source name.
''' </summary>
Friend NotInheritable Class DRAVOLIOCommandBindingRecord
    Private ReadOnly _CommandId As String
    Private ReadOnly _SurfaceKind As DRAVOLIOCommandBindingSurfaceKind
    Private ReadOnly _SourceName As String

    Friend Sub New(commandId As String, surfaceKind As DRAVOLIOCommandBindingSurfaceKind, sourceName As String)
        _CommandId = DRAVOLIOCommandRegistry.NormalizeCommandId(commandId)
        _SurfaceKind = surfaceKind
        _SourceName = If(sourceName, String.Empty)
    End Sub

    Friend ReadOnly Property CommandId As String
        Get
            Return _CommandId
        End Get
    End Property

    Friend ReadOnly Property SurfaceKind As DRAVOLIOCommandBindingSurfaceKind
        Get
            Return _SurfaceKind
        End Get
    End Property

    Friend ReadOnly Property SourceName As String
        Get
            Return _SourceName
        End Get
    End Property

    Friend ReadOnly Property IsSpecificCommandBinding As Boolean
        Get
            ' False when the id normalizes to empty, which marks a binding not tied to one
            ' command.
            Return CommandId.Length > 0
        End Get
    End Property
End Class

''' <summary>
''' A frozen view of catalog entries and binding records, with derived checks on whether the command
''' set is ready for various surfaces.
''' </summary>
Friend NotInheritable Class DRAVOLIOCommandRegistrySnapshot
    Private ReadOnly _commands As DRAVOLIOCommandCatalogEntry()
    Private ReadOnly _bindings As DRAVOLIOCommandBindingRecord()
    Private ReadOnly _SourceName As String

    Friend Sub New(commands As DRAVOLIOCommandCatalogEntry(), bindings As DRAVOLIOCommandBindingRecord(), sourceName As String)
        ' A null array becomes empty and null elements are dropped, so the counts and every check
        ' below see only real entries.
        _commands = (If(commands, Array.Empty(Of DRAVOLIOCommandCatalogEntry)())).Where(Function(entry) entry IsNot Nothing).ToArray()
        _bindings = (If(bindings, Array.Empty(Of DRAVOLIOCommandBindingRecord)())).Where(Function(binding) binding IsNot Nothing).ToArray()
        _SourceName = If(sourceName, String.Empty)
    End Sub

    Friend ReadOnly Property SourceName As String
        Get
            Return _SourceName
        End Get
    End Property

    Friend ReadOnly Property Commands As DRAVOLIOCommandCatalogEntry()
        Get
            ' Hands out a shallow copy each call. Callers cannot replace or reorder the snapshot's
            ' array, but the entry objects themselves are shared.
            Return DirectCast(_commands.Clone(), DRAVOLIOCommandCatalogEntry())
        End Get
    End Property

    Friend ReadOnly Property Bindings As DRAVOLIOCommandBindingRecord()
        Get
            Return DirectCast(_bindings.Clone(), DRAVOLIOCommandBindingRecord())
        End Get
    End Property

    Friend ReadOnly Property CommandCount As Integer
        Get
            Return _commands.Length
        End Get
    End Property

    Friend ReadOnly Property BindingCount As Integer
        Get
            Return _bindings.Length
        End Get
    End Property

    Friend ReadOnly Property HasNoDuplicateCommandIds As Boolean
        Get
            ' Compares ids ignoring case. For example, the ids "a", "A" and "b" give 2 distinct
            ' ids against a length of 3, so the result is False. An empty snapshot gives True.
            Return _commands.Select(Function(entry) entry.CommandId).Distinct(StringComparer.OrdinalIgnoreCase).Count() = _commands.Length
        End Get
    End Property

    Friend ReadOnly Property HasExecutableCommands As Boolean
        Get
            ' An empty snapshot is not executable, even though All over nothing would be True.
            ' Every entry must report ReadyForBinding.
            Return _commands.Length > 0 AndAlso _commands.All(Function(entry) entry.ReadyForBinding)
        End Get
    End Property

    Friend ReadOnly Property HasButtonMenuShortcutToolbarCoverage As Boolean
        Get
            ' Needs at least one binding of each of the four kinds, attached to any command or to
            ' none.
            Return HasBinding(DRAVOLIOCommandBindingSurfaceKind.Button) AndAlso HasBinding(DRAVOLIOCommandBindingSurfaceKind.Menu) AndAlso HasBinding(DRAVOLIOCommandBindingSurfaceKind.Shortcut) AndAlso HasBinding(DRAVOLIOCommandBindingSurfaceKind.Toolbar)
        End Get
    End Property

    Friend ReadOnly Property ReadyForCommandBarAndPalette As Boolean
        Get
            ' Combines executability, unique ids and the four-surface coverage. A snapshot can
            ' pass the premium checks below yet fail this one.
            Return HasExecutableCommands AndAlso HasNoDuplicateCommandIds AndAlso HasButtonMenuShortcutToolbarCoverage
        End Get
    End Property

    Friend ReadOnly Property HasCommandBarCoverage As Boolean
        Get
            Return HasBinding(DRAVOLIOCommandBindingSurfaceKind.CommandBar)
        End Get
    End Property

    Friend ReadOnly Property ReadyForPremiumCommandBar As Boolean
        Get
            ' Each premium check shares the same first two conditions and differs only in the
            ' single surface kind it requires.
            Return HasExecutableCommands AndAlso HasNoDuplicateCommandIds AndAlso HasCommandBarCoverage
        End Get
    End Property

    Friend ReadOnly Property HasCommandPaletteCoverage As Boolean
        Get
            Return HasBinding(DRAVOLIOCommandBindingSurfaceKind.CommandPalette)
        End Get
    End Property

    Friend ReadOnly Property ReadyForPremiumCommandPalette As Boolean
        Get
            Return HasExecutableCommands AndAlso HasNoDuplicateCommandIds AndAlso HasCommandPaletteCoverage
        End Get
    End Property

    Friend ReadOnly Property HasMenuBarCoverage As Boolean
        Get
            Return HasBinding(DRAVOLIOCommandBindingSurfaceKind.MenuBar)
        End Get
    End Property

    Friend ReadOnly Property ReadyForPremiumMenuBar As Boolean
        Get
            Return HasExecutableCommands AndAlso HasNoDuplicateCommandIds AndAlso HasMenuBarCoverage
        End Get
    End Property

    Friend Function HasBinding(kind As DRAVOLIOCommandBindingSurfaceKind) As Boolean
        ' A linear scan that matches on kind alone, so a binding with an empty command id still
        ' counts as coverage.
        Return _bindings.Any(Function(binding) binding.SurfaceKind = kind)
    End Function
End Class
End Namespace
