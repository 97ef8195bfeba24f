Imports System

Namespace ZenleNor.Components.DropDownMenu

    ''' <summary>
    ''' Fixed record of menu alignment flags. Instances are created only through CreateCurrent,
    ''' because the constructor is private.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOMenuContextFlyoutPremiumAlignmentManifest

        ''' <summary>
        ''' Copies each argument into the read-only auto-property of the same name, so an instance
        ''' never changes after it is built and all ten values must be supplied at once.
        ''' </summary>
        Private Sub New(name As String,
                        status As DRAVOLIOMenuContextFlyoutPremiumAlignmentStatus,
                        preservesPublicMenuApi As Boolean,
                        usesDropDownMenuBuilder As Boolean,
                        contextMenusUseFloatRuntime As Boolean,
                        dropDownMenusUseFloatRuntime As Boolean,
                        menuButtonKeepsToolboxContract As Boolean,
                        menuButtonUsesPremiumChrome As Boolean,
                        hasNoParallelMenuService As Boolean,
                        hasNoNativeContextMenuPath As Boolean)

            ' A null name is stored as an empty string.
            Me.Name = If(name, String.Empty)
            ' Status is stored without a range check, so any enum value is accepted, but only
            ' PremiumAligned can make IsPremiumAligned True.
            Me.Status = status
            Me.PreservesPublicMenuApi = preservesPublicMenuApi
            Me.UsesDropDownMenuBuilder = usesDropDownMenuBuilder
            Me.ContextMenusUseFloatRuntime = contextMenusUseFloatRuntime
            Me.DropDownMenusUseFloatRuntime = dropDownMenusUseFloatRuntime
            Me.MenuButtonKeepsToolboxContract = menuButtonKeepsToolboxContract
            Me.MenuButtonUsesPremiumChrome = menuButtonUsesPremiumChrome
            Me.HasNoParallelMenuService = hasNoParallelMenuService
            Me.HasNoNativeContextMenuPath = hasNoNativeContextMenuPath
        End Sub

        ''' <summary>
        ''' Because the constructor coalesces Nothing, callers can read Name without a null check;
        ''' CreateCurrent always supplies a fixed label.
        ''' </summary>
        Friend ReadOnly Property Name As String

        Friend ReadOnly Property Status As DRAVOLIOMenuContextFlyoutPremiumAlignmentStatus

        Friend ReadOnly Property PreservesPublicMenuApi As Boolean

        Friend ReadOnly Property UsesDropDownMenuBuilder As Boolean

        ''' <summary>
        ''' Context menus and drop-down menus have separate flags, so either one can be False while
        ''' the other stays True.
        ''' </summary>
        Friend ReadOnly Property ContextMenusUseFloatRuntime As Boolean

        Friend ReadOnly Property DropDownMenusUseFloatRuntime As Boolean

        Friend ReadOnly Property MenuButtonKeepsToolboxContract As Boolean

        Friend ReadOnly Property MenuButtonUsesPremiumChrome As Boolean

        ''' <summary>
        ''' This flag and HasNoNativeContextMenuPath have negative names: True means the thing is
        ''' absent. Keep that meaning, because IsPremiumAligned needs both to be True.
        ''' </summary>
        Friend ReadOnly Property HasNoParallelMenuService As Boolean

        Friend ReadOnly Property HasNoNativeContextMenuPath As Boolean

        ''' <summary>
        ''' True only when the status is PremiumAligned and all eight flags are True. A single False
        ''' makes the whole result False.
        ''' </summary>
        Friend ReadOnly Property IsPremiumAligned As Boolean
            Get
                ' AndAlso stops at the first False, and Status is checked first. With the literals
                ' from CreateCurrent, every check passes and the result is True. If Status were
                ' any other value, the flags would not be read at all. Each operand is a plain
                ' property read, so the order changes no side effects.
                Return Me.Status = DRAVOLIOMenuContextFlyoutPremiumAlignmentStatus.PremiumAligned AndAlso
                       Me.PreservesPublicMenuApi AndAlso
                       Me.UsesDropDownMenuBuilder AndAlso
                       Me.ContextMenusUseFloatRuntime AndAlso
                       Me.DropDownMenusUseFloatRuntime AndAlso
                       Me.MenuButtonKeepsToolboxContract AndAlso
                       Me.MenuButtonUsesPremiumChrome AndAlso
                       Me.HasNoParallelMenuService AndAlso
                       Me.HasNoNativeContextMenuPath
            End Get
        End Property

        ''' <summary>
        ''' Every value here is a literal. Nothing inspects the menu code, so these flags change
        ''' only when this call is edited.
        ''' </summary>
        Friend Shared Function CreateCurrent() As DRAVOLIOMenuContextFlyoutPremiumAlignmentManifest
            ' The eight Boolean arguments are passed by name because a positional swap between two
            ' of them would still compile and silently assign the wrong flag. Each call builds a
            ' new instance.
            Return New DRAVOLIOMenuContextFlyoutPremiumAlignmentManifest(
                "DRAVOLIO Menu / ContextMenu / Flyout Premium Alignment",
                DRAVOLIOMenuContextFlyoutPremiumAlignmentStatus.PremiumAligned,
                preservesPublicMenuApi:=True,
                usesDropDownMenuBuilder:=True,
                contextMenusUseFloatRuntime:=True,
                dropDownMenusUseFloatRuntime:=True,
                menuButtonKeepsToolboxContract:=True,
                menuButtonUsesPremiumChrome:=True,
                hasNoParallelMenuService:=True,
                hasNoNativeContextMenuPath:=True)
        End Function

    End Class
End Namespace
