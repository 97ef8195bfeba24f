Namespace ZenleNor.Widgets

End Namespace
