' Records the readiness of a single avatar as a status plus eight Boolean flags, fixed when the
' object is constructed. Ready is the only factory here, and it queries nothing. It returns Ready
' status with every flag True, unlike the group manifest, which asks the layout policy for most of
' its flags.
Namespace ZenleNor.Components
    Friend NotInheritable Class DRAVOLIOAvatarReadinessManifest
        Friend ReadOnly Property Status As DRAVOLIOAvatarReadinessStatus
        Friend ReadOnly Property PublicGatewayPresent As Boolean
        Friend ReadOnly Property ArchitectureRegistered As Boolean
        Friend ReadOnly Property HasIdentityPolicy As Boolean
        Friend ReadOnly Property HasUnicodeInitialsPolicy As Boolean
        Friend ReadOnly Property HasDeterministicFallbackColor As Boolean
        Friend ReadOnly Property HasPresenceTonePolicy As Boolean
        Friend ReadOnly Property HasHighDpiClipPolicy As Boolean
        Friend ReadOnly Property ParallelIdentitySystemAbsent As Boolean

        ''' <summary>
        ''' All eight flag parameters are Boolean and positional, so the argument order must match
        ''' the property order from PublicGatewayPresent to ParallelIdentitySystemAbsent. A swapped
        ''' pair would compile silently.
        ''' </summary>
        Friend Sub New(status As DRAVOLIOAvatarReadinessStatus,
                       publicGatewayPresent As Boolean,
                       architectureRegistered As Boolean,
                       hasIdentityPolicy As Boolean,
                       hasUnicodeInitialsPolicy As Boolean,
                       hasDeterministicFallbackColor As Boolean,
                       hasPresenceTonePolicy As Boolean,
                       hasHighDpiClipPolicy As Boolean,
                       parallelIdentitySystemAbsent As Boolean)
            Me.Status = status
            Me.PublicGatewayPresent = publicGatewayPresent
            Me.ArchitectureRegistered = architectureRegistered
            Me.HasIdentityPolicy = hasIdentityPolicy
            Me.HasUnicodeInitialsPolicy = hasUnicodeInitialsPolicy
            Me.HasDeterministicFallbackColor = hasDeterministicFallbackColor
            Me.HasPresenceTonePolicy = hasPresenceTonePolicy
            Me.HasHighDpiClipPolicy = hasHighDpiClipPolicy
            Me.ParallelIdentitySystemAbsent = parallelIdentitySystemAbsent
        End Sub

        ''' <summary>
        ''' Each call creates a new instance with the same constant values. The class does not
        ''' override Equals, so two results compare unequal by reference and must be compared
        ''' property by property.
        ''' </summary>
        Friend Shared Function Ready() As DRAVOLIOAvatarReadinessManifest
            Return New DRAVOLIOAvatarReadinessManifest(
                DRAVOLIOAvatarReadinessStatus.Ready,
                True,
                True,
                True,
                True,
                True,
                True,
                True,
                True)
        End Function
    End Class
End Namespace
