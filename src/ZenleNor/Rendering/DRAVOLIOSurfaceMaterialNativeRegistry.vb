' Keeps one shared map from material id to a native rule applier and a second map from material id
' to a palette resolver. Both maps use the trimmed id as the key and compare keys
' case-insensitively. Lookups never return Nothing. A blank, Nothing or unregistered id gets
' DRAVOLIOSurfaceMaterialDefaultRules.IgnoreNativePass for rules and the resolver stored under "*"
' for palettes. The "*" entry is seeded with DRAVOLIOSurfaceMaterialThemeResolver.Resolve when the
' single Instance is built.
Imports System
Imports System.Collections.Concurrent

Namespace ZenleNor.Rendering
    ''' <summary>
    ''' Registered per material id; it receives a rule contributor on which it can record material
    ''' rules and pass contributors by priority.
    ''' </summary>
    Friend Delegate Sub DRAVOLIOSurfaceNativeMaterialRuleApplier(contributor As DRAVOLIOSurfaceMaterialRuleContributor)

    Friend NotInheritable Class DRAVOLIOSurfaceMaterialNativeRegistry
        ''' <summary>
        ''' Rule appliers by normalized id; OrdinalIgnoreCase makes "Soft" and "soft" the same key.
        ''' </summary>
        Private ReadOnly _rulesById As ConcurrentDictionary(Of String, DRAVOLIOSurfaceNativeMaterialRuleApplier) =
            New ConcurrentDictionary(Of String, DRAVOLIOSurfaceNativeMaterialRuleApplier)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly _paletteResolversById As ConcurrentDictionary(Of String, Func(Of String, DRAVOLIOSurfaceMaterialContext, DRAVOLIOSurfaceMaterialPalette)) =
            New ConcurrentDictionary(Of String, Func(Of String, DRAVOLIOSurfaceMaterialContext, DRAVOLIOSurfaceMaterialPalette))(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' Built once by the shared initializer; the constructor is private, so every caller shares
        ''' these two maps.
        ''' </summary>
        Public Shared ReadOnly Instance As New DRAVOLIOSurfaceMaterialNativeRegistry

        Private Sub New()
            ' Instance field initializers have already run, so the map exists here. This seeds the
            ' "*" fallback that ResolvePaletteResolver indexes directly; registering "*" later
            ' replaces it, and passing Nothing restores Resolve.
            RegisterPaletteResolver("*", AddressOf DRAVOLIOSurfaceMaterialThemeResolver.Resolve)
        End Sub

        ''' <summary>
        ''' A later registration for the same id replaces the earlier one; a blank or Nothing id is
        ''' ignored without error.
        ''' </summary>
        Public Sub Register(materialId As String, ruleApplier As DRAVOLIOSurfaceNativeMaterialRuleApplier)
            Dim key = NormalizeId(materialId)
            If key Is Nothing Then
                Return
            End If

            ' Storing the no-op applier instead of Nothing keeps Contains true for the id and
            ' keeps GetRuleApplier from handing out Nothing.
            If ruleApplier Is Nothing Then
                ruleApplier = AddressOf DRAVOLIOSurfaceMaterialDefaultRules.IgnoreNativePass
            End If

            _rulesById(key) = ruleApplier
        End Sub

        Public Sub RegisterPaletteResolver(materialId As String, paletteResolver As Func(Of String, DRAVOLIOSurfaceMaterialContext, DRAVOLIOSurfaceMaterialPalette))
            Dim key = NormalizeId(materialId)
            If key Is Nothing Then
                Return
            End If

            If paletteResolver Is Nothing Then
                paletteResolver = AddressOf DRAVOLIOSurfaceMaterialThemeResolver.Resolve
            End If

            _paletteResolversById(key) = paletteResolver
        End Sub

        ''' <summary>
        ''' Checks only the rule map, so an id that has only a palette resolver reports False.
        ''' </summary>
        Public Function Contains(materialId As String) As Boolean
            Dim key = NormalizeId(materialId)
            Return Not key Is Nothing AndAlso _rulesById.ContainsKey(key)
        End Function

        Public Function ResolvePaletteResolver(materialId As String) As Func(Of String, DRAVOLIOSurfaceMaterialContext, DRAVOLIOSurfaceMaterialPalette)
            Dim key = NormalizeId(materialId)
            If Not key Is Nothing Then
                Dim registeredResolver As Func(Of String, DRAVOLIOSurfaceMaterialContext, DRAVOLIOSurfaceMaterialPalette) = Nothing
                If _paletteResolversById.TryGetValue(key, registeredResolver) AndAlso Not registeredResolver Is Nothing Then
                    Return registeredResolver
                End If
            End If

            ' Reached for blank ids and for ids without their own resolver; the "*" key is always
            ' present because the constructor seeds it and nothing here removes it.
            Return _paletteResolversById("*")
        End Function

        Public Function GetRuleApplier(materialId As String) As DRAVOLIOSurfaceNativeMaterialRuleApplier
            Dim key = NormalizeId(materialId)
            If Not key Is Nothing Then
                Dim applier As DRAVOLIOSurfaceNativeMaterialRuleApplier = Nothing
                If _rulesById.TryGetValue(key, applier) AndAlso Not applier Is Nothing Then
                    Return applier
                End If
            End If

            ' Unknown ids get the no-op applier, so callers can invoke the result without checking
            ' for Nothing.
            Return AddressOf DRAVOLIOSurfaceMaterialDefaultRules.IgnoreNativePass
        End Function

        ''' <summary>
        ''' Trims surrounding whitespace but keeps case, leaving case folding to the maps' comparer;
        ''' Nothing, empty and whitespace-only ids become Nothing.
        ''' </summary>
        Private Shared Function NormalizeId(materialId As String) As String
            If String.IsNullOrWhiteSpace(materialId) Then
                Return Nothing
            End If

            Return materialId.Trim()
        End Function
    End Class
End Namespace
