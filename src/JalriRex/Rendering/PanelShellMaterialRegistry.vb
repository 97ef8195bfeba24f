' Keeps one process-wide, case-insensitive map from material id to surface material, filled with
' the built-in materials the first time it is used. Every public member takes the same shared lock
' and seeds the defaults before touching the map, so registration and lookup can run in any order
' from any thread. Resolve treats an empty key or "auto" as "theme.frame" and always returns a
' material. TryResolve and Contains only trim the key and do no such aliasing.
Namespace JalriRex.Rendering
    ''' <summary>
    ''' Flags that say which chrome parts a material paints itself; SurfaceOnly clears all three and
    ''' FullChrome sets all three.
    ''' </summary>
    Friend Structure PanelShellMaterialFeatures
        Public Shared ReadOnly SurfaceOnly As New PanelShellMaterialFeatures(False, False, False)
        Public Shared ReadOnly FullChrome As New PanelShellMaterialFeatures(True, True, True)

        Public Sub New(drawsOwnBorder As Boolean, drawsOwnShadow As Boolean, drawsOwnGlow As Boolean)
            Me.DrawsOwnBorder = drawsOwnBorder
            Me.DrawsOwnShadow = drawsOwnShadow
            Me.DrawsOwnGlow = drawsOwnGlow
        End Sub

        Public ReadOnly DrawsOwnBorder As Boolean
        Public ReadOnly DrawsOwnShadow As Boolean
        Public ReadOnly DrawsOwnGlow As Boolean
    End Structure

    Friend NotInheritable Class PanelShellMaterialRegistry

        ''' <summary>
        ''' Private constructor: every member is Shared, so the class is never instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        Private Shared ReadOnly _sync As New Object()
        Private Shared ReadOnly _materials As New Dictionary(Of String, IPanelShellSurfaceMaterial)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Set once by EnsureDefaultsNoLock; read and written only while _sync is held.
        ''' </summary>
        Private Shared _initialized As Boolean

        Public Shared Sub Register(material As IPanelShellSurfaceMaterial)
            If material Is Nothing Then
                Throw New ArgumentNullException(NameOf(material))
            End If
            If String.IsNullOrWhiteSpace(material.Id) Then
                Throw New ArgumentException("Material Id is required.", NameOf(material))
            End If

            SyncLock _sync
                ' Seeding happens before the insert, so a custom material registered under a
                ' built-in id is not overwritten later when the defaults are seeded.
                EnsureDefaultsNoLock()
                ' Indexer assignment replaces any earlier material with the same id, ignoring
                ' case.
                _materials(material.Id) = material
            End SyncLock
        End Sub

        Public Shared Function Resolve(materialKey As String, Optional fallback As IPanelShellSurfaceMaterial = Nothing) As IPanelShellSurfaceMaterial
            SyncLock _sync
                EnsureDefaultsNoLock()

                Dim key As String = (If(materialKey, String.Empty)).Trim()
                ' Whitespace-only keys trim to empty, so "", " " and "AUTO" all resolve to
                ' theme.frame.
                If key.Length = 0 OrElse String.Equals(key, "auto", StringComparison.OrdinalIgnoreCase) Then
                    key = "theme.frame"
                End If

                Dim material As IPanelShellSurfaceMaterial = Nothing
                If _materials.TryGetValue(key, material) Then
                    Return material
                End If

                ' For an unknown key, the caller's fallback wins over the default frame material.
                If fallback IsNot Nothing Then
                    Return fallback
                End If

                ' EnsureDefaultsNoLock seeds theme.frame and nothing here removes an entry, so
                ' this lookup finds a material; Register can only replace it.
                Return _materials("theme.frame")
            End SyncLock
        End Function

        Public Shared Function TryResolve(materialKey As String, ByRef material As IPanelShellSurfaceMaterial) As Boolean
            SyncLock _sync
                EnsureDefaultsNoLock()
                ' No aliasing here: an empty key returns False, and "auto" matches only a material
                ' registered under that literal id.
                Return _materials.TryGetValue(If(materialKey, String.Empty).Trim(), material)
            End SyncLock
        End Function

        Public Shared Function Contains(materialKey As String) As Boolean
            SyncLock _sync
                EnsureDefaultsNoLock()
                Return _materials.ContainsKey(If(materialKey, String.Empty).Trim())
            End SyncLock
        End Function

        ''' <summary>
        ''' The caller must already hold _sync. The body runs once, and later calls return at once.
        ''' </summary>
        Private Shared Sub EnsureDefaultsNoLock()
            If _initialized Then Return

            _materials("theme.frame") = New ThemeFramePanelShellMaterial()
            _materials("material.soft-mist") = New SoftMistPanelShellMaterial()
            _materials("material.frosted-glass") = New FrostedGlassPanelShellMaterial()
            _materials("material.crystal-ice") = New CrystalIcePanelShellMaterial()
            _materials("material.warm-paper") = New WarmPaperPanelShellMaterial()
            _materials("material.graphite-metal") = New GraphiteMetalPanelShellMaterial()

            _initialized = True
        End Sub
    End Class
End Namespace
