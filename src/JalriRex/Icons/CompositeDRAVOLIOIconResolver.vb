' Chains several icon resolvers so that the first one to produce an icon wins, and passes their
' change notifications on as its own event. The constructor keeps the non-null resolvers in the
' order given and subscribes to each one that can also raise IconChanged. ResolveIcon walks that
' list in order. Dispose unsubscribes from each resolver, disposes it and clears the list. The
' _Disposed flag is state shared by all of these: once it is set, lookups return an empty result
' and inner notifications are no longer forwarded.
Option Strict On
Option Explicit On

Imports JalriRex.Diagnostics

Namespace JalriRex.Icons

    Friend NotInheritable Class CompositeDRAVOLIOIconResolver
        Implements IMASIconResolver
        Implements IMASIconInvalidationSource
        Implements IDisposable

        ''' <summary>
        ''' List order is priority order for ResolveIcon, and Dispose empties the list.
        ''' </summary>
        Private ReadOnly _Resolvers As List(Of IMASIconResolver)
        Private _Disposed As Boolean

        Public Sub New(resolvers As IEnumerable(Of IMASIconResolver))
            _Resolvers = New List(Of IMASIconResolver)()

            If resolvers IsNot Nothing Then
                For Each Resolver In resolvers
                    ' Null entries are skipped here, so ResolveIcon never has to check for them.
                    If Resolver Is Nothing Then
                        Continue For
                    End If

                    _Resolvers.Add(Resolver)

                    ' Only resolvers that can signal changes get a handler; Dispose repeats the
                    ' same cast to remove it.
                    Dim Source As IMASIconInvalidationSource = TryCast(Resolver, IMASIconInvalidationSource)
                    If Source IsNot Nothing Then
                        AddHandler Source.IconChanged, AddressOf OnInnerIconChanged
                    End If
                Next
            End If
        End Sub

        Public Function ResolveIcon(request As DRAVOLIOIconRequest) As DRAVOLIOIconResult Implements IMASIconResolver.ResolveIcon
            If _Disposed Then Return DRAVOLIOIconResult.None()

            For Each Resolver In _Resolvers
                Dim Result As DRAVOLIOIconResult = Nothing

                ' A resolver that throws is treated like one that found nothing, so one failing
                ' source does not stop the later ones from being asked.
                Try
                    Result = Resolver.ResolveIcon(request)
                Catch
                    Result = Nothing
                End Try

                ' A non-null result without an icon also falls through; with three resolvers where
                ' the first throws and the second returns no icon, the third one's result is
                ' returned.
                If Result IsNot Nothing AndAlso Result.HasIcon Then
                    Return Result
                End If
            Next

            ' Reached when the list is empty, after Dispose, or when no resolver had an icon.
            Return DRAVOLIOIconResult.None()
        End Function

        Public Event IconChanged As EventHandler Implements IMASIconInvalidationSource.IconChanged

        Private Sub OnInnerIconChanged(sender As Object, e As EventArgs)
            If _Disposed Then
                Return
            End If

            ' The sender is replaced with this composite, so listeners see a single source
            ' whichever inner resolver changed.
            RaiseEvent IconChanged(Me, EventArgs.Empty)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _Disposed Then
                Return
            End If

            ' The flag is set before the loop so that events raised by inner resolvers while they
            ' are being disposed are dropped by OnInnerIconChanged.
            _Disposed = True

            For Each Resolver In _Resolvers
                Dim Source As IMASIconInvalidationSource = TryCast(Resolver, IMASIconInvalidationSource)
                If Source IsNot Nothing Then
                    Try
                        RemoveHandler Source.IconChanged, AddressOf OnInnerIconChanged
                    Catch ex As Exception
                        DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Reusable\Visuals\Icons\IconSources\Resolvers\CompositeDRAVOLIOIconResolver.vb", 74)
                    End Try
                End If

                Dim Disposable As IDisposable = TryCast(Resolver, IDisposable)
                If Disposable IsNot Nothing Then
                    Try
                        Disposable.Dispose()
                    Catch ex As Exception
                        DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Reusable\Visuals\Icons\IconSources\Resolvers\CompositeDRAVOLIOIconResolver.vb", 83)
                    End Try
                End If
            Next

            ' With the list emptied, a later ResolveIcon call has nothing to walk, even apart from
            ' the _Disposed check.
            _Resolvers.Clear()
        End Sub
    End Class

End Namespace
