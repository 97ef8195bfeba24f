' Keeps a bounded in-memory history of runtime fault records and tells subscribers about each new
' one. Publish appends under a lock, trims the history to the newest 256, and then raises
' FaultRecorded outside the lock. GetRecentFaultsSnapshot copies the history under the same lock.
' Records are immutable and normalize their inputs when built, and the event args carry exactly
' one record.
Imports System.Globalization

Namespace ZenleNor.Diagnostics

Friend Module DRAVOLIORuntimeFaultChannel

    ''' <summary>
    ''' This is the history cap; once it is exceeded, the oldest records are dropped first.
    ''' </summary>
    Private Const MaxRecentFaults As Integer = 256

    Private ReadOnly _gate As New Object()
    Private ReadOnly _recentFaults As New Queue(Of DRAVOLIORuntimeFaultRecord)()

    Friend Event FaultRecorded As EventHandler(Of DRAVOLIORuntimeFaultEventArgs)

    ''' <summary>
    ''' A Nothing record is ignored and raises no event.
    ''' </summary>
    Friend Sub Publish(ByVal record As DRAVOLIORuntimeFaultRecord)
        If record Is Nothing Then Return

        SyncLock _gate
            _recentFaults.Enqueue(record)

            ' Each call adds one record, so this removes at most one: the 257th publish evicts the
            ' first.
            While _recentFaults.Count > MaxRecentFaults
                _recentFaults.Dequeue()
            End While
        End SyncLock

        ' The event is raised after the lock is released, so a slow or blocking subscriber doesn't
        ' hold up other threads that are publishing or taking snapshots.
        RaiseFaultRecorded(record)
    End Sub

    Friend Function GetRecentFaultsSnapshot() As IReadOnlyList(Of DRAVOLIORuntimeFaultRecord)
        SyncLock _gate
            ' Returns a copy ordered oldest to newest, so later publishes don't change a list
            ' already handed out.
            Return New List(Of DRAVOLIORuntimeFaultRecord)(_recentFaults)
        End SyncLock
    End Function

    ''' <summary>
    ''' Clears only the history; subscribers to FaultRecorded stay attached.
    ''' </summary>
    Friend Sub ResetForTests()
        SyncLock _gate
            _recentFaults.Clear()
        End SyncLock
    End Sub

    Private Sub RaiseFaultRecorded(ByVal record As DRAVOLIORuntimeFaultRecord)
        ' FaultRecordedEvent is the backing delegate that Visual Basic generates for the event.
        ' Copying it to a local means a subscriber removed concurrently can't turn it into Nothing
        ' between the check and the call.
        Dim handler = FaultRecordedEvent
        If handler Is Nothing Then Return

        ' The sender is Nothing because a module has no instance. A subscriber's exception is
        ' written to Trace and swallowed, so publishing never fails because of a handler. However,
        ' handlers after the failing one in the invocation list are not called for that record.
        Try
            handler(Nothing, New DRAVOLIORuntimeFaultEventArgs(record))
        Catch ex As Exception
            Trace.WriteLine("[ZenleNor diagnostics channel subscriber failed] " & ex.GetType().FullName & ": " & ex.Message)
        End Try
    End Sub

End Module

Friend NotInheritable Class DRAVOLIORuntimeFaultEventArgs
    Inherits EventArgs

    Private ReadOnly _record As DRAVOLIORuntimeFaultRecord

    Friend Sub New(ByVal record As DRAVOLIORuntimeFaultRecord)
        ' Rejecting Nothing guarantees that subscribers never see a Nothing Record.
        If record Is Nothing Then Throw New ArgumentNullException(NameOf(record))
        _record = record
    End Sub

    Friend ReadOnly Property Record As DRAVOLIORuntimeFaultRecord
        Get
            Return _record
        End Get
    End Property

End Class

Friend NotInheritable Class DRAVOLIORuntimeFaultRecord

    Private ReadOnly _timestampUtc As DateTimeOffset
    Private ReadOnly _severity As DRAVOLIOExceptionSeverity
    Private ReadOnly _category As DRAVOLIOExceptionHandlingCategory
    Private ReadOnly _context As String
    Private ReadOnly _sourceFile As String
    Private ReadOnly _sourceLine As Integer
    Private ReadOnly _exceptionTypeName As String
    Private ReadOnly _message As String
    Private ReadOnly _occurrenceCount As Integer
    Private ReadOnly _isFirstOccurrence As Boolean

    ''' <summary>
    ''' Normalizes inputs so readers need no null checks. Nothing strings become empty, a negative
    ''' sourceLine becomes 0, and an occurrenceCount below 1 becomes 1, so 0 or -4 both become 1.
    ''' </summary>
    Friend Sub New(ByVal timestampUtc As DateTimeOffset,
                   ByVal severity As DRAVOLIOExceptionSeverity,
                   ByVal category As DRAVOLIOExceptionHandlingCategory,
                   ByVal context As String,
                   ByVal sourceFile As String,
                   ByVal sourceLine As Integer,
                   ByVal exceptionTypeName As String,
                   ByVal message As String,
                   ByVal occurrenceCount As Integer,
                   ByVal isFirstOccurrence As Boolean)
        _timestampUtc = timestampUtc
        _severity = severity
        _category = category
        _context = If(context, String.Empty)
        _sourceFile = If(sourceFile, String.Empty)
        _sourceLine = Math.Max(0, sourceLine)
        _exceptionTypeName = If(exceptionTypeName, String.Empty)
        _message = If(message, String.Empty)
        _occurrenceCount = Math.Max(1, occurrenceCount)
        _isFirstOccurrence = isFirstOccurrence
    End Sub

    Friend ReadOnly Property TimestampUtc As DateTimeOffset
        Get
            Return _timestampUtc
        End Get
    End Property

    Friend ReadOnly Property Severity As DRAVOLIOExceptionSeverity
        Get
            Return _severity
        End Get
    End Property

    Friend ReadOnly Property Category As DRAVOLIOExceptionHandlingCategory
        Get
            Return _category
        End Get
    End Property

    Friend ReadOnly Property Context As String
        Get
            Return _context
        End Get
    End Property

    Friend ReadOnly Property SourceFile As String
        Get
            Return _sourceFile
        End Get
    End Property

    Friend ReadOnly Property SourceLine As Integer
        Get
            Return _sourceLine
        End Get
    End Property

    Friend ReadOnly Property ExceptionTypeName As String
        Get
            Return _exceptionTypeName
        End Get
    End Property

    Friend ReadOnly Property Message As String
        Get
            Return _message
        End Get
    End Property

    Friend ReadOnly Property OccurrenceCount As Integer
        Get
            Return _occurrenceCount
        End Get
    End Property

    Friend ReadOnly Property IsFirstOccurrence As Boolean
        Get
            Return _isFirstOccurrence
        End Get
    End Property

    ''' <summary>
    ''' Produces one line shaped as timestamp Severity/Category Context @ SourceFile:SourceLine
    ''' #OccurrenceCount -&gt; ExceptionTypeName: Message, with the timestamp in round-trip "o"
    ''' format. IsFirstOccurrence is not included.
    ''' </summary>
    Friend Function ToDiagnosticLine() As String
        Return _
            TimestampUtc.ToString("o", CultureInfo.InvariantCulture) & " " &
            Severity.ToString() & "/" & Category.ToString() & " " &
            Context & " @ " & SourceFile & ":" & SourceLine.ToString(CultureInfo.InvariantCulture) &
            " #" & OccurrenceCount.ToString(CultureInfo.InvariantCulture) &
            " -> " & ExceptionTypeName & ": " & Message
    End Function

End Class

End Namespace
