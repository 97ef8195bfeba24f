' Four integration stages numbered 0 to 3; CatalogedCurrentConsumer is the default.
Namespace ZenleNor.Virtualization
    Friend Enum DRAVOLIOVirtualizationIntegrationStage
        CatalogedCurrentConsumer
        ReadyForControlledOptIn
        ActiveSharedControllerConsumer
        ComposedSharedControllerConsumer
    End Enum
End Namespace
