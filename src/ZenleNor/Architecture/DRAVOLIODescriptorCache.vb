Option Strict On
Option Explicit On

Imports System.Linq

Namespace ZenleNor.Architecture

	''' <summary>
	''' Internal read cache for the architectural registry.
	''' Built lazily, rebuilt only on explicit test reset, and never used for developer-facing lookup.
	'''
	''' A cache miss is not fallback. It is a registration error.
	''' </summary>
	Friend NotInheritable Class DRAVOLIODescriptorCache

		''' <summary>
		''' Set only after BuildCore succeeds. If BuildCore throws, the next call tries the build
		''' again.
		''' </summary>
		Private Shared _built As Boolean
		Private Shared _registeredByType As Dictionary(Of Type, DRAVOLIOComponentDescriptor)
		Private Shared ReadOnly _gate As New Object()

		Private Sub New()
		End Sub

		''' <summary>
		''' The outer test avoids locking after the first build. The inner test stops a waiting
		''' thread from building again.
		''' </summary>
		Friend Shared Sub EnsureBuilt()
			If Not _built Then
				SyncLock _gate
					If _built Then Return
					BuildCore()
					_built = True
				End SyncLock
			End If
		End Sub

		''' <summary>
		''' Clears only this cache. DRAVOLIOComponentRegistry.ResetForTests must also run for a new
		''' descriptor list to be read.
		''' </summary>
		Friend Shared Sub Reset()
			SyncLock _gate
				_built = False
				_registeredByType = Nothing
			End SyncLock
		End Sub

		''' <summary>
		''' A reader keeps the map it got, so a Reset or rebuild on another thread cannot leave it
		''' with Nothing or a half-filled map.
		''' </summary>
		Private Shared Function GetMap() As Dictionary(Of Type, DRAVOLIOComponentDescriptor)
			Dim map = System.Threading.Volatile.Read(_registeredByType)
			If map IsNot Nothing Then Return map

			SyncLock _gate
				EnsureBuilt()
				Return _registeredByType
			End SyncLock
		End Function

		''' <summary>
		''' The build runs even for a Nothing type, so build errors surface here. A False result
		''' always leaves descriptor as Nothing.
		''' </summary>
		Friend Shared Function TryGetRegistered(componentType As Type, ByRef descriptor As DRAVOLIOComponentDescriptor) As Boolean
			Dim map = GetMap()

			descriptor = Nothing
			If componentType Is Nothing Then Return False

			Return map.TryGetValue(componentType, descriptor)
		End Function

		''' <summary>
		''' A miss throws: an unregistered type is a registration error, not a cue to fall back.
		''' </summary>
		Friend Shared Function GetRegistered(componentType As Type) As DRAVOLIOComponentDescriptor
			Dim map = GetMap()

			If componentType Is Nothing Then
				Throw New ArgumentNullException(NameOf(componentType))
			End If

			Dim descriptor As DRAVOLIOComponentDescriptor = Nothing
			If Not map.TryGetValue(componentType, descriptor) Then
				Throw New InvalidOperationException(
			    "Architectural component is not registered in DRAVOLIOComponentRegistry: " &
			    componentType.FullName)
			End If

			Return descriptor
		End Function

		Friend Shared Function GetAllRegistered() As DRAVOLIOComponentDescriptor()
			' Dictionary enumeration order is not specified, so this array need not follow
			' registration order.
			Return GetMap().Values.ToArray()
		End Function

		Private Shared Sub BuildCore()
			' Descriptors without a type are dropped here. DRAVOLIOContractConsumptionGuard reports
			' them instead.
			Dim descriptors = DRAVOLIOComponentRegistry.Components.
			Where(Function(d) d IsNot Nothing AndAlso d.ComponentType IsNot Nothing).
			ToArray()

			Dim map = New Dictionary(Of Type, DRAVOLIOComponentDescriptor)()

			For Each descriptor In descriptors
				' A duplicate throws instead of keeping the last entry, so two providers
				' registering one type fail the build. _built stays False, so the next call
				' rebuilds from scratch.
				If map.ContainsKey(descriptor.ComponentType) Then
					Throw New InvalidOperationException(
				    "Duplicate DRAVOLIO architecture descriptor for type: " &
				    descriptor.ComponentType.FullName)
				End If

				map.Add(descriptor.ComponentType, descriptor)
			Next

			' Published only when complete.
			System.Threading.Volatile.Write(_registeredByType, map)
		End Sub

	End Class

End Namespace
