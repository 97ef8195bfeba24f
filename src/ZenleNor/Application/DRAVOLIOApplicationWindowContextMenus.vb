' Wraps a context-menu coordinator created for a root host and passes menu registrations, command
' handlers, clearing and closing straight through to it. Register and the command hooks return the
' same instance so calls can be chained, and they throw once the object is disposed, while Clear
' and Close quietly do nothing then. Dispose sets the disposed flag before disposing the
' coordinator, so every later call sees the disposed state even if that disposal fails.
Option Strict On
Option Explicit On

Imports System
Imports ZenleNor.Components.ContextMenu
Imports ZenleNor.Components.DropDownMenu
Imports ZenleNor.Controls
Imports ZenleNor.Diagnostics
Imports ZenleNor.Host

Namespace ZenleNor.Application

    ''' <summary>
    ''' Public context-menu facade exposed by <see cref="DRAVOLIOApplicationWindow.ContextMenus"/>.
    ''' </summary>
    ''' <remarks>
    ''' The facade keeps advanced coordinator details internal while delegating to the
    ''' existing multi-scope context-menu coordinator.
    ''' </remarks>
    Public NotInheritable Class DRAVOLIOApplicationWindowContextMenus
        Implements IDisposable

        ''' <summary>
        ''' Owner key handed to the coordinator factory; every instance passes this same value.
        ''' </summary>
        Private Const DefaultOwnerKey As String = "DRAVOLIO.Application.ContextMenus"

        Private ReadOnly _coordinator As DRAVOLIOContextMenuCoordinator
        ''' <summary>
        ''' Set once by Dispose and never cleared; every public member checks it.
        ''' </summary>
        Private _disposed As Boolean

        Friend Sub New(rootHost As DRAVOLIOSkiaRootHost)
            If rootHost Is Nothing Then
                Throw New ArgumentNullException(NameOf(rootHost))
            End If

            ' The host's RequestInvalidate method is passed as the callback the coordinator can
            ' use to ask for a repaint.
            _coordinator = DRAVOLIOContextMenuService.CreateCore(
                rootHost,
                AddressOf rootHost.RequestInvalidate,
                DefaultOwnerKey)
        End Sub

        ''' <summary>
        ''' Adds a scope under the normalized key, for the given logical region, whose menu is built
        ''' by the callback. A null callback throws, but a null or blank key is accepted and
        ''' replaced by a default scope name.
        ''' </summary>
        Public Function Register(key As String, regionLogical As SkiaSharp.SKRect, buildMenu As Action(Of DRAVOLIODropDownMenuBuilder)) As DRAVOLIOApplicationWindowContextMenus
            ThrowIfDisposed()
            If buildMenu Is Nothing Then Throw New ArgumentNullException(NameOf(buildMenu))

            _coordinator.AddScope(NormalizeKey(key), regionLogical, buildMenu)
            Return Me
        End Function

        Public Function OnCommand(handler As Action(Of String)) As DRAVOLIOApplicationWindowContextMenus
            ThrowIfDisposed()
            ' A null handler is ignored instead of rejected, and the same instance is still
            ' returned for chaining.
            If handler Is Nothing Then Return Me

            ' Adapts the string-only handler to the coordinator's two-argument callback, dropping
            ' the sender.
            _coordinator.OnCommandInvoked(Sub(sender As DRAVOLIOContextMenuCoordinator, commandId As String) handler(commandId))
            Return Me
        End Function

        Friend Function OnCommandInvoked(handler As EventHandler(Of DRAVOLIOContextMenuCommandEventArgs)) As DRAVOLIOApplicationWindowContextMenus
            ThrowIfDisposed()
            If handler Is Nothing Then Return Me
            _coordinator.OnCommandInvoked(handler)
            Return Me
        End Function

        Public Sub Clear()
            ' Unlike Register, does nothing after disposal instead of throwing.
            If _disposed Then Return
            _coordinator.ClearScopes()
        End Sub

        Public Sub Close()
            If _disposed Then Return
            _coordinator.Close()
        End Sub

        Friend ReadOnly Property CoordinatorCore As DRAVOLIOContextMenuCoordinator
            Get
                Return _coordinator
            End Get
        End Property

        Private Shared Function NormalizeKey(key As String) As String
            ' Null becomes empty and surrounding spaces are trimmed: "  Files " gives "Files",
            ' while null or "   " trims to length 0 and yields "ContextMenuScope".
            Dim resolved As String = If(key, String.Empty).Trim()
            If resolved.Length = 0 Then Return "ContextMenuScope"
            Return resolved
        End Function

        Private Sub ThrowIfDisposed()
            If _disposed Then Throw New ObjectDisposedException(NameOf(DRAVOLIOApplicationWindowContextMenus))
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            ' The flag is set first, so a repeat call, or one made while the coordinator is being
            ' disposed, returns at once.
            _disposed = True
            Try
                _coordinator.Dispose()
            Catch ex As Exception
                ' A failure while disposing the coordinator is swallowed as diagnostic-only, so it
                ' does not escape Dispose.
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, Nothing, DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            End Try
        End Sub

    End Class

End Namespace
