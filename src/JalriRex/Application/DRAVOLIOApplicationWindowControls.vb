Option Strict On
Option Explicit On

Imports JalriRex.Controls

Namespace JalriRex.Application
    ''' <summary>
    ''' Application-facing control collection for DRAVOLIOApplicationWindow.
    ''' This keeps the child-control entry point inside the Application layer
    ''' instead of exposing ControlsLayer directly to demo/consumer code.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOApplicationWindowControls
        Private ReadOnly _layer As ControlsLayer

        Friend Sub New(layer As ControlsLayer)
            If layer Is Nothing Then
                Throw New ArgumentNullException(NameOf(layer))
            End If

            _layer = layer
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _layer.Count
            End Get
        End Property

        ''' <summary>
        ''' Add rejects Nothing. Remove, BringToFront and Focus return quietly on Nothing.
        ''' </summary>
        Public Sub Add(control As ControlsBase)
            If control Is Nothing Then
                Throw New ArgumentNullException(NameOf(control))
            End If

            _layer.Add(control)
        End Sub

        Public Sub Remove(control As ControlsBase)
            If control Is Nothing Then
                Return
            End If

            _layer.Remove(control)
        End Sub

        Public Sub Clear()
            _layer.Clear()
        End Sub

        Public Sub BringToFront(control As ControlsBase)
            If control Is Nothing Then
                Return
            End If

            _layer.BringToFront(control)
        End Sub

        Public Sub Focus(control As ControlsBase)
            If control Is Nothing Then
                Return
            End If

            _layer.FocusControl(control)
        End Sub

        ''' <summary>
        ''' Alias of Focus for app-facing readability.
        ''' Keeps control focus policy inside the Application layer entry point.
        ''' </summary>
        Public Sub RequestFocus(control As ControlsBase)
            Focus(control)
        End Sub

        ''' <summary>
        ''' Membership is by reference, not Equals, so only the same instance counts. Each call
        ''' scans a fresh snapshot, so its cost grows with Count.
        ''' </summary>
        Public Function Contains(control As ControlsBase) As Boolean
            If control Is Nothing Then
                Return False
            End If

            Dim snapshot = _layer.GetSnapshot()
            For Each item In snapshot
                If ReferenceEquals(item, control) Then
                    Return True
                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' Use this when iterating while controls may be added or removed. Count and the snapshot
        ''' length can differ if the layer changes between calls.
        ''' </summary>
        Public Function GetSnapshot() As ControlsBase()
            Return _layer.GetSnapshot()
        End Function

        ''' <summary>
        ''' Advanced compatibility hook.
        ''' Prefer Add/Remove/Clear for normal SDK usage.
        ''' </summary>
        <Obsolete("AdvancedLayer is a internal advanced compatibility hook. Prefer DRAVOLIOApplicationWindow.Controls.Add/Remove/Clear for new SDK code.")>
        Friend ReadOnly Property AdvancedLayer As ControlsLayer
            Get
                Return _layer
            End Get
        End Property
    End Class
End Namespace
