' Turns user-supplied material keys into canonical "surface.material.*" keys. NormalizeForStorage
' keeps empty or "auto" as the literal "auto" and sends everything else through the alias table.
' NormalizeForResolution then replaces "auto" with the platform default key. The IsAutoOrEmpty,
' IsExplicitMaterial and UsesLegacyMaterialPrefix checks only trim their input and never consult
' the alias table.
Imports System

Namespace ZenleNor.Rendering

    '''
    ''' Central material key normalizer.
    '''
    ''' Legacy aliases such as SoftMist/FrostedGlass/CrystalIce/WarmPaper and
    ''' Default are accepted as inputs and mapped to canonical material keys.
    ''' NormalizeForResolution additionally maps "auto" or empty keys to the
    ''' platform default material.
    '''
    Friend NotInheritable Class DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer
        ''' <summary>
        ''' The private constructor prevents instantiation, so every member is reached through the
        ''' class name.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Trimmed empty input and any casing of "auto" are returned as lowercase "auto" so the
        ''' unset state survives storage, while other keys are canonicalised; for example "
        ''' Frosted_Glass " compacts to "frostedglass" and becomes "surface.material.frosted-glass".
        ''' </summary>
        Friend Shared Function NormalizeForStorage(
            ByVal materialKey As String
        ) As String
            Dim raw As String = NormalizeRaw(materialKey)
            If raw.Length = 0 OrElse String.Equals(raw, "auto", StringComparison.OrdinalIgnoreCase) Then Return "auto"

            Return NormalizeAliasOrCanonical(raw)
        End Function

        Friend Shared Function NormalizeForResolution(
            ByVal materialKey As String
        ) As String
            ' Storage normalization runs first, so null, blank and "AUTO" all arrive here as
            ' "auto" and resolve to the platform default key, while aliases such as "Default"
            ' already come back canonical.
            Dim canonicalKey As String = NormalizeForStorage(materialKey)
            If canonicalKey.Length = 0 OrElse String.Equals(canonicalKey, "auto", StringComparison.OrdinalIgnoreCase) Then
                Return "surface.material.platform-default"
            End If

            Return canonicalKey
        End Function

        Friend Shared Function IsAutoOrEmpty(
            ByVal materialKey As String
        ) As Boolean
            ' Only trimming is applied, so an alias such as "Default" counts as explicit here even
            ' though it resolves to the same platform default that "auto" does.
            Dim normalizedValue As String = NormalizeRaw(materialKey)
            Return normalizedValue.Length = 0 OrElse String.Equals(normalizedValue, "auto", StringComparison.OrdinalIgnoreCase)
        End Function

        Friend Shared Function IsExplicitMaterial(
            ByVal materialKey As String
        ) As Boolean
            Return Not IsAutoOrEmpty(materialKey)
        End Function

        Friend Shared Function UsesLegacyMaterialPrefix(
            ByVal materialKey As String
        ) As Boolean
            ' The test runs on the trimmed raw text, so an already canonical
            ' "surface.material.soft-mist" does not match, while "Material.SoftMist" does.
            Return NormalizeRaw(materialKey).StartsWith("material.", StringComparison.OrdinalIgnoreCase)
        End Function

        Private Shared Function NormalizeRaw(
            ByVal materialKey As String
        ) As String
            ' Null is treated as an empty string, so callers never have to null-check before
            ' comparing lengths.
            Return (If(materialKey, String.Empty)).Trim()
        End Function

        Private Shared Function NormalizeAliasOrCanonical(
            ByVal key As String
        ) As String
            Dim normalizedKey As String = key.Trim()
            ' Underscores, hyphens, dots and spaces are removed and the result is lower-cased, so
            ' "Soft Mist", "soft_mist" and "material.SoftMist" all compact to the same token. Each
            ' canonical key also compacts to one of the listed tokens
            ' ("surface.material.crystal-ice.native" becomes "surfacematerialcrystalicenative"),
            ' so normalizing an already canonical key returns it unchanged.
            Dim compact As String = normalizedKey.Replace("_", String.Empty).Replace("-", String.Empty).Replace(".", String.Empty).Replace(" ", String.Empty).ToLowerInvariant()

            Select Case compact
                Case "default", "platform", "platformdefault", "materialdefault", "surfacematerialplatformdefault"
                    Return "surface.material.platform-default"
                Case "soft", "mist", "softmist", "softglass", "materialsoftmist", "surfacematerialsoftmist"
                    Return "surface.material.soft-mist"
                Case "glass", "frost", "frosted", "frostedglass", "materialfrostedglass", "surfacematerialfrostedglass"
                    Return "surface.material.frosted-glass"
                Case "crystal", "ice", "crystalice", "materialcrystalice", "surfacematerialcrystalice"
                    Return "surface.material.crystal-ice"
                Case "nativecrystal", "nativeice", "nativecrystalice", "crystalnative", "icenative", "crystalicenative", "crystaliceidentity", "crystaliceidentitypreserving", "unthemedcrystal", "unthemedice", "unthemedcrystalice", "materialunthemedcrystalice", "surfacematerialcrystalicenative"
                    Return "surface.material.crystal-ice.native"
                Case "paper", "warm", "warmpaper", "materialwarmpaper", "surfacematerialwarmpaper"
                    Return "surface.material.warm-paper"
                Case "nativepaper", "nativewarm", "nativewarmpaper", "papernative", "warmnative", "warmpapernative", "warmpaperidentity", "warmpaperidentitypreserving", "unthemedpaper", "unthemedwarm", "unthemedwarmpaper", "materialunthemedwarmpaper", "surfacematerialwarmpapernative"
                    Return "surface.material.warm-paper.native"
                Case "graphite", "metal", "graphitemetal", "materialgraphitemetal", "surfacematerialgraphitemetal"
                    Return "surface.material.graphite-metal"
                ' An unrecognised key is returned trimmed but with its original casing and
                ' separators, so unknown materials pass through rather than being rejected.
                Case Else
                    Return normalizedKey
            End Select
        End Function
    End Class

End Namespace
