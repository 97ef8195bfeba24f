Namespace ZenleNor.Rendering

    ''' <summary>
    ''' The surface that material rules and pass contributors are applied to. The rules receive it
    ''' only as a handle; no member of it is read yet.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceMaterialTarget
    End Class
End Namespace
