' Wraps a context-menu coordinator created for a root host. It offers a chainable API for
' registering menu scopes over logical-space regions and for subscribing to command invocations.
' The coordinator is built with a fixed owner key and a callback that asks the root host to
' repaint. Registration and handler methods throw once the wrapper is disposed, while Clear and
' Close quietly do nothing then. Dispose disposes the coordinator once and swallows anything it
' throws.
Option Strict On
Option Explicit On

Imports System.Windows.Forms
Imports JalriRex.Components.ContextMenu
Imports JalriRex.Components.DropDownMenu
Imports JalriRex.Controls
Imports JalriRex.Diagnostics
Imports JalriRex.Host
Imports SkiaSharp

Namespace JalriRex.Application
    Public NotInheritable Class DRAVOLIOApplicationWindowContextMenus
        Implements IDisposable

        Private Const DefaultOwnerKey As String = "DRAVOLIO.Application.ContextMenus"

        Private ReadOnly _coordinator As DRAVOLIOContextMenuCoordinator
        Private _disposed As Boolean

        Friend Sub New(rootHost As DRAVOLIOSkiaRootHost)
            If rootHost Is Nothing Then
                Throw New ArgumentNullException(NameOf(rootHost))
            End If

            ' The lambda captures rootHost so the coordinator can trigger a repaint of that host
            ' without holding a separate reference to it.
            _coordinator = DRAVOLIOContextMenuService.CreateCore(
                rootHost,
                Sub()
                    rootHost.RequestInvalidate()
                End Sub,
                DefaultOwnerKey)
        End Sub

        ''' <summary>
        ''' Returns this instance so registrations and handlers can be chained. A blank or Nothing
        ''' key is replaced via NormalizeKey, and buildMenu is required.
        ''' </summary>
        Public Function Register(
            key As String,
            regionLogical As SKRect,
            buildMenu As Action(Of DropDownMenuBuilder)) As DRAVOLIOApplicationWindowContextMenus

            ThrowIfDisposed()

            If buildMenu Is Nothing Then
                Throw New ArgumentNullException(NameOf(buildMenu))
            End If

            _coordinator.AddScope(NormalizeKey(key), regionLogical, buildMenu)
            Return Me
        End Function

        Public Function Register(scope As DRAVOLIOContextMenuScope) As DRAVOLIOApplicationWindowContextMenus
            ThrowIfDisposed()

            ' A Nothing scope is ignored rather than rejected, unlike the builder overload, which
            ' throws for a Nothing buildMenu.
            If scope IsNot Nothing Then
                _coordinator.AddScope(scope)
            End If

            Return Me
        End Function

        Public Function OnCommand(handler As Action(Of String)) As DRAVOLIOApplicationWindowContextMenus
            ThrowIfDisposed()

            If handler IsNot Nothing Then
                ' Adapts the simple string handler to the coordinator's sender-and-id callback,
                ' dropping the sender.
                _coordinator.OnCommandInvoked(Sub(sender As DRAVOLIOContextMenuCoordinator, commandId As String)
                                                  handler(commandId)
                                              End Sub)
            End If

            Return Me
        End Function

        Public Function OnCommandInvoked(
            handler As EventHandler(Of DRAVOLIOContextMenuCommandEventArgs)) As DRAVOLIOApplicationWindowContextMenus

            ThrowIfDisposed()

            If handler IsNot Nothing Then
                _coordinator.OnCommandInvoked(handler)
            End If

            Return Me
        End Function

        Public Sub Clear()
            If Not _disposed Then
                _coordinator.ClearScopes()
            End If
        End Sub

        Public Sub Close()
            If Not _disposed Then
                _coordinator.Close()
            End If
        End Sub

        Friend ReadOnly Property CoordinatorCore As DRAVOLIOContextMenuCoordinator
            Get
                Return _coordinator
            End Get
        End Property

        ''' <summary>
        ''' Trims the key and substitutes a fixed name when the result is empty, so "  " and Nothing
        ''' both become "ContextMenuScope" while " File " becomes "File".
        ''' </summary>
        Private Shared Function NormalizeKey(key As String) As String
            Dim normalized = If(key, String.Empty).Trim()
            If normalized.Length = 0 Then
                Return "ContextMenuScope"
            End If

            Return normalized
        End Function

        Private Sub ThrowIfDisposed()
            If _disposed Then
                Throw New ObjectDisposedException(NameOf(DRAVOLIOApplicationWindowContextMenus))
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then
                Return
            End If

            ' The flag is set before the coordinator is disposed, so a repeated or re-entrant
            ' Dispose returns early and later Register calls throw even if disposal fails.
            _disposed = True

            Try
                _coordinator.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try
        End Sub
    End Class
End Namespace
