' Wraps a synchronous icon resolver so callers never block. ResolveIcon answers from a
' case-insensitive cache keyed by the inner resolver's own BuildCacheKey. On a miss it returns an
' empty result and queues at most one background load per key. LoadAsync runs on the thread pool,
' throttled by a semaphore of one to four slots; it calls the inner resolver, caches results that
' carry an icon and raises IconChanged so the owner asks again and gets a hit. Dispose cancels
' outstanding loads, empties the cache and pending set, and disposes the inner resolver, semaphore
' and token source.
Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Concurrent
Imports System.Threading
Imports System.Threading.Tasks
Imports ZenleNor

Namespace ZenleNor.Icons

    ''' <summary>
    ''' Shared async icon cache for component-level icon sources.
    '''
    ''' Responsibility:
    ''' - Wrap an inner synchronous icon resolver.
    ''' - Return the last completed result immediately.
    ''' - Load missing icons on background threads.
    ''' - Cache completed successful results.
    ''' - Avoid duplicate in-flight loading for the same key.
    ''' - Notify the owner when a background icon is ready.
    '''
    ''' This class is NOT public API and does not paint icons.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOAsyncCachedIconResolver
        Implements IMASIconResolver
        Implements IMASIconInvalidationSource
        Implements IDisposable

        ''' <summary>
        ''' The resolver doing the real work; it is called only from LoadAsync on worker threads,
        ''' never from ResolveIcon.
        ''' </summary>
        Private ReadOnly _inner As IMASIconResolver
        ''' <summary>
        ''' The same object as _inner, so cache identity follows whatever request fields the inner
        ''' resolver puts into its key; the constructor guarantees it is never Nothing.
        ''' </summary>
        Private ReadOnly _keyProvider As IMASIconCacheKeyProvider
        ''' <summary>
        ''' Stores only results whose HasIcon is true, because AddToCache filters the rest. Keys
        ''' compare ordinal case-insensitive, so "C:\A.txt" and "c:\a.txt" share one entry.
        ''' </summary>
        Private ReadOnly _cache As New ConcurrentDictionary(Of String, DRAVOLIOIconResult)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Keys with a load queued or running; only key presence matters and the byte value is
        ''' ignored. TryAdd on this map is the gate against duplicate loads.
        ''' </summary>
        Private ReadOnly _pending As New ConcurrentDictionary(Of String, Byte)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly _semaphore As SemaphoreSlim
        ''' <summary>
        ''' Upper bound on cache entries, never below 64; AddToCache evicts one entry before adding
        ''' once the count reaches it.
        ''' </summary>
        Private ReadOnly _maxCacheCount As Integer
        ''' <summary>
        ''' Serializes AddToCache against the start of Dispose, so a finished load either lands in
        ''' the cache before disposal begins or has its image disposed.
        ''' </summary>
        Private ReadOnly _disposeLock As New Object()

        ''' <summary>
        ''' Each queued load captures this source's token; Dispose cancels it, which ends loads that
        ''' are waiting for a slot or reach their next check.
        ''' </summary>
        Private _cts As CancellationTokenSource
        ''' <summary>
        ''' Read without the lock on the fast paths; written only under _disposeLock in Dispose.
        ''' </summary>
        Private _disposed As Boolean

        ''' <summary>
        ''' Raised when a background icon result is ready.
        ''' </summary>
        Public Event IconChanged As EventHandler Implements IMASIconInvalidationSource.IconChanged

        ''' <summary>
        ''' Throws if inner is Nothing or lacks IMASIconCacheKeyProvider. Limits are normalized
        ''' rather than rejected: maxCacheCount 10 becomes 64, maxConcurrentLoads 0 becomes 1 and 8
        ''' becomes 4.
        ''' </summary>
        Friend Sub New(inner As IMASIconResolver,
                       maxCacheCount As Integer,
                       maxConcurrentLoads As Integer)

            If inner Is Nothing Then
                Throw New ArgumentNullException("inner")
            End If

            _inner = inner
            _keyProvider = TryCast(inner, IMASIconCacheKeyProvider)

            If _keyProvider Is Nothing Then
                Throw New ArgumentException(
                    "Inner resolver must implement IMASIconCacheKeyProvider.",
                    "inner")
            End If

            If maxCacheCount < 64 Then
                maxCacheCount = 64
            End If

            If maxConcurrentLoads < 1 Then
                maxConcurrentLoads = 1
            End If

            If maxConcurrentLoads > 4 Then
                maxConcurrentLoads = 4
            End If

            _maxCacheCount = maxCacheCount
            ' Initial and maximum counts are equal, so no more than maxConcurrentLoads inner
            ' resolves run at the same time.
            _semaphore = New SemaphoreSlim(maxConcurrentLoads, maxConcurrentLoads)
            _cts = New CancellationTokenSource()
        End Sub

        ''' <summary>
        ''' Never waits for a load. On a hit it returns the cached result. Otherwise it queues a
        ''' load and returns None at once, so the caller sees the icon only on a later call,
        ''' typically after IconChanged. It also returns None after disposal, for a Nothing request
        ''' or for a blank key.
        ''' </summary>
        Public Function ResolveIcon(request As DRAVOLIOIconRequest) As DRAVOLIOIconResult Implements IMASIconResolver.ResolveIcon

            If _disposed Then
                Return DRAVOLIOIconResult.None()
            End If

            If request Is Nothing Then
                Return DRAVOLIOIconResult.None()
            End If

            Dim key As String = _keyProvider.BuildCacheKey(request)

            If String.IsNullOrWhiteSpace(key) Then
                Return DRAVOLIOIconResult.None()
            End If

            Dim cached As DRAVOLIOIconResult = Nothing

            If _cache.TryGetValue(key, cached) AndAlso cached IsNot Nothing AndAlso cached.HasIcon Then
                Performance.DRAVOLIOPerformanceSystem.RecordCacheHit(Performance.DRAVOLIOPerformanceCacheKind.IconResolver)
                Return cached
            End If

            Performance.DRAVOLIOPerformanceSystem.RecordCacheMiss(Performance.DRAVOLIOPerformanceCacheKind.IconResolver)
            ' The worker receives its own request built from the caller's field values. Repeated
            ' misses for the same key each build a copy, but only the first one starts a load.
            QueueLoad(key, CloneRequest(request))
            Return DRAVOLIOIconResult.None()

        End Function

        Private Sub QueueLoad(key As String,
                              request As DRAVOLIOIconRequest)

            If _disposed Then
                Return
            End If

            If String.IsNullOrWhiteSpace(key) Then
                Return
            End If

            If request Is Nothing Then
                Return
            End If

            ' TryAdd is atomic. When several calls miss on one key before its load finishes, only
            ' the first starts a task and the others rely on that load's single IconChanged.
            ' LoadAsync removes the key again on every exit path.
            If Not _pending.TryAdd(key, 0) Then
                Return
            End If

            Performance.DRAVOLIOPerformanceSystem.RecordAsyncLoadStarted()

            ' Captured now, so a load queued before Dispose still sees the cancellation after _cts
            ' is disposed and set to Nothing.
            Dim token As CancellationToken = _cts.Token

            ' The task is not awaited. LoadAsync handles failures of the semaphore wait and of the
            ' inner resolve itself, and reports them through the performance counters.
            Task.Run(Async Function()
                         Await LoadAsync(key, request, token).ConfigureAwait(False)
                     End Function, token)

        End Sub

        ''' <summary>
        ''' Step order: leave early if cancelled, wait for a slot, check again, skip if the key is
        ''' already cached, resolve, check again, then cache and notify. The pending key is cleared
        ''' on every exit, and the slot is released whenever one was taken.
        ''' </summary>
        Private Async Function LoadAsync(key As String,
                                         request As DRAVOLIOIconRequest,
                                         token As CancellationToken) As Task

            If _disposed OrElse token.IsCancellationRequested Then
                Performance.DRAVOLIOPerformanceSystem.RecordAsyncLoadCancelled()
                Return
            End If

            Try
                ' Throws when the token is cancelled during the wait. The catch uses
                ' IsCancellationRequested to tell a cancellation from another failure for the
                ' counters.
                Await _semaphore.WaitAsync(token).ConfigureAwait(False)

            Catch ex As Exception
                If token.IsCancellationRequested Then
                    Performance.DRAVOLIOPerformanceSystem.RecordAsyncLoadCancelled()
                Else
                    Performance.DRAVOLIOPerformanceSystem.RecordAsyncLoadFailed()
                End If

                Diagnostics.DRAVOLIOExceptionSilencer.SwallowRecoverable(
                    ex,
                    Nothing,
                    NameOf(LoadAsync),
                    "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Reusable\Visuals\Icons\IconSources\DRAVOLIOAsyncCachedIconResolver.vb",
                    107)

                ' No slot was acquired on this path, so only the pending key is cleared; releasing
                ' the semaphore here would raise its count above what was taken.
                RemovePending(key)
                Return
            End Try

            ' From here a slot is held, so the Finally must release it on every exit, including
            ' the early Returns.
            Try
                If _disposed OrElse token.IsCancellationRequested Then
                    Return
                End If

                ' A key can be queued again in the short gap between a miss in ResolveIcon and an
                ' earlier load storing its result; this skips the redundant inner resolve.
                If _cache.ContainsKey(key) Then
                    Return
                End If

                Dim result As DRAVOLIOIconResult = Nothing

                Try
                    result = _inner.ResolveIcon(request)
                    Performance.DRAVOLIOPerformanceSystem.RecordAsyncLoadCompleted()
                Catch ex As Exception
                    Performance.DRAVOLIOPerformanceSystem.RecordAsyncLoadFailed()
                    Diagnostics.DRAVOLIOExceptionSilencer.SwallowRecoverable(
                        ex,
                        Nothing,
                        NameOf(LoadAsync),
                        "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Reusable\Visuals\Icons\IconSources\DRAVOLIOAsyncCachedIconResolver.vb",
                        123)
                    ' A failed resolve leaves result as Nothing. Nothing is cached and no event
                    ' fires, and the key leaves _pending, so a later miss retries it.
                    result = Nothing
                End Try

                ' Disposal may have happened during the inner call. The new image is disposed here
                ' because nothing else will take it.
                If _disposed OrElse token.IsCancellationRequested Then
                    Performance.DRAVOLIOPerformanceSystem.RecordAsyncLoadCancelled()
                    DisposeResult(result)
                    Return
                End If

                ' An empty result is dropped silently, without IconChanged, so the next miss
                ' queues another attempt.
                If result IsNot Nothing AndAlso result.HasIcon Then
                    AddToCache(key, result)
                    RaiseIconChanged()
                End If

            Finally
                ' Runs on every exit after the slot was taken, including failures and early
                ' Returns, so the key can be queued again later.
                RemovePending(key)

                Try
                    ' Kept in its own Try, so a failing Release, such as one on a semaphore that
                    ' Dispose has already disposed, is swallowed.
                    _semaphore.Release()
                Catch ex As Exception
                    Diagnostics.DRAVOLIOExceptionSilencer.SwallowRecoverable(
                        ex,
                        Nothing,
                        NameOf(LoadAsync),
                        "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Reusable\Visuals\Icons\IconSources\DRAVOLIOAsyncCachedIconResolver.vb",
                        144)
                End Try
            End Try

        End Function

        ''' <summary>
        ''' Any result that is not stored has its image disposed here, because the caller keeps no
        ''' reference. That covers disposal already set, a blank key or a key already present.
        ''' </summary>
        Private Sub AddToCache(key As String,
                               result As DRAVOLIOIconResult)

            If result Is Nothing OrElse Not result.HasIcon Then
                Return
            End If

            SyncLock _disposeLock
                If _disposed Then
                    DisposeResult(result)
                    Return
                End If

                If String.IsNullOrWhiteSpace(key) Then
                    DisposeResult(result)
                    Return
                End If

                ' Calls are serialized by the lock, so the count never exceeds the limit. With 512
                ' entries and a limit of 512, one entry is evicted (511) and then the new one is
                ' added (512).
                If _cache.Count >= _maxCacheCount Then
                    RemoveOneFromCache()
                End If

                ' Fails when the same key, compared case-insensitively, is already cached. The
                ' existing entry is kept and the newcomer's image is disposed.
                If Not _cache.TryAdd(key, result) Then
                    DisposeResult(result)
                End If
            End SyncLock

        End Sub

        ''' <summary>
        ''' Removes at most one entry. If the first key has already gone, it stops without trying
        ''' another. The evicted image is not disposed: this runs on a load's worker thread while the
        ''' UI thread may still draw that image, returned earlier as a cache hit, so it is left to its
        ''' finalizer once nothing holds it.
        ''' </summary>
        Private Sub RemoveOneFromCache()

            ' The victim is whichever key the dictionary enumerates first; ConcurrentDictionary
            ' gives no order by age or use.
            For Each key In _cache.Keys

                Dim removed As DRAVOLIOIconResult = Nothing

                If Not _cache.TryRemove(key, removed) Then
                    Exit For
                End If

                Performance.DRAVOLIOPerformanceSystem.RecordCacheInvalidated(Performance.DRAVOLIOPerformanceCacheKind.IconResolver)
                Return
            Next

        End Sub

        ''' <summary>
        ''' Keys is a snapshot, so removing entries inside the loop is allowed. Unlike
        ''' RemoveOneFromCache, every removed image is disposed here.
        ''' </summary>
        Friend Sub ClearCache()

            For Each key In _cache.Keys

                Dim removed As DRAVOLIOIconResult = Nothing

                If _cache.TryRemove(key, removed) Then
                    Performance.DRAVOLIOPerformanceSystem.RecordCacheInvalidated(Performance.DRAVOLIOPerformanceCacheKind.IconResolver)
                    DisposeResult(removed)
                End If

            Next

        End Sub

        Private Sub RemovePending(key As String)

            ' QueueLoad never adds a blank key, so there is nothing to remove for one.
            If String.IsNullOrWhiteSpace(key) Then
                Return
            End If

            Dim marker As Byte = 0
            _pending.TryRemove(key, marker)

        End Sub

        Private Shared Function CloneRequest(request As DRAVOLIOIconRequest) As DRAVOLIOIconRequest

            Return New DRAVOLIOIconRequest(
                request.Path,
                request.DisplayName,
                request.Kind,
                request.SizeDip,
                request.Dpi
            )

        End Function

        ''' <summary>
        ''' Results whose HasSkImage is false, or whose Image is Nothing, hold nothing to free here.
        ''' A failing Dispose is swallowed so cleanup of other results continues.
        ''' </summary>
        Private Shared Sub DisposeResult(result As DRAVOLIOIconResult)

            If result Is Nothing OrElse Not result.HasSkImage Then
                Return
            End If

            If result.Image Is Nothing Then
                Return
            End If

            Try
                result.Image.Dispose()
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                    ex,
                    Nothing,
                    NameOf(DisposeResult),
                    "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Reusable\Visuals\Icons\IconSources\DRAVOLIOAsyncCachedIconResolver.vb",
                    219)
            End Try

        End Sub

        ''' <summary>
        ''' Raised on the worker thread that finished the load, because LoadAsync resumes with
        ''' ConfigureAwait(False), not on the UI thread. Exceptions from a subscriber are swallowed
        ''' so the load still reaches its Finally.
        ''' </summary>
        Private Sub RaiseIconChanged()

            If _disposed Then
                Return
            End If

            Try
                RaiseEvent IconChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowRecoverable(
                    ex,
                    Nothing,
                    NameOf(RaiseIconChanged),
                    "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Reusable\Visuals\Icons\IconSources\DRAVOLIOAsyncCachedIconResolver.vb",
                    230)
            End Try

        End Sub

        ''' <summary>
        ''' Only setting the flag and cancelling run under _disposeLock. Once the flag is set,
        ''' AddToCache disposes late results instead of storing them, so the ClearCache below leaves
        ''' the cache empty. A second call returns at the flag check. The inner resolver is disposed
        ''' too when it implements IDisposable.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose

            SyncLock _disposeLock
                If _disposed Then
                    Return
                End If

                _disposed = True

                If _cts IsNot Nothing Then
                    Try
                        _cts.Cancel()
                    Catch ex As Exception
                        Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                            ex,
                            Nothing,
                            NameOf(Dispose),
                            "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Reusable\Visuals\Icons\IconSources\DRAVOLIOAsyncCachedIconResolver.vb",
                            243)
                    End Try
                End If
            End SyncLock

            ClearCache()
            _pending.Clear()

            Dim disposableInner = TryCast(_inner, IDisposable)

            If disposableInner IsNot Nothing Then
                Try
                    disposableInner.Dispose()
                Catch ex As Exception
                    Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                        ex,
                        Nothing,
                        NameOf(Dispose),
                        "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Reusable\Visuals\Icons\IconSources\DRAVOLIOAsyncCachedIconResolver.vb",
                        256)
                End Try
            End If

            If _cts IsNot Nothing Then
                Try
                    _cts.Dispose()
                Catch ex As Exception
                    Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                        ex,
                        Nothing,
                        NameOf(Dispose),
                        "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Reusable\Visuals\Icons\IconSources\DRAVOLIOAsyncCachedIconResolver.vb",
                        264)
                End Try

                _cts = Nothing
            End If

            Try
                _semaphore.Dispose()
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                    ex,
                    Nothing,
                    NameOf(Dispose),
                    "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Reusable\Visuals\Icons\IconSources\DRAVOLIOAsyncCachedIconResolver.vb",
                    273)
            End Try

        End Sub

    End Class

End Namespace
