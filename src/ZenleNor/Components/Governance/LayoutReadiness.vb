Namespace ZenleNor.Components.Governance

End Namespace
