' Per-window theme facade. Lookups, registration and switching all go through the shared
' DRAVOLIOApplicationTheme, while repainting acts only on this window's root host. A successful
' switch through TryUse or Use triggers a repaint of this window. Register does not trigger one,
' and Refresh forces one without changing the theme.
Imports JalriRex.Diagnostics
Imports JalriRex.Host
Imports JalriRex.Theming

Namespace JalriRex.Application
    ''' <summary>
    ''' Window-level view of theme state. Lookups, registration and switching go through
    ''' DRAVOLIOApplicationTheme, while repainting acts only on this window's root host.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOApplicationWindowTheme
        Private ReadOnly _rootHost As DRAVOLIOSkiaRootHost

        Friend Sub New(rootHost As DRAVOLIOSkiaRootHost)
            If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))
            _rootHost = rootHost
        End Sub

        <Obsolete("Advanced raw ThemeHost access. Prefer Current/CurrentId/GetAll/TryUse/Use/Refresh on DRAVOLIOApplicationWindow.Theme for normal SDK code.")>
        Friend ReadOnly Property AdvancedThemeHost As ThemeHost
            Get
                Return _rootHost.ThemeHostCore
            End Get
        End Property

        Public ReadOnly Property Current As IAppTheme
            Get
                ' Reads the shared current theme, not a per-window copy, so every window's facade
                ' reports the same value.
                Return DRAVOLIOApplicationTheme.CurrentCore
            End Get
        End Property

        Public ReadOnly Property CurrentId As String
            Get
                Return DRAVOLIOApplicationTheme.CurrentIdCore
            End Get
        End Property

        Public ReadOnly Property CurrentDisplayName As String
            Get
                Return DRAVOLIOApplicationTheme.CurrentDisplayNameCore
            End Get
        End Property

        Public Function GetAll() As IReadOnlyList(Of IAppTheme)
            Return DRAVOLIOApplicationTheme.GetAllCore()
        End Function

        Public Function GetById(id As String) As IAppTheme
            Return DRAVOLIOApplicationTheme.GetByIdCore(id)
        End Function

        Public Function TryUse(id As String) As Boolean
            ' This window is repainted only when the shared call reports a change. When it returns
            ' False, nothing is invalidated.
            Dim changed = DRAVOLIOApplicationTheme.TryUseCore(id)
            If changed Then RefreshWindowTheme()
            Return changed
        End Function

        Public Sub Use(id As String)
            ' Blank ids are rejected here before any lookup. TryUse itself passes such ids on
            ' unchecked.
            If String.IsNullOrWhiteSpace(id) Then
                Throw New ArgumentException("Theme id cannot be null, empty, or whitespace.", NameOf(id))
            End If
            ' Throws whenever TryUse returns False, using a message that names the id.
            If Not TryUse(id) Then
                Throw New InvalidOperationException("Theme '" & id & "' is not registered.")
            End If
        End Sub

        Public Sub Register(theme As IAppTheme)
            ' Registration changes only the shared theme list. Nothing is repainted until a theme
            ' is selected or Refresh is called.
            DRAVOLIOApplicationTheme.RegisterCore(theme)
        End Sub

        Public Sub Refresh()
            RefreshWindowTheme()
        End Sub

        Private Sub RefreshWindowTheme()
            ' Does nothing once the root host is disposed. The two steps sit in separate Try
            ' blocks so that a failed theme-host invalidation still lets the window repaint
            ' request go through.
            If _rootHost IsNot Nothing AndAlso Not _rootHost.IsDisposed Then
                Try
                    If _rootHost.ThemeHostCore IsNot Nothing Then
                        _rootHost.ThemeHostCore.Invalidate()
                    End If
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex)
                End Try
                Try
                    _rootHost.RequestInvalidate()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex)
                End Try
            End If
        End Sub
    End Class
End Namespace
