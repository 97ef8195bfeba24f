Option Explicit On
Option Strict On

Namespace ZenleNor.Theming

    ''' <summary>
    ''' Process-wide theme registry. All mutable state is Shared and is read or written only while
    ''' holding _gate.
    ''' </summary>
    Friend NotInheritable Class ThemeManager
        Private Shared ReadOnly _gate As New Object()

        Private Const DefaultThemeId As String = "premium-office-dravolio-signature"

        Private Shared ReadOnly _themes As New List(Of IMASAppTheme)()
        ''' <summary>
        ''' _themes keeps registration order and _byId gives ordinal, case-insensitive lookup, so
        ''' "Night" and "NIGHT" are the same id. Both are always updated together under _gate.
        ''' </summary>
        Private Shared ReadOnly _byId As New Dictionary(Of String, IMASAppTheme)(StringComparer.OrdinalIgnoreCase)

        Private Shared _current As IMASAppTheme = Nothing
        Private Shared _initialized As Boolean = False

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Raised after the current app theme changes.
        ''' </summary>
        Friend Shared Event CurrentChanged(newTheme As IMASAppTheme)
        ''' <summary>
        ''' Each Core event is raised just before its public counterpart, on the caller's thread,
        ''' after _gate has been released.
        ''' </summary>
        Friend Shared Event CurrentChangedCore(newTheme As IMASAppTheme)

        ''' <summary>
        ''' Raised only when the currently active app theme changes.
        ''' </summary>
        Friend Shared Event CurrentThemeChanged(sender As Object, e As CurrentThemeChangedEventArgs)
        Friend Shared Event CurrentThemeChangedCore(sender As Object, e As CurrentThemeChangedEventArgs)

        ''' <summary>
        ''' Raised after a new app theme is registered.
        ''' </summary>
        Friend Shared Event ThemeRegistered(theme As IMASAppTheme)
        Friend Shared Event ThemeRegisteredCore(theme As IMASAppTheme)

        ''' <summary>
        ''' Ensures the manager is initialized exactly once with all built-in app themes registered
        ''' and the default theme applied as current.
        ''' </summary>
        Friend Shared Sub EnsureInitialized()
            EnsureInitializedCore()
        End Sub

        ''' <summary>
        ''' Performs the real work for app-theme initialization.
        ''' </summary>
        Friend Shared Sub EnsureInitializedCore()
            SyncLock _gate
                If _initialized Then Exit Sub
                InitializeCoreLocked()
            End SyncLock
        End Sub

        Private Shared Sub InitializeCoreLocked()
            ' Checked again because this must run under _gate. Another thread may have finished
            ' initialization between the unlocked caller and here.
            If _initialized Then Exit Sub

            ' Register built-in app themes here.
            Dim themes As IMASAppTheme() = New IMASAppTheme() {
                New DRAVOLIOPremiumOfficeApp(),
                New DRAVOLIOGreenOceanApp(),
                New DRAVOLIODarkBlueNightSkyApp()
            }

            For Each theme In themes
                Dim id As String = GetValidatedThemeId(theme)

                ' A built-in whose id is already taken is skipped silently and the first one wins.
                ' Register throws for the same case.
                If Not _byId.ContainsKey(id) Then
                    _themes.Add(theme)
                    _byId.Add(id, theme)
                End If
            Next

            Dim defaultTheme As IMASAppTheme = Nothing
            ' The default must be one of the built-ins. If it is missing, _initialized stays
            ' False, so every later call retries initialization and throws again.
            If Not _byId.TryGetValue(DefaultThemeId, defaultTheme) Then
                Throw New InvalidOperationException($"Default theme '{DefaultThemeId}' is not registered.")
            End If

            ' The initial theme is set directly, so no CurrentChanged or CurrentThemeChanged event
            ' is raised for it.
            _current = defaultTheme
            _initialized = True
        End Sub

        ''' <summary>
        ''' Gets the current app theme.
        ''' </summary>
        Friend Shared ReadOnly Property Current As IMASAppTheme
            Get
                Return CurrentCore
            End Get
        End Property

        ''' <summary>
        ''' Provides the core implementation for the current app theme.
        ''' </summary>
        Friend Shared ReadOnly Property CurrentCore As IMASAppTheme
            Get
                EnsureInitializedCore()

                SyncLock _gate
                    If _current Is Nothing Then
                        Throw New InvalidOperationException("No current theme is active.")
                    End If

                    Return _current
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' Pure layer wrapper for current-theme availability.
        ''' </summary>
        Friend Shared Function HasCurrent() As Boolean
            Return HasCurrentCore()
        End Function

        ''' <summary>
        ''' Pure-core implementation for current-theme availability.
        ''' </summary>
        Friend Shared Function HasCurrentCore() As Boolean
            EnsureInitializedCore()

            SyncLock _gate
                Return _current IsNot Nothing
            End SyncLock
        End Function

        ''' <summary>
        ''' Gets all registered app themes.
        ''' </summary>
        Friend Shared Function GetAllThemes() As IReadOnlyList(Of IMASAppTheme)
            Return GetAllThemesCore()
        End Function

        ''' <summary>
        ''' Provides the core implementation for retrieving all registered app themes.
        ''' </summary>
        Friend Shared Function GetAllThemesCore() As IReadOnlyList(Of IMASAppTheme)
            EnsureInitializedCore()

            SyncLock _gate
                ' Returns a copy, so callers cannot change the registry and later registrations do
                ' not appear in a list already returned.
                Return _themes.ToArray()
            End SyncLock
        End Function

        ''' <summary>
        ''' Gets a registered app theme by id, or Nothing when not found.
        ''' </summary>
        Friend Shared Function GetById(id As String) As IMASAppTheme
            Return GetByIdCore(id)
        End Function

        ''' <summary>
        ''' Provides the core implementation for retrieving an app theme by id.
        ''' </summary>
        Friend Shared Function GetByIdCore(id As String) As IMASAppTheme
            ' A blank id throws ArgumentException, even before initialization. An unknown id
            ' returns Nothing. TryApplyTheme returns False for both.
            Dim normalizedId As String = NormalizeThemeIdOrThrow(id)

            EnsureInitializedCore()

            SyncLock _gate
                Dim theme As IMASAppTheme = Nothing
                If _byId.TryGetValue(normalizedId, theme) Then
                    Return theme
                End If
            End SyncLock

            Return Nothing
        End Function

        ''' <summary>
        ''' Pure layer wrapper for theme registration.
        ''' </summary>
        Friend Shared Sub Register(theme As IMASAppTheme)
            RegisterCore(theme)
        End Sub

        ''' <summary>
        ''' Provides the core implementation for registering an app theme.
        ''' </summary>
        Friend Shared Sub RegisterCore(theme As IMASAppTheme)
            If theme Is Nothing Then
                Throw New ArgumentNullException(NameOf(theme))
            End If

            ' Initialization runs first so built-ins always hold their ids. Registering a theme
            ' whose id matches a built-in throws.
            EnsureInitializedCore()

            Dim registeredTheme As IMASAppTheme = Nothing
            Dim raise As Boolean = False

            SyncLock _gate
                ' GetValidatedThemeId throws ArgumentException for a blank theme id before
                ' anything is added, so a failed call leaves the registry unchanged.
                Dim id As String = GetValidatedThemeId(theme)

                If _byId.ContainsKey(id) Then
                    Throw New InvalidOperationException($"Theme '{id}' is already registered.")
                End If

                _themes.Add(theme)
                _byId.Add(id, theme)
                registeredTheme = theme
                raise = True
            End SyncLock

            ' Events are raised after the lock is released, so handlers run without holding _gate
            ' and do not block other threads.
            If raise Then
                RaiseEvent ThemeRegisteredCore(registeredTheme)
                RaiseEvent ThemeRegistered(registeredTheme)
            End If
        End Sub

        Private Shared Sub RegisterCoreLocked(theme As IMASAppTheme)
            If theme Is Nothing Then
                Throw New ArgumentNullException(NameOf(theme))
            End If

            Dim id As String = GetValidatedThemeId(theme)

            If _byId.ContainsKey(id) Then
                Throw New InvalidOperationException($"Theme '{id}' is already registered.")
            End If

            _themes.Add(theme)
            _byId.Add(id, theme)
        End Sub

        ''' <summary>
        ''' Pure layer wrapper for theme application.
        ''' </summary>
        Friend Shared Function TryApplyTheme(id As String) As Boolean
            Return TryApplyThemeCore(id)
        End Function

        ''' <summary>
        ''' Provides the core implementation for applying a theme and raising the current-theme-changed events.
        ''' </summary>
        Friend Shared Function TryApplyThemeCore(id As String) As Boolean
            ' Unlike GetById, a blank id reports False instead of throwing.
            If String.IsNullOrWhiteSpace(id) Then Return False

            EnsureInitializedCore()

            ' The lookup ignores case, so " NIGHT " selects the theme registered as "night".
            Dim normalizedId As String = id.Trim()
            Dim oldTheme As IMASAppTheme = Nothing
            Dim newTheme As IMASAppTheme = Nothing
            Dim raise As Boolean = False

            SyncLock _gate
                If Not _byId.TryGetValue(normalizedId, newTheme) Then
                    Return False
                End If

                oldTheme = _current

                ' Applying the theme that is already current succeeds but raises no events.
                If ReferenceEquals(oldTheme, newTheme) Then
                    Return True
                End If

                _current = newTheme
                raise = True
            End SyncLock

            If raise Then
                ' All four events receive the same theme, and both EventArgs events get the same
                ' instance. The sender is Nothing because these are Shared events.
                Dim e As New CurrentThemeChangedEventArgs(oldTheme, newTheme)
                RaiseEvent CurrentChangedCore(newTheme)
                RaiseEvent CurrentThemeChangedCore(Nothing, e)
                RaiseEvent CurrentChanged(newTheme)
                RaiseEvent CurrentThemeChanged(Nothing, e)
            End If

            Return True
        End Function

        ''' <summary>
        ''' Fixed pair of the previous and new themes. OldTheme is the theme that was current just
        ''' before the switch.
        ''' </summary>
        Friend NotInheritable Class CurrentThemeChangedEventArgs
            Inherits EventArgs

            Private _OldTheme As IMASAppTheme
            Private _NewTheme As IMASAppTheme

            Friend Sub New(oldTheme As IMASAppTheme, newTheme As IMASAppTheme)
                _OldTheme = oldTheme
                _NewTheme = newTheme
            End Sub

            Friend ReadOnly Property OldTheme As IMASAppTheme
                Get
                    Return _OldTheme
                End Get
            End Property

            Friend ReadOnly Property NewTheme As IMASAppTheme
                Get
                    Return _NewTheme
                End Get
            End Property
        End Class

        Private Shared Function NormalizeThemeIdOrThrow(id As String) As String
            If String.IsNullOrWhiteSpace(id) Then
                Throw New ArgumentException("Theme id cannot be null, empty, or whitespace.", NameOf(id))
            End If

            Return id.Trim()
        End Function

        Private Shared Function GetValidatedThemeId(theme As IMASAppTheme) As String
            If theme Is Nothing Then
                Throw New ArgumentNullException(NameOf(theme))
            End If

            Return NormalizeThemeIdOrThrow(theme.Id)
        End Function

    End Class

End Namespace
