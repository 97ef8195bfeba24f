' Keeps a process-wide registry of application themes and tracks which one is current. All shared
' state sits behind one lock object, and queries, registration and switching first run lazy
' initialization, which adds three built-in themes and selects the one matching the default id,
' failing if it is absent. Themes are looked up by trimmed id, ignoring case. Registration and
' switching change state under the lock and raise their events only after releasing it, each
' Core-suffixed event before its plain twin. Each Friend member without the Core suffix delegates
' to its Core counterpart.
Option Strict On
Option Explicit On
Imports JalriRex

Namespace JalriRex.Theming

Friend NotInheritable Class ThemeManager
    ''' <summary>
    ''' Must equal, ignoring case, the trimmed Id of one built-in theme; otherwise initialization
    ''' throws and leaves _initialized false.
    ''' </summary>
    Private Const DefaultThemeId As String = "premium-office-dravolio-signature"

    ' =========================================================
    ' EVENTS
    ' =========================================================

    Friend NotInheritable Class CurrentThemeChangedEventArgs
        Inherits EventArgs

        Public Sub New(oldTheme As IAppTheme, newTheme As IAppTheme)
            Me.OldTheme = oldTheme
            Me.NewTheme = newTheme
        End Sub

        Public ReadOnly Property OldTheme As IAppTheme
        Public ReadOnly Property NewTheme As IAppTheme
    End Class

    ''' <summary>
    ''' Each Core event is raised just before its plain counterpart in the same call, on the thread
    ''' that made the change, after the lock is released, so handlers do not run while _gate is
    ''' held.
    ''' </summary>
    Friend Shared Event CurrentChangedCore(newTheme As IAppTheme)
    Friend Shared Event CurrentThemeChangedCore(sender As Object, e As CurrentThemeChangedEventArgs)
    Friend Shared Event ThemeRegisteredCore(theme As IAppTheme)

    Friend Shared Event CurrentChanged(newTheme As IAppTheme)
    Friend Shared Event CurrentThemeChanged(sender As Object, e As CurrentThemeChangedEventArgs)
    Friend Shared Event ThemeRegistered(theme As IAppTheme)

    ' =========================================================
    ' STATE
    ' =========================================================

    Private Shared ReadOnly _gate As New Object()
    ''' <summary>
    ''' Both collections are always updated together; the list keeps registration order for
    ''' GetAllThemes, the dictionary gives case-insensitive lookup by trimmed id.
    ''' </summary>
    Private Shared ReadOnly _themes As New List(Of IAppTheme)()
    Private Shared ReadOnly _byId As New Dictionary(Of String, IAppTheme)(StringComparer.OrdinalIgnoreCase)

    Private Shared _current As IAppTheme = Nothing
    Private Shared _initialized As Boolean = False

    ''' <summary>
    ''' Only shared members are used, so no instance is ever created.
    ''' </summary>
    Private Sub New()
    End Sub

    ' =========================================================
    ' INITIALIZATION
    ' =========================================================

    Friend Shared Sub EnsureInitialized()
        EnsureInitializedCore()
    End Sub

    ''' <summary>
    ''' If initialization throws, the flag stays false and the next call retries; themes added
    ''' before the failure stay registered, and the duplicate check skips them on retry.
    ''' </summary>
    Friend Shared Sub EnsureInitializedCore()
        SyncLock _gate
            If _initialized Then Return
            InitializeCoreLocked()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Caller must hold _gate; the flag is rechecked so a second call does nothing.
    ''' </summary>
    Private Shared Sub InitializeCoreLocked()
        If _initialized Then Return

        Dim themes As IAppTheme() = {
            New PremiumOfficeApp(),
            New GreenOceanApp(),
            New DarkBlueNightSkyApp()
        }

        ' A built-in theme whose id duplicates an earlier one, ignoring case, is silently dropped,
        ' so the first wins; a null theme or blank Id throws instead.
        For Each theme As IAppTheme In themes
            Dim id As String = GetValidatedThemeId(theme)
            If Not _byId.ContainsKey(id) Then
                _themes.Add(theme)
                _byId.Add(id, theme)
            End If
        Next

        Dim defaultTheme As IAppTheme = Nothing
        If Not _byId.TryGetValue(DefaultThemeId, defaultTheme) Then
            Throw New InvalidOperationException($"Default theme '{DefaultThemeId}' is not registered.")
        End If

        _current = defaultTheme
        _initialized = True
    End Sub

    ' =========================================================
    ' CURRENT THEME
    ' =========================================================

    Friend Shared ReadOnly Property Current As IAppTheme
        Get
            Return CurrentCore
        End Get
    End Property

    ''' <summary>
    ''' Initialization happens outside the read lock; the read itself is locked so it sees a
    ''' complete assignment from TryApplyThemeCore.
    ''' </summary>
    Friend Shared ReadOnly Property CurrentCore As IAppTheme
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

    Friend Shared Function HasCurrent() As Boolean
        Return HasCurrentCore()
    End Function

    ''' <summary>
    ''' Also triggers initialization, so it throws rather than returning False when the default
    ''' theme is missing.
    ''' </summary>
    Friend Shared Function HasCurrentCore() As Boolean
        EnsureInitializedCore()

        SyncLock _gate
            Return _current IsNot Nothing
        End SyncLock
    End Function

    ' =========================================================
    ' QUERIES
    ' =========================================================

    Friend Shared Function GetAllThemes() As IReadOnlyList(Of IAppTheme)
        Return GetAllThemesCore()
    End Function

    Friend Shared Function GetAllThemesCore() As IReadOnlyList(Of IAppTheme)
        EnsureInitializedCore()

        SyncLock _gate
            ' Returns an array snapshot, so callers can enumerate it without the lock and cannot
            ' change the registry through it.
            Return _themes.ToArray()
        End SyncLock
    End Function

    Friend Shared Function GetById(id As String) As IAppTheme
        Return GetByIdCore(id)
    End Function

    ''' <summary>
    ''' The id is validated before initialization, so a blank id throws ArgumentException; an
    ''' unknown id returns Nothing. An id with surrounding spaces or different casing still matches.
    ''' </summary>
    Friend Shared Function GetByIdCore(id As String) As IAppTheme
        Dim normalizedId As String = NormalizeThemeIdOrThrow(id)
        EnsureInitializedCore()

        SyncLock _gate
            Dim theme As IAppTheme = Nothing
            If _byId.TryGetValue(normalizedId, theme) Then Return theme
        End SyncLock

        Return Nothing
    End Function

    ' =========================================================
    ' REGISTRATION
    ' =========================================================

    Friend Shared Sub Register(theme As IAppTheme)
        RegisterCore(theme)
    End Sub

    ''' <summary>
    ''' Rejects a duplicate id under the lock with InvalidOperationException; adding a theme never
    ''' changes the current one.
    ''' </summary>
    Friend Shared Sub RegisterCore(theme As IAppTheme)
        If theme Is Nothing Then Throw New ArgumentNullException(NameOf(theme))

        EnsureInitializedCore()

        Dim registeredTheme As IAppTheme = Nothing
        Dim registered As Boolean = False

        SyncLock _gate
            Dim id As String = GetValidatedThemeId(theme)

            If _byId.ContainsKey(id) Then
                Throw New InvalidOperationException($"Theme '{id}' is already registered.")
            End If

            _themes.Add(theme)
            _byId.Add(id, theme)

            registeredTheme = theme
            registered = True
        End SyncLock

        If registered Then
            RaiseEvent ThemeRegisteredCore(registeredTheme)
            RaiseEvent ThemeRegistered(registeredTheme)
        End If
    End Sub

    ''' <summary>
    ''' Same checks and inserts as RegisterCore, but without initializing, locking or raising
    ''' events, so a caller must already hold _gate.
    ''' </summary>
    Private Shared Sub RegisterCoreLocked(theme As IAppTheme)
        If theme Is Nothing Then Throw New ArgumentNullException(NameOf(theme))

        Dim id As String = GetValidatedThemeId(theme)

        If _byId.ContainsKey(id) Then
            Throw New InvalidOperationException($"Theme '{id}' is already registered.")
        End If

        _themes.Add(theme)
        _byId.Add(id, theme)
    End Sub

    ' =========================================================
    ' APPLY
    ' =========================================================

    Friend Shared Function TryApplyTheme(id As String) As Boolean
        Return TryApplyThemeCore(id)
    End Function

    ''' <summary>
    ''' Unlike GetByIdCore, a blank or unknown id returns False instead of throwing. Applying the id
    ''' of the theme already current returns True and raises no events.
    ''' </summary>
    Friend Shared Function TryApplyThemeCore(id As String) As Boolean
        If String.IsNullOrWhiteSpace(id) Then Return False

        EnsureInitializedCore()

        Dim themeId As String = id.Trim()

        Dim oldTheme As IAppTheme = Nothing
        Dim newTheme As IAppTheme = Nothing
        Dim changed As Boolean = False

        SyncLock _gate
            If Not _byId.TryGetValue(themeId, newTheme) Then Return False

            oldTheme = _current

            ' Compares references, so the same instance counts as unchanged.
            If ReferenceEquals(oldTheme, newTheme) Then Return True

            _current = newTheme
            changed = True
        End SyncLock

        If changed Then
            ' One args object is shared by both event kinds; sender is Nothing because the events
            ' are shared.
            Dim args As New CurrentThemeChangedEventArgs(oldTheme, newTheme)

            RaiseEvent CurrentChangedCore(newTheme)
            RaiseEvent CurrentThemeChangedCore(Nothing, args)

            RaiseEvent CurrentChanged(newTheme)
            RaiseEvent CurrentThemeChanged(Nothing, args)
        End If

        Return True
    End Function

    ' =========================================================
    ' VALIDATION HELPERS
    ' =========================================================

    Private Shared Function NormalizeThemeIdOrThrow(id As String) As String
        If String.IsNullOrWhiteSpace(id) Then
            Throw New ArgumentException("Theme id cannot be null, empty, or whitespace.", NameOf(id))
        End If

        Return id.Trim()
    End Function

    ''' <summary>
    ''' The theme's own Id is trimmed and must not be null, empty or whitespace, else
    ''' ArgumentException.
    ''' </summary>
    Private Shared Function GetValidatedThemeId(theme As IAppTheme) As String
        If theme Is Nothing Then Throw New ArgumentNullException(NameOf(theme))
        Return NormalizeThemeIdOrThrow(theme.Id)
    End Function

End Class

End Namespace
