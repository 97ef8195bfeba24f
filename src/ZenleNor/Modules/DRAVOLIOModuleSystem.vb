' Collects modules and the pages, commands, settings sections, themes and tools they contribute,
' then freezes them into a read-only snapshot that judges whether the set is complete and
' consistent. DRAVOLIOModuleRegistry is filled through chained Register calls. A module must be
' registered before any of its contributions, each contribution is keyed case-insensitively by
' module id, kind and contribution id, and commands are also pushed into a
' DRAVOLIOCommandRegistry. CreateSnapshot orders everything and hands it to
' DRAVOLIOModuleRegistrySnapshot. Its Status and ReadyForSmallModuleSystem derive their verdicts
' from those arrays and from the registry's count of rejected duplicate registrations.
Option Explicit On

Imports ZenleNor.CommandActions

Namespace ZenleNor.Modules

    ''' <summary>
    ''' Immutable view of a registry at one moment. Null arrays become empty, Nothing entries are
    ''' dropped and a negative duplicate count is clamped to zero, so the properties below can
    ''' enumerate without null checks.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOModuleRegistrySnapshot

        Friend Sub New(modules As DRAVOLIOModuleDescriptor(),
                       contributions As DRAVOLIOModuleContribution(),
                       sourceName As String,
                       duplicateContributionCount As Integer)
            _modules = If(modules, New DRAVOLIOModuleDescriptor(-1) {}).
                Where(Function(moduleDescriptor) moduleDescriptor IsNot Nothing).
                ToArray()
            _contributions = If(contributions, New DRAVOLIOModuleContribution(-1) {}).
                Where(Function(contribution) contribution IsNot Nothing).
                ToArray()
            _SourceName = DRAVOLIOModuleContribution.NormalizeText(sourceName)
            _DuplicateContributionCount = Math.Max(0, duplicateContributionCount)
        End Sub

        Friend ReadOnly Property SourceName As String
        Friend ReadOnly Property DuplicateContributionCount As Integer

        ''' <summary>
        ''' Returns a new array copy on each read, so callers cannot alter the snapshot's own array;
        ''' the elements themselves are shared.
        ''' </summary>
        Friend ReadOnly Property Modules As DRAVOLIOModuleDescriptor()
            Get
                Return CType(_modules.Clone(), DRAVOLIOModuleDescriptor())
            End Get
        End Property

        Friend ReadOnly Property Contributions As DRAVOLIOModuleContribution()
            Get
                Return CType(_contributions.Clone(), DRAVOLIOModuleContribution())
            End Get
        End Property

        Friend ReadOnly Property ModuleCount As Integer
            Get
                Return _modules.Length
            End Get
        End Property

        Friend ReadOnly Property ContributionCount As Integer
            Get
                Return _contributions.Length
            End Get
        End Property

        ''' <summary>
        ''' Each kind counter rescans the whole contributions array through CountKind.
        ''' </summary>
        Friend ReadOnly Property PageCount As Integer
            Get
                Return CountKind(DRAVOLIOModuleContributionKind.Page)
            End Get
        End Property

        Friend ReadOnly Property CommandCount As Integer
            Get
                Return CountKind(DRAVOLIOModuleContributionKind.Command)
            End Get
        End Property

        Friend ReadOnly Property SettingsSectionCount As Integer
            Get
                Return CountKind(DRAVOLIOModuleContributionKind.SettingsSection)
            End Get
        End Property

        Friend ReadOnly Property ThemeCount As Integer
            Get
                Return CountKind(DRAVOLIOModuleContributionKind.Theme)
            End Get
        End Property

        Friend ReadOnly Property ToolCount As Integer
            Get
                Return CountKind(DRAVOLIOModuleContributionKind.Tool)
            End Get
        End Property

        ''' <summary>
        ''' Runs two separate checks: the carried-over count of rejected duplicate registrations,
        ''' and a case-insensitive distinct count over the keys actually present. Example: if three
        ''' contributions hold two keys that differ only in letter case, there are two distinct keys
        ''' against a length of three, so the result is False even when the count is zero.
        ''' </summary>
        Friend ReadOnly Property HasNoDuplicateContributionKeys As Boolean
            Get
                Return DuplicateContributionCount = 0 AndAlso
                       _contributions.Select(Function(contribution) contribution.Key).Distinct(StringComparer.OrdinalIgnoreCase).Count() = _contributions.Length
            End Get
        End Property

        ''' <summary>
        ''' An empty module list counts as invalid, as does any module whose IsValid or
        ''' HasInternallyConsistentContributions is False.
        ''' </summary>
        Friend ReadOnly Property HasValidModules As Boolean
            Get
                Return _modules.Length > 0 AndAlso
                       _modules.All(Function(moduleDescriptor) moduleDescriptor.IsValid AndAlso moduleDescriptor.HasInternallyConsistentContributions)
            End Get
        End Property

        ''' <summary>
        ''' Same rule as modules: having no contributions means not valid.
        ''' </summary>
        Friend ReadOnly Property HasValidContributions As Boolean
            Get
                Return _contributions.Length > 0 AndAlso _contributions.All(Function(contribution) contribution.IsValid)
            End Get
        End Property

        ''' <summary>
        ''' Requires at least one contribution of each of the five kinds.
        ''' </summary>
        Friend ReadOnly Property HasPageCommandSettingsThemeToolCoverage As Boolean
            Get
                Return PageCount > 0 AndAlso
                       CommandCount > 0 AndAlso
                       SettingsSectionCount > 0 AndAlso
                       ThemeCount > 0 AndAlso
                       ToolCount > 0
            End Get
        End Property

        ''' <summary>
        ''' All over an empty array is True, so with no contributions this flag does not block
        ''' readiness by itself.
        ''' </summary>
        Friend ReadOnly Property RoutesCommandsThroughCommandActionSystem As Boolean
            Get
                Return _contributions.All(Function(contribution) contribution.IsCommandRouteOwnedByCommandActionSystem)
            End Get
        End Property

        ''' <summary>
        ''' The checks run in a fixed priority, and the first failure wins. Example: with a zero
        ''' duplicate count and one module with no contributions, the snapshot is not Empty and has
        ''' no duplicate keys. If that module passes HasValidModules, the empty contribution array
        ''' then fails HasValidContributions, giving InvalidContribution.
        ''' </summary>
        Friend ReadOnly Property Status As DRAVOLIOModuleRegistrationStatus
            Get
                If ModuleCount = 0 AndAlso ContributionCount = 0 Then
                    Return DRAVOLIOModuleRegistrationStatus.Empty
                End If

                If DuplicateContributionCount > 0 OrElse
                   Not HasNoDuplicateContributionKeys Then
                    Return DRAVOLIOModuleRegistrationStatus.DuplicateContribution
                End If

                If Not HasValidModules Then
                    Return DRAVOLIOModuleRegistrationStatus.InvalidModule
                End If

                If Not HasValidContributions Then
                    Return DRAVOLIOModuleRegistrationStatus.InvalidContribution
                End If

                Return DRAVOLIOModuleRegistrationStatus.Ready
            End Get
        End Property

        ''' <summary>
        ''' Stricter than Ready: it also needs all five kinds covered and every contribution's
        ''' command route owned by the command action system.
        ''' </summary>
        Friend ReadOnly Property ReadyForSmallModuleSystem As Boolean
            Get
                Return Status = DRAVOLIOModuleRegistrationStatus.Ready AndAlso
                       HasPageCommandSettingsThemeToolCoverage AndAlso
                       RoutesCommandsThroughCommandActionSystem
            End Get
        End Property

        Friend Function CountKind(kind As DRAVOLIOModuleContributionKind) As Integer
            Return _contributions.Count(Function(contribution) contribution.Kind = kind)
        End Function

        Private ReadOnly _modules As DRAVOLIOModuleDescriptor()
        Private ReadOnly _contributions As DRAVOLIOModuleContribution()
    End Class

    ''' <summary>
    ''' Mutable builder for modules and contributions. The constructor is private, so instances come
    ''' only from Create, and each Register method returns the same instance so calls can be
    ''' chained.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOModuleRegistry

        Friend Const OfficialSystemName As String = "ZenleNor Plugin / Module System Foundation"

        Private Sub New()
        End Sub

        Friend Shared Function Create() As DRAVOLIOModuleRegistry
            Return New DRAVOLIOModuleRegistry()
        End Function

        Friend ReadOnly Property ModuleCount As Integer
            Get
                Return _modules.Count
            End Get
        End Property

        Friend ReadOnly Property ContributionCount As Integer
            Get
                Return _contributions.Count
            End Get
        End Property

        ''' <summary>
        ''' An invalid descriptor throws ArgumentException before anything is stored. Registering an
        ''' existing id replaces its descriptor but keeps its first position in the module order.
        ''' </summary>
        Friend Function RegisterModule(moduleId As String,
                                       displayName As String,
                                       ownerSystem As String,
                                       Optional version As String = "") As DRAVOLIOModuleRegistry
            Dim descriptor As DRAVOLIOModuleDescriptor = New DRAVOLIOModuleDescriptor(moduleId, displayName, ownerSystem, version)
            RequireValidModule(descriptor)
            RememberModule(descriptor)
            Return Me
        End Function

        ''' <summary>
        ''' The page, settings, theme and tool registrations differ only in kind, fixed owner-system
        ''' text and default route name. All validation happens in RegisterContribution.
        ''' </summary>
        Friend Function RegisterPage(moduleId As String,
                                     pageId As String,
                                     displayName As String,
                                     Optional routeName As String = "DRAVOLIOApplicationWindow.Pages") As DRAVOLIOModuleRegistry
            Return RegisterContribution(moduleId,
                                        DRAVOLIOModuleContributionKind.Page,
                                        pageId,
                                        displayName,
                                        "ApplicationSystem/PresentationSystem",
                                        routeName)
        End Function

        Friend Function RegisterSettingsSection(moduleId As String,
                                                sectionId As String,
                                                displayName As String,
                                                Optional routeName As String = "DRAVOLIOApplicationSettingsPage") As DRAVOLIOModuleRegistry
            Return RegisterContribution(moduleId,
                                        DRAVOLIOModuleContributionKind.SettingsSection,
                                        sectionId,
                                        displayName,
                                        "ApplicationSystem.Settings",
                                        routeName)
        End Function

        Friend Function RegisterTheme(moduleId As String,
                                      themeId As String,
                                      displayName As String,
                                      Optional routeName As String = "ThemeSystem.ReadyThemes") As DRAVOLIOModuleRegistry
            Return RegisterContribution(moduleId,
                                        DRAVOLIOModuleContributionKind.Theme,
                                        themeId,
                                        displayName,
                                        "ThemeSystem",
                                        routeName)
        End Function

        Friend Function RegisterTool(moduleId As String,
                                     toolId As String,
                                     displayName As String,
                                     Optional routeName As String = "DRAVOLIOCommandRegistry.Tool") As DRAVOLIOModuleRegistry
            Return RegisterContribution(moduleId,
                                        DRAVOLIOModuleContributionKind.Tool,
                                        toolId,
                                        displayName,
                                        "CommandActionSystem",
                                        routeName)
        End Function

        Friend Function RegisterCommand(moduleId As String,
                                        command As DRAVOLIOCommandDefinition,
                                        commandRegistry As DRAVOLIOCommandRegistry,
                                        Optional sourceName As String = "ModuleSystem") As DRAVOLIOModuleRegistry
            ' Both arguments are checked before any state changes.
            If command Is Nothing Then
                Throw New ArgumentNullException(NameOf(command))
            End If

            If commandRegistry Is Nothing Then
                Throw New ArgumentNullException(NameOf(commandRegistry))
            End If

            ' Example: a sourceName of " Plugins " gives "DRAVOLIOCommandRegistry:Plugins"; a blank
            ' sourceName leaves "DRAVOLIOCommandRegistry".
            Dim routeSource As String = "DRAVOLIOCommandRegistry"
            If Not String.IsNullOrWhiteSpace(sourceName) Then
                routeSource &= ":" & sourceName.Trim()
            End If

            ' The contribution is recorded first, so an unregistered module, an invalid
            ' contribution or a duplicate key throws before the command registry is touched.
            RegisterContribution(moduleId,
                                 DRAVOLIOModuleContributionKind.Command,
                                 command.CommandId,
                                 command.Text,
                                 "CommandActionSystem",
                                 routeSource)

            Try
                ' The lambdas forward to the definition, so the command registry calls back into
                ' this same DRAVOLIOCommandDefinition object.
                commandRegistry.Register(command.CommandId,
                                         command.Text,
                                         Sub(context) command.Execute(context),
                                         Function(context) command.CanExecute(context),
                                         command.Shortcut,
                                         command.Category,
                                         command.Description)
            Catch
                ' If the command registry rejects the command, the contribution just added is
                ' removed by rebuilding its key. This keeps the two registries in step, and the
                ' original exception is then rethrown unchanged.
                _contributions.Remove(DRAVOLIOModuleContribution.NormalizeId(moduleId) & "|" &
                                      DRAVOLIOModuleContributionKind.Command.ToString() & "|" &
                                      DRAVOLIOModuleContribution.NormalizeId(command.CommandId))
                Throw
            End Try

            Return Me
        End Function

        Friend Function RegisterContribution(moduleId As String,
                                             kind As DRAVOLIOModuleContributionKind,
                                             contributionId As String,
                                             displayName As String,
                                             ownerSystem As String,
                                             routeName As String) As DRAVOLIOModuleRegistry
            ' The normalized module id is what the contribution stores, and it is the form
            ' CreateSnapshot later matches against module ids.
            Dim normalizedModuleId As String = DRAVOLIOModuleContribution.NormalizeId(moduleId)
            ' A contribution for an unknown module throws InvalidOperationException, so its module
            ' must be registered first.
            If Not _modules.ContainsKey(normalizedModuleId) Then
                Throw New InvalidOperationException("Module is not registered: " & normalizedModuleId)
            End If

            Dim contribution As DRAVOLIOModuleContribution = New DRAVOLIOModuleContribution(normalizedModuleId,
                                                                                  kind,
                                                                                  contributionId,
                                                                                  displayName,
                                                                                  ownerSystem,
                                                                                  routeName)
            If Not contribution.IsValid Then
                Throw New ArgumentException("A valid module contribution requires module id, contribution id, display name, owner system, and route name.", NameOf(contributionId))
            End If

            Dim key As String = contribution.Key
            ' A duplicate is counted before the throw. Nothing is added, but every later snapshot
            ' reports DuplicateContribution, because the counter is never reset.
            If _contributions.ContainsKey(key) Then
                _duplicateContributionCount += 1
                Throw New InvalidOperationException("Module contribution is already registered: " & key)
            End If

            _contributions.Add(key, contribution)
            Return Me
        End Function

        Friend Function HasModule(moduleId As String) As Boolean
            Return _modules.ContainsKey(DRAVOLIOModuleContribution.NormalizeId(moduleId))
        End Function

        Friend Function HasContribution(moduleId As String,
                                        kind As DRAVOLIOModuleContributionKind,
                                        contributionId As String) As Boolean
            ' Must match DRAVOLIOModuleContribution.Key. The contribution id is normalized the same way
            ' its constructor normalizes it.
            Dim key = DRAVOLIOModuleContribution.NormalizeId(moduleId) & "|" &
                      kind.ToString() & "|" &
                      DRAVOLIOModuleContribution.NormalizeId(contributionId)
            Return _contributions.ContainsKey(key)
        End Function

        ''' <summary>
        ''' Contributions are sorted case-insensitively by module id, then by the kind's enum order,
        ''' then by contribution id, so snapshot order does not depend on registration order.
        ''' Modules keep registration order, and WithContributions gives each module only its own
        ''' entries from that sorted list.
        ''' </summary>
        Friend Function CreateSnapshot() As DRAVOLIOModuleRegistrySnapshot
            Dim orderedContributions = _contributions.Values.
                OrderBy(Function(contribution) contribution.ModuleId, StringComparer.OrdinalIgnoreCase).
                ThenBy(Function(contribution) contribution.Kind).
                ThenBy(Function(contribution) contribution.ContributionId, StringComparer.OrdinalIgnoreCase).
                ToArray()
            Dim modules = _moduleOrder.
                Where(Function(id) _modules.ContainsKey(id)).
                Select(Function(id) _modules(id).WithContributions(
                    orderedContributions.Where(Function(contribution) String.Equals(contribution.ModuleId, id, StringComparison.OrdinalIgnoreCase)).ToArray())).
                ToArray()

            Return New DRAVOLIOModuleRegistrySnapshot(modules,
                                                 orderedContributions,
                                                 OfficialSystemName,
                                                 _duplicateContributionCount)
        End Function

        Private Sub RememberModule(descriptor As DRAVOLIOModuleDescriptor)
            ' The order list gains only new ids, so a replaced descriptor keeps its original
            ' position.
            If Not _modules.ContainsKey(descriptor.ModuleId) Then
                _moduleOrder.Add(descriptor.ModuleId)
            End If

            _modules(descriptor.ModuleId) = descriptor
        End Sub

        Private Shared Sub RequireValidModule(descriptor As DRAVOLIOModuleDescriptor)
            If descriptor Is Nothing OrElse Not descriptor.IsValid Then
                Throw New ArgumentException("A valid module requires module id, display name, and owner system.")
            End If
        End Sub

        ''' <summary>
        ''' Module ids are compared case-insensitively, so ids that differ only in letter case refer
        ''' to the same module.
        ''' </summary>
        Private ReadOnly _modules As New Dictionary(Of String, DRAVOLIOModuleDescriptor)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Holds first-registration order; CreateSnapshot reads modules through this list rather
        ''' than by enumerating the dictionary.
        ''' </summary>
        Private ReadOnly _moduleOrder As New List(Of String)()
        ''' <summary>
        ''' Keyed by DRAVOLIOModuleContribution.Key with case-insensitive comparison;
        ''' HasContribution and the rollback in RegisterCommand rebuild the same key.
        ''' </summary>
        Private ReadOnly _contributions As New Dictionary(Of String, DRAVOLIOModuleContribution)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Counts rejected duplicate contribution attempts and is passed into each snapshot.
        ''' </summary>
        Private _duplicateContributionCount As Integer
    End Class
End Namespace
