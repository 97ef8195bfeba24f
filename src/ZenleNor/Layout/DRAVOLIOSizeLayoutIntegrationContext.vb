' Bundles the theme, size profile, density, DPI scale and text measurer that layout code needs,
' normalized once on construction. Every constructor path ends in the size-profile overload, which
' does four things: normalizes the profile, takes the density from it, resolves the DPI scale
' (falling back to the theme's Dpi, then 1.0) and replaces a Nothing measurer with the shared
' default. The With methods return new contexts rather than changing the current one. The gateway
' factories get the DPI from the theme when the caller gives none.
Imports ZenleNor.Theming

Namespace ZenleNor.Layout
    ''' <summary>
    ''' Immutable SizeLayout integration boundary entry point.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSizeLayoutIntegrationContext
        ''' <summary>
        ''' Measure uses this when no context is passed; its theme is Nothing, so text measured
        ''' through it takes the fixed estimate path.
        ''' </summary>
        Private Shared ReadOnly _empty As New DRAVOLIOSizeLayoutIntegrationContext(Nothing, DRAVOLIOSizeProfile.Default, 1.0F, Nothing)

        Friend Shared ReadOnly Property Empty As DRAVOLIOSizeLayoutIntegrationContext
            Get
                Return _empty
            End Get
        End Property

        ''' <summary>
        ''' These fields are assigned only in the constructor, so an instance never changes after it
        ''' is created.
        ''' </summary>
        Private _ThemeContext As JalriRexContext
        Private _SizeProfile As DRAVOLIOSizeProfile
        Private _Density As DRAVOLIOControlDensity
        Private _DpiScale As Single
        Private _TextMeasurer As IMASTextMeasureContract

        Friend ReadOnly Property ThemeContext As JalriRexContext
            Get
                Return _ThemeContext
            End Get
        End Property

        Friend ReadOnly Property SizeProfile As DRAVOLIOSizeProfile
            Get
                Return _SizeProfile
            End Get
        End Property

        Friend ReadOnly Property Density As DRAVOLIOControlDensity
            Get
                Return _Density
            End Get
        End Property

        Friend ReadOnly Property DpiScale As Single
            Get
                Return _DpiScale
            End Get
        End Property

        Friend ReadOnly Property TextMeasurer As IMASTextMeasureContract
            Get
                Return _TextMeasurer
            End Get
        End Property

        ''' <summary>
        ''' The density becomes a full profile, and the value stored in Density is read back from
        ''' that normalized profile.
        ''' </summary>
        Friend Sub New(themeContext As JalriRexContext, density As DRAVOLIOControlDensity, dpiScale As Single, textMeasurer As IMASTextMeasureContract)
            Me.New(themeContext, DRAVOLIOSizeProfile.FromDensity(density), dpiScale, textMeasurer)
        End Sub

        Friend Sub New(themeContext As JalriRexContext, sizeProfile As DRAVOLIOSizeProfile, dpiScale As Single, textMeasurer As IMASTextMeasureContract)
            ' Density is taken from the normalized profile rather than from a separate argument,
            ' so the two always agree.
            Dim safeSizeProfile = DRAVOLIOSizeProfile.Normalize(sizeProfile)
            _ThemeContext = themeContext
            _SizeProfile = safeSizeProfile
            _Density = safeSizeProfile.Density
            ' An unusable dpiScale falls back to the theme's Dpi, then 1.0; passing 0 with a theme
            ' Dpi of 1.5 stores 1.5.
            _DpiScale = DRAVOLIOLayoutDpiResolver.NormalizeScale(dpiScale, themeContext)
            ' Nothing selects the shared default measurer, so TextMeasurer is never Nothing when
            ' the gateway's Measure calls it.
            _TextMeasurer = If(textMeasurer, DRAVOLIOLayoutTextMeasureGateway.DefaultTextMeasurer)
        End Sub

        ''' <summary>
        ''' Replaces the whole size profile with the one FromDensity builds, not just its density.
        ''' </summary>
        Friend Function WithDensity(density As DRAVOLIOControlDensity) As DRAVOLIOSizeLayoutIntegrationContext
            Return New DRAVOLIOSizeLayoutIntegrationContext(ThemeContext, DRAVOLIOSizeProfile.FromDensity(density), DpiScale, TextMeasurer)
        End Function

        Friend Function WithSizeProfile(sizeProfile As DRAVOLIOSizeProfile) As DRAVOLIOSizeLayoutIntegrationContext
            Return New DRAVOLIOSizeLayoutIntegrationContext(ThemeContext, DRAVOLIOSizeProfile.Normalize(sizeProfile), DpiScale, TextMeasurer)
        End Function

        ''' <summary>
        ''' An unusable value here does not keep the current scale; it reverts to the theme's Dpi or
        ''' 1.0.
        ''' </summary>
        Friend Function WithDpiScale(dpiScale As Single) As DRAVOLIOSizeLayoutIntegrationContext
            Return New DRAVOLIOSizeLayoutIntegrationContext(ThemeContext, SizeProfile, dpiScale, TextMeasurer)
        End Function

        ''' <summary>
        ''' The current DpiScale is carried over and, being already normalized, usually wins over
        ''' the new theme's Dpi.
        ''' </summary>
        Friend Function WithTheme(themeContext As JalriRexContext) As DRAVOLIOSizeLayoutIntegrationContext
            Return New DRAVOLIOSizeLayoutIntegrationContext(themeContext, SizeProfile, DpiScale, TextMeasurer)
        End Function
    End Class

    ''' <summary>
    ''' Factory for internal SizeLayout integration contexts.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSizeLayoutIntegrationGateway
        Private Sub New()
        End Sub

        Friend Shared Function Create(themeContext As JalriRexContext,
                                      density As DRAVOLIOControlDensity,
                                      dpiScale As Single,
                                      Optional textMeasurer As IMASTextMeasureContract = Nothing) As DRAVOLIOSizeLayoutIntegrationContext
            Return Create(themeContext, DRAVOLIOSizeProfile.FromDensity(density), dpiScale, textMeasurer)
        End Function

        Friend Shared Function Create(themeContext As JalriRexContext,
                                      sizeProfile As DRAVOLIOSizeProfile,
                                      dpiScale As Single,
                                      Optional textMeasurer As IMASTextMeasureContract = Nothing) As DRAVOLIOSizeLayoutIntegrationContext
            ' The constructor normalizes again, and a value already resolved here passes through
            ' unchanged.
            Dim normalizedDpiScale = DRAVOLIOLayoutDpiResolver.NormalizeScale(dpiScale, themeContext)
            Return New DRAVOLIOSizeLayoutIntegrationContext(themeContext, DRAVOLIOSizeProfile.Normalize(sizeProfile), normalizedDpiScale, textMeasurer)
        End Function

        Friend Shared Function FromTheme(themeContext As JalriRexContext,
                                         Optional textMeasurer As IMASTextMeasureContract = Nothing) As DRAVOLIOSizeLayoutIntegrationContext
            ' Passing 0 makes NormalizeScale take the theme's Dpi, or 1.0 without a theme; the
            ' profile comes from the runtime service's Current.
            Return Create(
                themeContext,
                DRAVOLIORuntimeSizeProfileService.Current,
                DRAVOLIOLayoutDpiResolver.NormalizeScale(0.0F, themeContext),
                textMeasurer)
        End Function

        Friend Shared Function FromThemeWithDensity(themeContext As JalriRexContext,
                                                    density As DRAVOLIOControlDensity,
                                                    Optional textMeasurer As IMASTextMeasureContract = Nothing) As DRAVOLIOSizeLayoutIntegrationContext
            ' Same 0-scale rule as FromTheme, but the profile is built from the given density
            ' instead of the runtime profile.
            Return Create(
                themeContext,
                density,
                DRAVOLIOLayoutDpiResolver.NormalizeScale(0.0F, themeContext),
                textMeasurer)
        End Function

        Friend Shared Function FromTheme(themeContext As JalriRexContext,
                                         sizeProfile As DRAVOLIOSizeProfile,
                                         Optional textMeasurer As IMASTextMeasureContract = Nothing) As DRAVOLIOSizeLayoutIntegrationContext
            Return Create(
                themeContext,
                DRAVOLIOSizeProfile.Normalize(sizeProfile),
                DRAVOLIOLayoutDpiResolver.NormalizeScale(0.0F, themeContext),
                textMeasurer)
        End Function
    End Class
End Namespace
