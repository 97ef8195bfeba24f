' Collects provider-discovery fallback messages in a shared, lock-guarded list and also writes
' each one to Trace. The two public Record methods build a message and pass it to Record. Record
' drops blank text, appends under _gate, and writes the trace line after the lock is released.
' GetSnapshot copies the list under the same lock and Reset empties it, so entries stay until
' Reset is called.
Option Strict On
Option Explicit On

Imports System.Reflection
Imports System.Text

Namespace ZenleNor.Architecture

    ''' <summary>
    ''' Internal diagnostics hook for runtime-loaded DRAVOLIO providers.
    '''
    ''' This keeps provider-discovery fallbacks visible in debug/demo evidence paths
    ''' without forcing every application to opt into extra diagnostics pipelines.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOArchitectureProviderDiscoveryDiagnostics
        Private Sub New()
        End Sub

        ''' <summary>
        ''' _gate guards every read and write of _events, because List(Of T) is not thread-safe on
        ''' its own.
        ''' </summary>
        Private Shared ReadOnly _gate As New Object()
        Private Shared ReadOnly _events As New List(Of String)()

        Friend Shared Sub RecordReflectionFallback(reason As String)
            ' The fixed prefix keeps the message from being blank even when reason is null, so
            ' this call is always recorded.
            Record("Reflection provider fallback used. " & (If(reason Is Nothing, String.Empty, reason)))
        End Sub

        Friend Shared Sub RecordReflectionTypeLoadFailure(scope As String, ex As ReflectionTypeLoadException)
            If ex Is Nothing Then Exit Sub

            Dim sb As New StringBuilder()
            sb.Append("ReflectionTypeLoadException during ")
            ' Only a null scope gets the default text; an empty scope string is kept as it is.
            sb.Append(If(scope, "provider discovery"))
            sb.Append(". Loadable types were used, but coverage may be reduced.")

            If ex.LoaderExceptions IsNot Nothing Then
                For Each loaderEx In ex.LoaderExceptions
                    If loaderEx IsNot Nothing Then
                        sb.AppendLine()
                        sb.Append(" - ")
                        sb.Append(loaderEx.GetType().FullName)
                        sb.Append(": ")
                        sb.Append(loaderEx.Message)
                    End If
                Next
            End If

            Record(sb.ToString())
        End Sub

        Friend Shared Function GetSnapshot() As String()
            SyncLock _gate
                Return _events.ToArray()
            End SyncLock
        End Function

        Friend Shared Sub Reset()
            SyncLock _gate
                _events.Clear()
            End SyncLock
        End Sub

        Private Shared Sub Record(message As String)
            If String.IsNullOrWhiteSpace(message) Then Exit Sub

            SyncLock _gate
                _events.Add(message)
            End SyncLock

            Trace.WriteLine("[DRAVOLIOArchitectureProviderDiscovery] " & message)
        End Sub
    End Class

End Namespace
