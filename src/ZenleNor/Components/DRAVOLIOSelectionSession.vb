Namespace ZenleNor.Components

End Namespace
