' Bundles the material, frame and chrome profiles that DRAVOLIOSurfaceThemeProfileResolver
' resolves for one theme context. They are set once in the constructor and exposed read-only.
Namespace ZenleNor.Rendering
    Friend NotInheritable Class DRAVOLIOSurfaceThemeProfile
        ' =========================================================
        ' ПУБЛИЧНЫЕ ПРОФИЛИ РОЛЕЙ ПОВЕРХНОСТИ
        ' =========================================================
        Friend ReadOnly Property Material As DRAVOLIOSurfaceMaterialThemeProfile
            Get
                Return _Material
            End Get
        End Property

        Friend ReadOnly Property Frame As DRAVOLIOSurfaceFrameThemeProfile
            Get
                Return _Frame
            End Get
        End Property

        Friend ReadOnly Property Chrome As DRAVOLIOSurfaceChromeThemeProfile
            Get
                Return _Chrome
            End Get
        End Property

        ' =========================================================
        ' ВНУТРЕННИЕ ДАННЫЕ
        ' =========================================================
        Private _Material As DRAVOLIOSurfaceMaterialThemeProfile
        Private _Frame As DRAVOLIOSurfaceFrameThemeProfile
        Private _Chrome As DRAVOLIOSurfaceChromeThemeProfile

        ' =========================================================
        ' КОНСТРУКТОР
        ' =========================================================
        Friend Sub New(
            material As DRAVOLIOSurfaceMaterialThemeProfile,
            frame As DRAVOLIOSurfaceFrameThemeProfile,
            chrome As DRAVOLIOSurfaceChromeThemeProfile)

            ' No Nothing checks are made here. DRAVOLIOSurfaceThemeProfileResolver.Resolve passes
            ' three newly built profiles.
            _Material = material
            _Frame = frame
            _Chrome = chrome
        End Sub

    End Class
End Namespace
