' Creates hosted windows and layered scene hosts for WinForms forms, and disposes the tracked
' windows together. Each window is added to a list when created and removed when it raises
' Disposed, so the list holds only windows that have not been disposed. Refresh and Dispose loop
' over array copies because disposing a window removes it from the list through that handler.
' After Dispose, the creation methods and GetWindowsSnapshot throw ObjectDisposedException, while
' WindowCount reports 0 and Refresh does nothing.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Runtime.CompilerServices
Imports JalriRex.Theming

Namespace JalriRex.Application

    Public NotInheritable Class DRAVOLIOApplication
        Implements IDisposable

        ''' <summary>
        ''' Windows stay here from creation until they raise Disposed; layered scene hosts from
        ''' CreateLayeredSceneHost are not tracked.
        ''' </summary>
        Private ReadOnly _windows As New List(Of DRAVOLIOApplicationWindow)()
        Private ReadOnly _theme As New DRAVOLIOApplicationTheme()
        Private _disposed As Boolean

        ''' <summary>
        ''' Private so that instances come only from Create.
        ''' </summary>
        Private Sub New()
        End Sub

        Public Shared Function Create() As DRAVOLIOApplication
            Return New DRAVOLIOApplication()
        End Function

        Public ReadOnly Property Theme As DRAVOLIOApplicationTheme
            Get
                Return _theme
            End Get
        End Property

        Public Function CreateWindow(ByVal owner As System.Windows.Forms.Form,
                                     Optional ByVal dockStyle As System.Windows.Forms.DockStyle = System.Windows.Forms.DockStyle.Fill,
                                     Optional ByVal autoHookPointerInput As Boolean = True,
                                     Optional ByVal setupImmediately As Boolean = True,
                                     Optional ByVal rebuildCallback As System.Action = Nothing) As DRAVOLIOApplicationWindow

            ThrowIfDisposed()

            If owner Is Nothing Then Throw New ArgumentNullException(NameOf(owner))

            Dim w As New DRAVOLIOApplicationWindow(owner, dockStyle, autoHookPointerInput, rebuildCallback)
            ' Hooking Disposed lets the list shrink on its own when a caller disposes a window
            ' directly.
            AddHandler w.Disposed, AddressOf OnWindowDisposed
            _windows.Add(w)

            ' When setupImmediately is False, Setup is not called here and is left to the caller.
            If setupImmediately Then w.Setup()
            Return w
        End Function

        Public ReadOnly Property IsDisposed As Boolean
            Get
                Return _disposed
            End Get
        End Property

        Public ReadOnly Property WindowCount As Integer
            Get
                ' After disposal this returns 0 instead of throwing, unlike GetWindowsSnapshot.
                If _disposed Then Return 0
                Return _windows.Count
            End Get
        End Property

        Public Function GetWindowsSnapshot() As DRAVOLIOApplicationWindow()
            ThrowIfDisposed()
            Return _windows.ToArray()
        End Function

        Public Sub Refresh()
            If _disposed Then Return
            ' Looping over a copy keeps the loop valid if the list changes while windows refresh.
            Dim snap As DRAVOLIOApplicationWindow() = _windows.ToArray()
            For Each w As DRAVOLIOApplicationWindow In snap
                If w Is Nothing Then Continue For
                w.Refresh()
            Next
        End Sub

        Private Sub OnWindowDisposed(ByVal sender As Object, ByVal e As EventArgs)
            Dim w As DRAVOLIOApplicationWindow = TryCast(sender, DRAVOLIOApplicationWindow)
            If w IsNot Nothing Then
                ' Unhooking drops the application's handler reference from the disposed window.
                RemoveHandler w.Disposed, AddressOf OnWindowDisposed
                _windows.Remove(w)
            End If
        End Sub

        Private Sub ThrowIfDisposed()
            If _disposed Then Throw New ObjectDisposedException(NameOf(DRAVOLIOApplication))
        End Sub

        Public Function CreateLayeredSceneHost(ByVal owner As System.Windows.Forms.Form,
                                               ByVal drawScene As DRAVOLIOApplicationLayeredSceneHost.DrawSceneCallback,
                                               Optional ByVal renderPadding As Integer = 2,
                                               Optional ByVal supersampleScale As Integer = 2) As DRAVOLIOApplicationLayeredSceneHost

            ThrowIfDisposed()

            If owner Is Nothing Then Throw New ArgumentNullException(NameOf(owner))
            If drawScene Is Nothing Then Throw New ArgumentNullException(NameOf(drawScene))

            Return New DRAVOLIOApplicationLayeredSceneHost(owner, drawScene, renderPadding, supersampleScale)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            ' Setting the flag first makes a repeated or re-entrant Dispose return at once.
            _disposed = True

            ' Each window's Dispose raises Disposed, and that handler removes it from _windows, so
            ' the loop must run over a copy.
            Dim snap As DRAVOLIOApplicationWindow() = _windows.ToArray()
            For Each w As DRAVOLIOApplicationWindow In snap
                Try
                    If w IsNot Nothing Then w.Dispose()
                Catch ex As Exception
                    ' An exception from one window is swallowed so the remaining windows are still
                    ' disposed.
                    JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Dispose")
                End Try
            Next

            ' Clears any entries that were not removed through the Disposed handler.
            _windows.Clear()
        End Sub

    End Class

End Namespace
