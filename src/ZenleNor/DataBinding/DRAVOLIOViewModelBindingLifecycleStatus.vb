' Internal lifecycle statuses of a view-model binding, numbered implicitly 0 to 9, with Active as
' the default.
Namespace ZenleNor.DataBinding

  Friend Enum DRAVOLIOViewModelBindingLifecycleStatus
    Active
    SourceNotificationSubscribed
    SourceNotificationUnsubscribed
    CommandRegistered
    CommandReleased
    ReentrantRefreshBlocked
    ReentrantPushBlocked
    SourceUnavailable
    Disposed
    EvidenceOnly
  End Enum

End Namespace
