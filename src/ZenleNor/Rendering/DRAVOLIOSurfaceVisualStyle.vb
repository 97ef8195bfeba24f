' Describes a surface visual style by its id, material, frame and chrome keys, role and feature
' set. The constructor replaces blank keys, an Unknown role and missing features with platform
' defaults, so every property has a usable value afterwards. The frame and chrome fallback
' "platform.default" equals DRAVOLIOSurfaceChromeIds.PlatformDefault. The material fallback is a
' key that DRAVOLIOSurfaceHeaderChromePlanner treats as not material-driven.
Namespace ZenleNor.Rendering
    Friend NotInheritable Class DRAVOLIOSurfaceVisualStyle
        ' =========================================================
        ' ПУБЛИЧНЫЕ ДАННЫЕ ВИЗУАЛЬНОГО СТИЛЯ
        ' =========================================================
        Friend ReadOnly Property Id As String
            Get
                Return _Id
            End Get
        End Property

        Friend ReadOnly Property SurfaceMaterialKey As String
            Get
                Return _SurfaceMaterialKey
            End Get
        End Property

        Friend ReadOnly Property SurfaceFrameKey As String
            Get
                Return _SurfaceFrameKey
            End Get
        End Property

        Friend ReadOnly Property SurfaceChromeKey As String
            Get
                Return _SurfaceChromeKey
            End Get
        End Property

        Friend ReadOnly Property SurfaceRole As DRAVOLIOSurfaceRole
            Get
                Return _SurfaceRole
            End Get
        End Property

        Friend ReadOnly Property Features As DRAVOLIOSurfaceVisualStyleFeatures
            Get
                Return _Features
            End Get
        End Property

        ' =========================================================
        ' ВНУТРЕННИЕ ПОЛЯ
        ' =========================================================
        Private _Id As String
        Private _SurfaceMaterialKey As String
        Private _SurfaceFrameKey As String
        Private _SurfaceChromeKey As String
        Private _SurfaceRole As DRAVOLIOSurfaceRole
        Private _Features As DRAVOLIOSurfaceVisualStyleFeatures

        ' Создает честный визуальный стиль поверхности.
        Friend Sub New(
            id As String,
            surfaceMaterialKey As String,
            surfaceFrameKey As String,
            surfaceChromeKey As String,
            surfaceRole As DRAVOLIOSurfaceRole,
            features As DRAVOLIOSurfaceVisualStyleFeatures)

            _Id = NormalizeKey(id, "platform.dialog-frame")
            _SurfaceMaterialKey = NormalizeKey(surfaceMaterialKey, "surface.material.platform-default")
            _SurfaceFrameKey = NormalizeKey(surfaceFrameKey, "platform.default")
            _SurfaceChromeKey = NormalizeKey(surfaceChromeKey, "platform.default")
            ' Unknown is replaced by PanelShell; any other role is kept.
            _SurfaceRole = If(surfaceRole = DRAVOLIOSurfaceRole.Unknown, DRAVOLIOSurfaceRole.PanelShell, surfaceRole)
            ' A non-Nothing features value is kept as given; Nothing becomes PlatformDialogFrame.
            _Features = If(features, DRAVOLIOSurfaceVisualStyleFeatures.PlatformDialogFrame)
        End Sub

        ' =========================================================
        ' ВНУТРЕННИЕ ПОМОЩНИКИ
        ' =========================================================
        Private Shared Function NormalizeKey(value As String, fallback As String) As String
            ' The key is only trimmed, and its case is preserved. Nothing, empty or
            ' whitespace-only input returns the fallback. For example, "  card.frame " gives
            ' "card.frame".
            Dim normalized As String = If(value, String.Empty).Trim()
            If normalized.Length = 0 Then
                Return fallback
            End If

            Return normalized
        End Function

    End Class
End Namespace
