Imports ZenleNor.Rendering

Namespace ZenleNor.Application
''' <summary>
''' The key is trimmed and required. The display name falls back to the key.
''' </summary>
Public NotInheritable Class DRAVOLIOApplicationSurfaceMaterialOption

		Public Sub New(key As String, displayName As String)
			Dim normalizedKey As String = If(key, String.Empty).Trim()
			If normalizedKey.Length = 0 Then
				Throw New ArgumentException("A surface material key is required.", NameOf(key))
			End If

			Me.Key = normalizedKey
			' A whitespace-only display name is replaced by the key.
			Me.DisplayName = If(String.IsNullOrWhiteSpace(displayName), normalizedKey, displayName.Trim())
		End Sub

		''' <summary>
		'''     Material key accepted by the public surface-material runtime APIs.
		'''     This is either the automatic current default or a concrete
		'''     material identifier.
		''' </summary>
		Public ReadOnly Property Key As String

		''' <summary>Human-readable label intended for application UI option fields.</summary>
		Public ReadOnly Property DisplayName As String

		''' <summary>
		''' Returns DisplayName so list controls show the label.
		''' </summary>
		Public Overrides Function ToString() As String
			Return DisplayName
		End Function

End Class

''' <summary>
'''     Application integration facade for the public material catalog and
'''     runtime switch.
''' </summary>
Public NotInheritable Class DRAVOLIOApplicationSurfaceMaterialGateway
		''' <summary>
		''' One shared instance appears in every array this class returns.
		''' </summary>
		Private Shared ReadOnly _autoOption As New DRAVOLIOApplicationSurfaceMaterialOption("auto", "Auto / current default")

		Private Sub New()
		End Sub

		''' <summary>
		'''     Returns material choices suitable for an application installation
		'''     page.  The first item is always the automatic entry.
		''' </summary>
		Public Shared Function GetSelectableMaterials() As DRAVOLIOApplicationSurfaceMaterialOption()
			Dim definitions = DRAVOLIOSurfaceMaterialRegistry.RegisteredPublicDefinitions()
			Dim result As New List(Of DRAVOLIOApplicationSurfaceMaterialOption)()
			' Added before sorting, so the auto entry always stays first.
			result.Add(_autoOption)

			' Null definitions sort as an empty name and are skipped below.
			Array.Sort(definitions,
			           Function(left, right)
				           Dim leftName = If(left Is Nothing, String.Empty, left.DisplayName)
				           Dim rightName = If(right Is Nothing, String.Empty, right.DisplayName)
				           Return StringComparer.OrdinalIgnoreCase.Compare(leftName, rightName)
			           End Function)

			For Each definition In definitions
				If definition Is Nothing _
				   OrElse String.Equals(definition.Id, "surface.material.platform-default", StringComparison.OrdinalIgnoreCase) Then
					Continue For
				End If

				' A definition with a blank Id makes the constructor throw, which fails the whole
				' call.
				result.Add(New DRAVOLIOApplicationSurfaceMaterialOption(definition.Id, definition.DisplayName))
			Next

			Return result.ToArray()
		End Function

		''' <summary>
		'''     Normalizes configuration text according to the surface-material
		'''     storage convention.
		''' </summary>
		Public Shared Function NormalizeMaterialKey(materialKey As String) As String
			Return DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.NormalizeForStorage(materialKey)
		End Function

		''' <summary>
		'''     True when a material key represents automatic current-default
		'''     treatment.
		''' </summary>
		Public Shared Function IsAutoMaterialKey(materialKey As String) As Boolean
			Return DRAVOLIOSurfaceMaterialRuntimeSwitch.IsSwitchableDefaultMaterialKey(materialKey)
		End Function

		''' <summary>
		'''     Clears all runtime surface-material overrides.
		''' </summary>
		Public Shared Sub ResetRuntimeSwitch()
			DRAVOLIOSurfaceMaterialRuntimeSwitch.Reset()
		End Sub

		Public Shared Function CreateScope(window As DRAVOLIOApplicationWindow) As DRAVOLIOApplicationSurfaceMaterialScope
			Return New DRAVOLIOApplicationSurfaceMaterialScope(window)
		End Function

End Class
End Namespace
