' Keeps a case-insensitive table of command definitions and routes invocations from buttons,
' menus, menu bars, toolbars, command bars, palettes and keyboard shortcuts into one TryExecute
' path. That path checks that the command exists, then asks CanExecute, then runs the delegate and
' reports the outcome. Bind methods resolve ids through RequireDefinition and wire the surface
' with closures that reach the registry only through a WeakReference. They also append
' deduplicated binding and lifecycle records, which the snapshot methods expose. Buttons, toolbars
' and command bars also get a surface lease whose release callback undoes the wiring, and the
' Release methods use these leases to detach them. Commands must be registered before a surface
' binds them, because binding an unknown id throws.
Option Strict On
Option Explicit On

Imports System.Runtime.CompilerServices
Imports System.Windows.Forms
Imports ZenleNor.Components
Imports ZenleNor.Components.DropDownMenu
Imports ZenleNor.Controls
Imports ZenleNor.Icons
Imports ZenleNor.Theming

Namespace ZenleNor.CommandActions

    ''' <summary>
    ''' Owns command registration and optional surface binding.
    ''' Command execution remains decoupled from buttons, menus, shortcuts, toolbars, command bars, and palettes.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOCommandRegistry
        ''' <summary>
        ''' Passed into every registry snapshot as its system label, so changing it changes what
        ''' CreateSnapshot reports.
        ''' </summary>
        Friend Const OfficialSystemName As String = "ZenleNor Command / Action System Foundation"

        ''' <summary>
        ''' Keys compare case-insensitively, so "Save" and "save" are one command, and a later
        ''' Register of either replaces the other's definition.
        ''' </summary>
        Private ReadOnly _commands As New Dictionary(Of String, DRAVOLIOCommandDefinition)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Keeps first-registration order for CreateSnapshot and TryHandleShortcut. An id is
        ''' appended only once, so re-registering a command keeps its original position.
        ''' </summary>
        Private ReadOnly _commandOrder As New List(Of String)()
        ''' <summary>
        ''' Deduplicated evidence of which command was bound to which surface kind and source name.
        ''' Entries stay after a lease is released and are removed only by ReleaseRegisteredCommand.
        ''' </summary>
        Private ReadOnly _bindings As New List(Of DRAVOLIOCommandBindingRecord)()
        ''' <summary>
        ''' Live undo handles for surfaces this registry wired directly (buttons, toolbars, command
        ''' bars). HasActiveSurfaceLease and ReleaseOwnedBinding search this list.
        ''' </summary>
        Private ReadOnly _surfaceLeases As New List(Of DRAVOLIOCommandSurfaceBindingLease)()
        ''' <summary>
        ''' Static lifecycle evidence, deduplicated on all six fields. CreateLifecycleSnapshot
        ''' merges it with the live lease records.
        ''' </summary>
        Private ReadOnly _lifecycleRecords As New List(Of DRAVOLIOCommandBindingLifecycleRecord)()

        ''' <summary>
        ''' Construction goes only through Create.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared Function Create() As DRAVOLIOCommandRegistry
            Return New DRAVOLIOCommandRegistry()
        End Function

        Friend ReadOnly Property CommandCount As Integer
            Get
                Return Me._commands.Count
            End Get
        End Property

        ''' <summary>
        ''' Counts deduplicated binding records, not live leases, so it does not drop when bindings
        ''' are released.
        ''' </summary>
        Friend ReadOnly Property BindingCount As Integer
            Get
                Return Me._bindings.Count
            End Get
        End Property

        ''' <summary>
        ''' Builds the definition and stores it under the id the definition reports, replacing any
        ''' earlier entry with that id in any letter case, and returns the registry so calls can be
        ''' chained. A definition with a shortcut also gets Shortcut records keyed by the gesture's
        ''' display text but no lease. Its keys are dispatched only when a caller passes them to
        ''' TryHandleShortcut.
        ''' </summary>
        Friend Function Register(commandId As String,
                                 text As String,
                                 execute As Action(Of DRAVOLIOCommandExecutionContext),
                                 Optional canExecute As Func(Of DRAVOLIOCommandExecutionContext, Boolean) = Nothing,
                                 Optional shortcut As DRAVOLIOCommandShortcutGesture = Nothing,
                                 Optional category As String = "",
                                 Optional description As String = "") As DRAVOLIOCommandRegistry
            Dim definition As New DRAVOLIOCommandDefinition(commandId, text, execute, canExecute, shortcut, category, description)
            Dim normalizedId As String = definition.CommandId

            ' Checked before the assignment below, because once the key exists a re-registration
            ' must not append a second order entry.
            If Not Me._commands.ContainsKey(normalizedId) Then
                Me._commandOrder.Add(normalizedId)
            End If

            Me._commands(normalizedId) = definition

            If definition.HasShortcut Then
                Me.RememberBinding(normalizedId, DRAVOLIOCommandBindingSurfaceKind.Shortcut, definition.Shortcut.DisplayText)
                Me.RememberLifecycle(normalizedId, DRAVOLIOCommandBindingSurfaceKind.Shortcut, definition.Shortcut.DisplayText, DRAVOLIOCommandBindingLifecycleStatus.EvidenceOnly, canRelease:=False, weakInvocationRoute:=True)
            End If

            Return Me
        End Function

        ''' <summary>
        ''' Trims the id before lookup, so " save " finds a command registered as "Save".
        ''' </summary>
        Friend Function HasCommand(commandId As String) As Boolean
            Return Me._commands.ContainsKey(NormalizeCommandId(commandId))
        End Function

        ''' <summary>
        ''' Returns False for an unknown id instead of throwing. Otherwise it asks the definition
        ''' with a context built the same way TryExecute builds one, so the answer matches what an
        ''' invocation from that source would see.
        ''' </summary>
        Friend Function CanExecute(commandId As String,
                                   Optional sourceKind As DRAVOLIOCommandBindingSurfaceKind = DRAVOLIOCommandBindingSurfaceKind.Programmatic,
                                   Optional sourceName As String = "",
                                   Optional parameter As Object = Nothing) As Boolean
            Dim definition As DRAVOLIOCommandDefinition = Nothing
            Dim normalizedId As String = NormalizeCommandId(commandId)
            If Not Me._commands.TryGetValue(normalizedId, definition) Then Return False

            Return definition.CanExecute(New DRAVOLIOCommandExecutionContext(normalizedId, sourceKind, sourceName, parameter))
        End Function

        ''' <summary>
        ''' Uses the same trimming as HasCommand. On a miss the dictionary leaves definition at its
        ''' default, Nothing.
        ''' </summary>
        Friend Function TryGetCommand(commandId As String, ByRef definition As DRAVOLIOCommandDefinition) As Boolean
            Return Me._commands.TryGetValue(NormalizeCommandId(commandId), definition)
        End Function

        ''' <summary>
        ''' Points a button's Command at TryExecute for one command and ignores a null button. An
        ''' unknown id throws InvalidOperationException from RequireDefinition before the button is
        ''' touched.
        ''' </summary>
        Friend Function BindButton(button As DRAVOLIOButton,
                                   commandId As String,
                                   Optional sourceName As String = "",
                                   Optional parameter As Object = Nothing) As DRAVOLIOCommandRegistry
            If button Is Nothing Then Return Me

            Dim definition As DRAVOLIOCommandDefinition = Me.RequireDefinition(commandId)
            Dim resolvedId As String = definition.CommandId
            ' An explicit source name wins; otherwise the button's Name is used, so ("", a button
            ' named "btnSave") records "btnSave".
            Dim resolvedSourceName As String = ResolveSourceName(sourceName, button.Name)
            Dim parameterValue As Object = parameter
            ' Only blank values are filled, so text and tooltip already set on the button are
            ' kept.
            If String.IsNullOrWhiteSpace(button.Text) Then button.Text = definition.Text
            If String.IsNullOrWhiteSpace(button.Tooltip) Then button.Tooltip = definition.Description

            ' Undoes any lease this registry already holds on the button before its Command is
            ' captured. This keeps rebinding from stacking invocations and makes the captured
            ' value the command restored by that release.
            Me.ReleaseOwnedBinding(button, DRAVOLIOCommandBindingSurfaceKind.Button)
            Dim previousCommand As Action(Of DRAVOLIOButton) = button.Command
            ' The closure holds the registry only weakly, so a button that outlives the registry
            ' does not keep it alive, and once the registry is collected clicks do nothing.
            Dim weakRegistry As New WeakReference(Me)
            Dim invocation As Action(Of DRAVOLIOButton) = Nothing
            invocation =
                Sub(owner As DRAVOLIOButton)
                    Dim registry As DRAVOLIOCommandRegistry = TryCast(weakRegistry.Target, DRAVOLIOCommandRegistry)
                    If registry Is Nothing Then Return
                    ' With no parameter supplied, the clicked button itself becomes the execution
                    ' parameter.
                    registry.TryExecute(resolvedId, DRAVOLIOCommandBindingSurfaceKind.Button, resolvedSourceName, If(parameterValue, CObj(owner)))
                End Sub
            button.Command = invocation
            Me.RememberBinding(resolvedId, DRAVOLIOCommandBindingSurfaceKind.Button, resolvedSourceName)
            ' The release callback restores the earlier Command only while the button still holds
            ' this exact invocation, so a Command assigned by other code after binding is left in
            ' place.
            Me.RememberSurfaceLease(New DRAVOLIOCommandSurfaceBindingLease(
                resolvedId,
                DRAVOLIOCommandBindingSurfaceKind.Button,
                resolvedSourceName,
                button,
                Sub(target As Object)
                    Dim targetButton As DRAVOLIOButton = TryCast(target, DRAVOLIOButton)
                    If targetButton Is Nothing Then Return
                    If Not ReferenceEquals(targetButton.Command, invocation) Then Return
                    targetButton.Command = previousCommand
                End Sub,
                True))

            Return Me
        End Function

        ''' <summary>
        ''' Adds one action to a drop-down builder. Enabled state is passed as a fixed Boolean taken
        ''' from CanExecute now, while the click still goes through TryExecute and is re-checked
        ''' then. No lease is created, so no release method removes the item, and its lifecycle
        ''' record says canRelease False.
        ''' </summary>
        Friend Function BindMenuAction(builder As DRAVOLIODropDownMenuBuilder,
                                       commandId As String,
                                       Optional sourceName As String = "",
                                       Optional intent As DRAVOLIODropDownMenuItemIntent = DRAVOLIODropDownMenuItemIntent.Default,
                                       Optional parameter As Object = Nothing) As DRAVOLIOCommandRegistry
            If builder Is Nothing Then Return Me

            Dim definition As DRAVOLIOCommandDefinition = Me.RequireDefinition(commandId)
            Dim resolvedId As String = definition.CommandId
            Dim resolvedSourceName As String = ResolveSourceName(sourceName, "DropDownMenu")
            Dim parameterValue As Object = parameter
            Dim context As New DRAVOLIOCommandExecutionContext(resolvedId, DRAVOLIOCommandBindingSurfaceKind.Menu, resolvedSourceName, parameterValue)
            ' Shows the shortcut's display text as the accelerator label, or the empty string when
            ' the command has no shortcut.
            Dim accelerator As String = If(definition.HasShortcut, definition.Shortcut.DisplayText, String.Empty)

            Dim weakRegistry As New WeakReference(Me)
            builder.AddAction(
                definition.Text,
                resolvedId,
                Sub()
                    Dim registry As DRAVOLIOCommandRegistry = TryCast(weakRegistry.Target, DRAVOLIOCommandRegistry)
                    If registry Is Nothing Then Return
                    registry.TryExecute(resolvedId, DRAVOLIOCommandBindingSurfaceKind.Menu, resolvedSourceName, parameterValue)
                End Sub,
                definition.CanExecute(context),
                accelerator,
                intent)
            Me.RememberBinding(resolvedId, DRAVOLIOCommandBindingSurfaceKind.Menu, resolvedSourceName)
            Me.RememberLifecycle(resolvedId, DRAVOLIOCommandBindingSurfaceKind.Menu, resolvedSourceName, DRAVOLIOCommandBindingLifecycleStatus.EvidenceOnly, canRelease:=False, weakInvocationRoute:=True)

            Return Me
        End Function

        ''' <summary>
        ''' Returns a standalone menu node instead of adding to a builder. Binding and lifecycle
        ''' records are written here even though the node is not yet placed in any menu, and its
        ''' enabled flag is fixed from CanExecute at creation.
        ''' </summary>
        Friend Function CreateMenuNode(commandId As String,
                                       Optional sourceName As String = "",
                                       Optional intent As DRAVOLIODropDownMenuItemIntent = DRAVOLIODropDownMenuItemIntent.Default,
                                       Optional parameter As Object = Nothing) As DRAVOLIODropDownMenuNode
            Dim definition As DRAVOLIOCommandDefinition = Me.RequireDefinition(commandId)
            Dim resolvedId As String = definition.CommandId
            Dim resolvedSourceName As String = ResolveSourceName(sourceName, "DropDownMenuNode")
            Dim parameterValue As Object = parameter
            Dim context As New DRAVOLIOCommandExecutionContext(resolvedId, DRAVOLIOCommandBindingSurfaceKind.Menu, resolvedSourceName, parameterValue)
            Dim accelerator As String = If(definition.HasShortcut, definition.Shortcut.DisplayText, String.Empty)
            Me.RememberBinding(resolvedId, DRAVOLIOCommandBindingSurfaceKind.Menu, resolvedSourceName)
            Me.RememberLifecycle(resolvedId, DRAVOLIOCommandBindingSurfaceKind.Menu, resolvedSourceName, DRAVOLIOCommandBindingLifecycleStatus.EvidenceOnly, canRelease:=False, weakInvocationRoute:=True)

            Return DRAVOLIODropDownMenuNode.Action(definition.Text, resolvedId, False, definition.CanExecute(context), accelerator, Nothing, intent)
        End Function

        ''' <summary>
        ''' Replaces the stored definition with the one WithShortcut returns, and passing Nothing
        ''' clears the shortcut through the Empty gesture. Clearing writes no records, and records
        ''' left by an earlier gesture stay. The source name defaults to the gesture's display text.
        ''' </summary>
        Friend Function BindShortcut(commandId As String,
                                     shortcut As DRAVOLIOCommandShortcutGesture,
                                     Optional sourceName As String = "") As DRAVOLIOCommandRegistry
            Dim existing As DRAVOLIOCommandDefinition = Me.RequireDefinition(commandId)
            Dim gesture As DRAVOLIOCommandShortcutGesture = If(shortcut, DRAVOLIOCommandShortcutGesture.Empty)
            ' Stored before the empty check, so an empty gesture still clears the shortcut.
            Me._commands(existing.CommandId) = existing.WithShortcut(gesture)
            If gesture.IsEmpty Then Return Me

            Dim resolvedSourceName As String = ResolveSourceName(sourceName, gesture.DisplayText)
            Me.RememberBinding(existing.CommandId, DRAVOLIOCommandBindingSurfaceKind.Shortcut, resolvedSourceName)
            Me.RememberLifecycle(existing.CommandId, DRAVOLIOCommandBindingSurfaceKind.Shortcut, resolvedSourceName, DRAVOLIOCommandBindingLifecycleStatus.EvidenceOnly, canRelease:=False, weakInvocationRoute:=True)
            Return Me
        End Function

        Friend Function BindToolbar(toolbar As DRAVOLIOToolbar, ParamArray commandIds() As String) As DRAVOLIOCommandRegistry
            Return Me.BindToolbar(toolbar, String.Empty, commandIds)
        End Function

        ''' <summary>
        ''' Attaches at most one ButtonClicked handler per toolbar under the Toolbar kind. The
        ''' handler executes whatever id the clicked button carries, so commandIds are only
        ''' validated and recorded, not used to filter clicks. Clicks on buttons whose id is not
        ''' registered get a Missing result that is discarded.
        ''' </summary>
        Friend Function BindToolbar(toolbar As DRAVOLIOToolbar, sourceName As String, ParamArray commandIds() As String) As DRAVOLIOCommandRegistry
            If toolbar Is Nothing Then Return Me

            Dim resolvedSourceName As String = ResolveSourceName(sourceName, toolbar.Name)
            If String.IsNullOrWhiteSpace(resolvedSourceName) Then resolvedSourceName = "Toolbar"

            ' A later BindToolbar on the same toolbar skips this wiring and keeps the first call's
            ' handler and source name; only the records below use the new source name.
            If Not Me.HasActiveSurfaceLease(toolbar, DRAVOLIOCommandBindingSurfaceKind.Toolbar) Then
                Dim weakRegistry As New WeakReference(Me)
                Dim toolbarSourceName As String = resolvedSourceName
                Dim clickHandler As EventHandler(Of DRAVOLIOToolbarButtonClickedEventArgs) = Nothing
                clickHandler =
                    Sub(sender As Object, e As DRAVOLIOToolbarButtonClickedEventArgs)
                        If e Is Nothing Then Return
                        Dim registry As DRAVOLIOCommandRegistry = TryCast(weakRegistry.Target, DRAVOLIOCommandRegistry)
                        If registry Is Nothing Then Return
                        ' The clicked control becomes the execution parameter.
                        registry.TryExecute(e.Id, DRAVOLIOCommandBindingSurfaceKind.Toolbar, toolbarSourceName, e.Control)
                    End Sub
                AddHandler toolbar.ButtonClicked, clickHandler
                ' The lease has an empty command id because it covers the whole toolbar rather
                ' than one command.
                Me.RememberSurfaceLease(New DRAVOLIOCommandSurfaceBindingLease(
                    String.Empty,
                    DRAVOLIOCommandBindingSurfaceKind.Toolbar,
                    resolvedSourceName,
                    toolbar,
                    Sub(target As Object)
                        Dim targetToolbar As DRAVOLIOToolbar = TryCast(target, DRAVOLIOToolbar)
                        If targetToolbar Is Nothing Then Return
                        RemoveHandler targetToolbar.ButtonClicked, clickHandler
                    End Sub,
                    True))
            End If

            ' A Nothing ParamArray is treated as an empty array.
            Dim ids As String() = If(commandIds, New String(-1) {})
            ' With no ids, one record with an empty command id still shows that the toolbar is
            ' wired.
            If ids.Length = 0 Then
                Me.RememberBinding(String.Empty, DRAVOLIOCommandBindingSurfaceKind.Toolbar, resolvedSourceName)
                Me.RememberLifecycle(String.Empty, DRAVOLIOCommandBindingSurfaceKind.Toolbar, resolvedSourceName, DRAVOLIOCommandBindingLifecycleStatus.EvidenceOnly, canRelease:=True, weakInvocationRoute:=True)
                Return Me
            End If

            For Each rawCommandId As String In ids
                ' An unregistered id throws here, and records already added for earlier ids in the
                ' list remain.
                Dim definition As DRAVOLIOCommandDefinition = Me.RequireDefinition(rawCommandId)
                Me.RememberBinding(definition.CommandId, DRAVOLIOCommandBindingSurfaceKind.Toolbar, resolvedSourceName)
                Me.RememberLifecycle(definition.CommandId, DRAVOLIOCommandBindingSurfaceKind.Toolbar, resolvedSourceName, DRAVOLIOCommandBindingLifecycleStatus.EvidenceOnly, canRelease:=True, weakInvocationRoute:=True)
            Next

            Return Me
        End Function

        Friend Function BindCommandBar(toolbar As DRAVOLIOToolbar, ParamArray commandIds() As String) As DRAVOLIOCommandRegistry
            Return Me.BindCommandBar(toolbar, String.Empty, commandIds)
        End Function

        ''' <summary>
        ''' Does the same wiring as BindToolbar under the CommandBar kind, and also applies
        ''' command-bar defaults and makes a toolbar button call for each listed command. Leases are
        ''' matched by kind, so one toolbar can hold a Toolbar lease and a CommandBar lease at once,
        ''' each with its own handler.
        ''' </summary>
        Friend Function BindCommandBar(toolbar As DRAVOLIOToolbar, sourceName As String, ParamArray commandIds() As String) As DRAVOLIOCommandRegistry
            If toolbar Is Nothing Then Return Me

            ' Applied first, before any id is checked.
            toolbar.ApplyCommandBarDefaultsInternal()

            Dim resolvedSourceName As String = ResolveSourceName(sourceName, toolbar.Name)
            If String.IsNullOrWhiteSpace(resolvedSourceName) Then resolvedSourceName = "CommandBar"

            If Not Me.HasActiveSurfaceLease(toolbar, DRAVOLIOCommandBindingSurfaceKind.CommandBar) Then
                Dim weakRegistry As New WeakReference(Me)
                Dim toolbarSourceName As String = resolvedSourceName
                Dim clickHandler As EventHandler(Of DRAVOLIOToolbarButtonClickedEventArgs) = Nothing
                clickHandler =
                    Sub(sender As Object, e As DRAVOLIOToolbarButtonClickedEventArgs)
                        If e Is Nothing Then Return
                        Dim registry As DRAVOLIOCommandRegistry = TryCast(weakRegistry.Target, DRAVOLIOCommandRegistry)
                        If registry Is Nothing Then Return
                        registry.TryExecute(e.Id, DRAVOLIOCommandBindingSurfaceKind.CommandBar, toolbarSourceName, e.Control)
                    End Sub
                AddHandler toolbar.ButtonClicked, clickHandler
                Me.RememberSurfaceLease(New DRAVOLIOCommandSurfaceBindingLease(
                    String.Empty,
                    DRAVOLIOCommandBindingSurfaceKind.CommandBar,
                    resolvedSourceName,
                    toolbar,
                    Sub(target As Object)
                        Dim targetToolbar As DRAVOLIOToolbar = TryCast(target, DRAVOLIOToolbar)
                        If targetToolbar Is Nothing Then Return
                        RemoveHandler targetToolbar.ButtonClicked, clickHandler
                    End Sub,
                    True))
            End If

            Dim ids As String() = If(commandIds, New String(-1) {})
            If ids.Length = 0 Then
                Me.RememberBinding(String.Empty, DRAVOLIOCommandBindingSurfaceKind.CommandBar, resolvedSourceName)
                Me.RememberLifecycle(String.Empty, DRAVOLIOCommandBindingSurfaceKind.CommandBar, resolvedSourceName, DRAVOLIOCommandBindingLifecycleStatus.EvidenceOnly, canRelease:=True, weakInvocationRoute:=True)
                Return Me
            End If

            For Each rawCommandId As String In ids
                Dim definition As DRAVOLIOCommandDefinition = Me.RequireDefinition(rawCommandId)
                ' Runs after RequireDefinition, so an unregistered id throws before any button
                ' call is made for it.
                toolbar.EnsureCommandButtonInternal(definition.CommandId, definition.Text, definition.Description, DRAVOLIOIconKind.None, Nothing, DRAVOLIOButtonIntent.Default, 0F, DRAVOLIOToolbarItemAlignment.Left)
                Me.RememberBinding(definition.CommandId, DRAVOLIOCommandBindingSurfaceKind.CommandBar, resolvedSourceName)
                Me.RememberLifecycle(definition.CommandId, DRAVOLIOCommandBindingSurfaceKind.CommandBar, resolvedSourceName, DRAVOLIOCommandBindingLifecycleStatus.EvidenceOnly, canRelease:=True, weakInvocationRoute:=True)
            Next

            Return Me
        End Function

        Friend Function BindCommandPalette(palette As DRAVOLIOCommandPalette, ParamArray commandIds() As String) As DRAVOLIOCommandRegistry
            Return Me.BindCommandPalette(palette, String.Empty, commandIds)
        End Function

        ''' <summary>
        ''' Records the bindings, then hands the registry, source name and id list to the palette
        ''' for its own wiring. No lease is kept, so none of the release methods detach a palette,
        ''' which matches canRelease False.
        ''' </summary>
        Friend Function BindCommandPalette(palette As DRAVOLIOCommandPalette, sourceName As String, ParamArray commandIds() As String) As DRAVOLIOCommandRegistry
            If palette Is Nothing Then Return Me

            Dim resolvedSourceName As String = ResolveSourceName(sourceName, palette.Name)
            If String.IsNullOrWhiteSpace(resolvedSourceName) Then resolvedSourceName = "CommandPalette"

            Dim ids As String() = If(commandIds, New String(-1) {})
            If ids.Length = 0 Then
                Me.RememberBinding(String.Empty, DRAVOLIOCommandBindingSurfaceKind.CommandPalette, resolvedSourceName)
                Me.RememberLifecycle(String.Empty, DRAVOLIOCommandBindingSurfaceKind.CommandPalette, resolvedSourceName, DRAVOLIOCommandBindingLifecycleStatus.EvidenceOnly, canRelease:=False, weakInvocationRoute:=True)
            Else
                For Each rawCommandId As String In ids
                    Dim definition As DRAVOLIOCommandDefinition = Me.RequireDefinition(rawCommandId)
                    Me.RememberBinding(definition.CommandId, DRAVOLIOCommandBindingSurfaceKind.CommandPalette, resolvedSourceName)
                    Me.RememberLifecycle(definition.CommandId, DRAVOLIOCommandBindingSurfaceKind.CommandPalette, resolvedSourceName, DRAVOLIOCommandBindingLifecycleStatus.EvidenceOnly, canRelease:=False, weakInvocationRoute:=True)
                Next
            End If

            ' Receives the empty array when no ids were given.
            palette.AttachCommandRegistryInternal(Me, resolvedSourceName, ids)
            Return Me
        End Function

        Friend Function BindMenuBar(menuBar As DRAVOLIOMenuBar, menuText As String, ParamArray commandIds() As String) As DRAVOLIOCommandRegistry
            Return Me.BindMenuBar(menuBar, menuText, String.Empty, commandIds)
        End Function

        ''' <summary>
        ''' Adds one top-level menu whose items come from a builder callback; with no ids it only
        ''' records the binding and adds no menu. A blank menu text becomes "Commands", so "  File "
        ''' gives "File" and "   " gives "Commands". A blank source falls back to the menu bar's
        ''' Name, then to "MenuBar".
        ''' </summary>
        Friend Function BindMenuBar(menuBar As DRAVOLIOMenuBar,
                                    menuText As String,
                                    sourceName As String,
                                    ParamArray commandIds() As String) As DRAVOLIOCommandRegistry
            If menuBar Is Nothing Then Return Me

            Dim resolvedMenuText As String = (If(menuText, String.Empty)).Trim()
            If resolvedMenuText.Length = 0 Then resolvedMenuText = "Commands"

            Dim resolvedSourceName As String = ResolveSourceName(sourceName, menuBar.Name)
            If String.IsNullOrWhiteSpace(resolvedSourceName) Then resolvedSourceName = "MenuBar"

            ' Shared by every item closure the builder callback creates.
            Dim weakRegistry As New WeakReference(Me)
            Dim ids As String() = If(commandIds, New String(-1) {})
            If ids.Length = 0 Then
                Me.RememberBinding(String.Empty, DRAVOLIOCommandBindingSurfaceKind.MenuBar, resolvedSourceName)
                Me.RememberLifecycle(String.Empty, DRAVOLIOCommandBindingSurfaceKind.MenuBar, resolvedSourceName, DRAVOLIOCommandBindingLifecycleStatus.EvidenceOnly, canRelease:=False, weakInvocationRoute:=True)
                Return Me
            End If

            menuBar.AddMenu(
                resolvedMenuText,
                Sub(builder As DRAVOLIODropDownMenuBuilder)
                    If builder Is Nothing Then Return
                    ' Whenever the callback runs, ids not registered at that moment are skipped
                    ' through TryGetCommand instead of throwing.
                    For Each rawCommandId As String In ids
                        Dim definition As DRAVOLIOCommandDefinition = Nothing
                        If Not Me.TryGetCommand(rawCommandId, definition) Then Continue For
                        Dim resolvedCommandId As String = definition.CommandId
                        ' Menu-bar items carry no parameter, and their enabled flag comes from
                        ' CanExecute when the items are built.
                        Dim context As New DRAVOLIOCommandExecutionContext(resolvedCommandId, DRAVOLIOCommandBindingSurfaceKind.MenuBar, resolvedSourceName, Nothing)
                        Dim accelerator As String = If(definition.HasShortcut, definition.Shortcut.DisplayText, String.Empty)
                        builder.AddAction(
                            definition.Text,
                            resolvedCommandId,
                            Sub()
                                Dim registry As DRAVOLIOCommandRegistry = TryCast(weakRegistry.Target, DRAVOLIOCommandRegistry)
                                If registry Is Nothing Then Return
                                registry.TryExecute(resolvedCommandId, DRAVOLIOCommandBindingSurfaceKind.MenuBar, resolvedSourceName, Nothing)
                            End Sub,
                            definition.CanExecute(context),
                            accelerator,
                            DRAVOLIODropDownMenuItemIntent.Default)
                    Next
                End Sub,
                Nothing)

            ' Validation runs after AddMenu, so an unregistered id throws here with the menu
            ' already added.
            For Each rawCommandId As String In ids
                Dim definition As DRAVOLIOCommandDefinition = Me.RequireDefinition(rawCommandId)
                Me.RememberBinding(definition.CommandId, DRAVOLIOCommandBindingSurfaceKind.MenuBar, resolvedSourceName)
                Me.RememberLifecycle(definition.CommandId, DRAVOLIOCommandBindingSurfaceKind.MenuBar, resolvedSourceName, DRAVOLIOCommandBindingLifecycleStatus.EvidenceOnly, canRelease:=False, weakInvocationRoute:=True)
            Next

            Return Me
        End Function

        ''' <summary>
        ''' Releases only the Button-kind lease; binding and lifecycle records stay.
        ''' </summary>
        Friend Function ReleaseButton(button As DRAVOLIOButton) As DRAVOLIOCommandRegistry
            If button Is Nothing Then Return Me
            Me.ReleaseOwnedBinding(button, DRAVOLIOCommandBindingSurfaceKind.Button)
            Return Me
        End Function

        ''' <summary>
        ''' Releases only the Toolbar-kind lease, so a CommandBar lease on the same toolbar stays
        ''' active.
        ''' </summary>
        Friend Function ReleaseToolbar(toolbar As DRAVOLIOToolbar) As DRAVOLIOCommandRegistry
            If toolbar Is Nothing Then Return Me
            Me.ReleaseOwnedBinding(toolbar, DRAVOLIOCommandBindingSurfaceKind.Toolbar)
            Return Me
        End Function

        ''' <summary>
        ''' Releases only the CommandBar-kind lease, so a Toolbar lease on the same toolbar stays
        ''' active.
        ''' </summary>
        Friend Function ReleaseCommandBar(toolbar As DRAVOLIOToolbar) As DRAVOLIOCommandRegistry
            If toolbar Is Nothing Then Return Me
            Me.ReleaseOwnedBinding(toolbar, DRAVOLIOCommandBindingSurfaceKind.CommandBar)
            Return Me
        End Function

        ''' <summary>
        ''' Releases every lease but keeps binding and lifecycle records, so snapshots still list
        ''' the bindings. Iterating a copy keeps the loop valid if a release changes the list.
        ''' </summary>
        Friend Sub ReleaseAllBindings()
            For Each surfaceLease As DRAVOLIOCommandSurfaceBindingLease In Me._surfaceLeases.ToArray()
                surfaceLease.Release()
            Next
        End Sub

        ''' <summary>
        ''' Removes the definition and every order, binding and lifecycle entry for the id in any
        ''' letter case, and returns whether a definition existed. Leases are untouched, so a
        ''' still-bound button keeps calling TryExecute and now gets a Missing result. A blank id
        ''' returns False before touching the whole-surface records that use an empty id.
        ''' </summary>
        Friend Function ReleaseRegisteredCommand(commandId As String) As Boolean
            Dim normalizedId As String = NormalizeCommandId(commandId)
            If normalizedId.Length = 0 Then Return False

            Dim removed As Boolean = Me._commands.Remove(normalizedId)
            Me._commandOrder.RemoveAll(Function(existing As String) String.Equals(existing, normalizedId, StringComparison.OrdinalIgnoreCase))
            Me._bindings.RemoveAll(Function(binding As DRAVOLIOCommandBindingRecord) String.Equals(binding.CommandId, normalizedId, StringComparison.OrdinalIgnoreCase))
            Me._lifecycleRecords.RemoveAll(Function([record] As DRAVOLIOCommandBindingLifecycleRecord) String.Equals([record].CommandId, normalizedId, StringComparison.OrdinalIgnoreCase))
            Return removed
        End Function

        Friend Function TryHandleShortcut(keyData As Keys,
                                          Optional sourceName As String = "",
                                          Optional parameter As Object = Nothing) As DRAVOLIOCommandInvocationResult
            ' Scans in registration order and stops at the first matching gesture, so if two
            ' commands share Ctrl+S the one registered first runs. Its result is returned even
            ' when it is Disabled, and later matches are not tried.
            For Each commandId As String In Me._commandOrder
                Dim definition As DRAVOLIOCommandDefinition = Me._commands(commandId)
                If definition.HasShortcut AndAlso definition.Shortcut.Matches(keyData) Then
                    Return Me.TryExecute(commandId, DRAVOLIOCommandBindingSurfaceKind.Shortcut, ResolveSourceName(sourceName, definition.Shortcut.DisplayText), parameter)
                End If
            Next

            Return DRAVOLIOCommandInvocationResult.NoShortcutMatch()
        End Function

        ''' <summary>
        ''' The single execution path for every surface. It returns Missing for an unknown id,
        ''' Disabled when CanExecute is False, Success, or Failed carrying the exception message
        ''' when the execute delegate throws. The Try covers only Execute, so an exception from
        ''' CanExecute reaches the caller.
        ''' </summary>
        Friend Function TryExecute(commandId As String,
                                   Optional sourceKind As DRAVOLIOCommandBindingSurfaceKind = DRAVOLIOCommandBindingSurfaceKind.Programmatic,
                                   Optional sourceName As String = "",
                                   Optional parameter As Object = Nothing) As DRAVOLIOCommandInvocationResult
            Dim normalizedId As String = NormalizeCommandId(commandId)
            Dim definition As DRAVOLIOCommandDefinition = Nothing
            If Not Me._commands.TryGetValue(normalizedId, definition) Then
                Return DRAVOLIOCommandInvocationResult.Missing(normalizedId, sourceKind)
            End If

            Dim context As New DRAVOLIOCommandExecutionContext(normalizedId, sourceKind, sourceName, parameter)
            If Not definition.CanExecute(context) Then
                Return DRAVOLIOCommandInvocationResult.Disabled(normalizedId, sourceKind)
            End If

            Try
                definition.Execute(context)
                Return DRAVOLIOCommandInvocationResult.Success(normalizedId, sourceKind)
            Catch ex As Exception
                Return DRAVOLIOCommandInvocationResult.Failed(normalizedId, sourceKind, ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' The catalog follows registration order. The Where guard keeps the indexer from throwing
        ''' if an order entry has no matching definition.
        ''' </summary>
        Friend Function CreateSnapshot() As DRAVOLIOCommandRegistrySnapshot
            Dim catalog As DRAVOLIOCommandCatalogEntry() =
                Me._commandOrder _
                    .Where(Function(commandId As String) Me._commands.ContainsKey(commandId)) _
                    .Select(Function(commandId As String) Me._commands(commandId).ToCatalogEntry()) _
                    .ToArray()
            Return New DRAVOLIOCommandRegistrySnapshot(catalog, Me._bindings.ToArray(), OfficialSystemName)
        End Function

        Friend Function CreateLifecycleSnapshot() As DRAVOLIOCommandRegistryLifecycleSnapshot
            ' Static records come first, then one record per lease, converted at snapshot time so
            ' each reflects the lease's current state.
            Dim records As DRAVOLIOCommandBindingLifecycleRecord() =
                Me._lifecycleRecords _
                    .Concat(Me._surfaceLeases.Select(Function(surfaceLease As DRAVOLIOCommandSurfaceBindingLease) surfaceLease.ToRecord())) _
                    .ToArray()
            Return New DRAVOLIOCommandRegistryLifecycleSnapshot(records)
        End Function

        ''' <summary>
        ''' Nothing becomes the empty string and surrounding whitespace is trimmed, while case is
        ''' left to the dictionary comparer, so " Save " becomes "Save".
        ''' </summary>
        Friend Shared Function NormalizeCommandId(value As String) As String
            Return (If(value, String.Empty)).Trim()
        End Function

        ''' <summary>
        ''' Lets binding methods fail loudly on an unknown id with InvalidOperationException naming
        ''' the trimmed id.
        ''' </summary>
        Private Function RequireDefinition(commandId As String) As DRAVOLIOCommandDefinition
            Dim definition As DRAVOLIOCommandDefinition = Nothing
            Dim normalizedId As String = NormalizeCommandId(commandId)
            If Me._commands.TryGetValue(normalizedId, definition) Then Return definition

            Throw New InvalidOperationException("Command is not registered: " & normalizedId)
        End Function

        ''' <summary>
        ''' Ignores an exact repeat, comparing the id case-insensitively, the kind exactly and the
        ''' source name ordinally. So "Save"/Menu/"File" and "save"/Menu/"File" make one record, but
        ''' "file" makes a second.
        ''' </summary>
        Private Sub RememberBinding(commandId As String,
                                    surfaceKind As DRAVOLIOCommandBindingSurfaceKind,
                                    sourceName As String)
            Dim normalizedId As String = NormalizeCommandId(commandId)
            ' Nothing is stored as the empty string so later comparisons never meet Nothing.
            Dim resolvedSourceName As String = If(sourceName, String.Empty)
            If Me._bindings.Any(Function(binding As DRAVOLIOCommandBindingRecord) _
                    String.Equals(binding.CommandId, normalizedId, StringComparison.OrdinalIgnoreCase) AndAlso
                    binding.SurfaceKind = surfaceKind AndAlso
                    String.Equals(binding.SourceName, resolvedSourceName, StringComparison.Ordinal)) Then Return

            Me._bindings.Add(New DRAVOLIOCommandBindingRecord(normalizedId, surfaceKind, resolvedSourceName))
        End Sub

        Private Sub RememberSurfaceLease(lease As DRAVOLIOCommandSurfaceBindingLease)
            If lease Is Nothing Then Return
            Me._surfaceLeases.Add(lease)
        End Sub

        ''' <summary>
        ''' Adds a record only when no existing one matches on all six fields. The same id, kind and
        ''' source with a different status or release flag makes a second record.
        ''' </summary>
        Private Sub RememberLifecycle(commandId As String,
                                     surfaceKind As DRAVOLIOCommandBindingSurfaceKind,
                                     sourceName As String,
                                     status As DRAVOLIOCommandBindingLifecycleStatus,
                                     canRelease As Boolean,
                                     weakInvocationRoute As Boolean)
            Dim normalizedId As String = NormalizeCommandId(commandId)
            Dim resolvedSourceName As String = If(sourceName, String.Empty)
            If Me._lifecycleRecords.Any(Function([record] As DRAVOLIOCommandBindingLifecycleRecord) _
                    String.Equals([record].CommandId, normalizedId, StringComparison.OrdinalIgnoreCase) AndAlso
                    [record].SurfaceKind = surfaceKind AndAlso
                    String.Equals([record].SourceName, resolvedSourceName, StringComparison.Ordinal) AndAlso
                    [record].Status = status AndAlso
                    [record].CanRelease = canRelease AndAlso
                    [record].WeakInvocationRoute = weakInvocationRoute) Then Return

            Me._lifecycleRecords.Add(New DRAVOLIOCommandBindingLifecycleRecord(normalizedId,
                                                                         surfaceKind,
                                                                         resolvedSourceName,
                                                                         status,
                                                                         canRelease,
                                                                         weakInvocationRoute))
        End Sub

        ''' <summary>
        ''' True when any lease reports itself active for this exact target and kind. The check is
        ''' per kind, so a Toolbar lease does not stop a CommandBar binding from wiring its own
        ''' handler.
        ''' </summary>
        Private Function HasActiveSurfaceLease(target As Object,
                                               surfaceKind As DRAVOLIOCommandBindingSurfaceKind) As Boolean
            Return Me._surfaceLeases.Any(Function(surfaceLease As DRAVOLIOCommandSurfaceBindingLease) _
                surfaceLease.IsActiveForTarget(target, surfaceKind))
        End Function

        ''' <summary>
        ''' Releases every lease active for the target and kind, not just the first, iterating a
        ''' copy so the loop stays valid while leases are released.
        ''' </summary>
        Private Sub ReleaseOwnedBinding(target As Object,
                                        surfaceKind As DRAVOLIOCommandBindingSurfaceKind)
            If target Is Nothing Then Return

            For Each surfaceLease As DRAVOLIOCommandSurfaceBindingLease In Me._surfaceLeases.ToArray()
                If surfaceLease.IsActiveForTarget(target, surfaceKind) Then surfaceLease.Release()
            Next
        End Sub

        ''' <summary>
        ''' ("  Main  ", "tb1") gives "Main", ("  ", "tb1") gives "tb1", and (Nothing, Nothing)
        ''' gives the empty string. The toolbar, command-bar, palette and menu-bar callers then
        ''' replace that empty string with their own default names.
        ''' </summary>
        Private Shared Function ResolveSourceName(preferred As String, fallback As String) As String
            If Not String.IsNullOrWhiteSpace(preferred) Then Return preferred.Trim()
            Return (If(fallback, String.Empty)).Trim()
        End Function
    End Class

End Namespace
