' Keeps the state for each float slot and three separate ID counters. The constructor creates a
' slot state for every declared DRAVOLIOFloatSlot value, and GetSlotState creates one on demand
' for any other value. Each counter starts at 0 and is incremented before it is returned, so its
' first value is 1. None of these members lock; SyncRoot is exposed so callers can lock around
' them.
Option Strict On
Option Explicit On

Imports System.Collections.Generic

Namespace JalriRex.FloatRuntime

    Friend NotInheritable Class DRAVOLIOFloatRuntimeState

        Private ReadOnly _slotStates As New Dictionary(Of DRAVOLIOFloatSlot, DRAVOLIOFloatSlotState)()

        Private _nextHandleId As Long = 0
        Private _nextGeneration As Long = 0
        Private _nextQueueSequence As Long = 0

        Public Sub New()
            ' Enum.GetValues lists every declared slot value, so each one has a state before any
            ' lookup.
            For Each slot As DRAVOLIOFloatSlot In CType([Enum].GetValues(GetType(DRAVOLIOFloatSlot)), DRAVOLIOFloatSlot())
                _slotStates(slot) = New DRAVOLIOFloatSlotState(slot)
            Next
        End Sub

        Public ReadOnly Property SyncRoot As New Object()

        Public Function GetSlotState(slot As DRAVOLIOFloatSlot) As DRAVOLIOFloatSlotState
            Dim state As DRAVOLIOFloatSlotState = Nothing

            ' Only values outside the declared enum members reach this branch, for example an
            ' integer cast to DRAVOLIOFloatSlot.
            If Not _slotStates.TryGetValue(slot, state) Then
                state = New DRAVOLIOFloatSlotState(slot)
                _slotStates(slot) = state
            End If

            Return state
        End Function

        ''' <summary>
        ''' Returns a new list on each call, so slot states added later do not appear in an earlier
        ''' result.
        ''' </summary>
        Public Function GetAllSlotStates() As IReadOnlyList(Of DRAVOLIOFloatSlotState)
            Dim result As New List(Of DRAVOLIOFloatSlotState)()

            For Each pair As KeyValuePair(Of DRAVOLIOFloatSlot, DRAVOLIOFloatSlotState) In _slotStates
                result.Add(pair.Value)
            Next

            Return result.AsReadOnly()
        End Function

        ''' <summary>
        ''' The three counters are independent, so handle 1, generation 1 and queue sequence 1 can
        ''' all exist at once.
        ''' </summary>
        Public Function NextHandleId() As Long
            _nextHandleId += 1
            Return _nextHandleId
        End Function

        Public Function NextGeneration() As Long
            _nextGeneration += 1
            Return _nextGeneration
        End Function

        Public Function NextQueueSequence() As Long
            _nextQueueSequence += 1
            Return _nextQueueSequence
        End Function

    End Class

End Namespace
