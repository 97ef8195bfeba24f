' Builds, once and lazily, the flat list of descriptors supplied by the component registration
' providers, and exposes it through Components. Providers come from the explicit provider
' manifest. Only when the manifest returns Nothing or an empty list does the code scan this
' assembly by reflection for concrete provider types, and it records that fallback in the
' discovery diagnostics. The build appends descriptors in provider order, skips null lists and
' null entries, and stores the result as an array under a lock. ResetForTests clears the list, so
' the next read rebuilds it.
Option Strict On
Option Explicit On

Imports System.Linq

Namespace ZenleNor.Architecture

	''' <summary>
	''' Internal architectural registry.
	''' Static component-list assembly is delegated to the IMASComponentRegistrationProvider implementations.
	''' </summary>
	Friend NotInheritable Class DRAVOLIOComponentRegistry

		''' <summary>
		''' Nothing means the list has not been built yet; it is set only inside the lock.
		''' </summary>
		Private Shared _components As IReadOnlyList(Of DRAVOLIOComponentDescriptor)
		Private Shared ReadOnly _gate As New Object()

		Private Sub New()
		End Sub

		Friend Shared ReadOnly Property Components As IReadOnlyList(Of DRAVOLIOComponentDescriptor)
			Get
				' The first read of the property triggers the build, including provider discovery.
				EnsureBuilt()
				Return _components
			End Get
		End Property

		''' <summary>
		''' Clears discovery diagnostics too, so a rebuild records fresh state. DRAVOLIODescriptorCache
		''' keeps its dictionary until its own Reset is called.
		''' </summary>
		Friend Shared Sub ResetForTests()
			SyncLock _gate
				_components = Nothing
				DRAVOLIOArchitectureProviderDiscoveryDiagnostics.Reset()
			End SyncLock
		End Sub

		Private Shared Sub EnsureBuilt()
			' The unlocked test keeps later reads cheap. The second test under the lock stops two
			' threads that race on first access from both building.
			If _components Is Nothing Then
				SyncLock _gate
					If _components IsNot Nothing Then Return
					Dim built As New List(Of DRAVOLIOComponentDescriptor)()
					Dim providers = DiscoverProviders()

					' Provider order is kept and duplicates are not removed here. Duplicate types
					' fail later, in DRAVOLIODescriptorCache.BuildCore.
					For Each provider In providers
						Dim providerComponents = provider.GetComponents()
						If providerComponents Is Nothing Then Continue For

						For Each descriptor In providerComponents
							If descriptor Is Nothing Then Continue For

							built.Add(descriptor)
						Next
					Next

					' Assigned only after every provider has been read, so _components never holds
					' a partial list.
					_components = built.ToArray()
				End SyncLock
			End If
		End Sub

		Private Shared Function DiscoverProviders() As IMASComponentRegistrationProvider()
			Dim manifestProviders = DRAVOLIOArchitectureProviderManifest.GetComponentRegistrationProviders()
			' A manifest that returns Nothing or an empty list falls back to reflection. A
			' non-empty manifest whose entries are all null yields an empty provider array and
			' does not fall back.
			If manifestProviders IsNot Nothing AndAlso manifestProviders.Count > 0 Then
				Return manifestProviders.Where(Function(provider) provider IsNot Nothing).ToArray()
			End If

			DRAVOLIOArchitectureProviderDiscoveryDiagnostics.RecordReflectionFallback("The explicit component registration manifest returned no providers.")

			Return DiscoverProvidersByReflectionFallback()
		End Function

		Private Shared Function DiscoverProvidersByReflectionFallback() As IMASComponentRegistrationProvider()
			' Excludes abstract types, interfaces and the manifest type itself. Ordering by full
			' name with ordinal comparison fixes provider order, and so descriptor order, across
			' runs.
			Dim candidateTypes = GetLoadableTypes(GetType(DRAVOLIOComponentRegistry).Assembly, "component registration providers").
			    Where(Function(t) t IsNot Nothing AndAlso
				t.IsAbstract = False AndAlso
				t.IsInterface = False AndAlso
				GetType(IMASComponentRegistrationProvider).IsAssignableFrom(t) AndAlso
				Not t Is GetType(DRAVOLIOArchitectureProviderManifest)) _
				.OrderBy(Function(t) t.FullName, StringComparer.Ordinal)

			Dim providers As New List(Of IMASComponentRegistrationProvider)()

			For Each providerType In candidateTypes
				Try
					' nonPublic:=True allows providers with non-public parameterless constructors.
					' A failing constructor is rethrown with the provider name, which aborts the
					' whole build.
					Dim provider As IMASComponentRegistrationProvider =
					    TryCast(Activator.CreateInstance(providerType, nonPublic:=True), IMASComponentRegistrationProvider)

					If provider IsNot Nothing Then
						providers.Add(provider)
					End If
				Catch ex As Exception
					Throw New InvalidOperationException(
					    "Failed to create DRAVOLIO component registration provider: " &
					    providerType.FullName, ex)
				End Try
			Next

			Return providers.ToArray()
		End Function

		Private Shared Function GetLoadableTypes(assembly As Reflection.Assembly, scope As String) As IEnumerable(Of Type)
			' A null assembly yields no types, so the fallback then finds no providers.
			If assembly Is Nothing Then Return Array.Empty(Of Type)()

			Try
				Return assembly.GetTypes()
			Catch ex As Reflection.ReflectionTypeLoadException
				DRAVOLIOArchitectureProviderDiscoveryDiagnostics.RecordReflectionTypeLoadFailure(scope, ex)
				' After a partial load, the types that did load are still searched; the failure is
				' recorded under the given scope label.
				Return ex.Types.Where(Function(t) t IsNot Nothing)
			End Try
		End Function

	End Class

End Namespace
