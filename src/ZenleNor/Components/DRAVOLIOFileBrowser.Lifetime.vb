Namespace ZenleNor.Components
    Partial Friend NotInheritable Class DRAVOLIOFileBrowser

    End Class
End Namespace
