Namespace ZenleNor.Controls.Governance

End Namespace
