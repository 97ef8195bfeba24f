' Forwards theme lookup, selection and registration for a window to the global
' DRAVOLIOApplicationTheme. After a successful selection, or on an explicit Refresh, it
' invalidates its own root host's theme host. Exceptions from that invalidation are handed to the
' exception silencer and are not rethrown. Registering a theme does not invalidate anything.
Imports ZenleNor.Diagnostics
Imports ZenleNor.Host
Imports ZenleNor.Theming

Namespace ZenleNor.Application

    ''' <summary>
    ''' Window-facing view of the global application theme. Theme state lives in
    ''' DRAVOLIOApplicationTheme, and this object only adds invalidation of its own root host.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOApplicationWindowTheme

        Private ReadOnly _rootHost As DRAVOLIOSkiaRootHost

        Friend Sub New(rootHost As DRAVOLIOSkiaRootHost)
            If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))
            _rootHost = rootHost
        End Sub

        ''' <summary>
        ''' The Obsolete attribute has its error flag set, so any code that references this property
        ''' fails to compile.
        ''' </summary>
        <Obsolete("Advanced raw ThemeHost access. Prefer Current/CurrentId/GetAll/TryUse/Use/Refresh on DRAVOLIOApplicationWindow.Theme for normal SDK code.", True)>
        Friend ReadOnly Property AdvancedThemeHost As ThemeHost
            Get
                Return _rootHost.ThemeHostCore
            End Get
        End Property

        Public ReadOnly Property Scope As DRAVOLIOApplicationThemeScope
            Get
                ' Always the global application scope; the theme is never scoped per window here.
                Return DRAVOLIOApplicationThemeScope.GlobalApplication
            End Get
        End Property

        Public ReadOnly Property IsGlobalApplicationTheme As Boolean
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property Current As IMASAppTheme
            Get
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

        Public Function GetAll() As IReadOnlyList(Of IMASAppTheme)
            Return DRAVOLIOApplicationTheme.GetAllCore()
        End Function

        Public Function GetById(id As String) As IMASAppTheme
            Return DRAVOLIOApplicationTheme.GetByIdCore(id)
        End Function

        Public Function TryUse(id As String) As Boolean
            Dim succeeded = DRAVOLIOApplicationTheme.TryUseCore(id)
            ' Invalidates only this window's host; other windows are not invalidated by this
            ' object.
            If succeeded Then RefreshWindowTheme()
            Return succeeded
        End Function

        Public Sub Use(id As String)
            ' Null, empty and whitespace ids are rejected with ArgumentException before any lookup
            ' is tried.
            If String.IsNullOrWhiteSpace(id) Then Throw New ArgumentException("Theme id cannot be null, empty, or whitespace.", NameOf(id))
            ' Any false result from TryUse becomes an InvalidOperationException.
            If Not TryUse(id) Then Throw New InvalidOperationException("Theme '" & id & "' is not registered.")
        End Sub

        ''' <summary>
        ''' Same as TryUse, since every selection is already global.
        ''' </summary>
        Public Function TryUseGlobally(id As String) As Boolean
            Return TryUse(id)
        End Function

        Public Sub UseGlobally(id As String)
            Use(id)
        End Sub

        ''' <summary>
        ''' The new theme is not selected, and nothing is invalidated.
        ''' </summary>
        Public Sub Register(theme As IMASAppTheme)
            DRAVOLIOApplicationTheme.RegisterCore(theme)
        End Sub

        Public Sub Refresh()
            RefreshWindowTheme()
        End Sub

        Private Sub RefreshWindowTheme()
            ' Does nothing once the host is disposed, so theme changes after window close are
            ' harmless.
            If _rootHost Is Nothing OrElse _rootHost.IsDisposed Then Return

            Try
                If _rootHost.ThemeHostCore IsNot Nothing Then _rootHost.ThemeHostCore.Invalidate()
            Catch ex As Exception
                ' Failures are passed to the silencer under the DiagnosticOnly category and are
                ' not rethrown, so a failed invalidation never undoes a successful TryUse.
                DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    Nothing,
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    NameOf(RefreshWindowTheme),
                    "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Application\Facade\DRAVOLIOApplicationWindowTheme.vb",
                    147)
            End Try
        End Sub

    End Class

End Namespace
