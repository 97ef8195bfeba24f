' Records exceptions that callers catch and do not rethrow, counting repeats of the same failure
' so the logs are not flooded. Each Swallow call builds a key from the boundary name, caller file
' and line, severity, category and exception type. It updates the count for that key under a lock
' and publishes a record to DRAVOLIORuntimeFaultChannel. It then writes a full Trace line only for
' the first occurrence of a key, and at most a short line at fixed repeat counts after that. Disk
' output through AppendReleaseDiagnostic follows the same rules when DiagnosticsDiskLoggingEnabled
' is set. The strictness flags can turn any call into a thrown InvalidOperationException before
' anything is recorded.
Option Strict On
Option Explicit On
Option Infer Off

Imports System
Imports System.Diagnostics
Imports System.Globalization
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Text

Namespace ZenleNor.Diagnostics
''' <summary>
''' Records swallowed exceptions. Every call is published to DRAVOLIORuntimeFaultChannel. Only the first
''' occurrence per key is traced in full; repeats are traced at thresholds. All shared state is
''' guarded by _gate.
''' </summary>
Friend Module DRAVOLIOExceptionSilencer
    ''' <summary>
    ''' The one lock for _seen and _counts; the disk-logging and strictness properties are read
    ''' without it.
    ''' </summary>
    Private ReadOnly _gate As New Object()
    ''' <summary>
    ''' Holds every key that has already produced a full trace line. A key is added on the same call
    ''' that sets its count in _counts to 1, and nothing in this module removes entries.
    ''' </summary>
    Private ReadOnly _seen As New HashSet(Of String)(StringComparer.Ordinal)
    ''' <summary>
    ''' Holds the number of Swallow calls per key for the life of the process. Keys are compared
    ''' ordinally, so keys that differ only in case, such as file-path casing, count separately.
    ''' </summary>
    Private ReadOnly _counts As New Dictionary(Of String, Integer)(StringComparer.Ordinal)

    ' Production-safe default. UI/status messages are separate and belong in DRAVOLIORuntimeFaultChannel.
    Friend Property DiagnosticsDiskLoggingEnabled As Boolean = False

    ' Checker mode / release strictness:
    ' - ThrowOnSwallowedException blocks every direct DRAVOLIOExceptionSilencer swallow.
    ' - ThrowOnLifecycleBreakingException propagates critical lifecycle failures even when disk logging is disabled.
    Friend Property ThrowOnSwallowedException As Boolean = False
    ''' <summary>
    ''' Only calls with severity CriticalStateTransition check this flag, and
    ''' SwallowCriticalStateTransition and SwallowLifecycleBreaking always pass that severity.
    ''' </summary>
    Friend Property ThrowOnLifecycleBreakingException As Boolean = False
    ''' <summary>
    ''' When False, repeats of a known key still reach the fault channel but write nothing to Trace
    ''' or disk.
    ''' </summary>
    Friend Property TraceRepeatedBoundaryExceptions As Boolean = False

    ''' <summary>
    ''' Sets all three flags without taking _gate. A Swallow call already past its strictness check
    ''' finishes under the old values.
    ''' </summary>
    Friend Sub ConfigureStrictness(throwOnAnySwallowedException As Boolean,
                                   throwOnLifecycleBreakingException As Boolean,
                                   traceRepeatedBoundaryExceptions As Boolean)
        ThrowOnSwallowedException = throwOnAnySwallowedException
        ' The parameter differs from the property only in case, and VB names are case-insensitive.
        ' The module qualifier makes this assign the property rather than assign the parameter to
        ' itself.
        DRAVOLIOExceptionSilencer.ThrowOnLifecycleBreakingException = throwOnLifecycleBreakingException
        DRAVOLIOExceptionSilencer.TraceRepeatedBoundaryExceptions = traceRepeatedBoundaryExceptions
    End Sub

    ''' <summary>
    ''' All wrappers below end here. When the caller omits the Caller* arguments, the compiler fills
    ''' in the member name, file path and line of the call site.
    ''' </summary>
    Friend Sub Swallow(ex As Exception,
            Optional context As String = Nothing,
            Optional severity As DRAVOLIOExceptionSeverity = DRAVOLIOExceptionSeverity.Recoverable,
            Optional category As DRAVOLIOExceptionHandlingCategory = DRAVOLIOExceptionHandlingCategory.Recoverable,
            <CallerMemberName> Optional memberName As String = Nothing,
            <CallerFilePath> Optional sourceFile As String = Nothing,
            <CallerLineNumber> Optional sourceLine As Integer = 0)

        ' A null exception is ignored entirely: nothing is counted, published or traced.
        If ex Is Nothing Then Exit Sub

        ' This check runs before counting and publishing, so a strict throw leaves no entry in
        ' _counts and sends no fault record.
        If ThrowOnSwallowedException OrElse
           (ThrowOnLifecycleBreakingException AndAlso severity = DRAVOLIOExceptionSeverity.CriticalStateTransition) Then

            ' The swallowed exception becomes InnerException, so its type, message and stack
            ' survive the throw.
            Throw New InvalidOperationException(
                "DRAVOLIOExceptionSilencer was asked to swallow an exception while strict exception diagnostics are enabled.",
                ex)
        End If

        Dim boundary As String

        ' A context that is empty or only whitespace counts as absent, and the caller's member
        ' name is used instead.
        If Not String.IsNullOrWhiteSpace(context) Then
            boundary = context
        Else
            boundary = memberName
        End If
        ' memberName is Nothing only when a caller passes Nothing explicitly, because the compiler
        ' supplies it otherwise.
        If boundary Is Nothing Then boundary = "<unknown>"

        Dim key As String = boundary & "|" &
                            sourceFile & "|" &
                            sourceLine.ToString(CultureInfo.InvariantCulture) & "|" &
                            severity.ToString() & "|" &
                            category.ToString() & "|" &
                            ex.GetType().FullName

        Dim repeatCount As Integer = 0
        Dim firstOccurrence As Boolean = False

        ' Counting and the first-seen test share one lock. Concurrent calls with the same key
        ' therefore get distinct counts, and exactly one of them sees firstOccurrence = True.
        SyncLock _gate
            If _counts.ContainsKey(key) Then
                _counts(key) += 1
            Else
                _counts(key) = 1
            End If

            ' The count is read inside the lock because reading it after release could pick up
            ' another thread's increment.
            repeatCount = _counts(key)

            ' This is true only on the call that just set the count to 1.
            If Not _seen.Contains(key) Then
                _seen.Add(key)
                firstOccurrence = True
            End If
        End SyncLock

        ' Runs outside the lock on every call that gets this far, first or repeat. It carries the
        ' count and first-occurrence flag this call computed, and uses "<unknown>" for a missing
        ' file where the key used an empty segment.
        DRAVOLIORuntimeFaultChannel.Publish(New DRAVOLIORuntimeFaultRecord(
            DateTimeOffset.UtcNow,
            severity,
            category,
            boundary,
            If(sourceFile, "<unknown>"),
            sourceLine,
            ex.GetType().FullName,
            ex.Message,
            repeatCount,
            firstOccurrence))

        ' Repeats never produce the full line with the message; they produce at most the short
        ' threshold line below.
        If Not firstOccurrence Then
            If TraceRepeatedBoundaryExceptions Then
                ' Traces the 5th, 25th, 100th, 200th, 300th call and so on for a key. Counts 2–4,
                ' 6–24 and 26–99 stay silent, and count 1 never gets here because it is the first
                ' occurrence.
                If repeatCount = 5 OrElse repeatCount = 25 OrElse repeatCount Mod 100 = 0 Then

                    Dim repeatedLine As String =
                        "[ZenleNor repeated swallowed " & severity.ToString() & "/" & category.ToString() & "] " &
                        boundary & " repeated " &
                        repeatCount.ToString(CultureInfo.InvariantCulture) &
                        " times -> " &
                        ex.GetType().FullName

                    Trace.WriteLine(repeatedLine)

                    If DiagnosticsDiskLoggingEnabled Then
                        ' The disk flag is read on each call, so turning it on at run time affects
                        ' the next threshold line.
                        AppendReleaseDiagnostic(repeatedLine)
                    End If

                End If
            End If

            ' Without this exit, repeats would fall through and write the full line again.
            Exit Sub
        End If

        ' Example: "[ZenleNor swallowed BoundaryFailure/FileSystemBoundary] Save @ Store.vb:88 ->
        ' System.IO.IOException: " followed by the exception message.
        Dim line As String =
            "[ZenleNor swallowed " & severity.ToString() & "/" & category.ToString() & "] " &
            boundary & " @ " &
            If(sourceFile, "<unknown>") & ":" &
            sourceLine.ToString(CultureInfo.InvariantCulture) & " -> " &
            ex.GetType().FullName & ": " &
            ex.Message

        ' Output goes to whatever listeners are registered in Trace.Listeners.
        Trace.WriteLine(line)

        If DiagnosticsDiskLoggingEnabled Then
            AppendReleaseDiagnostic(line)
        End If
    End Sub

    Friend Sub SwallowBoundary(ex As Exception,
                               Optional context As String = Nothing,
                               Optional category As DRAVOLIOExceptionHandlingCategory = DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                               <CallerMemberName> Optional memberName As String = Nothing,
                               <CallerFilePath> Optional sourceFile As String = Nothing,
                               <CallerLineNumber> Optional sourceLine As Integer = 0)
        ' Wrappers pass memberName, sourceFile and sourceLine on explicitly. Otherwise the Caller
        ' attributes on Swallow would record this wrapper instead of the original call site.
        Swallow(ex, context, DRAVOLIOExceptionSeverity.BoundaryFailure, category, memberName, sourceFile, sourceLine)
    End Sub

    Friend Sub SwallowCriticalStateTransition(ex As Exception,
                                              Optional context As String = Nothing,
                                              Optional category As DRAVOLIOExceptionHandlingCategory = DRAVOLIOExceptionHandlingCategory.LifecycleBreaking,
                                              <CallerMemberName> Optional memberName As String = Nothing,
                                              <CallerFilePath> Optional sourceFile As String = Nothing,
                                              <CallerLineNumber> Optional sourceLine As Integer = 0)
        ' Because severity is fixed at CriticalStateTransition, this call throws whenever
        ' ThrowOnLifecycleBreakingException is set, whatever category the caller passes.
        Swallow(ex, context, DRAVOLIOExceptionSeverity.CriticalStateTransition, category, memberName, sourceFile, sourceLine)
    End Sub

    Friend Sub SwallowRecoverable(ex As Exception,
                                  Optional context As String = Nothing,
                                  <CallerMemberName> Optional memberName As String = Nothing,
                                  <CallerFilePath> Optional sourceFile As String = Nothing,
                                  <CallerLineNumber> Optional sourceLine As Integer = 0)
        ' This matches Swallow's own defaults, but the caller's location still has to be
        ' forwarded.
        Swallow(ex, context, DRAVOLIOExceptionSeverity.Recoverable, DRAVOLIOExceptionHandlingCategory.Recoverable, memberName, sourceFile, sourceLine)
    End Sub

    Friend Sub SwallowDiagnosticOnly(ex As Exception,
                                     Optional context As String = Nothing,
                                     <CallerMemberName> Optional memberName As String = Nothing,
                                     <CallerFilePath> Optional sourceFile As String = Nothing,
                                     <CallerLineNumber> Optional sourceLine As Integer = 0)
        Swallow(ex, context, DRAVOLIOExceptionSeverity.Recoverable, DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, memberName, sourceFile, sourceLine)
    End Sub

    Friend Sub SwallowRenderFallback(ex As Exception,
                                     Optional context As String = Nothing,
                                     <CallerMemberName> Optional memberName As String = Nothing,
                                     <CallerFilePath> Optional sourceFile As String = Nothing,
                                     <CallerLineNumber> Optional sourceLine As Integer = 0)
        Swallow(ex, context, DRAVOLIOExceptionSeverity.Recoverable, DRAVOLIOExceptionHandlingCategory.RenderFallback, memberName, sourceFile, sourceLine)
    End Sub

    Friend Sub SwallowInputBoundary(ex As Exception,
                                    Optional context As String = Nothing,
                                    <CallerMemberName> Optional memberName As String = Nothing,
                                    <CallerFilePath> Optional sourceFile As String = Nothing,
                                    <CallerLineNumber> Optional sourceLine As Integer = 0)
        Swallow(ex, context, DRAVOLIOExceptionSeverity.BoundaryFailure, DRAVOLIOExceptionHandlingCategory.InputBoundary, memberName, sourceFile, sourceLine)
    End Sub

    Friend Sub SwallowDisposeCleanup(ex As Exception,
                                     Optional context As String = Nothing,
                                     <CallerMemberName> Optional memberName As String = Nothing,
                                     <CallerFilePath> Optional sourceFile As String = Nothing,
                                     <CallerLineNumber> Optional sourceLine As Integer = 0)
        ' Dispose failures are Recoverable, so only ThrowOnSwallowedException, not lifecycle
        ' strictness, makes them throw.
        Swallow(ex, context, DRAVOLIOExceptionSeverity.Recoverable, DRAVOLIOExceptionHandlingCategory.DisposeCleanup, memberName, sourceFile, sourceLine)
    End Sub

    Friend Sub SwallowLifecycleBreaking(ex As Exception,
                                        Optional context As String = Nothing,
                                        <CallerMemberName> Optional memberName As String = Nothing,
                                        <CallerFilePath> Optional sourceFile As String = Nothing,
                                        <CallerLineNumber> Optional sourceLine As Integer = 0)
        ' Uses the same severity and category pair as SwallowCriticalStateTransition's defaults.
        Swallow(ex, context, DRAVOLIOExceptionSeverity.CriticalStateTransition, DRAVOLIOExceptionHandlingCategory.LifecycleBreaking, memberName, sourceFile, sourceLine)
    End Sub

    Friend Sub SwallowNativeInterop(ex As Exception,
                                    Optional context As String = Nothing,
                                    <CallerMemberName> Optional memberName As String = Nothing,
                                    <CallerFilePath> Optional sourceFile As String = Nothing,
                                    <CallerLineNumber> Optional sourceLine As Integer = 0)
        ' The input, native-interop and file-system wrappers share BoundaryFailure severity and
        ' differ only in category.
        Swallow(ex, context, DRAVOLIOExceptionSeverity.BoundaryFailure, DRAVOLIOExceptionHandlingCategory.NativeInterop, memberName, sourceFile, sourceLine)
    End Sub

    Friend Sub SwallowFileSystemBoundary(ex As Exception,
                                         Optional context As String = Nothing,
                                         <CallerMemberName> Optional memberName As String = Nothing,
                                         <CallerFilePath> Optional sourceFile As String = Nothing,
                                         <CallerLineNumber> Optional sourceLine As Integer = 0)
        Swallow(ex, context, DRAVOLIOExceptionSeverity.BoundaryFailure, DRAVOLIOExceptionHandlingCategory.FileSystemBoundary, memberName, sourceFile, sourceLine)
    End Sub

    Friend Sub SwallowClipboardBoundary(ex As Exception,
                                        Optional context As String = Nothing,
                                        <CallerMemberName> Optional memberName As String = Nothing,
                                        <CallerFilePath> Optional sourceFile As String = Nothing,
                                        <CallerLineNumber> Optional sourceLine As Integer = 0)
        ' Unlike the other boundary wrappers, clipboard failures use Recoverable severity.
        Swallow(ex, context, DRAVOLIOExceptionSeverity.Recoverable, DRAVOLIOExceptionHandlingCategory.ClipboardBoundary, memberName, sourceFile, sourceLine)
    End Sub

    Friend Sub SwallowTextShapingFallback(ex As Exception,
                                          Optional context As String = Nothing,
                                          <CallerMemberName> Optional memberName As String = Nothing,
                                          <CallerFilePath> Optional sourceFile As String = Nothing,
                                          <CallerLineNumber> Optional sourceLine As Integer = 0)
        Swallow(ex, context, DRAVOLIOExceptionSeverity.Recoverable, DRAVOLIOExceptionHandlingCategory.TextShapingFallback, memberName, sourceFile, sourceLine)
    End Sub

    ''' <summary>
    ''' Returns a copy taken under the lock, so callers can enumerate or change it without racing
    ''' Swallow. Its keys are the pipe-separated strings built in Swallow.
    ''' </summary>
    Friend Function GetCountersSnapshot() As Dictionary(Of String, Integer)
        SyncLock _gate
            Return New Dictionary(Of String, Integer)(_counts, StringComparer.Ordinal)
        End SyncLock
    End Function

    ''' <summary>
    ''' Appends to %LocalAppData%\DRAVOLIO\Diagnostics\DRAVOLIORuntimeDiagnostics.log as UTF-8 without BOM.
    ''' Each line starts with a local ISO 8601 "o" timestamp. Writes are not guarded by _gate.
    ''' </summary>
    Private Sub AppendReleaseDiagnostic(line As String)
        ' Any failure here, such as a bad path, missing permission or a file held by a concurrent
        ' append, is caught and traced, so disk logging never makes Swallow throw.
        Try
            Dim folder As String = Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                "DRAVOLIO",
                "Diagnostics")

            ' CreateDirectory does nothing when the folder already exists, so calling it on every
            ' write is harmless.
            Directory.CreateDirectory(folder)

            ' Each call opens, appends and closes the file. The line timestamp is local time with
            ' offset, while fault records carry DateTimeOffset.UtcNow.
            File.AppendAllText(
                Path.Combine(folder, "DRAVOLIORuntimeDiagnostics.log"),
                DateTimeOffset.Now.ToString("o", CultureInfo.InvariantCulture) & " " & line & Environment.NewLine,
                New UTF8Encoding(encoderShouldEmitUTF8Identifier:=False))
        Catch writeEx As Exception
            ' A failed write is reported only to Trace and is not retried.
            Trace.WriteLine("[ZenleNor diagnostics write failed] " & writeEx.GetType().FullName & ": " & writeEx.Message)
        End Try
    End Sub
End Module
End Namespace
