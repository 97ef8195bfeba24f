Namespace ZenleNor.Animation

End Namespace
