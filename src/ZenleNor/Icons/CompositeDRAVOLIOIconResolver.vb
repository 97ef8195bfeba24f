' Combines several icon resolvers into one by asking each in construction order and returning the
' first result that has an icon, or an empty result when none does. An exception from an inner
' resolver is swallowed so the next resolver still gets a chance. Change notifications from inner
' resolvers are re-raised as this object's own event, with itself as sender. Dispose unhooks those
' handlers and disposes the inner resolvers; after that, resolution returns an empty result and no
' events are forwarded.
Namespace ZenleNor.Icons
	Friend NotInheritable Class CompositeDRAVOLIOIconResolver
		Implements IMASIconResolver
		Implements IMASIconInvalidationSource
		Implements IDisposable

		Private ReadOnly _resolvers As List(Of IMASIconResolver) = New List(Of IMASIconResolver)
		Private _disposed As Boolean

		''' <summary>
		''' Null sequences and null entries are skipped, so an empty input gives a resolver whose
		''' ResolveIcon returns the empty result.
		''' </summary>
		Friend Sub New(resolvers As IEnumerable(Of IMASIconResolver))
			If resolvers IsNot Nothing Then
				For Each resolver In resolvers
					If resolver IsNot Nothing Then
						_resolvers.Add(resolver)
						Dim invalidationSource = TryCast(resolver, IMASIconInvalidationSource)
						If invalidationSource IsNot Nothing Then AddHandler invalidationSource.IconChanged, AddressOf OnInnerIconChanged
					End If
				Next
			End If
		End Sub

		Public Function ResolveIcon(request As DRAVOLIOIconRequest) As DRAVOLIOIconResult Implements IMASIconResolver.ResolveIcon
			If _disposed Then Return DRAVOLIOIconResult.None()

			For Each resolver In _resolvers
				Dim result As DRAVOLIOIconResult = Nothing
				Try
					result = resolver.ResolveIcon(request)
				Catch ex As Exception
					ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowRecoverable(ex, Nothing, NameOf(ResolveIcon))
					result = Nothing
				End Try

				' A null result or one without an icon falls through to the next resolver, so the
				' order of the input list sets priority.
				If result IsNot Nothing AndAlso result.HasIcon Then Return result
			Next

			Return DRAVOLIOIconResult.None()
		End Function

		Public Event IconChanged As EventHandler Implements IMASIconInvalidationSource.IconChanged

		Private Sub OnInnerIconChanged(sender As Object, e As EventArgs)
			If _disposed Then Return
			RaiseEvent IconChanged(Me, EventArgs.Empty)
		End Sub

		Public Sub Dispose() Implements IDisposable.Dispose
			If _disposed Then Return
			_disposed = True

			' Each resolver's handler is removed before the resolver is disposed. Each step has
			' its own catch, so one failure does not stop cleanup of the remaining resolvers.
			For Each resolver In _resolvers
				Dim invalidationSource = TryCast(resolver, IMASIconInvalidationSource)
				If invalidationSource IsNot Nothing Then
					Try
						RemoveHandler invalidationSource.IconChanged, AddressOf OnInnerIconChanged
					Catch ex As Exception
						ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
					End Try
				End If

				Dim disposable = TryCast(resolver, IDisposable)
				If disposable IsNot Nothing Then
					Try
						disposable.Dispose()
					Catch ex As Exception
						ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
					End Try
				End If
			Next

			_resolvers.Clear()
		End Sub
	End Class
End Namespace
