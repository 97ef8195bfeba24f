Namespace ZenleNor.Rendering
    ''' <summary>
    ''' PlatformDefault matches the literal frame and chrome fallback keys in
    ''' DRAVOLIOSurfaceVisualStyle.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceChromeIds
        ' =========================================================
        ' ИДЕНТИФИКАТОРЫ КОМПИЛЯЦИИ ОФОРМЛЕНИЯ ПОВЕРХНОСТИ
        ' =========================================================
        Friend Const PlatformDefault As String = "platform.default"

        ' =========================================================
        ' КОНСТРУКТОР
        ' =========================================================
        Private Sub New()
        End Sub

    End Class
End Namespace
