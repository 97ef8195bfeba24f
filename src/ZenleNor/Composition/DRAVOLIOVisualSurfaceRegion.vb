Namespace ZenleNor.Composition

End Namespace
