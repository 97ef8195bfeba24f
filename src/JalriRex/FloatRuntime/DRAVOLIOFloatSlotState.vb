' Holds one slot's current lifecycle record and a first-in, first-out queue of waiting float
' requests.
Option Strict On
Option Explicit On

Imports System.Collections.Generic

Namespace JalriRex.FloatRuntime

    Friend NotInheritable Class DRAVOLIOFloatSlotState

        Private ReadOnly _queue As New Queue(Of DRAVOLIOFloatQueueItem)()

        Public ReadOnly Property Slot As DRAVOLIOFloatSlot

        Public Property Current As DRAVOLIOFloatLifecycleRecord

        ''' <summary>
        ''' Returns the live queue, so callers can change it directly and bypass Enqueue's null
        ''' check.
        ''' </summary>
        Public ReadOnly Property Queue As Queue(Of DRAVOLIOFloatQueueItem)
            Get
                Return _queue
            End Get
        End Property

        ''' <summary>
        ''' False when Current is Nothing, Closed or Disposed; a record in any other lifecycle state
        ''' counts as current.
        ''' </summary>
        Public ReadOnly Property HasCurrent As Boolean
            Get
                Return Current IsNot Nothing AndAlso
                   Current.State <> DRAVOLIOFloatLifecycleState.Closed AndAlso
                   Current.State <> DRAVOLIOFloatLifecycleState.Disposed
            End Get
        End Property

        Public ReadOnly Property QueueCount As Integer
            Get
                Return _queue.Count
            End Get
        End Property

        Public Sub New(slot As DRAVOLIOFloatSlot)
            Me.Slot = slot
        End Sub

        Public Sub Enqueue(item As DRAVOLIOFloatQueueItem)
            If item Is Nothing Then
                Throw New ArgumentNullException(NameOf(item))
            End If

            _queue.Enqueue(item)
        End Sub

        ''' <summary>
        ''' Sets item to Nothing before checking, so on an empty queue the caller gets False and
        ''' Nothing.
        ''' </summary>
        Public Function TryDequeue(ByRef item As DRAVOLIOFloatQueueItem) As Boolean
            item = Nothing

            If _queue.Count = 0 Then
                Return False
            End If

            item = _queue.Dequeue()
            Return True
        End Function

        Public Sub ClearQueue()
            _queue.Clear()
        End Sub

    End Class

End Namespace
