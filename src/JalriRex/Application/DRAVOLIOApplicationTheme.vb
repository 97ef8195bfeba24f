' Exposes the process-wide theme state through instances that all share the same static storage.
' The public members forward to Shared Core members, and those forward to ThemeManager after
' rejecting blank ids and null themes. The three custom events do not keep handlers of their own.
' Each subscriber delegate is wrapped in an adapter of ThemeManager's core delegate type and
' attached to the matching ThemeManager core event. A shared dictionary per event, guarded by one
' lock, remembers which adapter belongs to which subscriber so that it can be detached later.
Imports JalriRex.Theming
Namespace JalriRex.Application

    ''' <summary>
    ''' Public facade over the process-wide application theme state.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOApplicationTheme

        ''' <summary>
        ''' A single lock shared by all three adapter maps, so add and remove on any event never run
        ''' at the same time.
        ''' </summary>
        Private Shared ReadOnly _syncRoot As New Object()
        ''' <summary>
        ''' Maps each subscriber to the exact adapter instance attached to
        ''' ThemeManager.CurrentChangedCore. Unsubscribing needs that same instance, because a newly
        ''' built lambda would not compare equal to it. The map is Shared, so it is common to every
        ''' instance of this class.
        ''' </summary>
        Private Shared ReadOnly _currentChangedAdapters As New System.Collections.Generic.Dictionary(Of System.Action(Of IAppTheme), ThemeManager.CurrentChangedCoreEventHandler)()
        Private Shared ReadOnly _currentThemeChangedAdapters As New System.Collections.Generic.Dictionary(Of EventHandler(Of JalriRexChangedEventArgs), ThemeManager.CurrentThemeChangedCoreEventHandler)()
        Private Shared ReadOnly _themeRegisteredAdapters As New System.Collections.Generic.Dictionary(Of System.Action(Of IAppTheme), ThemeManager.ThemeRegisteredCoreEventHandler)()

        ''' <summary>
        ''' Friend constructor: SDK callers receive an instance and cannot create one, yet any
        ''' instance reads and writes the same static state.
        ''' </summary>
        Friend Sub New()
        End Sub

        ''' <summary>
        ''' Notifications arrive only through the adapters attached to ThemeManager. Subscribing the
        ''' same delegate a second time, even through another instance, is ignored rather than
        ''' stacked, because the map is keyed on delegate equality.
        ''' </summary>
        Public Custom Event CurrentChanged As System.Action(Of IAppTheme)
            AddHandler(value As System.Action(Of IAppTheme))
                If value Is Nothing Then Return
                SyncLock _syncRoot
                    ' A duplicate subscription returns here, so ThemeManager never holds two
                    ' adapters for one subscriber.
                    If _currentChangedAdapters.ContainsKey(value) Then Return
                    ' The adapter captures the caller's delegate and is invoked by ThemeManager
                    ' outside this lock.
                    Dim adapter As ThemeManager.CurrentChangedCoreEventHandler =
                        Sub(newTheme As IAppTheme)
                            value.Invoke(newTheme)
                        End Sub
                    _currentChangedAdapters(value) = adapter
                    AddHandler ThemeManager.CurrentChangedCore, adapter
                End SyncLock
            End AddHandler
            RemoveHandler(value As System.Action(Of IAppTheme))
                If value Is Nothing Then Return
                SyncLock _syncRoot
                    Dim adapter As ThemeManager.CurrentChangedCoreEventHandler = Nothing
                    ' Removal succeeds only for a delegate equal to one that was added. An unknown
                    ' or already removed delegate returns here and changes nothing.
                    If Not _currentChangedAdapters.TryGetValue(value, adapter) Then Return
                    RemoveHandler ThemeManager.CurrentChangedCore, adapter
                    _currentChangedAdapters.Remove(value)
                End SyncLock
            End RemoveHandler
            RaiseEvent(newTheme As IAppTheme)
            End RaiseEvent
        End Event

        ''' <summary>
        ''' Follows the same adapter scheme as CurrentChanged, but also converts ThemeManager's
        ''' event arguments into the public JalriRexChangedEventArgs type.
        ''' </summary>
        Public Custom Event CurrentThemeChanged As EventHandler(Of JalriRexChangedEventArgs)
            AddHandler(value As EventHandler(Of JalriRexChangedEventArgs))
                If value Is Nothing Then Return
                SyncLock _syncRoot
                    If _currentThemeChangedAdapters.ContainsKey(value) Then Return
                    Dim adapter As ThemeManager.CurrentThemeChangedCoreEventHandler =
                        Sub(sender As Object, e As ThemeManager.CurrentThemeChangedEventArgs)
                            ' When ThemeManager passes Nothing for e, the subscriber still
                            ' receives an args object, with both the old and the new theme set to
                            ' Nothing.
                            Dim args As New JalriRexChangedEventArgs(If(e Is Nothing, Nothing, e.OldTheme),
                                                                     If(e Is Nothing, Nothing, e.NewTheme))
                            value.Invoke(sender, args)
                        End Sub
                    _currentThemeChangedAdapters(value) = adapter
                    AddHandler ThemeManager.CurrentThemeChangedCore, adapter
                End SyncLock
            End AddHandler
            RemoveHandler(value As EventHandler(Of JalriRexChangedEventArgs))
                If value Is Nothing Then Return
                SyncLock _syncRoot
                    Dim adapter As ThemeManager.CurrentThemeChangedCoreEventHandler = Nothing
                    If Not _currentThemeChangedAdapters.TryGetValue(value, adapter) Then Return
                    RemoveHandler ThemeManager.CurrentThemeChangedCore, adapter
                    _currentThemeChangedAdapters.Remove(value)
                End SyncLock
            End RemoveHandler
            RaiseEvent(sender As Object, e As JalriRexChangedEventArgs)
            End RaiseEvent
        End Event

        ''' <summary>
        ''' Follows the same adapter scheme as CurrentChanged, attached to
        ''' ThemeManager.ThemeRegisteredCore.
        ''' </summary>
        Public Custom Event ThemeRegistered As System.Action(Of IAppTheme)
            AddHandler(value As System.Action(Of IAppTheme))
                If value Is Nothing Then Return
                SyncLock _syncRoot
                    If _themeRegisteredAdapters.ContainsKey(value) Then Return
                    Dim adapter As ThemeManager.ThemeRegisteredCoreEventHandler =
                        Sub(theme As IAppTheme)
                            value.Invoke(theme)
                        End Sub
                    _themeRegisteredAdapters(value) = adapter
                    AddHandler ThemeManager.ThemeRegisteredCore, adapter
                End SyncLock
            End AddHandler
            RemoveHandler(value As System.Action(Of IAppTheme))
                If value Is Nothing Then Return
                SyncLock _syncRoot
                    Dim adapter As ThemeManager.ThemeRegisteredCoreEventHandler = Nothing
                    If Not _themeRegisteredAdapters.TryGetValue(value, adapter) Then Return
                    RemoveHandler ThemeManager.ThemeRegisteredCore, adapter
                    _themeRegisteredAdapters.Remove(value)
                End SyncLock
            End RemoveHandler
            RaiseEvent(theme As IAppTheme)
            End RaiseEvent
        End Event

        Friend Shared ReadOnly Property CurrentCore As IAppTheme
            Get
                Return ThemeManager.CurrentCore
            End Get
        End Property

        ''' <summary>
        ''' Returns String.Empty rather than Nothing when no theme is current, so callers can
        ''' compare the result without a null check.
        ''' </summary>
        Friend Shared ReadOnly Property CurrentIdCore As String
            Get
                Dim currentThemeValue As IAppTheme = CurrentCore
                If currentThemeValue Is Nothing Then
                    Return String.Empty
                End If
                Return currentThemeValue.Id
            End Get
        End Property

        ''' <summary>
        ''' Same fallback as CurrentIdCore: String.Empty when no theme is current.
        ''' </summary>
        Friend Shared ReadOnly Property CurrentDisplayNameCore As String
            Get
                Dim currentThemeValue As IAppTheme = CurrentCore
                If currentThemeValue Is Nothing Then
                    Return String.Empty
                End If
                Return currentThemeValue.DisplayName
            End Get
        End Property

        Friend Shared Function GetAllCore() As System.Collections.Generic.IReadOnlyList(Of IAppTheme)
            Return ThemeManager.GetAllThemesCore()
        End Function

        ''' <summary>
        ''' A null, empty or whitespace id returns Nothing without ThemeManager being queried.
        ''' </summary>
        Friend Shared Function GetByIdCore(id As String) As IAppTheme
            If String.IsNullOrWhiteSpace(id) Then
                Return Nothing
            End If
            Return ThemeManager.GetByIdCore(id)
        End Function

        ''' <summary>
        ''' A blank id reports False without ThemeManager being called. Any other id returns
        ''' whatever ThemeManager.TryApplyThemeCore reports.
        ''' </summary>
        Friend Shared Function TryUseCore(id As String) As Boolean
            If String.IsNullOrWhiteSpace(id) Then
                Return False
            End If
            Return ThemeManager.TryApplyThemeCore(id)
        End Function

        ''' <summary>
        ''' The throwing form of TryUseCore.
        ''' </summary>
        Friend Shared Sub UseCore(id As String)
            ' This check runs first so that a blank id raises ArgumentException. Without it,
            ' TryUseCore would return False and the caller would receive the
            ' InvalidOperationException meant for other ids.
            If String.IsNullOrWhiteSpace(id) Then
                Throw New ArgumentException("Theme id cannot be null, empty, or whitespace.", NameOf(id))
            End If

            ' Any False from TryUseCore turns into InvalidOperationException that names the id.
            If Not TryUseCore(id) Then
                Throw New InvalidOperationException("Theme '" & id & "' is not registered.")
            End If
        End Sub

        ''' <summary>
        ''' A null theme throws here and never reaches ThemeManager.RegisterCore.
        ''' </summary>
        Friend Shared Sub RegisterCore(theme As IAppTheme)
            If theme Is Nothing Then
                Throw New ArgumentNullException(NameOf(theme))
            End If

            ThemeManager.RegisterCore(theme)
        End Sub

        ''' <summary>
        ''' Public instance members from here on simply forward to the Shared Core members above, so
        ''' every instance observes the same current theme and registry.
        ''' </summary>
        Public ReadOnly Property Current As IAppTheme
            Get
                Return CurrentCore
            End Get
        End Property

        Public ReadOnly Property CurrentId As String
            Get
                Return CurrentIdCore
            End Get
        End Property

        Public ReadOnly Property CurrentDisplayName As String
            Get
                Return CurrentDisplayNameCore
            End Get
        End Property

        Public Function GetAll() As System.Collections.Generic.IReadOnlyList(Of IAppTheme)
            Return GetAllCore()
        End Function

        Public Function GetById(id As String) As IAppTheme
            Return GetByIdCore(id)
        End Function

        Public Function TryUse(id As String) As Boolean
            Return TryUseCore(id)
        End Function

        Public Sub Use(id As String)
            UseCore(id)
        End Sub

        Public Sub Register(theme As IAppTheme)
            RegisterCore(theme)
        End Sub

    End Class

End Namespace
