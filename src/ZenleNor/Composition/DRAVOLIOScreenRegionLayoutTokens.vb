' Holds the sizing constants for screen regions and command actions. Each Resolve method
' normalizes the given profile and scales a base value: widths by WidthScale, heights by
' HeightScale and spacing by GapScale. The class cannot be instantiated, so it is used only
' through its shared members.
Imports ZenleNor.Layout

Namespace ZenleNor.Composition
    Friend NotInheritable Class DRAVOLIOScreenRegionLayoutTokens
        Friend Const SideCombinedMaxShareWithContent As Single = 0.5F
        Friend Const NavigationMaxShareWithContent As Single = 0.36F
        Friend Const InspectorMaxShareWithContent As Single = 0.3F
        Friend Const CommandRegionStructuralHeight As Single = 90.6F
        Private Const CommandActionWidthToButtonRatio As Single = 2.2F
        Private Const CommandActionHeightToButtonRatio As Single = 1.1F
        Private Const CommandActionMinimumWidthToButtonRatio As Single = 1.6F
        Private Const CommandActionOverflowWidthToButtonRatio As Single = 1.0F
        Private Const CommandActionBaseSpacing As Single = 9.0F
        Private Const CommandBackgroundBasePaddingX As Single = 16.0F
        Private Const CommandBackgroundBasePaddingY As Single = 8.0F

        ''' <summary>
        ''' Read once, when the type is initialized, from the Compact profile; later profile changes
        ''' do not affect it.
        ''' </summary>
        Private Shared ReadOnly CommandRegionDefaultHeightSourceScale As Single = DRAVOLIOSizeProfile.Compact.HeightScale

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Equals 90.6 times Compact's height scale, before any profile scaling.
        ''' </summary>
        Friend Shared ReadOnly Property CommandRegionDefaultHeight As Single
            Get
                Return CommandRegionStructuralHeight * CommandRegionDefaultHeightSourceScale
            End Get
        End Property

        Friend Shared ReadOnly Property CommandActionDefaultWidth As Single
            Get
                Return 167.2F
            End Get
        End Property

        Friend Shared ReadOnly Property CommandActionDefaultHeight As Single
            Get
                Return 46.2F
            End Get
        End Property

        Friend Shared ReadOnly Property CommandActionMinimumDefaultWidth As Single
            Get
                Return 121.6F
            End Get
        End Property

        Friend Shared ReadOnly Property CommandActionOverflowDefaultWidth As Single
            Get
                Return 76.0F
            End Get
        End Property

        ''' <summary>
        ''' Two height scales apply here: Compact's, built into the default height, and the given
        ''' profile's. For example, scales of 0.9 and 1.2 give 90.6 * 0.9 * 1.2 = 97.848.
        ''' </summary>
        Friend Shared Function ResolveCommandRegionHeight(profile As DRAVOLIOSizeProfile) As Single
            Dim normalizedProfile As DRAVOLIOSizeProfile = DRAVOLIOSizeProfile.Normalize(profile)
            Return CommandRegionDefaultHeight * normalizedProfile.HeightScale
        End Function

        ''' <summary>
        ''' For example, a WidthScale of 1.25 gives 167.2 * 1.25 = 209.
        ''' </summary>
        Friend Shared Function ResolveCommandActionWidth(profile As DRAVOLIOSizeProfile) As Single
            Dim normalizedProfile As DRAVOLIOSizeProfile = DRAVOLIOSizeProfile.Normalize(profile)
            Return CommandActionDefaultWidth * normalizedProfile.WidthScale
        End Function

        Friend Shared Function ResolveCommandActionHeight(profile As DRAVOLIOSizeProfile) As Single
            Dim normalizedProfile As DRAVOLIOSizeProfile = DRAVOLIOSizeProfile.Normalize(profile)
            Return CommandActionDefaultHeight * normalizedProfile.HeightScale
        End Function

        ''' <summary>
        ''' Scaled by the same WidthScale as the preferred width, so at any profile the minimum
        ''' stays below it (121.6 against 167.2 before scaling).
        ''' </summary>
        Friend Shared Function ResolveCommandActionMinimumWidth(profile As DRAVOLIOSizeProfile) As Single
            Dim normalizedProfile As DRAVOLIOSizeProfile = DRAVOLIOSizeProfile.Normalize(profile)
            Return CommandActionMinimumDefaultWidth * normalizedProfile.WidthScale
        End Function

        Friend Shared Function ResolveCommandActionOverflowWidth(profile As DRAVOLIOSizeProfile) As Single
            Dim normalizedProfile As DRAVOLIOSizeProfile = DRAVOLIOSizeProfile.Normalize(profile)
            Return CommandActionOverflowDefaultWidth * normalizedProfile.WidthScale
        End Function

        Friend Shared Function ResolveCommandActionSpacing(profile As DRAVOLIOSizeProfile) As Single
            Dim normalizedProfile As DRAVOLIOSizeProfile = DRAVOLIOSizeProfile.Normalize(profile)
            Return CommandActionBaseSpacing * normalizedProfile.GapScale
        End Function

        ''' <summary>
        ''' Left and right come from the X base scaled by WidthScale; top and bottom come from the Y
        ''' base scaled by HeightScale. At scale 1 this gives 16, 8, 16, 8, so Horizontal is 32 and
        ''' Vertical is 16.
        ''' </summary>
        Friend Shared Function ResolveCommandBackgroundPadding(profile As DRAVOLIOSizeProfile) As DRAVOLIOLayoutThickness
            Dim normalizedProfile As DRAVOLIOSizeProfile = DRAVOLIOSizeProfile.Normalize(profile)
            Return New DRAVOLIOLayoutThickness(
                CommandBackgroundBasePaddingX * normalizedProfile.WidthScale,
                CommandBackgroundBasePaddingY * normalizedProfile.HeightScale,
                CommandBackgroundBasePaddingX * normalizedProfile.WidthScale,
                CommandBackgroundBasePaddingY * normalizedProfile.HeightScale)
        End Function
    End Class
End Namespace
